// Stand-in for the Visual Studio UI shell (SVsUIShell) and its window frames (stubs/VisualStudio):
// a tool window is a plain Form that shows the tool's WinForms control.
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Microsoft.VisualStudio.Shell.Interop;

namespace VisualStudio.StandIn
{
    /// <summary>The tool window's members the engine calls late-bound, beside IVsWindowFrame.</summary>
    public interface IToolWindow
    {
        string Title { get; set; }
        string Caption { get; set; }
        bool Visible { get; set; }
        void Activate();
    }

    public sealed class UiShell
    {
        public List<Frame> Frames { get; } = new List<Frame>();

        public int CreateToolWindow(uint flags, uint id, object tool, ref Guid toolClass, ref Guid persistenceSlot, ref Guid autoActivate,
            Microsoft.VisualStudio.OLE.Interop.IServiceProvider sp, string caption, int[] position, out IVsWindowFrame frame)
        {
            var f = new Frame(caption, tool);
            Frames.Add(f);
            frame = f.Object;
            return 0;
        }

        public int FindToolWindow(uint flags, ref Guid persistenceSlot, out IVsWindowFrame frame) { frame = null; return 1; }
        public int UpdateCommandUI(int immediateUpdate) => 0;
        public int GetDialogOwnerHwnd(out IntPtr hwnd) { hwnd = IntPtr.Zero; return 0; }
        public int SetWaitCursor() => 0;
        // The environment's theme (VSColorTheme, IVsUIShell5): a light theme, opaque (0xAABBGGRR): text black, the rest light gray.
        public uint GetThemedColor(ref Guid colorCategory, string colorName, uint colorType) => colorName.Contains("Text") ? 0xFF000000u : 0xFFF0F0F0u;

        public sealed class Frame
        {
            readonly Dictionary<int, object> properties = new Dictionary<int, object>();
            Form form;
            public Frame(string caption, object tool)
            {
                Caption = caption;
                Tool = tool;
                Object = Proxy.Of<IVsWindowFrame>(this, typeof(IToolWindow));
            }
            public IVsWindowFrame Object { get; }
            public string Caption { get => caption; set { caption = value; if (form != null) form.Text = value; } }
            string caption;
            // What the engine reads and sets on a tool window besides IVsWindowFrame (late-bound).
            public string Title { get => Caption; set => Caption = value; }
            public bool Visible { get => IsVisible() == 0; set { if (value) Show(); else Hide(); } }
            public void Activate() => Show();
            public object Tool { get; }
            public Form Form => form;

            public int SetProperty(int propid, object value)
            {
                properties[propid] = value;
                if (propid == (int)__VSFPROPID.VSFPROPID_Caption) Caption = (string)value;
                return 0;
            }

            public int GetProperty(int propid, out object value)
            {
                if (propid == (int)__VSFPROPID.VSFPROPID_DocView) { value = Tool; return 0; }
                if (propid == (int)__VSFPROPID.VSFPROPID_Caption) { value = Caption; return 0; }
                return properties.TryGetValue(propid, out value) ? 0 : 1;
            }

            public int Show()
            {
                if (form == null || form.IsDisposed)
                {
                    form = new Form { Text = Caption, Width = 800, Height = 500 };
                    if (Tool is Control control)
                    {
                        control.Dock = DockStyle.Fill;
                        form.Controls.Add(control);
                    }
                    // Closing hides the window as the shell does; the tool stays for the next Show.
                    form.FormClosing += (s, e) => { if (e.CloseReason == CloseReason.UserClosing) { e.Cancel = true; form.Hide(); } };
                }
                form.Show();
                return 0;
            }

            public int ShowNoActivate() => Show();
            public int Hide() { form?.Hide(); return 0; }
            public int IsVisible() => form != null && form.Visible ? 0 : 1;
            public int CloseFrame(uint options) { form?.Hide(); return 0; }
        }
    }
}
