/*
 * Builds a two-field settings page for the time axis. On Load it reads PlotSettings, fills the
 * sweep text and binds the format box to XAxisTimeFormat. It then puts IsDirty back to its value
 * from before loading. Typed sweep times are written back only when PlotSettings.GetXAxisSweepTime
 * accepts them.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace MultiPlotVisualization
{
	/// <summary>
	/// Settings tab for the time axis: the sweep time ("20 sec", "2 min", "1 hour") and the time
	/// label format. A sweep time that does not parse is not taken.
	/// </summary>
	public class SettingsXAxis : SettingTabPageSubForm
	{
		PlotSettings plotSettings;
		private ComboBox comboBoxSweepTime;
		private ComboBox comboBoxTimeFormat;

		public SettingsXAxis()
		{
			comboBoxSweepTime = new ComboBox { Location = new Point(120, 12), Width = 150 };
			// The default editable style lets the user type any sweep time besides these presets.
			comboBoxSweepTime.Items.AddRange(new object[] { "10 sec", "20 sec", "1 min", "2 min", "10 min", "1 hour" });
			comboBoxTimeFormat = new ComboBox { Location = new Point(120, 44), Width = 150, DropDownStyle = ComboBoxStyle.DropDownList };
			Controls.Add(new Label { Text = "Sweep time:", Location = new Point(8, 15), AutoSize = true });
			Controls.Add(new Label { Text = "Time format:", Location = new Point(8, 47), AutoSize = true });
			Controls.Add(comboBoxSweepTime);
			Controls.Add(comboBoxTimeFormat);
			Load += SettingsXAxis_Load;
		}

		private void SettingsXAxis_Load(object sender, EventArgs e)
		{
			plotSettings = Settings as PlotSettings;
			// Filling the controls can raise PropertyChanged and set IsDirty. Restoring the saved
			// value means merely opening the page does not count as an edit.
			bool wasDirty = IsDirty;
			comboBoxSweepTime.Text = plotSettings.XAxisSweepTime;
			// Hooked after the initial text is set, so loading does not write the value straight
			// back.
			comboBoxSweepTime.TextChanged += comboBoxSweepTime_TextChanged;

			comboBoxTimeFormat.DisplayMember = "Key";
			comboBoxTimeFormat.ValueMember = "Value";
			// Lists enum members as KeyValuePairs, with each underscore in a name shown as a
			// colon.
			comboBoxTimeFormat.DataSource = Enum.GetValues(typeof(PlotSettings.XAxisDisplayFormat)).Cast<PlotSettings.XAxisDisplayFormat>().ToDictionary(f => f.ToString().Replace('_', ':'), f => f).ToList();
			comboBoxTimeFormat.DataBindings.Add(new Binding("SelectedValue", new BindingSource { DataSource = plotSettings }, "XAxisTimeFormat"));
			// Writes the chosen format into the settings immediately instead of waiting for
			// validation.
			comboBoxTimeFormat.DataBindings["SelectedValue"].DataSourceUpdateMode = DataSourceUpdateMode.OnPropertyChanged;
			IsDirty = wasDirty;
		}

		private void comboBoxSweepTime_TextChanged(object sender, EventArgs e)
		{
			try
			{
				// The result is discarded. The call only checks the text, and a FormatException
				// skips the assignment.
				PlotSettings.GetXAxisSweepTime(comboBoxSweepTime.Text);
				plotSettings.XAxisSweepTime = comboBoxSweepTime.Text;
			}
			catch (FormatException)
			{
			}
		}
	}
}
