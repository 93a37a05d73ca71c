using System;
using System.Net;
using System.Net.Sockets;
using System.Text;
using Visual.Micro.TorneZaAPI;

namespace Visual.Micro.ConsolePortUtils
{
	/// <summary>
	/// Console of a network board reached over UDP: text written goes to the board as datagrams,
	/// datagrams from the board are read as text. The port name is "host" or "host:port"; without
	/// a port, the "port" that discovery found for the host is used.
	/// </summary>
	public class ConsoleUDPClientBase : ConsolePortBase
	{
		readonly string mcu;
		UdpClient client;
		IPEndPoint board;
		readonly StringBuilder received = new StringBuilder();

		public ConsoleUDPClientBase(string portName, string mcu)
		{
			PortName = portName;
			this.mcu = mcu;
		}

		public override bool IsOpen { get { return client != null; } }

		public override int BytesToRead
		{
			get { receive(); return received.Length; }
			set { }
		}

		public override short TryOpen(int iTimeout, bool rts, bool dtr)
		{
			if (IsOpen) return 1;
			try
			{
				Open();
				return 1;
			}
			catch (Exception ex)
			{
				portOpenErrorMsg = ex.Message;
				return -1;
			}
		}

		public override void Open()
		{
			string host = PortName;
			int port = 0;
			int colon = PortName.LastIndexOf(':');
			if (colon > 0)
			{
				host = PortName.Substring(0, colon);
				port = int.Parse(PortName.Substring(colon + 1));
			}
			else if (SketchBase.discoveredPorts != null && SketchBase.discoveredPorts.ContainsKey(host))
				int.TryParse(SketchBase.discoveredPorts[host].getPrefs().get("port"), out port);
			if (port <= 0)
				throw new InvalidOperationException("No udp port is known for " + PortName + "; use host:port");
			board = new IPEndPoint(Dns.GetHostAddresses(host)[0], port);
			client = new UdpClient(0);
			client.Connect(board);
			portOpenErrorMsg = null;
		}

		public override void Close()
		{
			if (client != null) client.Close();
			client = null;
		}

		public override void Dispose() { Close(); }

		public override void Write(byte[] b, int start, int size)
		{
			var data = new byte[size];
			Array.Copy(b, start, data, 0, size);
			client.Send(data, size);
		}

		public override void Write(string sText) { var b = Encoding.UTF8.GetBytes(sText); Write(b, 0, b.Length); }
		public override void WriteLine(string sText) { Write(sText + "\n"); }

		public override string ReadExisting()
		{
			receive();
			string s = received.ToString();
			received.Clear();
			return s;
		}

		/// <summary>The text up to the next new line; "" when no whole line has come yet.</summary>
		public override string ReadLine()
		{
			receive();
			string s = received.ToString();
			int nl = s.IndexOf('\n');
			if (nl < 0) return "";
			received.Remove(0, nl + 1);
			return s.Substring(0, nl).TrimEnd('\r');
		}

		public override void DiscardInBuffer() { receive(); received.Clear(); }
		public override void DiscardOutBuffer() { }

		void receive()
		{
			if (client == null) return;
			while (client.Available > 0)
			{
				IPEndPoint from = null;
				received.Append(Encoding.UTF8.GetString(client.Receive(ref from)));
			}
		}
	}
}
