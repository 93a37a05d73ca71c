/*
 * Presents plot settings in a tab control with four pages, Display, Curves, X-Axis and Trigger,
 * each filled by one settings control. Both constructors pass their arguments to SettingsForm and
 * then run InitializeMe, which may shrink the font before the controls are built. TabPageSelected
 * reads or restores the open page by name.
 */
using System.Windows.Forms;
using Visual.Micro.Debugger.Extensions;

namespace MultiPlotVisualization
{
    public class MultiPlotSettingsForm : SettingsForm
    {
        #region Components
        TabControl tabControl;

        TabPage tabPageDisplay;
        TabPage tabPageXAxis;
        TabPage tabPageTrigger;

        // complex settings controls
        SettingsDisplay settingsDisplay;
        SettingsXAxis settingsXAxis;
        SettingsTrigger settingsTrigger;
        TabPage tabPageCharts;
        SettingChannels settingChannels;
        #endregion

        public MultiPlotSettingsForm(PlotSettings settings)
            : base(settings)
        {
            this.InitializeMe();
        }

        public MultiPlotSettingsForm(PlotSettings settings, MicroDebugDataExtensionAssemblyInfo assemblyInfo, object visualizationObject)
            : base(settings, assemblyInfo, visualizationObject)
        {
            this.InitializeMe();
        }

        private void InitializeMe()
        {
            // eliminate scrollbar if using "Large Fonts" in Windows 'Display' applet
            using (System.Drawing.Graphics graphics = this.CreateGraphics())
            {
                // Above 120 DPI the size is scaled by 120/DpiX, so at 144 DPI a 9-point font
                // becomes 7.5 points.
                if (graphics.DpiX > 120)
                    this.Font = new System.Drawing.Font(
                        this.Font.FontFamily,
                        this.Font.SizeInPoints * (120f / graphics.DpiX),
                        this.Font.Style);
            }
            // Runs after the font change so each control given Font = this.Font picks up the
            // reduced size.
            this.InitializeComponent();
        }

