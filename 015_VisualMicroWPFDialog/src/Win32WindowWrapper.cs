using System;

namespace Visual.Micro.WPFDialog
{
    /// <summary>A window handle as the WinForms owner that the add-in's message boxes take.</summary>
    public class Win32WindowWrapper : System.Windows.Forms.IWin32Window
    {
        public Win32WindowWrapper(IntPtr handle)
        {
            Handle = handle;
        }

        public IntPtr Handle { get; }
    }
}
