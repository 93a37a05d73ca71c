/*
 * Helpers for reading and writing Intel HEX records, where a decoded record is a byte array laid
 * out as byte count, 16-bit big-endian address, record type, data bytes and a final checksum byte.
 * The check functions validate such an array and report a parseError, or null when it is valid.
 * The get functions pull addresses or data out of an array that has passed those checks. The write
 * functions build the same layout with makeDataLine, append a checksum, and write it to a
 * StringWriter as one upper-case line starting with ':' and ending with '\n'. Callers writing data
 * past 64 KiB must emit an extended address line before data lines, since data lines carry only
 * the low 16 address bits.
 */
using System;
using System.IO;

namespace Visual.Micro.GoHex
{
    /// <summary>
    /// Error record returned by the check and get functions; errorType holds one of the Hex error
    /// codes, and lineNum is left at 0 by every constructor call in this file.
    /// </summary>
    public class parseError
    {
        public UInt32 errorType { get; set; }
        public String message { get; set; }
        public UInt32 lineNum { get; set; }

        public parseError()
        {
        }
        public parseError(UInt32 et, String msg, UInt32 line)
        {
            this.errorType = et;
            this.message = msg;
            this.lineNum = line;
        }
    }

    /// <summary>
    /// HexHelper class is used to hold in the intermediate results from parsing hex files
    /// in byte arrays.
    /// </summary>
    public static class HexHelper
    {
        //
        // some binary handling functions
        //
        public static ushort binaryBigEndian(byte[] bytes, int startIdx, int endIdx)
        {
            // Copies bytes [startIdx, endIdx) so the caller's array is not reversed in place;
            // ToUInt16 then reads the first two bytes, so the range must hold at least two, e.g.
            // {0x12, 0x34} gives 0x1234.
            byte[] switched = new Byte[endIdx - startIdx];
            int j = 0;
            for (int n = startIdx; n < endIdx; n++)
            {
                switched[j] = bytes[n];
                j++;
            }
            if (System.BitConverter.IsLittleEndian) Array.Reverse(switched);
            return BitConverter.ToUInt16(switched, 0);
        }

        public static byte[] binaryBigEndianPutUint32(UInt32 v)
        {
            byte[] bytes = new byte[4];
            bytes[0] = (byte)(v >> 24);
            bytes[1] = (byte)(v >> 16);
            bytes[2] = (byte)(v >> 8);
            bytes[3] = (byte)(v);
            return bytes;
        }

        public static byte[] binaryBigEndianPutUint16(UInt16 v)
        {
            byte[] bytes = new byte[2];
            bytes[0] = (byte)(v >> 8);
            bytes[1] = (byte)v;
            return bytes;
        }

        //
        // array functions
        //
        public static byte[] append(byte[] first, byte[] second)
        {
            // Returns a new array; neither input is modified.
            byte[] result = new byte[first.Length + second.Length];

            Buffer.BlockCopy(first, 0, result, 0, first.Length);
            Buffer.BlockCopy(second, 0, result, first.Length, second.Length);

            return result;
        }

        public static byte[] append(byte[] first, byte second)
        {
            byte[] result = new byte[first.Length + 1];

            Buffer.BlockCopy(first, 0, result, 0, first.Length);
            result[first.Length] = second;

            return result;
        }

        public static DataSegment[] append(DataSegment first, DataSegment second)
        {
            DataSegment[] result = new DataSegment[2];
            result[0] = first;
            result[1] = second;
            return result;
        }

        public static DataSegment[] append(DataSegment[] first, DataSegment second)
        {
            DataSegment[] result = new DataSegment[first.Length + 1];
            // Both branches give the same result for an empty input; the new element always lands
            // at index first.Length.
            if (first.Length == 0)
            {
                result[0] = second;
            }
            else
            {
                for (int n = 0; n < first.Length; n++)
                {
                    result[n] = first[n];
                }
                result[first.Length] = second;
            }
            return result;
        }

        //
        // Intel Hex Format checking functions
        //
        public static byte calcSum(byte[] bytes)
        {
            // Sums in an int so no overflow occurs before the modulo; the result is the
            // two's-complement checksum, e.g. bytes 0x01 and 0x02 sum to 3, giving 256 - 3 = 253
            // (0xFD), and a sum divisible by 256 gives 256, which the byte cast turns into 0.
            int sum = 0;
            foreach (byte b in bytes)
            {
                sum += b;
            }
            sum = sum % 256;
            sum = 256 - sum;

            return (byte)sum;
        }

