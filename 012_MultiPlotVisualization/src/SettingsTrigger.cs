/*
 * Edits a plot's trigger settings through WinForms data bindings. On Load it takes the
 * PlotSettings from Settings and binds the enable checkbox, condition combo, threshold textbox and
 * mode combo to its properties, so every edit is written back at once. Choosing a condition shows
 * the threshold box only for >= and <=, and its text is checked as a number with an error icon.
 * When the visualization object is a MultiPlot, that plot's trigger events update the last-value
 * label and the indicator picture.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using MultiPlotVisualization.Properties; 
using System.Resources;
using System.Globalization;

namespace MultiPlotVisualization
{
	// Trigger settings page of the plot
	public partial class SettingsTrigger : SettingTabPageSubForm
		{
			private PlotSettings plotSettings;

			/// <summary>
			/// Item1 is the combo's display text and Item2 is its bound value;
			/// TrigConditionStringFromValues also reads this table to turn a condition back into
			/// text.
			/// </summary>
			static Tuple<string, PlotSettings.TrigCondition>[] TrigConditionStringsAndValues = new[]
			{
				new Tuple<string, PlotSettings.TrigCondition>("None", PlotSettings.TrigCondition.None),
				new Tuple<string, PlotSettings.TrigCondition>("Value is >=", PlotSettings.TrigCondition.GreaterThan),
				new Tuple<string, PlotSettings.TrigCondition>("Value is <=", PlotSettings.TrigCondition.LessThan),
				new Tuple<string, PlotSettings.TrigCondition>("value is HIGH", PlotSettings.TrigCondition.isHIGH),
				new Tuple<string, PlotSettings.TrigCondition>("Value is LOW", PlotSettings.TrigCondition.isLOW)

			};

			public SettingsTrigger()
			{
				InitializeComponent();

				// Keeps the panel's designer height but stretches its width to the page's current
				// width.
				panelControls.Size = new Size(this.Width, panelControls.Size.Height);
			}

			private void SettingsTrigger_Load(object sender, EventArgs e)
			{
				plotSettings = (this.Settings as PlotSettings);

				// Setting control values and bindings below may flag the page as changed, so the
				// flag saved here is put back at the end.
				var wasDirty = IsDirty;

				InitalizeTrigSourceLabel();
				InitializeEnableCheckbox();
				InitializeTrigConditionCombo();
				InitializeTrigConditionValueCombo();
				InitializeTrigModeCombo();
				InitializeTrigReceivedEvent();
				InitializeLabelTrigSourceValue();

				IsDirty = wasDirty;
			}

			private void InitializeLabelTrigSourceValue()
			{
				labelTrigSourceValue.Font = new Font(Font, FontStyle.Bold);
			}

			private void InitializeTrigReceivedEvent()
			{
				// Events are hooked only when VisualizationObject is a MultiPlot; otherwise the
				// last-value label keeps its "-none-" text and the indicator stays empty.
				var plot = VisualizationObject as MultiPlot;
				if (plot != null)
				{
					plot.TrigValueReceived += onTrigValueReceived;
					plot.TrigStateUpdated += onTrigstateUpdated;
				}
			}

			private void InitalizeTrigSourceLabel()
			{
				// For example, a WindowName of "Plot1" gives "Plot1.Trigger <expression>"; an
				// empty name hides both source labels and keeps the designer text.
				var emptyName = string.IsNullOrEmpty(plotSettings.WindowName);
				if (!emptyName)
				{
					labelTrigSourceValue.Text = plotSettings.WindowName + ".Trigger <expression>";
				}

				labelTrigSource.Visible = labelTrigSourceValue.Visible = !emptyName;
			}
			
			public static string TrigConditionStringFromValues(PlotSettings.TrigCondition condition, string trigValue)
			{
				// The threshold is appended only for GreaterThan and LessThan; for example,
				// GreaterThan with "2.5" gives "Value is >= 2.5", while isHIGH gives just "value
				// is HIGH".
				var conditionString = TrigConditionStringsAndValues.FirstOrDefault(c => c.Item2 == condition).Item1;
				if ((condition == PlotSettings.TrigCondition.GreaterThan || condition == PlotSettings.TrigCondition.LessThan))
				{
					conditionString += " " + trigValue;
				}
				return conditionString;
			}

			private void InitializeTrigConditionCombo()
			{
				comboBoxCondition.DisplayMember = "Item1";
				comboBoxCondition.ValueMember = "Item2";
				comboBoxCondition.DataSource = TrigConditionStringsAndValues;

				var trigConditionBinding = new BindingSource();
				trigConditionBinding.DataSource = this.plotSettings;
				comboBoxCondition.DataBindings.Add(new Binding("SelectedValue", trigConditionBinding, "TriggerCondition"));
				comboBoxCondition.DataBindings["SelectedValue"].DataSourceUpdateMode = DataSourceUpdateMode.OnPropertyChanged;
				// Sets the textbox visibility for the stored condition when the page loads; later
				// changes go through comboBoxCondition_SelectedValueChanged.
				ShowHideTrigValueTextbox(plotSettings.TriggerCondition);
			}

			private void InitializeTrigConditionValueCombo()
			{
				var trigConditionValueBinding = new BindingSource();
				trigConditionValueBinding.DataSource = this.plotSettings;
				textBoxConditionValue.DataBindings.Add(new Binding("Text", trigConditionValueBinding, "TriggerThreshold"));
				textBoxConditionValue.DataBindings["Text"].DataSourceUpdateMode = DataSourceUpdateMode.OnPropertyChanged;
			}

			private void InitializeEnableCheckbox()
			{
				// Sets the panel's enabled state from the stored value before binding; after that,
				// checkbox toggles reach the panel through checkBoxEnabled_CheckedChanged.
				EnableControlPanel(plotSettings.TriggerEnabled);

				var enabledBinding = new BindingSource();
				enabledBinding.DataSource = this.plotSettings;
				checkBoxEnabled.DataBindings.Add(new Binding("Checked", enabledBinding, "TriggerEnabled"));
				checkBoxEnabled.DataBindings["Checked"].DataSourceUpdateMode = DataSourceUpdateMode.OnPropertyChanged;
			}

			private void InitializeTrigModeCombo()
			{
				var trigModeStringsAndValues = new[]
				{
					new Tuple<string, PlotSettings.TrigMode>("Curve runs unlimited", PlotSettings.TrigMode.Continuous),
					new Tuple<string, PlotSettings.TrigMode>("Curve runs for one screen and waits for new trigger",
						PlotSettings.TrigMode.SingleShot)
				};
				comboBoxTrigMode.DisplayMember = "Item1";
				comboBoxTrigMode.ValueMember = "Item2";
				comboBoxTrigMode.DataSource = trigModeStringsAndValues;

				var trigModeBinding = new BindingSource();
				trigModeBinding.DataSource = this.plotSettings;
				comboBoxTrigMode.DataBindings.Add(new Binding("SelectedValue", trigModeBinding, "TriggerMode"));
				comboBoxTrigMode.DataBindings["SelectedValue"].DataSourceUpdateMode = DataSourceUpdateMode.OnPropertyChanged;
			}

			void onTrigValueReceived(object sender, TriggerReceivedEventArgs e)
			{
				labelTrigLastValue.Text = e.TrigValue;
			}

			void onTrigstateUpdated(object sender, TriggerStateEventArgs e)
			{
				var resmgr = Resources.ResourceManager;
				// The indicator image is looked up by the resource name carried in the event and
				// shown in the picture box.
				var imageObj = resmgr.GetObject(e.ImageResourceName, CultureInfo.InvariantCulture);
				pictureBoxTrigIndicator.Image = (Image)imageObj;
			}

			private void checkBoxEnabled_CheckedChanged(object sender, EventArgs e)
			{
				EnableControlPanel((sender as CheckBox).Checked);
			}

			private void EnableControlPanel(bool enable)
			{
				panelControls.Enabled = enable;
			}

			private void comboBoxCondition_SelectedValueChanged(object sender, EventArgs e)
			{
				var condition = sender as ComboBox;
				// SelectedValue can be null while the combo's data source or binding is being set
				// up, so the enum cast happens only when a value exists.
				if (condition.SelectedValue != null)
				{
					var i = (PlotSettings.TrigCondition)condition.SelectedValue;
					ShowHideTrigValueTextbox(i);
				}
			}

			void ShowHideTrigValueTextbox(PlotSettings.TrigCondition comboSelectedValue)
			{
				textBoxConditionValue.Visible = (comboSelectedValue == PlotSettings.TrigCondition.GreaterThan ||
												 comboSelectedValue == PlotSettings.TrigCondition.LessThan);
			}

			private void textBoxConditionValue_TextChanged(object sender, EventArgs e)
			{
				TextBox box = sender as TextBox;
				bool isError = false;

				// A hidden textbox is never flagged, so a stale threshold does not show an error
				// for conditions that ignore it; a NaN result from CurveValFromString marks the
				// text as invalid.
				if (box.Visible)
				{
					double testVal = MultiPlotChart.CurveValFromString(box.Text);
					isError = double.IsNaN(testVal);
				}

				if (isError)
				{
					errorProvider1.SetError(box, "This is not a valid number");
				}
				else
				{
					errorProvider1.SetError(box, null);
				}
			}

			private void textBoxConditionValue_VisibleChanged(object sender, EventArgs e)
			{
				// Tests the page's visibility, not the textbox's; when the page is shown it reruns
				// the check, and that check still skips a hidden textbox.
				if (this.Visible)
				{
					this.textBoxConditionValue_TextChanged(sender, e);
				}
				else
				{
					errorProvider1.SetError(sender as Control, null);
				}
			}


		}
	}
