using System;
using System.Windows.Forms;
using Visual.Micro.Debugger.Extensions;

namespace MultiPlotVisualization
{
    /// <summary>
    /// A page of a SettingsForm: edits the form's Settings. IsDirty turns true when the settings
    /// raise PropertyChanged after the page has loaded.
    /// </summary>
    public class SettingTabPageSubForm : UserControl
    {
        public Settings Settings
        {
            get { return (FindForm() as SettingsForm)?.Settings; }
        }

        public object VisualizationObject
        {
            get { return (FindForm() as SettingsForm)?.VisualizationObject; }
        }

        public bool IsDirty { get; set; }

        protected override void OnLoad(EventArgs e)
        {
            if (Settings != null) Settings.PropertyChanged += (s, a) => IsDirty = true;
            base.OnLoad(e);
        }
    }
}