        public static parseError checkSum(byte[] bytes)
        {
            // The last byte is the stored checksum, so the input must hold at least one byte;
            // everything before it is summed.
            byte[] bytesToHash = new byte[bytes.Length - 1];

            Array.Copy(bytes, bytesToHash, bytes.Length - 1);
            int computedSum = HexHelper.calcSum(bytesToHash);

            int storedSum = bytes[bytes.Length - 1];

            if (computedSum != storedSum)
            {
                return new parseError(Hex._CHECKSUM_ERROR,
                    "incorrect checksum (sum = " + computedSum + " != " + storedSum + ")", 0);
            }
            return null;
        }

        public static parseError checkRecordSize(byte[] bytes)
        {
            // A record with count 0x10 (16) must be 21 bytes long: one count byte, two address
            // bytes, one type byte, 16 data bytes and one checksum byte.
            if ((int)bytes[0] + 5 != bytes.Length)  // number data bytes + 4 initial chars + checksum
            {
                return new parseError(Hex._DATA_ERROR, "incorrect data length", 0);
            }
            return null;
        }

        public static parseError checkEOF(byte[] bytes)
        {
            // An end-of-file record must have a zero byte count and a zero address.
            if (bytes[0] != 0)
            {
                return new parseError(Hex._DATA_ERROR, "incorrect data length field in eof line", 0);
            }
            if (binaryBigEndian(bytes, 1, 3) != 0)
            {
                return new parseError(Hex._DATA_ERROR, "incorrect address field in eof line", 0);
            }
            return null;
        }


        //
        // Intel data record processing functions
        //
        public static UInt32 getExtendedAddress(byte[] bytes, out parseError err)
        {
            err = null;
            // The payload must be exactly two bytes and the address field zero, matching the
            // extended address record layout.
            if ((uint)bytes[0] != 2)
            {
                err = new parseError(Hex._DATA_ERROR,
                    "incorrect data length field in extended linear address line", 0);
                return 0;
            }
            if (binaryBigEndian(bytes, 1, 3) != 0)
            {
                err = new parseError(Hex._DATA_ERROR,
                    "incorrect data length field in extended linear address line", 0);
                return 0;
            }

            // The shift depends on the record type in bytes[3]: type 2 gives 1 << 2 = 4, so 0x1000
            // becomes 0x10000, while type 4 gives 1 << 4 = 16, so 0x0800 becomes 0x08000000.
            UInt32 extAdr = ((UInt32)(binaryBigEndian(bytes, 4, 6))) << (1 << (bytes[3]));
            return extAdr;
        }

        public static UInt16 getDataLine(byte[] bytes, out byte[] data)
        {
            UInt16 adr = 0;

            // Takes the byte count from bytes[0] without checking it against the array length, so
            // checkRecordSize should pass first or the copy loop can run past the end.
            UInt32 dataLength = (UInt32)bytes[0];
            data = new byte[dataLength];
            adr = binaryBigEndian(bytes, 1, 3);

            int dataIdx = 0;
            for (int idx = 4; idx < dataLength + 4; idx++)
            {
                data[dataIdx] = bytes[idx];
                dataIdx++;
            }
            return adr;
        }

        public static UInt32 getStartAddress(byte[] bytes, out parseError err)
        {
            UInt32 startAdr = 0;
            err = null;

            // A start address record must carry four payload bytes and a zero address field.
            if (bytes[0] != 4)
            {
                err = new parseError(Hex._DATA_ERROR, "incorrect data length field in start address line",
                    startAdr);
                return startAdr;
            }

            if (binaryBigEndian(bytes, 1, 3) != 0)
            {
                err = new parseError(Hex._DATA_ERROR, "incorrect address field in start address line",
                    startAdr);
                return startAdr;
            }

            // binaryBigEndian returns at most 16 bits, so bytes 4-5 form the upper half and bytes
            // 6-7 the lower half.
            startAdr = ((UInt32)binaryBigEndian(bytes, 4, 6) << 16) | (UInt32)binaryBigEndian(bytes, 6, 8);

            return startAdr;
        }

