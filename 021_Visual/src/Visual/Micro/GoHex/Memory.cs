using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Visual.Micro.GoHex
{
	/// <summary>
	/// A run of bytes starting at Address.
	/// </summary>
	public class DataSegment
	{
		public uint Address;
		public byte[] Data;

		public DataSegment(uint address, byte[] data)
		{
			Address = address;
			Data = data;
		}
	}

	/// <summary>
	/// Memory contents read from or written as Intel HEX: data segments kept sorted by address,
	/// where touching segments are joined into one, and an optional start address.
	/// </summary>
	public class Memory
	{
		public List<DataSegment> dataSegments = new List<DataSegment>();
		public uint startAddress;
		public bool startAddressSet;

		/// <summary>
		/// Adds bytes at an address. Bytes that overlap data already held throw
		/// InvalidOperationException and leave the memory unchanged.
		/// </summary>
		public void AddBinary(uint address, byte[] data)
		{
			ulong end = (ulong)address + (ulong)data.Length;
			foreach (var s in dataSegments)
			{
				if (address < (ulong)s.Address + (ulong)s.Data.Length && s.Address < end)
					throw new InvalidOperationException(string.Format("data at 0x{0:X8} overlaps the segment at 0x{1:X8}", address, s.Address));
			}
			dataSegments.Add(new DataSegment(address, (byte[])data.Clone()));
			dataSegments.Sort((a, b) => a.Address.CompareTo(b.Address));
			for (int i = dataSegments.Count - 1; i > 0; i--)
			{
				var prev = dataSegments[i - 1];
				var cur = dataSegments[i];
				if ((ulong)prev.Address + (ulong)prev.Data.Length == cur.Address)
				{
					prev.Data = HexHelper.append(prev.Data, cur.Data);
					dataSegments.RemoveAt(i);
				}
			}
		}

		/// <summary>
		/// Stores bytes where a later record may cover earlier data (as bootloader files do): the
		/// later bytes win.
		/// </summary>
		private void writeBinary(uint address, byte[] data)
		{
			var free = new bool[data.Length];
			for (int i = 0; i < data.Length; i++) free[i] = true;
			foreach (var s in dataSegments)
			{
				for (int i = 0; i < data.Length; i++)
				{
					long at = (long)address + i - s.Address;
					if (at >= 0 && at < s.Data.Length) { s.Data[at] = data[i]; free[i] = false; }
				}
			}
			for (int i = 0; i < data.Length;)
			{
				if (!free[i]) { i++; continue; }
				int start = i;
				while (i < data.Length && free[i]) i++;
				var run = new byte[i - start];
				Array.Copy(data, start, run, 0, run.Length);
				AddBinary(address + (uint)start, run);
			}
		}

		/// <summary>
		/// Reads an Intel HEX file into this memory; where records overlap the later one wins.
		/// Returns null, or the first error with its line number.
		/// </summary>
		public parseError ParseIntelHex(string path)
		{
			string[] lines;
			try { lines = File.ReadAllLines(path); }
			catch (Exception ex) { return new parseError(Hex._RECORD_ERROR, ex.Message, 0); }
			return ParseIntelHex(lines);
		}

		public parseError ParseIntelHex(string[] lines)
		{
			uint extendedAddress = 0;
			uint lineNum = 0;
			foreach (var raw in lines)
			{
				lineNum++;
				string line = raw.Trim();
				if (line.Length == 0) continue;
				if (line[0] != ':')
					return new parseError(Hex._SYNTAX_ERROR, "no colon char on the first line character", lineNum);
				parseError err;
				byte[] bytes = Hex.DecodeString(line.Substring(1), out err);
				if (err != null || line.Length % 2 == 0)
					return new parseError(Hex._SYNTAX_ERROR, "invalid hexadecimal syntax", lineNum);
				if (bytes.Length < 5)
					return new parseError(Hex._DATA_ERROR, "too short data line", lineNum);
				err = HexHelper.checkRecordSize(bytes) ?? HexHelper.checkSum(bytes);
				if (err != null) return new parseError(err.errorType, err.message, lineNum);
				switch (bytes[3])
				{
					case Hex._DATA_RECORD:
						byte[] data;
						ushort adr = HexHelper.getDataLine(bytes, out data);
						writeBinary(extendedAddress + adr, data);
						break;
					case Hex._EOF_RECORD:
						err = HexHelper.checkEOF(bytes);
						if (err != null) return new parseError(err.errorType, err.message, lineNum);
						return null;
					case Hex._ADR_20_RECORD:
					case Hex._ADR_32_RECORD:
						extendedAddress = HexHelper.getExtendedAddress(bytes, out err);
						if (err != null) return new parseError(err.errorType, err.message, lineNum);
						break;
					case 3: // start segment address (CS:IP): checked, not kept
						HexHelper.getStartAddress(bytes, out err);
						if (err != null) return new parseError(err.errorType, err.message, lineNum);
						break;
					case Hex._START_RECORD:
						startAddress = HexHelper.getStartAddress(bytes, out err);
						if (err != null) return new parseError(err.errorType, err.message, lineNum);
						startAddressSet = true;
						break;
					default:
						return new parseError(Hex._RECORD_ERROR, "not supported record type in data line", lineNum);
				}
			}
			return new parseError(Hex._SYNTAX_ERROR, "no end of file line", lineNum);
		}

		/// <summary>
		/// Writes all segments as Intel HEX with lineLength data bytes per record; a record never
		/// crosses a 64 KiB boundary, where an extended linear address record starts the next block.
		/// </summary>
		public void DumpIntelHex(StringWriter writer, int lineLength)
		{
			uint currentHigh = 0;
			foreach (var segment in dataSegments)
			{
				int offset = 0;
				while (offset < segment.Data.Length)
				{
					uint adr = segment.Address + (uint)offset;
					if ((adr >> 16) != currentHigh)
					{
						currentHigh = adr >> 16;
						HexHelper.writeExtendedAddressLine(writer, adr);
					}
					int count = Math.Min(lineLength, segment.Data.Length - offset);
					count = (int)Math.Min((uint)count, 0x10000 - (adr & 0xFFFF));
					byte[] chunk = new byte[count];
					Array.Copy(segment.Data, offset, chunk, 0, count);
					uint nextAdr;
					byte[] rest;
					HexHelper.writeDataLine(writer, adr, adr + (uint)count, chunk, out nextAdr, out rest);
					offset += count;
				}
			}
			if (startAddressSet) HexHelper.writeStartAddressLine(writer, startAddress);
			HexHelper.writeEofLine(writer);
		}

		/// <summary>
		/// The bytes from address to address+size; where no segment holds data, padding.
		/// </summary>
		public byte[] ToBinary(uint address, uint size, byte padding)
		{
			byte[] result = Enumerable.Repeat(padding, (int)size).ToArray();
			ulong end = (ulong)address + size;
			foreach (var s in dataSegments)
			{
				ulong sStart = s.Address, sEnd = (ulong)s.Address + (ulong)s.Data.Length;
				ulong from = Math.Max(sStart, address), to = Math.Min(sEnd, end);
				if (from >= to) continue;
				Array.Copy(s.Data, (long)(from - sStart), result, (long)(from - address), (long)(to - from));
			}
			return result;
		}
	}
}
