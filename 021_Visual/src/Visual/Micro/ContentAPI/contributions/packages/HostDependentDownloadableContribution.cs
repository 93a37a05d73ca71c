/*
 * Scores how well a contribution's Host string suits the running machine, treating any rank above
 * zero as compatible. The host is lower-cased and matched by substring: an empty host or one
 * containing 'all' fits everywhere, and non-Windows hosts score zero. Otherwise, the architecture
 * named in the host is compared with the processor architecture from the Win32 GetNativeSystemInfo
 * call.
 */
using System;
using System.Runtime.InteropServices;

namespace Visual.Micro.ContentAPI.contributions.packages{
    public class HostDependentDownloadableContribution : DownloadableContribution {
        /// <summary>
        /// Platform label from the index; a null or empty value makes the contribution fit every
        /// machine.
        /// </summary>
        public String Host;

        /// <summary>
        /// Native call that reports the machine's processor architecture, including under WOW64,
        /// where a 32-bit process runs on 64-bit Windows.
        /// </summary>
        [DllImport("kernel32.dll")]
        private static extern void GetNativeSystemInfo(out SYSTEM_INFO lpSystemInfo);

        public string toString() {
            return Host + " " + base.toString();
        }

        public bool isCompatible() {
            return getCompatibilityRank() > 0;
        }

        /// <summary>
        /// Higher is better: 100 for an exact or unspecified match, 90 for 'all', 80 for Windows of
        /// unknown architecture, 70 or 60 for older architectures the machine can run, 50 when the
        /// machine's own architecture is unknown, and 0 for incompatible. For example,
        /// 'i686-mingw32' on an X64 machine parses as X86 and scores 70.
        /// </summary>
        public int getCompatibilityRank() {
            var normalizedHost = Host;
            if (string.IsNullOrEmpty(normalizedHost)) return 100;

            var host = normalizedHost.ToLowerInvariant();
            // 'all' is checked before the Windows test, so such hosts score 90 on any machine.
            if (host.IndexOf("all", System.StringComparison.Ordinal) > -1) return 90;
            if (!isWindowsLikeHost(host)) return 0;

            var nativeArchitecture = getNativeArchitecture();
            var hostArchitecture = getHostArchitecture(host);
            // An unknown machine architecture is tested first, so it yields 50 even when the
            // host's architecture is also unknown.
            if (nativeArchitecture == NativeArchitecture.Unknown) return 50;
            if (hostArchitecture == NativeArchitecture.Unknown) return 80;

            switch (nativeArchitecture) {
                case NativeArchitecture.X86:
                    return hostArchitecture == NativeArchitecture.X86 ? 100 : 0;
                case NativeArchitecture.X64:
                    if (hostArchitecture == NativeArchitecture.X64) return 100;
                    if (hostArchitecture == NativeArchitecture.X86) return 70;
                    return 0;
                case NativeArchitecture.Arm64:
                    if (hostArchitecture == NativeArchitecture.Arm64) return 100;
                    if (hostArchitecture == NativeArchitecture.X64) return 70;
                    if (hostArchitecture == NativeArchitecture.X86) return 60;
                    return 0;
                default:
                    return 50;
            }
        }

        /// <summary>
        /// Any exception from the native call, such as the DLL failing to load, becomes Unknown.
        /// </summary>
        private static NativeArchitecture getNativeArchitecture() {
            try {
                SYSTEM_INFO systemInfo;
                GetNativeSystemInfo(out systemInfo);
                switch (systemInfo.wProcessorArchitecture) {
                    case PROCESSOR_ARCHITECTURE_INTEL:
                        return NativeArchitecture.X86;
                    case PROCESSOR_ARCHITECTURE_AMD64:
                        return NativeArchitecture.X64;
                    case PROCESSOR_ARCHITECTURE_ARM64:
                        return NativeArchitecture.Arm64;
                    default:
                        return NativeArchitecture.Unknown;
                }
            } catch {
                return NativeArchitecture.Unknown;
            }
        }

        private static bool isWindowsLikeHost(string normalizedHost) {
            return normalizedHost.IndexOf("windows", System.StringComparison.Ordinal) > -1 ||
                   normalizedHost.IndexOf("win32", System.StringComparison.Ordinal) > -1 ||
                   normalizedHost.IndexOf("mingw64", System.StringComparison.Ordinal) > -1 ||
                   normalizedHost.IndexOf("mingw32", System.StringComparison.Ordinal) > -1 ||
                   normalizedHost.IndexOf("cygwin", System.StringComparison.Ordinal) > -1;
        }

        /// <summary>
        /// Order matters: 'x86_64-mingw32' hits the X64 list before 'mingw32' can make it X86, and
        /// arm64 is checked before everything else. A bare 'windows' names no architecture and
        /// stays Unknown.
        /// </summary>
        private static NativeArchitecture getHostArchitecture(string normalizedHost) {
            if (containsAny(normalizedHost, "arm64", "aarch64")) return NativeArchitecture.Arm64;
            if (containsAny(normalizedHost, "amd64", "x86_64", "mingw64", "win64")) return NativeArchitecture.X64;
            if (containsAny(normalizedHost, "i386", "i686", "mingw32", "win32")) return NativeArchitecture.X86;
            if (containsStandaloneX86(normalizedHost)) return NativeArchitecture.X86;
            return NativeArchitecture.Unknown;
        }

        private static bool containsAny(string normalizedHost, params string[] values) {
            foreach (var value in values) {
                if (normalizedHost.IndexOf(value, System.StringComparison.Ordinal) > -1) return true;
            }
            return false;
        }

        /// <summary>
        /// Matches x86 at the end of the string or after '-', '_' or '.', as in 'windows-x86', but
        /// never inside x86_64.
        /// </summary>
        private static bool containsStandaloneX86(string normalizedHost) {
            if (normalizedHost.IndexOf("x86_64", System.StringComparison.Ordinal) > -1) return false;
            return normalizedHost.EndsWith("x86", System.StringComparison.Ordinal) ||
                   normalizedHost.IndexOf("-x86", System.StringComparison.Ordinal) > -1 ||
                   normalizedHost.IndexOf("_x86", System.StringComparison.Ordinal) > -1 ||
                   normalizedHost.IndexOf(".x86", System.StringComparison.Ordinal) > -1;
        }

        private enum NativeArchitecture {
            Unknown,
            X86,
            X64,
            Arm64
        }

        /// <summary>
        /// Fields follow the Win32 SYSTEM_INFO layout in order so the native call can fill them;
        /// only wProcessorArchitecture is read.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        private struct SYSTEM_INFO {
            public ushort wProcessorArchitecture;
            public ushort wReserved;

            public uint dwPageSize;
            public IntPtr lpMinimumApplicationAddress;
            public IntPtr lpMaximumApplicationAddress;
            public UIntPtr dwActiveProcessorMask;
            public uint dwNumberOfProcessors;
            public uint dwProcessorType;
            public uint dwAllocationGranularity;
            public ushort dwProcessorLevel;
            public ushort dwProcessorRevision;
        }

        /// <summary>
        /// Win32 PROCESSOR_ARCHITECTURE values compared against wProcessorArchitecture; any other
        /// value maps to Unknown.
        /// </summary>
        private const ushort PROCESSOR_ARCHITECTURE_INTEL = 0;
        private const ushort PROCESSOR_ARCHITECTURE_AMD64 = 9;
        private const ushort PROCESSOR_ARCHITECTURE_ARM64 = 12;
    }
}
