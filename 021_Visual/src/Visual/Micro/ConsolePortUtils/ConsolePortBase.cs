using System;
using System.IO.Ports;
using System.Linq;
using System.Threading;
using Visual.Micro.Utils;

namespace Visual.Micro.ConsolePortUtils
{
	/// <summary>
	/// A console connection to a board that the serial monitor reads and writes like a serial port:
	/// a real serial port, or a port reached through another program or a network session.
	/// TryOpen returns 1 when open, 0 when it could not open now and -1 when the port is gone.
	/// Settings a kind of port has no use for are only stored.
	/// </summary>
	public abstract class ConsolePortBase : IDisposable
	{
		/// <summary>The last open failure, or null.</summary>
		protected string portOpenErrorMsg;

		/// <summary>False where opening the port to test it would disturb the board.</summary>
		public bool CanOpenToTestIfPortIsOpen { get; set; } = true;

		/// <summary>The discovered port this console was made for.</summary>
		public BoardPort OwnerBoardPort { get; set; }

		public virtual string PortOpeningErrorMessage { get { return portOpenErrorMsg; } }

		public virtual string PortName { get; set; }
		public virtual int BaudRate { get; set; } = 9600;
		public virtual Parity Parity { get; set; } = Parity.None;
		public virtual StopBits StopBits { get; set; } = StopBits.One;
		public virtual bool DtrEnable { get; set; }
		public virtual bool RtsEnable { get; set; }
		public virtual bool DiscardNull { get; set; }
		public virtual int ReadTimeout { get; set; }
		public virtual int WriteTimeout { get; set; }
		public virtual int ReadBufferSize { get; set; } = 4096;
		public virtual int WriteBufferSize { get; set; } = 2048;
		public virtual int BytesToWrite { get; set; }
		public virtual bool AuthKeyIsOK { get { return true; } }

		public abstract bool IsOpen { get; }
		public virtual int BytesToRead { get; set; }

		public virtual short TryOpen(int iTimeout)
		{
			return TryOpen(iTimeout, RtsEnable, DtrEnable);
		}

		public abstract short TryOpen(int iTimeout, bool rts, bool dtr);
		public abstract void Open();
		public abstract void Close();
		public abstract void Write(byte[] b, int start, int size);
		public abstract void Write(string sText);
		public abstract void WriteLine(string sText);
		public abstract string ReadLine();
		public abstract string ReadExisting();
		public abstract void DiscardInBuffer();
		public abstract void DiscardOutBuffer();
		public abstract void Dispose();
	}

	/// <summary>
	/// A local serial port (COM port or tty).
	/// </summary>
	public class ConsoleSerialPortBase : ConsolePortBase
	{
		readonly SerialPort port;

		public ConsoleSerialPortBase(string portName)
		{
			port = new SerialPort(portName);
		}

		public override string PortName { get { return port.PortName; } set { port.PortName = value; } }
		public override int BaudRate { get { return port.BaudRate; } set { port.BaudRate = value; } }
		public override Parity Parity { get { return port.Parity; } set { port.Parity = value; } }
		public override StopBits StopBits { get { return port.StopBits; } set { port.StopBits = value; } }
		public override bool DtrEnable { get { return port.DtrEnable; } set { port.DtrEnable = value; } }
		public override bool RtsEnable { get { return port.RtsEnable; } set { port.RtsEnable = value; } }
		// Mono's SerialPort does not implement DiscardNull; the setting is then kept here only.
		public override bool DiscardNull { get { return discardNull; } set { discardNull = value; try { port.DiscardNull = value; } catch (NotImplementedException) { } } }
		bool discardNull;
		public override int ReadTimeout { get { return port.ReadTimeout; } set { port.ReadTimeout = value; } }
		public override int WriteTimeout { get { return port.WriteTimeout; } set { port.WriteTimeout = value; } }
		public override int ReadBufferSize { get { return port.ReadBufferSize; } set { port.ReadBufferSize = value; } }
		public override int WriteBufferSize { get { return port.WriteBufferSize; } set { port.WriteBufferSize = value; } }
		public override int BytesToWrite { get { return port.BytesToWrite; } }
		public override int BytesToRead { get { return port.BytesToRead; } }
		public override bool IsOpen { get { return port.IsOpen; } }

		/// <summary>
		/// Retries until iTimeout milliseconds have passed while the port is busy. A port that is
		/// not in the system's list gives -1.
		/// </summary>
		public override short TryOpen(int iTimeout, bool rts, bool dtr)
		{
			if (port.IsOpen) return 1;
			port.RtsEnable = rts;
			port.DtrEnable = dtr;
			DateTime until = DateTime.Now.AddMilliseconds(iTimeout);
			while (true)
			{
				try
				{
					portOpenErrorMsg = null;
					port.Open();
					return 1;
				}
				catch (Exception ex)
				{
					portOpenErrorMsg = ex.Message;
					if (!SerialPort.GetPortNames().Contains(port.PortName, StringComparer.OrdinalIgnoreCase)) return -1;
					if (DateTime.Now >= until) return 0;
					Thread.Sleep(100);
				}
			}
		}

		public override void Open() { port.Open(); }
		public override void Close() { if (port.IsOpen) port.Close(); }
		public override void Write(byte[] b, int start, int size) { port.Write(b, start, size); }
		public override void Write(string sText) { port.Write(sText); }
		public override void WriteLine(string sText) { port.WriteLine(sText); }
		public override string ReadLine() { return port.ReadLine(); }
		public override string ReadExisting() { return port.ReadExisting(); }
		public override void DiscardInBuffer() { port.DiscardInBuffer(); }
		public override void DiscardOutBuffer() { port.DiscardOutBuffer(); }
		public override void Dispose() { port.Dispose(); }
	}
}
