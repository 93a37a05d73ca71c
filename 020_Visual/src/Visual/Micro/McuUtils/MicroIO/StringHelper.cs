using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace Visual.Micro.McuUtils.MicroIO
{
    /// <summary>
    /// Keeps the pairs of long paths and their short (8.3 / ASCII) forms that were handed to the
    /// compiler, so that file names in compiler output can be mapped back to the long form.
    /// </summary>
    public static class StringHelper
    {
        private static readonly object _lock = new object();
        private static readonly Dictionary<string, string> _asciiPaths = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// Registers a long path under its short form. Paths whose short form is the same are skipped.
        /// </summary>
        public static void ASCIIPathsAdd(string longPath)
        {
            if (string.IsNullOrEmpty(longPath))
                return;
            string shortPath = FileHelper.TryGetShortPathFromLongPath(longPath);
            if (string.IsNullOrEmpty(shortPath) || shortPath == longPath)
                return;
            lock (_lock)
                _asciiPaths[shortPath.TrimEnd('\\', '/')] = longPath.TrimEnd('\\', '/');
        }

        /// <summary>
        /// Returns the path with a registered short prefix replaced by its long form, or the path unchanged.
        /// </summary>
        public static string ASCIIPathTryResolve(string path)
        {
            if (string.IsNullOrEmpty(path))
                return path;
            lock (_lock)
            {
                string best = null;
                foreach (var shortPath in _asciiPaths.Keys)
                {
                    if (!path.StartsWith(shortPath, StringComparison.OrdinalIgnoreCase))
                        continue;
                    if (path.Length > shortPath.Length && path[shortPath.Length] != '\\' && path[shortPath.Length] != '/')
                        continue;
                    if (best == null || shortPath.Length > best.Length)
                        best = shortPath;
                }
                return best == null ? path : _asciiPaths[best] + path.Substring(best.Length);
            }
        }

        /// <summary>
        /// Turns the escape sequences of a C# string literal (\n, \t, \x41, \u0041, \\ ...) into
        /// their characters. A bad escape throws FormatException.
        /// </summary>
        public static string StringFromCSharpLiteral(string literal)
        {
            if (string.IsNullOrEmpty(literal))
                return literal;
            var sb = new StringBuilder(literal.Length);
            for (int i = 0; i < literal.Length; i++)
            {
                char c = literal[i];
                if (c != '\\')
                {
                    sb.Append(c);
                    continue;
                }
                if (++i >= literal.Length)
                    throw new FormatException("Unterminated escape sequence at the end of the string");
                c = literal[i];
                switch (c)
                {
                    case '\\': sb.Append('\\'); break;
                    case '\'': sb.Append('\''); break;
                    case '"': sb.Append('"'); break;
                    case '0': sb.Append('\0'); break;
                    case 'a': sb.Append('\a'); break;
                    case 'b': sb.Append('\b'); break;
                    case 'f': sb.Append('\f'); break;
                    case 'n': sb.Append('\n'); break;
                    case 'r': sb.Append('\r'); break;
                    case 't': sb.Append('\t'); break;
                    case 'v': sb.Append('\v'); break;
                    case 'x':
                    case 'u':
                    case 'U':
                        {
                            int max = c == 'x' ? 4 : c == 'u' ? 4 : 8;
                            int start = i + 1, len = 0;
                            while (len < max && start + len < literal.Length && Uri.IsHexDigit(literal[start + len]))
                                len++;
                            if (len == 0 || (c != 'x' && len != max))
                                throw new FormatException("Bad escape sequence \\" + c + " at position " + (i - 1));
                            int code = int.Parse(literal.Substring(start, len), NumberStyles.HexNumber);
                            sb.Append(char.ConvertFromUtf32(code));
                            i += len;
                            break;
                        }
                    default:
                        throw new FormatException("Unrecognized escape sequence \\" + c + " at position " + (i - 1));
                }
            }
            return sb.ToString();
        }
    }
}
