/*
 * An exception that carries where an error happened: code index, line, column, file name and full
 * path, plus verbose detail and a message type. Message returns the class's own field, which
 * setMessage can replace later. A value of -1 marks an unknown index, line or column, which
 * hasCodeIndex and hasCodeLine test for. The shorter constructors chain down to the one that takes
 * an integer file index.
 */
using System;

namespace processing.app.debug
{
    [Serializable]
    public class RunnerException : Exception
    {
        protected internal string message;
        protected internal int codeIndex;
        protected internal int codeLine;
        protected internal int codeColumn;
        protected internal string fileName;
        protected internal string fileFullName;

        /// <summary>
        /// Defaults to -1, and none of the constructors set it.
        /// </summary>
        public int originalLineIndex = -1;

        public override string Message
        {
            get
            {
                return message;
            }
        }
        /// <summary>
        /// Starts as empty, so MessageVerboseDetail is not null unless it is set to null.
        /// </summary>
        protected internal string messageVerboseDetail = "";
        protected string messageType;

        /// <summary>
        /// This constructor leaves codeIndex, codeLine and codeColumn at 0, so hasCodeIndex and
        /// hasCodeLine report true for it.
        /// </summary>
        public RunnerException(string message, string messageVerboseDetail)
        {
            this.message = message;
            this.messageVerboseDetail = messageVerboseDetail;
        }
        /// <summary>
        /// Chains with -1 for index, line and column, so no location is reported.
        /// </summary>
        public RunnerException(string message) : this(message, true) {
        }

        public RunnerException(string message , bool showStackTrace) : this (message, -1, -1 , -1, showStackTrace) {
		}
        public RunnerException(string message, int file, int line) : this(message, file, line, -1, true)
        {
        }

        public RunnerException(string message, int file, int line , int column) : this(message, file , line , column, true)
        {
        }

        /// <summary>
        /// The file name given here is stored as fileFullName while fileName stays null, and
        /// codeIndex is set to -1.
        /// </summary>
        public RunnerException(string message , string fileName, int line , int column , bool showStackTrace) 
        {
            this.message = message;
            this.codeIndex = -1;
            this.fileFullName = fileName;
            this.codeLine = line;
            this.codeColumn = column;
        }

        /// <summary>
        /// file is stored as codeIndex; fileName and fileFullName stay null.
        /// </summary>
        public RunnerException(string message , int file, int line , int column , bool showStackTrace) 
        {
            this.message = message;
            this.codeIndex = file;
            this.codeLine = line;
            this.codeColumn = column;
        }

        public virtual void setMessage(string message)
        {
            this.message = message;
        }

        public virtual int CodeIndex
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
        public virtual int CodeLine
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

        public virtual int CodeColumn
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

        public virtual string FileName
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

        public virtual string MessageVerboseDetail
        {
            get
            {
                return messageVerboseDetail;
            }
            set
            {
                this.messageVerboseDetail = value;
            }
        }

        public virtual string FileFullName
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

        /// <summary>
        /// Only -1 counts as missing; 0 is treated as a real index.
        /// </summary>
        public virtual bool hasCodeIndex()
        {
            return !(codeIndex == -1);
        }

        public virtual bool hasCodeLine()
        {
            return !(codeLine == -1);
        }

        public string MessageType { get => messageType; set => messageType = value; }
    }
}
