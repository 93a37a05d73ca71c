/*
 * Presents a remote console reached over SSH through the ConsolePortBase interface. TryOpen gets a
 * password from the shared SketchBase.runtimeHostCredentials cache or from a prompt, connects as
 * root to the host named by PortName, runs a telnet command on that host and keeps the channel's
 * piped input stream. Each receive pulls one chunk from that stream into stringSBStream. ReadLine,
 * ReadExisting and BytesToRead then consume that buffer, and DiscardInBuffer and Close reset it.
 * IsOpen depends only on chanExec, so clearing exec, which also clears chanExec, is what marks the
 * port closed. Serial-only settings return fixed values.
 */
using System;
using System.Collections.Generic;
using System.Text;
using Tamir.SharpSsh;

namespace Visual.Micro.ConsolePortUtils
{
    using Visual.Micro.Dialogs;
    using processing.app.debug;
    using Tamir.SharpSsh.jsch;
    using processing.app;
	using LibShared;

    public class ConsoleSSHPortBase : ConsolePortBase
    {
        /// <summary>
        /// TCP port passed to SshExec.Connect. The connection timeout comes from user settings, not
        /// from here.
        /// </summary>
        private static int SSH_TCP_PORT = 22;
        private ChannelExec chanExec;
        /// <summary>
        /// Host, user and password for the next connect. getCredentials fills them just before
        /// TryOpen uses them.
        /// </summary>
        private SshUtil.SshConnectionInfo userServerCredentials;
        private SshExec _exec;
        /// <summary>
        /// Setting null also clears chanExec, so IsOpen reports false as soon as the session is
        /// dropped. TryOpen's failure path and Dispose rely on this.
        /// </summary>
        private SshExec exec
        {
            get
            {
                return _exec;
            }
            set
            {
                _exec = value;
                if (value == null)
                {
                    chanExec = null;
                }
            }
        }

        private string _portName = "";
        private Tamir.Streams.PipedInputStream chanExecInputStream = null;
        /// <summary>
        /// Text received but not yet consumed. Receives append ASCII-decoded chunks here, ReadLine
        /// removes from the front and ReadExisting takes everything.
        /// </summary>
        private StringBuilder stringSBStream = new StringBuilder();

        private int _readTimeout = 100;
        public ConsoleSSHPortBase(string lportName)
        {
            _portName = lportName;
        }

        private void initStreamReader()
        {
            stringSBStream = new StringBuilder();
        }

        /// <summary>
        /// Returns true at once when already open. Returns false, without connecting, when no
        /// password is available. Any failure while connecting or opening the channel is rethrown
        /// wrapped rather than returned as false.
        /// </summary>
        public override bool TryOpen(int iTimeout)
        {
            if (IsOpen) return true;
            initStreamReader();

            if (!getCredentials()) return false;
            try
            {
                exec = new SshExec(userServerCredentials.Host, userServerCredentials.User);
                if (userServerCredentials.Pass != null)
                    exec.Password = userServerCredentials.Pass;
                if (userServerCredentials.IdentityFile != null)
                    exec.AddIdentityFile(userServerCredentials.IdentityFile);
                // Connection timeout read from the Communications settings. A stored 0 and a
                // setting that cannot be read both leave the default of 50.
                int timeout = 50;
                try
                {
                    timeout = (int)UserConfigSettings.Get("Communications", "Ssh Connection Timeout", timeout);
                    if (timeout == 0) timeout = 50;
                }
                catch { }
                exec.Connect(SSH_TCP_PORT, timeout);
                string startTelnetcmd = "telnet localhost 6571";
                // The channel runs a telnet command to a local port on the remote host. Its output
                // becomes the stream read by DoReceiveData.
                chanExec = exec.OpenCommandChannel(startTelnetcmd);

                if (chanExec == null) throw new Exception("Exec Failed: " + startTelnetcmd);
                // The stream is cast to PipedInputStream so that both of its monitor intervals can
                // be shortened to 5 ms.
                chanExecInputStream = (Tamir.Streams.PipedInputStream)(exec.ChannelExec.getInputStream());
                chanExecInputStream.WaitMonitorSpaceMS = 5;
                chanExecInputStream.ReadMonitorMS = 5;
            }
            catch (Exception exx)
            {
                // On any failure the session is closed and cleared, so IsOpen stays false and the
                // next TryOpen starts fresh. The cause is kept as the inner exception. A refused
                // password is dropped from the cache, so the next open prompts again.
                if ("Auth fail".Equals(exx.Message))
                    SketchBase.runtimeHostCredentials.put(getAuthorizationKey(), "");
                if (exec != null)
                {
                    exec.Close();
                    exec = null;
                }
                throw new Exception("Network monitoring failed", exx);
            }
            return true;
        }

        /// <summary>
        /// Looks up the password cached under getAuthorizationKey. If it is absent or empty, the
        /// user is prompted and a non-empty answer is cached, so later opens of the same host skip
        /// the prompt. Returns false when the user gives no password. The host is PortName and the
        /// user is always root.
        /// </summary>
        private bool getCredentials()
        {
            string authorizationKey = "";

            if (SketchBase.runtimeHostCredentials.ContainsKey(getAuthorizationKey()))
                authorizationKey = SketchBase.runtimeHostCredentials[getAuthorizationKey()];

            if (string.IsNullOrEmpty(authorizationKey))
            {
                // Request host username / pwd
                authorizationKey = RequestSshLoginDetails.OpenDialogPromptUserPassword("Visual Micro | Network Authentication");
                if (!string.IsNullOrEmpty(authorizationKey))
                {
                    SketchBase.runtimeHostCredentials.put(getAuthorizationKey(), authorizationKey);
                }
            }
            if (string.IsNullOrEmpty(authorizationKey)) return false;
            userServerCredentials = SshUtil.GetUserCredentials();
            userServerCredentials.Host = PortName;
            userServerCredentials.User = "root";
            userServerCredentials.Pass = authorizationKey;
            return true;
        }

