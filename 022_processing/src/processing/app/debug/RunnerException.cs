/*
 * An exception for build or run errors that keeps its own message and an optional source position:
 * a code file index, a file path, a line and a column. A value of -1 marks an unknown index, line
 * or column, and hasCodeIndex and hasCodeLine test for it. A flag, set by the constructors or by
 * showStackTrace and hideStackTrace, decides whether printStackTrace writes anything.
 */
using System;
namespace processing.app.debug
{
	[Serializable]
	public class RunnerException : Exception
	{
        /// <summary> Holds extra detail about the exception.</summary>
        public virtual string MessageVerboseDetail
        {
            get
            {
                return messageVerboseDetail;
            }
            set
            {
                messageVerboseDetail = value;
            }
        }

        protected internal string messageVerboseDetail = "";

        /// <summary>
        /// Stores only a message and verbose detail. The position fields keep their default of 0,
        /// so hasCodeIndex and hasCodeLine report true for this form.
        /// </summary>
        public RunnerException(System.String message, System.String messageVerboseDetail)
        {
            this.message = message;
            this.messageVerboseDetail = messageVerboseDetail;

        }

        /// <summary>
        /// Chains to the full form with index, line and column all set to -1 and stack traces
        /// shown.
        /// </summary>
        public RunnerException(System.String message)
            : this(message, true)
        {
        }

        public RunnerException(System.String message, bool showStackTrace)
            : this(message, - 1, - 1, - 1, showStackTrace)
        {
        }

        /// <summary> Constructor for minimal amount of information.</summary>
        /// <param name="file">file that belongs to this exception 
        /// </param>
        /// <param name="line">line on which this exception occured 
        /// </param>
        public RunnerException(System.String message, int file, int line):this(message, file, line, - 1, true)
        {
        }

        public RunnerException(System.String message, int file, int line, int column):this(message, file, line, column, true)
        {
        }

        public virtual void  setMessage(System.String message)
        {
            this.message = message;
        }
		
		/// <summary>
		/// Takes a path instead of an index: codeIndex becomes -1, and the path goes to
		/// FileFullName while FileName stays null. The stack trace flag is left at false.
		/// </summary>
		public RunnerException(System.String message, System.String fileName, int line, int column, bool showStackTrace)
		{
			this.message = message;
			this.codeIndex = -1;
			this.fileFullName = fileName;
			this.codeLine = line;
			this.codeColumn = column;
		}

		public RunnerException(System.String message, int file, int line, int column, bool showStackTrace)
		{
			this.message = message;
			this.codeIndex = file;
			this.codeLine = line;
			this.codeColumn = column;
            this.showStackTrace_Renamed_Field = showStackTrace;
		}

        /// <summary>
        /// Returns this class's own message field, which setMessage can replace; the base Exception
        /// is never given the message.
        /// </summary>
        public override string Message
        {
			get
			{
				return message;
			}
			
		}

		virtual public int CodeIndex
		{
			get
			{
				return codeIndex;
			}
			set
			{
				this.codeIndex = value;
			}
			
		}
		virtual public int CodeLine
		{
			get
			{
				return codeLine;
			}
			set
			{
				this.codeLine = value;
			}
			
		}
		virtual public int CodeColumn
		{
			get
			{
				return codeColumn;
			}
			set
			{
				this.codeColumn = value;
			}
			
		}
		virtual public System.String FileName
		{
			get
			{
				return fileName;
			}
			set
			{
				this.fileName = value;
			}
			
		}
		virtual public System.String FileFullName
		{
			get
			{
				return fileFullName;
			}
			set
			{
				this.fileFullName = value;
			}
			
		}

        public virtual bool hasCodeIndex()
        {
            return (codeIndex != -1);
        }

        public virtual bool hasCodeLine()
        {
            return (codeLine != -1);
        }
        public string MessageType
        {
            get
            {
                return messageType;
            }

            set
            {
                messageType = value;
            }            

        }
        protected internal string message;
        protected internal int codeIndex; // which code file to blame
        protected internal int codeLine;
        protected internal int codeColumn;
        protected internal string fileName;
        
        protected internal string fileFullName;
        protected string messageType;
        /// <summary>
        /// Stays false unless a constructor with showStackTrace true, or a call to
        /// showStackTrace(), sets it.
        /// </summary>
        protected internal bool showStackTrace_Renamed_Field = false;
		public virtual void  showStackTrace()
		{
            showStackTrace_Renamed_Field = true;
		}
		public virtual void  hideStackTrace()
		{
			showStackTrace_Renamed_Field = false;
		}
		
		public void  printStackTrace()
		{
			// Writes through SupportClass.WriteStackTrace to standard error only when the flag is
			// set; otherwise nothing is printed.
			if (showStackTrace_Renamed_Field)
			{
				SupportClass.WriteStackTrace(this, Console.Error);
			}
		}
	}
}
