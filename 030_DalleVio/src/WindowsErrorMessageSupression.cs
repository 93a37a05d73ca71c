/*
 * Sets the process error mode on Windows so that critical errors, crash dialogs and missing-file
 * boxes are returned to the process instead of shown as popups waiting for a user; on other
 * platforms it does nothing.
 */
using System;
using System.Runtime.InteropServices;


namespace DalleVio
{
    internal static class WindowsErrorMessageSupression
    {

        [DllImport("kernel32.dll")]
        static extern ErrorModes SetErrorMode(ErrorModes uMode);


        [Flags]
        private enum ErrorModes : uint
        {
            SEM_FAILCRITICALERRORS = 0x0001,
            SEM_NOGPFAULTERRORBOX = 0x0002,
            SEM_NOALIGNMENTFAULTEXCEPT = 0x0004,
            SEM_NOOPENFILEERRORBOX = 0x8000
        }


        public static void SuppressWindowsErrorDialogs()
        {
            // kernel32 exists only on Windows; elsewhere there are no such dialogs to suppress.
            if (Environment.OSVersion.Platform != PlatformID.Win32NT) return;
            // The previous mode returned by SetErrorMode is discarded, and the new mode applies to
            // the whole process from here on.
            SetErrorMode(ErrorModes.SEM_FAILCRITICALERRORS | ErrorModes.SEM_NOGPFAULTERRORBOX | ErrorModes.SEM_NOOPENFILEERRORBOX);
        }


    }
}
