using System.Text;

namespace Visual.Micro.GoHex
{
	public static class Hex
	{
		// Record types.
		public const byte _DATA_RECORD = 0x00;
		public const byte _EOF_RECORD = 0x01; // Always last record in file

		public const byte _ADR_20_RECORD = 0x02;

		public const byte _ADR_32_RECORD = 0x04;
		public const byte _START_RECORD = 0x05;

		// Errors
		// ParseError values.
		public const uint _SYNTAX_ERROR = 1;  // " invalid hexadecimal syntax"
		public const uint _RECORD_ERROR = 2;  // "invalid record syntax"
		public const uint _DATA_ERROR = 3;    // " invalid hexadecimal data"
		public const uint _CHECKSUM_ERROR = 4;  // " checksum mismatch"

		private const string hextable = "0123456789abcdef";
		/// <summary>
		/// Characters outside ASCII become '?' and fail as a syntax error. Decoding runs in place,
		/// and the first n bytes are then copied out.
		/// </summary>
		public static byte[] DecodeString(string s, out parseError error)
		{
			byte[] bytes = System.Text.Encoding.ASCII.GetBytes(s);
			int n = Decode(bytes, bytes, out error);

			byte[] data = new byte[n];
			for (int i = 0; i < n; i++)
			{
				data[i] = bytes[i];
			}
			return data;
		}
		public static int EncodedLen(int n)
		{
			return n * 2;
		}

		/// <summary>
		/// dstIn must hold at least 2 * src.Length bytes. Output is lowercase, high nibble first:
		/// 0x3C gives "3c".
		/// </summary>
		public static byte[] Encode(byte[] src, byte[] dstIn, out byte[] dst)
		{
			int j = 0;
			dst = dstIn;
			for (int i = 0; i < src.Length; i++)
			{
				dst[j] = (byte)(hextable[src[i] >> 4]);
				dst[j + 1] = (byte)(hextable[src[i] & 0x0f]);
				j = j + 2;
			}
			return dst;
		}
		public static string EncodeToString(byte[] src)
		{
			byte[] dst = new byte[EncodedLen(src.Length)];
			Encode(src, dst, out dst);
			return System.Text.Encoding.ASCII.GetString(dst);
		}
		// Decode decodes src using hex encoding into dst,
		// returning the number of bytes written to dst.
		// If src contains invalid hex data, it returns the
		// number of bytes successfully written and sets err.
		public static int Decode(byte[] dst, byte[] src, out parseError err)
		{
			int ret = 0;
			int i;

			err = null;
			// Safe in place because the write index ret always trails the read pair. Pair i-1 and
			// i lands at (i-1)/2.
			for (i = 1; i < src.Length; i = i + 2)
			{
				bool ok = false;
				byte a = fromHexChar(src[i - 1], out ok);

				if (!ok)
				{
					err = new parseError(Hex._SYNTAX_ERROR, " InvalidByteError", src[i - 1]);
					// Returns the count decoded before the bad character. Earlier bytes in dst
					// stay valid.
					return ret;
				}
				byte b = fromHexChar(src[i], out ok);

				if (!ok)
				{
					err = new parseError(Hex._SYNTAX_ERROR, " InvalidByteError", src[i]);
					return ret;
				}
				dst[ret] = (byte)(a << 4 | b);
				ret++;

			}
			// An odd final character is validated but never decoded. "abc" yields one byte, 0xab,
			// with err left null.
			if (src.Length % 2 == 1)
			{
				// Check the trailing unpaired char for validity.
				bool ok = false;
				fromHexChar(src[i - 1], out ok);
				if (!ok)
				{
					err = new parseError(Hex._SYNTAX_ERROR, " InvalidByteError", src[i - 1]);
					return ret;
				}
				return ret;
			}
			return ret;
		}

		// fromHexChar converts a hex character into its value and a success flag.
		public static byte fromHexChar(byte c, out bool success)
		{
            // Accepts '0'-'9', 'a'-'f' and 'A'-'F'. Any other byte returns 0 with success false.
            success = false;
            if ((0x30 <= c) && (c <= 0x39))
			{
				success = true;
				return (byte)(c - '0');
			}
			if ((0x61 <= c) && (c <= 0x66))
			{
				success = true;
				return (byte)(c - 'a' + 10);
			}
			if ((0x41 <= c) && (c <= 0x46))
			{
				success = true;
				return (byte)(c - 'A' + 10);
			}
			return 0;
		}

	}
}
