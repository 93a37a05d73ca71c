// STAND-IN for the outside task-dialog library (VDialog, VDialogButton, VDialogResult, ...).
// A small working WinForms dialog: it shows the title, instruction, content, an optional custom
// control and footer, one button per VDialogButton, and returns the result of the button clicked.
// Only the members the program calls.
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Visual.Micro.vTaskDialog.Forms
{
    public enum VDialogResult { None = 0, OK = 1, Cancel = 2, Abort = 3, Retry = 4, Ignore = 5, Yes = 6, No = 7, Close = 8, Continue = 9 }

    public enum VDialogIcon { None, Information, Warning, Error, Question, Shield, SecurityWarning }

    public enum VDialogDefaultButton { Button1 = 0, Button2 = 1, Button3 = 2, DefaultButton1 = 0, DefaultButton2 = 1, DefaultButton3 = 2 }

    public enum vmMessageBoxButtons { OK, OKCancel, YesNo, YesNoCancel, RetryCancel }

    public class VDialogButton
    {
        public VDialogResult Result { get; }
        public string Text { get; set; }
        public EventHandler Click { get; }

        public VDialogButton(VDialogResult result) : this(result, result.ToString()) { }
        public VDialogButton(VDialogResult result, string text) { Result = result; Text = text; }
        /// <summary>A button that runs its handler and leaves the dialog open; the handler may call Close.</summary>
        public VDialogButton(string text, EventHandler click) { Result = VDialogResult.None; Text = text; Click = click; }
    }

    public class VDialog
    {
        public string WindowTitle { get; set; } = "";
        public string MainInstruction { get; set; } = "";
        public string Content { get; set; } = "";
        public string FooterText { get; set; } = "";
        /// <summary>Links over parts of FooterText (Start/Length into it, LinkData for the handler).</summary>
        public System.Collections.Generic.List<LinkLabel.Link> FooterLinks { get; } = new System.Collections.Generic.List<LinkLabel.Link>();
        public VDialogIcon MainIcon { get; set; }
        public Image CustomMainIcon { get; set; }
        public Image CustomFooterIcon { get; set; }
        public Control CustomControl { get; set; }
        public Control CtlToFocus { get; set; }
        public VDialogButton[] Buttons { get; set; }
        public VDialogDefaultButton DefaultButton { get; set; }
        public IWin32Window Owner { get; set; }
        public bool LockSystem { get; set; }

        public event LinkLabelLinkClickedEventHandler LinkClicked;

        private Form form;
        private VDialogResult result = VDialogResult.Cancel;

        public VDialogResult Show()
        {
            result = VDialogResult.Cancel;
            using (form = BuildForm())
            {
                if (CtlToFocus != null) form.Shown += (s, e) => CtlToFocus.Focus();
                form.ShowDialog(Owner);
                form.Controls.Clear(); // the caller keeps its custom control
            }
            form = null;
            return result;
        }

        public void Close(VDialogResult r)
        {
            result = r;
            if (form != null) form.Close();
        }

        private Form BuildForm()
        {
            var f = new Form { Text = WindowTitle, FormBorderStyle = FormBorderStyle.FixedDialog, MinimizeBox = false, MaximizeBox = false,
                StartPosition = Owner == null ? FormStartPosition.CenterScreen : FormStartPosition.CenterParent,
                AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink, Padding = new Padding(10) };
            var layout = new FlowLayoutPanel { FlowDirection = FlowDirection.TopDown, AutoSize = true, WrapContents = false, Dock = DockStyle.Fill };
            if (CustomMainIcon != null) layout.Controls.Add(new PictureBox { Image = CustomMainIcon, SizeMode = PictureBoxSizeMode.AutoSize });
            if (!string.IsNullOrEmpty(MainInstruction))
                layout.Controls.Add(new Label { Text = MainInstruction, AutoSize = true, MaximumSize = new Size(520, 0), Font = new Font(f.Font.FontFamily, f.Font.Size * 1.3f) });
            if (!string.IsNullOrEmpty(Content))
            {
                var content = new LinkLabel { Text = Content, AutoSize = true, MaximumSize = new Size(520, 0), LinkArea = new LinkArea(0, 0) };
                content.LinkClicked += (s, e) => LinkClicked?.Invoke(this, e);
                layout.Controls.Add(content);
            }
            if (CustomControl != null) layout.Controls.Add(CustomControl);
            var buttons = new FlowLayoutPanel { FlowDirection = FlowDirection.RightToLeft, AutoSize = true, Anchor = AnchorStyles.Right };
            var list = Buttons ?? new[] { new VDialogButton(VDialogResult.OK) };
            for (int i = list.Length - 1; i >= 0; i--)
            {
                var b = list[i];
                var btn = new Button { Text = b.Text, AutoSize = true };
                btn.Click += (s, e) => { if (b.Click != null) b.Click(this, EventArgs.Empty); else Close(b.Result); };
                buttons.Controls.Add(btn);
                if (i == (int)DefaultButton) f.AcceptButton = btn;
            }
            layout.Controls.Add(buttons);
            if (!string.IsNullOrEmpty(FooterText))
            {
                if (CustomFooterIcon != null) layout.Controls.Add(new PictureBox { Image = CustomFooterIcon, SizeMode = PictureBoxSizeMode.AutoSize });
                var footer = new LinkLabel { Text = FooterText, AutoSize = true, MaximumSize = new Size(520, 0), LinkArea = new LinkArea(0, 0) };
                foreach (var l in FooterLinks) footer.Links.Add(l.Start, l.Length, l.LinkData);
                footer.LinkClicked += (s, e) => LinkClicked?.Invoke(this, e);
                layout.Controls.Add(footer);
            }
            f.Controls.Add(layout);
            return f;
        }

        public static DialogResult Show(string text) { return MessageBox.Show(text); }
        public static DialogResult Show(string text, string caption) { return MessageBox.Show(text, caption); }
        public static DialogResult Show(string text, string caption, MessageBoxButtons buttons) { return MessageBox.Show(text, caption, buttons); }
        public static DialogResult Show(string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon) { return MessageBox.Show(text, caption, buttons, icon); }
        public static DialogResult Show(IWin32Window owner, string text, string caption) { return MessageBox.Show(owner, text, caption); }
        public static DialogResult Show(IWin32Window owner, string text, string caption, MessageBoxButtons buttons) { return MessageBox.Show(owner, text, caption, buttons); }

        public static VDialogResult Show(IWin32Window owner, string text, string caption, vmMessageBoxButtons buttons)
        {
            VDialogResult[] results;
            switch (buttons)
            {
                case vmMessageBoxButtons.OKCancel: results = new[] { VDialogResult.OK, VDialogResult.Cancel }; break;
                case vmMessageBoxButtons.YesNo: results = new[] { VDialogResult.Yes, VDialogResult.No }; break;
                case vmMessageBoxButtons.YesNoCancel: results = new[] { VDialogResult.Yes, VDialogResult.No, VDialogResult.Cancel }; break;
                case vmMessageBoxButtons.RetryCancel: results = new[] { VDialogResult.Retry, VDialogResult.Cancel }; break;
                default: results = new[] { VDialogResult.OK }; break;
            }
            var d = new VDialog { Owner = owner, WindowTitle = caption, Content = text, Buttons = Array.ConvertAll(results, r => new VDialogButton(r)) };
            return d.Show();
        }
    }
}