        private bool requiresAuthorization
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Builds one cache key per host; for example, PortName myhost gives runtime.pwd.myhost.
        /// TryOpen blanks the same key after an authentication failure.
        /// </summary>
        private string getAuthorizationKey()
        {
            return "runtime.pwd." + PortName;
        }

        /// <summary>
        /// Close only closes the session. Setting exec to null here also clears chanExec, so IsOpen
        /// reports false afterwards.
        /// </summary>
        public override void Dispose()
        {
            Close();
            exec = null;
        }

        public override string PortName
        {
            get { return this._portName; }
            set { _portName = value; }
        }
        public override int ReadTimeout
        {
            get { return this._readTimeout; }
            set { this._readTimeout = value; }
        }
        public override int WriteTimeout
        {
            get { return 0; }
            set { }
        }

        public override void Write(byte[] b, int start, int size)
        {
        }

        public override void Write(string sText)
        {
        }

        public override void WriteLine(string sText)
        {
        }

        /// <summary>
        /// Returns the first buffered line without its \r\n. If no newline is buffered, one more
        /// chunk is read: a buffer that is still empty gives "", while text still lacking a newline
        /// throws. Example: buffer "ok\r\nne" returns "ok" and leaves "ne".
        /// </summary>
        public override string ReadLine()
        {
            int iPos = -1;
            iPos = stringSBStream.ToString().IndexOf("\n");
            if (iPos == -1)
            {
                DoReceiveData();
                if (stringSBStream.Length == 0)
                {
                    return "";
                }
                iPos = stringSBStream.ToString().IndexOf("\n");
                if (iPos == -1) throw new Exception("Timeout waiting for line of text from remote ssh");
            }

            string sReadLine = stringSBStream.ToString().Substring(0, iPos + 1).TrimEnd(new char[] { '\r', '\n' });

            stringSBStream.Remove(0, iPos + 1);

            return sReadLine;
        }

        /// <summary>
        /// Reads one chunk and returns everything buffered, leaving a fresh empty buffer. Gives ""
        /// when nothing has arrived.
        /// </summary>
        public override string ReadExisting()
        {
            int iresult = DoReceiveData();
            if (stringSBStream.Length == 0)
            {
                return "";
            }

            string sReadExisting = stringSBStream.ToString();
            stringSBStream = new StringBuilder();

            return sReadExisting;
        }
        public override void Open()
        {
            if (IsOpen) return;
            TryOpen(0);
        }
        /// <summary>
        /// Closes the SSH session if it is connected and drops unread text. It keeps exec and
        /// chanExec, so IsOpen afterwards asks the channel for its state.
        /// </summary>
        public override void Close()
        {
            if (exec != null)
            {
                if (exec.Connected) exec.Close();
                initStreamReader();
            }
        }
        public override void DiscardInBuffer()
        {

            initStreamReader();
        }
        public override void DiscardOutBuffer()
        {
            // Can not really discard the outgoing bytes
        }
        public override bool DiscardNull
        {
            get { return false; }
            set { }
        }
        public override bool IsOpen
        {
            get { if (chanExec != null) return chanExec.isConnected();   else return false; }
        }
        public override bool DtrEnable
        {
            get { return false; }
            set { }
        }
        public override int ReadBufferSize
        {
            get { return -1; }
            set { }
        }
        public override int WriteBufferSize
        {
            get { return -1; }
            set { }
        }
        public override int BaudRate
        {
            get { return 300; }
            // We are in TCP/IP so we do not really care about the baud rate
            set { }
        }
        /// <summary>
        /// Counts only buffered characters. When the buffer is empty it first tries one read and
        /// ignores any error, so polling this property also fills the buffer.
        /// </summary>
        public override int BytesToRead
        {
            get
            {
                // Force a fetch into the input buffer
                if (stringSBStream.Length > 0) return stringSBStream.Length;

                try
                {
                    DoReceiveData();
                }
                catch { }
                return stringSBStream.Length;
            }
            set { }
        }
        public override int BytesToWrite
        {
            get { return 0; }
            set { }// no way you  can do this
        }

        private string xBytesToString(byte[] buff, int start, int len)
        {
            // Using ASCIIEncoding to convert the byte message to a string
            string sRead = System.Text.Encoding.ASCII.GetString(buff, 0, len);
            return sRead;
        }

        /// <summary>
        /// Makes a single Read of up to 10240 bytes, decodes them as ASCII and appends them to
        /// stringSBStream. A negative count is returned as it is and appends nothing; otherwise the
        /// number of bytes read is returned.
        /// </summary>
        private int DoReceiveData()
        {

            int i = 0;
            byte[] buff = new byte[10240];

            {
                int iNumberOfBytesRead2 = chanExecInputStream.Read(buff, 0, buff.Length);
                if (iNumberOfBytesRead2 < 0) return iNumberOfBytesRead2;

                i += iNumberOfBytesRead2;
                stringSBStream.Append(System.Text.Encoding.ASCII.GetString(buff, 0, iNumberOfBytesRead2));
             }
            return i;
        }
    }
}
