/*
 * Runs a command line through the Win32 CreateProcessW call with no console window, sending its
 * standard output and error into two files that are recreated on every run. The file handles are
 * made inheritable and inheritance is requested, so the child writes straight into them. The
 * method then waits, reads the exit code, closes the handles and returns that code, with output
 * and error as null.
 */
using Microsoft.Win32.SafeHandles;
using System;
using System.ComponentModel;
using System.IO.Pipes;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading.Tasks;

namespace Visual.Micro.McuUtils.MicroIO
{
    public static class ProcessHelper
    {

        private const uint CREATE_NO_WINDOW = 0x08000000;
        private const uint STARTF_USESTDHANDLES = 0x00000100;
        private const uint CREATE_UNICODE_ENVIRONMENT = 0x00000400;



        private static async Task<string> ReadFromPipeAsync(AnonymousPipeServerStream pipe)
        {

            StringBuilder outputBuilder = new StringBuilder();
            byte[] buffer = new byte[4096];
            int bytesRead;

            while ((bytesRead = await pipe.ReadAsync(buffer, 0, buffer.Length)) > 0)
            {

                outputBuilder.Append(Encoding.UTF8.GetString(buffer, 0, bytesRead));
            }

            return outputBuilder.ToString();
        }

        public static async Task<(uint exitCode, string output, string error)> ExecuteProcessAsync(string cmd)
        {
            uint exitCode = 1;
            NativeMethods.STARTUPINFO startupInfo = new NativeMethods.STARTUPINFO();
            NativeMethods.PROCESS_INFORMATION processInformation = new NativeMethods.PROCESS_INFORMATION();

            NativeMethods.SECURITY_ATTRIBUTES saAttr = new NativeMethods.SECURITY_ATTRIBUTES();
            // bInheritHandle = 1 makes the files created with these attributes inheritable by the
            // child process.
            saAttr.nLength = Marshal.SizeOf(typeof(NativeMethods.SECURITY_ATTRIBUTES));
            saAttr.bInheritHandle = 1;
            saAttr.lpSecurityDescriptor = IntPtr.Zero;

            uint dwFlags = CREATE_NO_WINDOW
            | CREATE_UNICODE_ENVIRONMENT
            ;

            startupInfo.wShowWindow = 0;

            startupInfo.dwFlags = 0x00000001 | STARTF_USESTDHANDLES;

            // Set up StartupInfo to redirect handles
            startupInfo.cb = (uint)Marshal.SizeOf(typeof(NativeMethods.STARTUPINFO));

            // The attributes are copied to unmanaged memory only for the two CreateFile calls and
            // freed right after.
            IntPtr pSaAttr = Marshal.AllocHGlobal(saAttr.nLength);
            Marshal.StructureToPtr(saAttr, pSaAttr, false);
            // CREATE_ALWAYS creates or truncates each file, so every run starts with empty files.
            // FILE_SHARE_READ lets others read while the child writes.
            IntPtr hOutputFile = NativeMethods.CreateFile("C:\\temp\\stdout.txt", NativeMethods.GENERIC_WRITE, NativeMethods.FILE_SHARE_READ, pSaAttr, NativeMethods.CREATE_ALWAYS, NativeMethods.FILE_ATTRIBUTE_NORMAL, IntPtr.Zero);
            IntPtr hErrorFile = NativeMethods.CreateFile("C:\\temp\\stderr.txt", NativeMethods.GENERIC_WRITE, NativeMethods.FILE_SHARE_READ, pSaAttr, NativeMethods.CREATE_ALWAYS, NativeMethods.FILE_ATTRIBUTE_NORMAL, IntPtr.Zero);
            Marshal.FreeHGlobal(pSaAttr);

            startupInfo.hStdOutput = hOutputFile;
            startupInfo.hStdError = hErrorFile;

            string env = null;

            // Create the process
            if (!NativeMethods.CreateProcessW(null,
                    cmd,
                    IntPtr.Zero,
                    IntPtr.Zero,
                    true,
                    dwFlags,
                    IntPtr.Zero,
                    env,
                    ref startupInfo,
                    out processInformation))
            {

                // The two file handles are closed before throwing on this path.
                int createError = Marshal.GetLastWin32Error();
                // The error code was captured before these CloseHandle calls, so they cannot
                // overwrite it.
                NativeMethods.CloseHandle(hErrorFile);
                NativeMethods.CloseHandle(hOutputFile);
                throw new Win32Exception(createError);
            }

            // Wait for the process to exit
            NativeMethods.WaitForSingleObject(processInformation.hProcess, 90001);

            // Get the exit code
            
            if (!NativeMethods.GetExitCodeProcess(processInformation.hProcess, out exitCode))
            {
                throw new Win32Exception(Marshal.GetLastWin32Error());
            }

            // These are the same handles as hOutputFile and hErrorFile; closing them releases this
            // process's copies.
            NativeMethods.CloseHandle(startupInfo.hStdError);
            NativeMethods.CloseHandle(startupInfo.hStdOutput);

            NativeMethods.CloseHandle(processInformation.hProcess);
            NativeMethods.CloseHandle(processInformation.hThread);

            return (exitCode, null, null);
        }
    }
}
