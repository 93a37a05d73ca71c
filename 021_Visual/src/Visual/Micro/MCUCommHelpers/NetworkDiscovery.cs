/*
 * Discovers network boards over multicast DNS. start binds UDP port 5353 with address reuse, joins
 * the mDNS group, starts a background thread that passes each received packet to HandleResponse,
 * and sends a PTR query, which refresh resends. HandleResponse fills the service, TXT and host
 * tables, and UpdatePort turns each completed service into a port keyed by IP. discovery hands out
 * a copy of the ports.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Visual.Micro.Utils;

namespace Visual.Micro.MCUCommHelpers
{
	/// <summary>
	/// Finds network boards that announce themselves by multicast DNS service discovery
	/// (service _arduino._tcp.local). Each board found becomes a "network" port whose address is the
	/// board's IP; the service's TXT entries (board, ssh_upload, tcp_check, auth_upload ...) go
	/// into the port's preferences, with "port" holding the service port.
	/// </summary>
	public class NetworkDiscovery : MCUDiscoveryBase
	{
		public const string ServiceType = "_arduino._tcp.local";
		static readonly IPEndPoint mdnsGroup = new IPEndPoint(IPAddress.Parse("224.0.0.251"), 5353);

		/// <summary>
		/// Keyed by IP address. HandleResponse updates the three tables below only while it holds
		/// the lock on this dictionary.
		/// </summary>
		readonly Dictionary<string, BoardPort> ports = new Dictionary<string, BoardPort>();
		/// <summary>
		/// Maps an instance name to its SRV target host and port.
		/// </summary>
		readonly Dictionary<string, Tuple<string, int>> services = new Dictionary<string, Tuple<string, int>>(StringComparer.OrdinalIgnoreCase);
		readonly Dictionary<string, Dictionary<string, string>> texts = new Dictionary<string, Dictionary<string, string>>(StringComparer.OrdinalIgnoreCase);
		/// <summary>
		/// Maps a host name from an A record to its dotted IPv4 text.
		/// </summary>
		readonly Dictionary<string, string> hosts = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
		UdpClient client;
		Thread listener;
		MCUPreferencesMap options;

		public override void start()
		{
			// A second start while the client is open does nothing.
			if (client != null) return;
			client = new UdpClient();
			client.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, true);
			client.Client.Bind(new IPEndPoint(IPAddress.Any, mdnsGroup.Port));
			client.JoinMulticastGroup(mdnsGroup.Address);
			listener = new Thread(listen) { IsBackground = true, Name = "mdns discovery" };
			listener.Start();
			refresh();
		}

		public override void refresh()
		{
			if (client == null) return;
			byte[] query = BuildQuery(ServiceType);
			client.Send(query, query.Length, mdnsGroup);
		}

		public override Dictionary<string, BoardPort> discovery()
		{
			lock (ports) return new Dictionary<string, BoardPort>(ports);
		}

		public override void setPreferences(MCUPreferencesMap options) { this.options = options; }

		public override void stop()
		{
			// client is cleared before Close, so the listener, whose Receive then throws, sees
			// null and returns instead of looping.
			var c = client;
			client = null;
			if (c != null) c.Close();
		}

		public override void onShutdown() { stop(); }

		void listen()
		{
			while (client != null)
			{
				try
				{
					IPEndPoint from = null;
					byte[] packet = client.Receive(ref from);
					HandleResponse(packet);
				}
				catch
				{
					// Any other receive or parse error is dropped, and listening goes on.
					if (client == null) return;
				}
			}
		}

		/// <summary>A DNS query for the PTR records of a service type.</summary>
		public static byte[] BuildQuery(string serviceType)
		{
			// DNS header with ID and flags zero, one question, and no other records.
			var q = new List<byte> { 0, 0, 0, 0, 0, 1, 0, 0, 0, 0, 0, 0 };
			foreach (var label in serviceType.Split('.'))
			{
				byte[] b = Encoding.UTF8.GetBytes(label);
				q.Add((byte)b.Length);
				q.AddRange(b);
			}
			// A zero root label ends the name, then query type 12 (PTR) and class 1 (IN).
			q.AddRange(new byte[] { 0, 0, 12, 0, 1 });
			return q.ToArray();
		}

		/// <summary>Reads the records of one mDNS response and updates the ports they complete.</summary>
		public void HandleResponse(byte[] p)
		{
			if (p.Length < 12 || (p[2] & 0x80) == 0) return; // responses only
			int qd = p[4] << 8 | p[5];
			// Answer, authority and additional records are all summed, so every section is read
			// the same way.
			int rr = (p[6] << 8 | p[7]) + (p[8] << 8 | p[9]) + (p[10] << 8 | p[11]);
			int pos = 12;
			// Each question is skipped: its name, then 2 bytes of type and 2 of class.
			for (int i = 0; i < qd; i++) { ReadName(p, ref pos); pos += 4; }
			var instances = new List<string>();
			lock (ports)
			{
				for (int i = 0; i < rr && pos < p.Length; i++)
				{
					string name = ReadName(p, ref pos);
					int type = p[pos] << 8 | p[pos + 1];
					// After the name come type, class, a 4-byte TTL and the 2-byte data length, 10
					// bytes in all.
					int len = p[pos + 8] << 8 | p[pos + 9];
					pos += 10;
					int data = pos;
					pos += len;
					switch (type)
					{
						case 12: // PTR: service type -> instance
							if (name.Equals(ServiceType, StringComparison.OrdinalIgnoreCase)) instances.Add(ReadName(p, ref data));
							break;
						case 33: // SRV: instance -> host, port
							// SRV data holds priority and weight first, then the port, then the
							// target name.
							int port = p[data + 4] << 8 | p[data + 5];
							data += 6;
							services[name] = Tuple.Create(ReadName(p, ref data), port);
							instances.Add(name);
							break;
						case 16: // TXT
							var txt = new Dictionary<string, string>();
							for (int t = data; t < data + len;)
							{
								int l = p[t++];
								string entry = Encoding.UTF8.GetString(p, t, l);
								t += l;
								int eq = entry.IndexOf('=');
								// Entries with no '=' or with an empty key are skipped.
								if (eq > 0) txt[entry.Substring(0, eq)] = entry.Substring(eq + 1);
							}
							texts[name] = txt;
							instances.Add(name);
							break;
						case 1: // A
							if (len == 4) hosts[name] = new IPAddress(new[] { p[data], p[data + 1], p[data + 2], p[data + 3] }).ToString();
							break;
					}
				}
				// Every known service is rechecked, so an A record that arrives in a later packet
				// completes an SRV seen earlier.
				foreach (var instance in services.Keys.ToList()) UpdatePort(instance);
			}
		}

		void UpdatePort(string instance)
		{
			Tuple<string, int> srv;
			string ip;
			// A port appears only once the SRV and the A record of its target are both known.
			if (!services.TryGetValue(instance, out srv) || !hosts.TryGetValue(srv.Item1, out ip)) return;
			BoardPort port;
			if (!ports.TryGetValue(ip, out port))
			{
				port = new BoardPort();
				port.setPrefs(new MCUPreferencesMap());
				ports[ip] = port;
			}
			Dictionary<string, string> txt;
			if (texts.TryGetValue(instance, out txt))
				foreach (var kv in txt) port.getPrefs().put(kv.Key, kv.Value);
			port.getPrefs().put("port", srv.Item2.ToString());
			// For example "uno._arduino._tcp.local" gives the label "uno".
			string name = instance.EndsWith("." + ServiceType, StringComparison.OrdinalIgnoreCase) ? instance.Substring(0, instance.Length - ServiceType.Length - 1) : instance;
			port.setAddress(ip);
			port.setProtocol("network");
			port.setBoardName(port.getPrefs().get("board"));
			port.setLabel(name + " at " + ip);
			port.lastPingTime = DateTime.Now;
		}

		/// <summary>
		/// A byte with both top bits set starts a 14-bit offset pointer. pos ends just past the
		/// first pointer, or else just past the closing zero byte. More than 32 jumps ends the
		/// read.
		/// </summary>
		static string ReadName(byte[] p, ref int pos)
		{
			var labels = new List<string>();
			int jumps = 0;
			int at = pos;
			bool jumped = false;
			while (at < p.Length && p[at] != 0)
			{
				if ((p[at] & 0xC0) == 0xC0)
				{
					int target = (p[at] & 0x3F) << 8 | p[at + 1];
					if (!jumped) pos = at + 2;
					jumped = true;
					at = target;
					if (++jumps > 32) break;
					continue;
				}
				int l = p[at];
				labels.Add(Encoding.UTF8.GetString(p, at + 1, l));
				at += l + 1;
			}
			if (!jumped) pos = at + 1;
			return string.Join(".", labels);
		}
	}
}
