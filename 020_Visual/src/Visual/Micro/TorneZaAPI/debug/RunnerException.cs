/*
 * Exception that carries a message plus an optional source position: code index, line and column,
 * file names, a verbose detail and a message type. Shorter constructors chain to longer ones and
 * fill unknown positions with -1, which hasCodeIndex and hasCodeLine treat as absent. The message
 * can be replaced after construction.
 */
using Visual.Micro.McuUtils.MicroIO;

namespace Visual.Micro.TorneZaAPI.debug
{
    [System.Serializable]
    public class RunnerException : System.Exception
    {
        private string _message;
        /// <summary>
        /// Declared with new, so it hides Exception.Message. Code holding a RunnerException sees
        /// _message when it is non-empty, while code holding a plain Exception still sees the
        /// constructor message, even after setMessage.
        /// </summary>
        public new string Message
        {
            get
            {
                if (!string.IsNullOrEmpty(_message))
                    return _message;
                return base.Message;
            }
            set { _message = value; }
        }
        public int codeIndex;
        public int originalLineIndex = -1;
        private string _messageVerboseDetail = "";
        private int codeLine;
        private int codeColumn;
        private string fileName;
        private string fileFullName;
        private string messageType = "";

        /// <summary>
        /// This overload leaves codeIndex and codeLine at their default 0, so hasCodeIndex and
        /// hasCodeLine report true.
        /// </summary>
        public RunnerException(string message, string messageVerboseDetail) : base(message)
        {
            _message = message;
            _messageVerboseDetail = messageVerboseDetail;
        }
        /// <summary>
        /// (message) chains to (message, true), then to the int overload with -1 for file, line and
        /// column.
        /// </summary>
        public RunnerException(string message) : this(message, true) { }
        public RunnerException(string message, bool showStackTrace) : this(message, -1, -1, -1, showStackTrace) { }
        /// <summary>
        /// The int file argument is a code index stored in codeIndex, not a file name.
        /// </summary>
        public RunnerException(string message, int file, int line) : this(message, file, line, -1, true) { }
        public RunnerException(string message, int file, int line, int column) : this(message, file, line, column, true) { }
        public RunnerException(string message, string fileName, int line, int column, bool showStackTrace) : base(message)
        {
            _message = message;
            this.codeIndex = -1;
            // Only fileFullName is set from the string argument, through
            // StringHelper.ASCIIPathTryResolve; FileName stays null.
            this.fileFullName = StringHelper.ASCIIPathTryResolve(fileName);
            this.codeLine = line;
            this.codeColumn = column;
        }

        public RunnerException(string message, int file, int line, int column, bool showStackTrace) : base(message)
        {
            _message = message;
            this.codeIndex = file;
            this.codeLine = line;
            this.codeColumn = column;
        }

        public RunnerException(string message, int file, int line, int column, bool showStackTrace, string _fileName) : base(message)
        {
            _message = message;
            this.codeIndex = file;
            this.codeLine = line;
            this.codeColumn = column;
            // Assigned through the virtual FileFullName setter, so a subclass override runs during
            // construction.
            this.FileFullName = _fileName;
        }

        public virtual void setMessage(string message)
        {
            _message = message;
        }

        public virtual bool hasCodeIndex()
        {
            return codeIndex != -1;
        }

        public virtual bool hasCodeLine()
        {
            return codeLine != -1;
        }

        public virtual int CodeIndex
        {
            get { return codeIndex; }
            set { codeIndex = value; }
        }
        public virtual int CodeLine
        {
            get { return codeLine; }
            set { codeLine = value; }
        }
        public virtual int CodeColumn
        {
            get { return codeColumn; }
            set { codeColumn = value; }
        }
        public virtual string FileName
        {
            get { return fileName; }
            set { fileName = value; }
        }
        public virtual string MessageVerboseDetail
        {
            get { return _messageVerboseDetail; }
            set { _messageVerboseDetail = value; }
        }
        public virtual string FileFullName
        {
            get { return fileFullName; }
            set { fileFullName = value; }
        }
        public string MessageType
        {
            get { return messageType; }
            set { messageType = value; }
        }
    }
}
