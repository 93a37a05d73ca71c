/*
 * Presents a remote host reached over SSH as a console port, so callers can use it through the
 * same ConsolePortBase members as a serial port. Opening first gets a password, either from a
 * shared per-host credential map or from a login prompt. It then applies that password and any
 * identity file to the dynamic exec connection and connects on TCP port 22 with a configurable
 * timeout. Received text collects in stringSBStream: ReadLine takes one newline-terminated line at
 * a time, ReadExisting takes all of it, and BytesToRead fills it on demand. Serial-only settings
 * such as baud rate, DTR and buffer sizes return fixed values and ignore assignments.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Visual.Micro.TorneZaAPI;
using Visual.Micro.TorneZaAPI.debug;
using System.Collections.Concurrent;
using System.Threading;

namespace Visual.Micro.ConsolePortUtils
{
    public class ConsoleSSHPortBase : ConsolePortBase
    {
        /// <summary>
        /// Filled by getCredentials on each open attempt: the host is the port name, the user is
        /// root, and the password comes from the credential map or the prompt.
        /// </summary>
        SshUtil.SshConnectionInfo userServerCredentials;
        private string _portName = "";
        /// <summary>
        /// Runtime-bound connection object. TryOpen sets its password and identity file and
        /// connects it, while Close and Dispose close and release it. Because it is dynamic, a
        /// missing member fails only when it is called.
        /// </summary>
        private dynamic exec
        {
            get { return _exec; }
            set
            {
                _exec = value;
            }
        }
        dynamic _exec = null;
        static int SSH_TCP_PORT = 22;
        /// <summary>
        /// Receive buffer shared by ReadLine, ReadExisting, BytesToRead and DoReceiveData. It is
        /// replaced with a new instance rather than cleared whenever the port is reset or drained.
        /// </summary>
        StringBuilder stringSBStream = new StringBuilder();
        /// <summary>
        /// Stored and returned by ReadTimeout; none of the read methods here consult it.
        /// </summary>
        int _readTimeout = 100;


        /// <summary>
        /// The port name is the remote host: getCredentials uses it as the SSH host, and
        /// getAuthorizationKey uses it as the suffix of the stored password's key.
        /// </summary>
        public ConsoleSSHPortBase(string lportName)
        {
            _portName = lportName;
        }




        void initStreamReader()
        {
            stringSBStream = new StringBuilder();
        }

        public override short TryOpen(int iTimeout)
        {
            return TryOpen(iTimeout, false, false);
        }
        /// <summary>
        /// Returns 1 when the port is already open or the connection succeeds, and 0 when no
        /// password is available or connecting fails. An exception whose message contains "auth" in
        /// any case clears the stored password and is rethrown, so the next attempt prompts again.
        /// The rts and dtr flags are ignored.
        /// </summary>
        public override short TryOpen(int iTimeout, bool rts, bool dtr)
        {
            if (IsOpen) { return 1; }
            // Each attempt starts with an empty receive buffer so that text from an earlier
            // session is not returned.
            initStreamReader();
            if (!getCredentials()) { return 0; }
            try
            {
                if (userServerCredentials.Pass != null)
                {
                    exec.Password = userServerCredentials.Pass;
                }
                if (userServerCredentials.IdentityFile != null)
                {
                    exec.AddIdentityFile(userServerCredentials.IdentityFile);
                }
				// Falls back to 50 when the user setting is zero or cannot be read as an int; any
				// error while reading the setting is swallowed.
				int timeout=50;
				try
				{
					timeout=(int)Visual.Micro.LibShared.UserConfigSettings.Get("Communications","Ssh Connection Timeout",timeout);
					if (timeout == 0)
						timeout = 50;
				}
				catch
				{}
                exec.Connect(SSH_TCP_PORT, timeout);
            }
            catch (Exception e)
            {
                // Closes and drops the partly opened connection before deciding whether to
                // rethrow, so the next attempt starts from nothing.
                if (exec != null)
                {
                    exec.Close();
                    exec = null;
                }
                // For example, "Authentication failed" lowercases to a string containing "auth",
                // which wipes the cached password. Any other failure keeps the password and just
                // returns 0.
                if (e.Message.ToLower().IndexOf("auth") > -1)
                {
                    clearPassword();
                    throw e;
                }
                return 0;

            }
            return 1;

        }

        /// <summary>
        /// True only when a non-empty password is stored for this host; an exception from the
        /// lookup is caught and reads as false.
        /// </summary>
        public override bool AuthKeyIsOK
        {
            get
            {
                try
                {
                    if (SketchBase.runtimeHostCredentials.get(getAuthorizationKey()) != "")
                        return true;
                }
                catch
                {
                }
                return false;
            }
        }
        /// <summary>
        /// Blanks the stored password rather than removing it; getCredentials and AuthKeyIsOK both
        /// treat an empty value as absent.
        /// </summary>
        void clearPassword()
        {
            if (SketchBase.runtimeHostCredentials.ContainsKey(getAuthorizationKey()))
                SketchBase.runtimeHostCredentials.put(getAuthorizationKey(), "");
        }
        /// <summary>
        /// Uses the cached password first and prompts only when it is missing or empty; a prompted
        /// value is cached under the host key before use. Returns false when neither source yields
        /// a password, which makes TryOpen return 0 without touching the connection.
        /// </summary>
        bool getCredentials()
        {
            string pass = "";
            if (SketchBase.runtimeHostCredentials.ContainsKey(getAuthorizationKey()))
                pass = SketchBase.runtimeHostCredentials.get(getAuthorizationKey());

            if (String.IsNullOrEmpty(pass))
            {
                pass = Visual.Micro.Dialogs.RequestSshLoginDetails.OpenDialogPromptUserPassword("Visual Micro | Network Authentication");
                if (!String.IsNullOrEmpty(pass))
                {
                    SketchBase.runtimeHostCredentials.put(getAuthorizationKey(), pass);
                }
            }
            if (String.IsNullOrEmpty(pass))
            {
                return false;
            }
            userServerCredentials = SshUtil.GetUserCredentials();
            userServerCredentials.Host = this.PortName;
            userServerCredentials.User = "root";
            userServerCredentials.Pass = pass;
            return true;
        }
        bool requiresAuthorization { get { return true; } }
        /// <summary>
        /// Key shared by every credential-map lookup here; for example, port name "myboard" gives
        /// "runtime.pwd.myboard".
        /// </summary>
        string getAuthorizationKey()
        {
            return "runtime.pwd." + PortName;
        }

        /// <summary>
        /// Closes first so the receive buffer is reset, then drops the connection object.
        /// </summary>
        public override void Dispose()
        {
            Close();
            exec = null;
        }

        public override string PortName
        {
            get
            {
                return _portName;
            }
            set
            {
                _portName = value;
            }


        }

        public override int ReadTimeout
        {
            get
            {
                return _readTimeout;
            }
            set
            {
                _readTimeout = value;
            }
        }


        public override int WriteTimeout { get { return 0; } set { } }

        public override void Write(byte[] b, int start, int size)
        {
            return;
        }


        public override void Write(string sText)
        {
            return;
        }
        public override void WriteLine(string sText)
        {
            Write(sText + Environment.NewLine);
        }




        /// <summary>
        /// Returns the text before the first "\n" with trailing CR/LF trimmed, and removes that
        /// line and its newline from the buffer. When no newline is buffered it receives once: an
        /// empty buffer then gives "", and text still without a newline throws. Example: the buffer
        /// "ok\r\nnext" yields "ok" and leaves "next".
        /// </summary>
        public override string ReadLine()
        {
            int i = -1;
            i = stringSBStream.ToString().IndexOf("\n");
            if (i == -1)
            {
                DoReceiveData();
                if (stringSBStream.Length == 0)
                {
                    return "";
                }
                i = stringSBStream.ToString().IndexOf("\n");
                if (i == -1)
                    throw new Exception("Timeout waiting for line of text from remote ssh");
            }
            string ss = stringSBStream.ToString().Substring(0, i + 1).TrimEnd(new char[] { '\r', '\n' });
            stringSBStream.Remove(0, i + 1);
            return ss;
        }


        /// <summary>
        /// Receives once, then returns everything buffered and starts a new buffer, so each
        /// character is returned at most once.
        /// </summary>
        public override string ReadExisting()
        {
            DoReceiveData();
            if (stringSBStream.Length == 0)
            {
                return "";
            }
            string s = stringSBStream.ToString();
            stringSBStream = new StringBuilder();
            return s;
        }



        /// <summary>
        /// The result of TryOpen is ignored, so a failed connection goes unreported here, though an
        /// authentication exception from TryOpen still propagates.
        /// </summary>
        public override void Open()
        {
            if (IsOpen) return;
            TryOpen(0);
        }
        /// <summary>
        /// Closes the connection only when it reports Connected, but resets the receive buffer
        /// whenever a connection object exists.
        /// </summary>
        public override void Close()
        {
            if (exec != null)
            {
                if (exec.Connected)
                {
                    exec.Close();
                }
                initStreamReader();
            }
        }
        public override void DiscardInBuffer()
        {
            initStreamReader();
        }
        public override void DiscardOutBuffer()
        {
        }

        public override bool DiscardNull
        {
            get
            {
                return false;
            }
            set
            {
            }

        }

        public override bool IsOpen
        {
            get { return false; }
        }

        public override bool DtrEnable
        {
            get
            {
                return false;
            }
            set
            {
            }



        }

        public override int ReadBufferSize
        {
            get
            {
                return -1;
            }
            set
            {
            }
        }

        public override int WriteBufferSize
        {
            get
            {
                return -1;
            }
            set
            {
            }
        }

        public override int BaudRate
        {
            get
            {
                return 300;
            }
            set
            {
            }

        }

        /// <summary>
        /// Reports already-buffered text first. Only when the buffer is empty does it try one
        /// receive, swallowing any error, so a failed receive reads as 0.
        /// </summary>
        public override int BytesToRead
        {
            get
            {

                if (stringSBStream.Length > 0)
                    return stringSBStream.Length;
                try
                {
                    DoReceiveData();
                }
                catch
                {
                }
                return stringSBStream.Length;
            }
            set
            {
            }
        }

        /// <summary>
        /// Reports 1 while fewer than 100 ms have passed since lastWriteTime and 0 afterwards; for
        /// example, 40 ms gives 1 and 150 ms gives 0.
        /// </summary>
        public override int BytesToWrite
        {
            get
            {

                if ((DateTime.Now - lastWriteTime).TotalMilliseconds < 100)
                    return 1;
                return 0;
            }
            set
            {
            }

        }
        DateTime lastWriteTime = DateTime.Now;

        string xBytesToString(byte[] buff, int start, int len)
        {
            string text = Encoding.ASCII.GetString(buff, 0, len);
            return text;

        }
        /// <summary>
        /// Decodes the first read bytes of buff as ASCII onto stringSBStream and returns that
        /// count; a negative count returns early without appending anything.
        /// </summary>
        int DoReceiveData()
        {
            int stat = 0;
            byte[] buff = new byte[10240];
            int read = 0;
            if (read < 0)
                return read;
            stat += read;
            stringSBStream.Append(Encoding.ASCII.GetString(buff, 0, read));
            return stat;
        }




    }
}
