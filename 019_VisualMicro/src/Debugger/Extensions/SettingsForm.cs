using System.Drawing;
using System.Windows.Forms;

namespace Visual.Micro.Debugger.Extensions
{
    /// <summary>
    /// Dialog base for a visualization's settings. Its pages edit Settings directly; OK saves them
    /// to the settings file, Cancel goes back to what the file holds, and either way the settings
    /// are loaded again so the visualization applies them.
    /// </summary>
    public class SettingsForm : Form
    {
        public Settings Settings { get; private set; }
        public MicroDebugDataExtensionAssemblyInfo AssemblyInfo { get; private set; }
        public object VisualizationObject { get; private set; }

        public SettingsForm(Settings settings) : this(settings, null, null)
        {
        }

        public SettingsForm(Settings settings, MicroDebugDataExtensionAssemblyInfo assemblyInfo, object visualizationObject)
        {
            Settings = settings;
            AssemblyInfo = assemblyInfo;
            VisualizationObject = visualizationObject;

            ClientSize = new Size(391, 335);
            Button cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Size = new Size(75, 25), Anchor = AnchorStyles.Bottom | AnchorStyles.Right };
            Button ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Size = new Size(75, 25), Anchor = AnchorStyles.Bottom | AnchorStyles.Right };
            cancel.Location = new Point(ClientSize.Width - 85, ClientSize.Height - 38);
            ok.Location = new Point(cancel.Left - 85, cancel.Top);
            Controls.Add(ok);
            Controls.Add(cancel);
            AcceptButton = ok;
            CancelButton = cancel;
        }

        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            if (Settings != null)
            {
                if (DialogResult == DialogResult.OK) Settings.Save();
                Settings.Load();
            }
            base.OnFormClosed(e);
        }
    }
}