        //
        // functions to write intel format lines
        //
        public static parseError writeEofLine(StringWriter writer)
        {
            // Unlike the other writers, this returns a non-null parseError even when the write
            // succeeds, with default field values; only a failed write sets errorType and message.
            parseError result = new parseError();
            string line = Hex.EncodeToString(makeDataLine(0, Hex._EOF_RECORD, new byte[0])).ToUpper();
            try
            {
                writer.Write(string.Format(":{0}\n", line));
            }
            catch
            {
                result.errorType = Hex._DATA_ERROR;
                result.message = line;
            }

            return result;
        }

        public static parseError writeStartAddressLine(StringWriter writer, UInt32 startAdr)
        {
            parseError res = null;
            byte[] bytes = new byte[4];
            // The four big-endian bytes of startAdr become the record's payload, e.g. 0x08000131
            // gives 08 00 01 31.
            bytes = binaryBigEndianPutUint32(startAdr);
            string line = Hex.EncodeToString(makeDataLine(0, Hex._START_RECORD, bytes)).ToUpper();
            try
            {
                writer.Write(string.Format(":{0}\n", line));
            }
            catch
            {
                res.errorType = Hex._DATA_ERROR;
                res.message = line;
            }
            return res;
        }

        //
        // write intel hex format data line
        //
        public static byte[] makeDataLine(UInt16 adr, byte recordType, byte[] data)
        {
            // Layout is count, address high, address low, type, data, checksum; the count is cast
            // to byte, so data longer than 255 bytes would store only the low 8 bits of its
            // length.
            byte[] line = new byte[5 + data.Length];

            line[0] = (byte)data.Length;
            byte[] adrBytes = binaryBigEndianPutUint16(adr);
            line[1] = adrBytes[0];
            line[2] = adrBytes[1];
            line[3] = recordType;
            for (int count = 4; count - 4 < data.Length; count++)
            {
                line[count] = data[count - 4];
            }

            // The checksum covers every byte except the checksum slot itself, e.g. data {0xAB} at
            // address 0x0010 sums 01 + 00 + 10 + type + AB.
            byte[] byteSumB = new byte[line.Length - 1];
            for (int i = 0; i < byteSumB.Length; i++)
            {
                byteSumB[i] = line[i];
            }
            line[line.Length - 1] = calcSum(byteSumB);

            return line;
        }

        public static parseError writeDataLine(StringWriter writer, UInt32 lineAdrIn, UInt32 byteAdr, byte[] lineDataIn, out UInt32 lineAdr, out byte[] lineData)
        {
            parseError res = null;
            // Only the low 16 bits of lineAdrIn are written, so the upper bits must already be set
            // by an earlier extended address line.
            string line = Hex.EncodeToString(makeDataLine((ushort)(lineAdrIn & 0xFFFF), Hex._DATA_RECORD, lineDataIn)).ToUpper();
            try
            {
                writer.Write(string.Format(":{0}\n", line));
            }
            catch
            {
                res.errorType = Hex._DATA_ERROR;
                res.message = line;
            }
            // Resets the caller's line buffer after writing: the next line starts at byteAdr with
            // no data, and byteAdr is used only here.
            lineAdr = byteAdr;
            lineData = new Byte[0];
            return res;
        }

        public static void writeExtendedAddressLine(StringWriter writer, UInt32 extAdr)
        {
            byte[] bytes = new byte[2];
            // Only the upper 16 bits of extAdr go into the payload, e.g. 0x08001234 writes 08 00;
            // the lower half goes into the data lines that follow.
            bytes = binaryBigEndianPutUint16((ushort)(extAdr >> 16));
            string line = Hex.EncodeToString(makeDataLine(0, Hex._ADR_32_RECORD, bytes)).ToUpper();
            writer.Write(string.Format(":{0}\n", line));
        }

        /// <summary>
        /// Wrapper around the three-argument constructor, so callers can attach a real line number
        /// that the check functions leave at 0.
        /// </summary>
        public static parseError newParseError(UInt32 et, String msg, UInt32 line)
        {
            return new parseError(et, msg, line);
        }
    }
}
