/*
 * Treats a Teensy board as a console port by running a serial monitor executable with the port
 * name as its argument. It talks to that process through redirected standard input and output.
 * Open, which TryOpen also uses, starts the process, and an unawaited asynchronous loop copies its
 * UTF-8 output into primaryBuffer. ReadLine, ReadExisting and BytesToRead read that buffer under a
 * lock, while writes go straight to the process's standard input. Close stops the process, and
 * IsOpen turns false once the process has exited.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using Visual.Micro.TorneZaAPI;
using Visual.Micro.TorneZaAPI.debug;
using System.Collections.Concurrent;
using System.Threading;

namespace Visual.Micro.ConsolePortUtils
{
	public class ConsoleTeensyPortBase : ConsolePortBase
	{
		string teensyPortName;
		bool portIsOpen;
		static int scanTimeout = 2000;
		static string serialMonEXE = "teensy_serialmon.exe";
		static string serialPortsEXE = "teensy_ports.exe";
		static string portUSBAddress = "";
		/// <summary>
		/// When set, replaces the default monitor path under the hardware tools folder for every
		/// instance.
		/// </summary>
		public static string MonitorExeFilePath = null;

		/// <summary>
		/// Shared between the output-reading task and callers; every access locks on this object.
		/// </summary>
		StringBuilder primaryBuffer = new StringBuilder();

		Process sereMon = null;
		public ConsoleTeensyPortBase(string portName)
			: base()
		{
			CanOpenToTestIfPortIsOpen = false;
			PortName = portName;
		}
		public override void Dispose()
		{
			Close();
		}
		public override int BytesToRead
		{
			get
			{
				lock (primaryBuffer)
				{
					return primaryBuffer.Length;
				}
			}
		}
		/// <summary>
		/// Any running monitor is closed before a new one starts. Errors are stored in
		/// portOpenErrorMsg instead of being thrown, and a missing executable leaves the port
		/// closed with no message.
		/// </summary>
		public override void Open()
		{
			try
			{
				portOpenErrorMsg = null;
				if (portIsOpen)
				{
					Close();
				}
				begin(PortName);
			}
			catch (Exception e)
			{
				portOpenErrorMsg = e.Message;
			}
		}
		/// <summary>
		/// Always reports 1, so callers must check IsOpen or portOpenErrorMsg to learn whether the
		/// monitor started.
		/// </summary>
		public override short TryOpen(int iTimeout, bool rts, bool dtr)
		{
			Open();
			return 1;
		}
		/// <summary>
		/// Kills the monitor only while it is still running, then releases it. Every error is
		/// swallowed, so repeated calls do not throw.
		/// </summary>
		public override void Close()
		{
			try
			{
				if (outputReadThread != null)
				{
					outputReadThread.Abort();
					outputReadThread = null;
				}

				portIsOpen = false;
				if (sereMon != null && !sereMon.HasExited)
				{
					sereMon.Kill();
				}
				sereMon.Close();
				sereMon.Dispose();
				sereMon = null;
			}
			catch
			{ }
		}
		/// <summary>
		/// Passes the port name as the only argument after a leading space. Input is redirected so
		/// the Write methods can reach the monitor, and output is decoded as UTF-8.
		/// </summary>
		void begin(string usbAddress)
		{
			string path = "";
			string root = SketchBase.CurrentMCUApplication.getHardwarePath() + "/tools";

			if (MonitorExeFilePath != null)
			{
				path = MonitorExeFilePath;
			}
			else {
				path = System.IO.Path.Combine(root, serialMonEXE);
			}
			if (!System.IO.File.Exists(path))
			{
				return;
			}
			sereMon = new Process();
			var start = sereMon.StartInfo;
			{
				start.FileName = path;
				start.Arguments = " " + usbAddress;
				start.UseShellExecute = false;
				start.CreateNoWindow = true;
				start.WindowStyle = ProcessWindowStyle.Hidden;
				start.RedirectStandardOutput = true;
				start.StandardOutputEncoding = Encoding.UTF8;
				start.RedirectStandardInput = true;
				if (sereMon.Start())
				{
					portIsOpen = true;
					
					// The task is not awaited: it runs until the monitor's output ends, appending
					// each chunk under the buffer lock.
					Task readOutputTask = ConsumeOutput(sereMon.StandardOutput, s =>
					{
						lock (primaryBuffer)
						{
							primaryBuffer.Append(s);
						}
					});
				}
			}
		}

		/// <summary>
		/// Reads chunks of up to 400K chars and hands each one to callback as it arrives; the loop
		/// ends when ReadAsync returns 0 at end of stream.
		/// </summary>
		private async Task ConsumeOutput(StreamReader reader, Action<string> callback)
		{
			char[] buffer = new char[400 * 1024];
			int cch;
			while ((cch = await reader.ReadAsync(buffer, 0, buffer.Length)) > 0)
			{
				string newChars = new string(buffer, 0, cch);
				callback(newChars);
			}
		}

		void OnErrorDataArrived(Object p, DataReceivedEventArgs e)
		{
			if (e.Data == null) return;
			if (!String.IsNullOrEmpty(e.Data)) return;
			lock (primaryBuffer)
			{
				primaryBuffer.Append(e.Data + Environment.NewLine);
			}
		}
		/// <summary>
		/// Appends each non-empty line with a newline added back, under the lock; null marks the
		/// end of output and is ignored.
		/// </summary>
		void OnDataArrived(Object p, DataReceivedEventArgs e)
		{
			if (e.Data == null) return;
			try
			{
				if (String.IsNullOrEmpty(e.Data)) return;
				lock (primaryBuffer)
				{
					primaryBuffer.Append(e.Data + Environment.NewLine);
				}
			}
			catch (Exception)
			{
			}

		}
		public override void Write(byte[] b, int start, int size)
		{
			sereMon.StandardInput.Write(System.Text.Encoding.UTF8.GetString(b).ToCharArray(), start, size);
		}

		public override void Write(string sText)
		{
			if (sereMon == null) return;

			sereMon.StandardInput.Write(sText);
		}
		public override void WriteLine(string sText)
		{
			if (sereMon == null) return;

			sereMon.StandardInput.WriteLine(sText);
		}
		public override void DiscardInBuffer()
		{
			if (sereMon == null)
				return;
		}

		public override void DiscardOutBuffer()
		{
			if (sereMon == null)
				return;
		}

		/// <summary>
		/// Returns null when there is no monitor and "" when the buffer is empty. Otherwise it
		/// splits at the first CRLF if one exists, else the first LF, else the first CR, and throws
		/// when there is none. Example: "x\r\ny" returns "x" and leaves "y".
		/// </summary>
		public override string ReadLine()
		{
			if (sereMon == null) return null;
			string ss = "";
			string allText = null;
			lock (primaryBuffer)
			{
				if (primaryBuffer.Length == 0) return ss;
				allText = primaryBuffer.ToString();
			}
			int lineBreak = -1;
			int skip = 1;
			if (allText.Contains("\r\n"))
			{
				lineBreak = allText.IndexOf("\r\n");
				skip = 2;
			}
			else
				if (allText.Contains("\n"))
				{
					lineBreak = allText.IndexOf("\n");
				}
				else
					if (allText.Contains("\r"))
					{
						lineBreak = allText.IndexOf("\r");
					}
			if (lineBreak == -1) throw new Exception("Partial data available");
			ss = allText.Substring(0, lineBreak + skip).Trim();
			// The buffer is copied and trimmed under two separate locks, so text appended in
			// between stays after the removed line.
			lock (primaryBuffer)
			{
				primaryBuffer.Remove(0, lineBreak + skip);
			}
			return ss;
		}

		/// <summary>
		/// Takes and clears the whole buffer under one lock, so no chunk is both returned and kept.
		/// </summary>
		public override string ReadExisting()
		{
			try
			{
				string data = "";
				lock (primaryBuffer)
				{
					data = primaryBuffer.ToString();
					primaryBuffer.Clear();
				}
				return data;
			}
			catch (Exception)
			{
				return "";
			}
		}
		public override int ReadTimeout { get { return 0; } set { } }
		public override int WriteTimeout { get { return 0; } set { } }
		public override string PortName
		{
			get { return teensyPortName; }
			set { teensyPortName = value; }
		}
		/// <summary>
		/// Checks the process on every call, so a monitor that exits on its own is reported as
		/// closed.
		/// </summary>
		public override bool IsOpen
		{
			get
			{
				if (sereMon != null)
				{
					if (sereMon.HasExited)
						portIsOpen = false;
				}
				return portIsOpen;
			}
		}
		System.Threading.Thread outputReadThread=null;
		bool _canRead=true;
	}
}