        public string TabPageSelected
        {
            get { return this.tabControl.SelectedTab.Name; }
            set
            {
                // Lookup is by page Name, such as "tabPageTrigger"; an unknown name leaves the
                // current tab selected.
                int index = this.tabControl.TabPages.IndexOfKey(value);
                if (index >= 0)
                    this.tabControl.SelectedIndex = index;
            }
        }
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
                components.Dispose();
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.tabControl = new System.Windows.Forms.TabControl();
            this.tabPageCharts = new System.Windows.Forms.TabPage();
            this.settingChannels = new MultiPlotVisualization.SettingChannels();
            this.tabPageXAxis = new System.Windows.Forms.TabPage();
            this.settingsXAxis = new MultiPlotVisualization.SettingsXAxis();
            this.tabPageTrigger = new System.Windows.Forms.TabPage();
            this.settingsTrigger = new MultiPlotVisualization.SettingsTrigger();
            this.tabPageDisplay = new System.Windows.Forms.TabPage();
            this.settingsDisplay = new MultiPlotVisualization.SettingsDisplay();
            this.tabControl.SuspendLayout();
            this.tabPageCharts.SuspendLayout();
            this.tabPageXAxis.SuspendLayout();
            this.tabPageTrigger.SuspendLayout();
            this.tabPageDisplay.SuspendLayout();
            this.SuspendLayout();
            // 
            // tabControl
            // 
            this.tabControl.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.tabControl.Controls.Add(this.tabPageDisplay);
            this.tabControl.Controls.Add(this.tabPageCharts);
            this.tabControl.Controls.Add(this.tabPageXAxis);
            this.tabControl.Controls.Add(this.tabPageTrigger);
            this.tabControl.Font = this.Font;
            this.tabControl.Location = new System.Drawing.Point(0, 1);
            this.tabControl.Name = "tabControl";
            this.tabControl.SelectedIndex = 0;
            this.tabControl.Size = new System.Drawing.Size(392, 279);
            this.tabControl.TabIndex = 3;
            // 
            // tabPageCharts
            // 
            this.tabPageCharts.BackColor = System.Drawing.SystemColors.Control;
            this.tabPageCharts.Controls.Add(this.settingChannels);
            this.tabPageCharts.Location = new System.Drawing.Point(4, 22);
            this.tabPageCharts.Name = "tabPageCharts";
            this.tabPageCharts.Size = new System.Drawing.Size(384, 253);
            this.tabPageCharts.TabIndex = 3;
            this.tabPageCharts.Tag = "";
            this.tabPageCharts.Text = "Curves";
            // 
            // settingChannels
            // 
            this.settingChannels.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.settingChannels.Font = this.Font;
            this.settingChannels.Location = new System.Drawing.Point(3, 9);
            this.settingChannels.Margin = new System.Windows.Forms.Padding(3, 4, 3, 4);
            this.settingChannels.Name = "settingChannels";
            this.settingChannels.Size = new System.Drawing.Size(376, 245);
            this.settingChannels.TabIndex = 0;
            // 
            // tabPageXAxis
            // 
            this.tabPageXAxis.BackColor = System.Drawing.SystemColors.Control;
            this.tabPageXAxis.Controls.Add(this.settingsXAxis);
            this.tabPageXAxis.Location = new System.Drawing.Point(4, 22);
            this.tabPageXAxis.Name = "tabPageXAxis";
            this.tabPageXAxis.Padding = new System.Windows.Forms.Padding(3);
            this.tabPageXAxis.Size = new System.Drawing.Size(384, 253);
            this.tabPageXAxis.TabIndex = 1;
            this.tabPageXAxis.Tag = "";
            this.tabPageXAxis.Text = "X-Axis";
            // 
            // settingsXAxis
            // 
            this.settingsXAxis.Dock = System.Windows.Forms.DockStyle.Fill;
            this.settingsXAxis.Font = this.Font;
            this.settingsXAxis.Location = new System.Drawing.Point(3, 3);
            this.settingsXAxis.Margin = new System.Windows.Forms.Padding(3, 4, 3, 4);
            this.settingsXAxis.Name = "settingsXAxis";
            this.settingsXAxis.Size = new System.Drawing.Size(378, 247);
            this.settingsXAxis.TabIndex = 0;
            // 
            // tabPageTrigger
            // 
            this.tabPageTrigger.BackColor = System.Drawing.SystemColors.Control;
            this.tabPageTrigger.Controls.Add(this.settingsTrigger);
            this.tabPageTrigger.Location = new System.Drawing.Point(4, 22);
            this.tabPageTrigger.Name = "tabPageTrigger";
            this.tabPageTrigger.Size = new System.Drawing.Size(384, 253);
            this.tabPageTrigger.TabIndex = 2;
            this.tabPageTrigger.Tag = "";
            this.tabPageTrigger.Text = "Trigger";
            // 
            // settingsTrigger
            // 
            this.settingsTrigger.Dock = System.Windows.Forms.DockStyle.Fill;
            this.settingsTrigger.Font = this.Font;
            this.settingsTrigger.Location = new System.Drawing.Point(3, 3);
            this.settingsTrigger.Margin = new System.Windows.Forms.Padding(3, 4, 3, 4);
            this.settingsTrigger.Name = "settingsTrigger";
            this.settingsTrigger.Size = new System.Drawing.Size(380, 250);
            this.settingsTrigger.TabIndex = 0;
            // 
            // tabPageDisplay
            // 
            this.tabPageDisplay.BackColor = System.Drawing.SystemColors.Control;
            this.tabPageDisplay.Controls.Add(this.settingsDisplay);
            this.tabPageDisplay.Location = new System.Drawing.Point(4, 22);
            this.tabPageDisplay.Name = "tabPageDisplay";
            this.tabPageDisplay.Padding = new System.Windows.Forms.Padding(3);
            this.tabPageDisplay.Size = new System.Drawing.Size(384, 253);
            this.tabPageDisplay.TabIndex = 0;
            this.tabPageDisplay.Tag = "";
            this.tabPageDisplay.Text = "Display";
            // 
            // settingsDisplay
            // 
            this.settingsDisplay.BackColor = System.Drawing.Color.Transparent;
            this.settingsDisplay.Dock = System.Windows.Forms.DockStyle.Fill;
            this.settingsDisplay.Font = this.Font;
            this.settingsDisplay.Location = new System.Drawing.Point(3, 3);
            this.settingsDisplay.Margin = new System.Windows.Forms.Padding(3, 4, 3, 4);
            this.settingsDisplay.Name = "settingsDisplay";
            this.settingsDisplay.Size = new System.Drawing.Size(378, 247);
            this.settingsDisplay.TabIndex = 0;
            // 
            // MultiPlotSettingsForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 15F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(391, 335);
            this.Controls.Add(this.tabControl);
            this.Font = new System.Drawing.Font("Segoe UI", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "MultiPlotSettingsForm";
            this.ShowIcon = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
            this.Text = "Settings";
            this.tabControl.ResumeLayout(false);
            this.tabPageCharts.ResumeLayout(false);
            this.tabPageXAxis.ResumeLayout(false);
            this.tabPageTrigger.ResumeLayout(false);
            this.tabPageDisplay.ResumeLayout(false);
            this.ResumeLayout(false);

        }
    }
}
