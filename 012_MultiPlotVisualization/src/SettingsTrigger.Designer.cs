namespace MultiPlotVisualization
{
	partial class SettingsTrigger
	{
		private System.Windows.Forms.Label labelTriggerCondition;
		private System.Windows.Forms.ComboBox comboBoxCondition;
		private System.Windows.Forms.TextBox textBoxConditionValue;
		private System.Windows.Forms.Label labelAfterTrigger;
		private System.Windows.Forms.ComboBox comboBoxTrigMode;
		private System.Windows.Forms.CheckBox checkBoxEnabled;
		private System.Windows.Forms.Panel panelControls;
		private System.Windows.Forms.Label labelTrigSource;
		private System.Windows.Forms.Label labelTrigSourceValue;
		private System.Windows.Forms.ErrorProvider errorProvider1;
		private System.Windows.Forms.ToolTip toolTip1;
		private System.Windows.Forms.Label labelTrigLastValue;
		private System.Windows.Forms.Label labelTrigValue;
		private System.Windows.Forms.PictureBox pictureBoxTrigIndicator;
		private System.Windows.Forms.Label labelResult;

		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components = null;

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		/// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		/// <summary>
		/// Required method for Designer support.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(SettingsTrigger));
			this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
			this.panelControls = new System.Windows.Forms.Panel();
			this.labelResult = new System.Windows.Forms.Label();
			this.pictureBoxTrigIndicator = new System.Windows.Forms.PictureBox();
			this.labelTrigLastValue = new System.Windows.Forms.Label();
			this.labelTrigValue = new System.Windows.Forms.Label();
			this.labelTrigSourceValue = new System.Windows.Forms.Label();
			this.comboBoxTrigMode = new System.Windows.Forms.ComboBox();
			this.labelAfterTrigger = new System.Windows.Forms.Label();
			this.textBoxConditionValue = new System.Windows.Forms.TextBox();
			this.comboBoxCondition = new System.Windows.Forms.ComboBox();
			this.labelTriggerCondition = new System.Windows.Forms.Label();
			this.labelTrigSource = new System.Windows.Forms.Label();
			this.checkBoxEnabled = new System.Windows.Forms.CheckBox();
			this.errorProvider1 = new System.Windows.Forms.ErrorProvider(this.components);
			this.panelControls.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.pictureBoxTrigIndicator)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.errorProvider1)).BeginInit();
			this.SuspendLayout();
			// 
			// toolTip1
			// 
			this.toolTip1.IsBalloon = true;
			// 
			// panelControls
			// 
			this.panelControls.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
			| System.Windows.Forms.AnchorStyles.Left) 
			| System.Windows.Forms.AnchorStyles.Right)));
			this.panelControls.Controls.Add(this.labelResult);
			this.panelControls.Controls.Add(this.pictureBoxTrigIndicator);
			this.panelControls.Controls.Add(this.labelTrigLastValue);
			this.panelControls.Controls.Add(this.labelTrigValue);
			this.panelControls.Controls.Add(this.labelTrigSourceValue);
			this.panelControls.Controls.Add(this.comboBoxTrigMode);
			this.panelControls.Controls.Add(this.labelAfterTrigger);
			this.panelControls.Controls.Add(this.textBoxConditionValue);
			this.panelControls.Controls.Add(this.comboBoxCondition);
			this.panelControls.Controls.Add(this.labelTriggerCondition);
			this.panelControls.Controls.Add(this.labelTrigSource);
			this.panelControls.Location = new System.Drawing.Point(6, 46);
			this.panelControls.Name = "panelControls";
			this.panelControls.Size = new System.Drawing.Size(344, 218);
			this.panelControls.TabIndex = 10;
			this.toolTip1.SetToolTip(this.panelControls, "Determines how the charts shall behave\r\nafter the trigger has fired\r\n");
			// 
			// labelResult
			// 
			this.labelResult.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
			this.labelResult.AutoSize = true;
			this.labelResult.Location = new System.Drawing.Point(222, 177);
			this.labelResult.Name = "labelResult";
			this.labelResult.Size = new System.Drawing.Size(42, 15);
			this.labelResult.TabIndex = 14;
			this.labelResult.Tag = "";
			this.labelResult.Text = "Result:";
			// 
			// pictureBoxTrigIndicator
			// 
			this.pictureBoxTrigIndicator.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
			this.pictureBoxTrigIndicator.Location = new System.Drawing.Point(275, 175);
			this.pictureBoxTrigIndicator.Name = "pictureBoxTrigIndicator";
			this.pictureBoxTrigIndicator.Size = new System.Drawing.Size(61, 29);
			this.pictureBoxTrigIndicator.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
			this.pictureBoxTrigIndicator.TabIndex = 13;
			this.pictureBoxTrigIndicator.TabStop = false;
			// 
			// labelTrigLastValue
			// 
			this.labelTrigLastValue.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
			| System.Windows.Forms.AnchorStyles.Right)));
			this.labelTrigLastValue.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.labelTrigLastValue.Location = new System.Drawing.Point(145, 175);
			this.labelTrigLastValue.Name = "labelTrigLastValue";
			this.labelTrigLastValue.Size = new System.Drawing.Size(60, 20);
			this.labelTrigLastValue.TabIndex = 12;
			this.labelTrigLastValue.Tag = "";
			this.labelTrigLastValue.Text = "-none-";
			this.labelTrigLastValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			this.toolTip1.SetToolTip(this.labelTrigLastValue, "This is the last value of the trigger signal");
			// 
			// labelTrigValue
			// 
			this.labelTrigValue.AutoSize = true;
			this.labelTrigValue.Location = new System.Drawing.Point(4, 175);
			this.labelTrigValue.Name = "labelTrigValue";
			this.labelTrigValue.Size = new System.Drawing.Size(109, 15);
			this.labelTrigValue.TabIndex = 11;
			this.labelTrigValue.Tag = "";
			this.labelTrigValue.Text = "Last value received:";
			// 
			// labelTrigSourceValue
			// 
			this.labelTrigSourceValue.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
			| System.Windows.Forms.AnchorStyles.Right)));
			this.labelTrigSourceValue.Font = new System.Drawing.Font("Segoe UI", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.labelTrigSourceValue.Location = new System.Drawing.Point(117, 14);
			this.labelTrigSourceValue.Name = "labelTrigSourceValue";
			this.labelTrigSourceValue.Size = new System.Drawing.Size(224, 20);
			this.labelTrigSourceValue.TabIndex = 9;
			this.labelTrigSourceValue.Tag = "";
			this.labelTrigSourceValue.Text = "@Plot.Trigger <value>";
			this.toolTip1.SetToolTip(this.labelTrigSourceValue, "This is required syntax of the trigger expression");
			// 
			// comboBoxTrigMode
			// 
			this.comboBoxTrigMode.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
			| System.Windows.Forms.AnchorStyles.Right)));
			this.comboBoxTrigMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.comboBoxTrigMode.FormattingEnabled = true;
			this.comboBoxTrigMode.Location = new System.Drawing.Point(7, 133);
			this.comboBoxTrigMode.Name = "comboBoxTrigMode";
			this.comboBoxTrigMode.Size = new System.Drawing.Size(294, 23);
			this.comboBoxTrigMode.TabIndex = 7;
			this.toolTip1.SetToolTip(this.comboBoxTrigMode, "Determines the behavior when the curve\r\nreaches the chart's right border");
			// 
			// labelAfterTrigger
			// 
			this.labelAfterTrigger.AutoSize = true;
			this.labelAfterTrigger.Location = new System.Drawing.Point(4, 109);
			this.labelAfterTrigger.Name = "labelAfterTrigger";
			this.labelAfterTrigger.Size = new System.Drawing.Size(143, 15);
			this.labelAfterTrigger.TabIndex = 6;
			this.labelAfterTrigger.Text = "After first trigger occured,";
			// 
			// textBoxConditionValue
			// 
			this.textBoxConditionValue.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
			| System.Windows.Forms.AnchorStyles.Right)));
			this.textBoxConditionValue.Location = new System.Drawing.Point(185, 74);
			this.textBoxConditionValue.Name = "textBoxConditionValue";
			this.textBoxConditionValue.Size = new System.Drawing.Size(116, 23);
			this.textBoxConditionValue.TabIndex = 5;
			this.toolTip1.SetToolTip(this.textBoxConditionValue, "For >= and <= conditions,\r\nsets the value against which the trigger expression\r\nwill be compared");
			this.textBoxConditionValue.TextChanged += new System.EventHandler(this.textBoxConditionValue_TextChanged);
			this.textBoxConditionValue.VisibleChanged += new System.EventHandler(this.textBoxConditionValue_VisibleChanged);
			// 
			// comboBoxCondition
			// 
			this.comboBoxCondition.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.comboBoxCondition.FormattingEnabled = true;
			this.comboBoxCondition.Location = new System.Drawing.Point(7, 74);
			this.comboBoxCondition.Name = "comboBoxCondition";
			this.comboBoxCondition.Size = new System.Drawing.Size(172, 23);
			this.comboBoxCondition.TabIndex = 4;
			this.toolTip1.SetToolTip(this.comboBoxCondition, "Sets the condition the trigger expression must meet\r\n");
			this.comboBoxCondition.SelectedValueChanged += new System.EventHandler(this.comboBoxCondition_SelectedValueChanged);
			// 
			// labelTriggerCondition
			// 
			this.labelTriggerCondition.AutoSize = true;
			this.labelTriggerCondition.Location = new System.Drawing.Point(4, 49);
			this.labelTriggerCondition.Name = "labelTriggerCondition";
			this.labelTriggerCondition.Size = new System.Drawing.Size(103, 15);
			this.labelTriggerCondition.TabIndex = 2;
			this.labelTriggerCondition.Text = "Trigger Condition:";
			// 
			// labelTrigSource
			// 
			this.labelTrigSource.AutoSize = true;
			this.labelTrigSource.Location = new System.Drawing.Point(4, 14);
			this.labelTrigSource.Name = "labelTrigSource";
			this.labelTrigSource.Size = new System.Drawing.Size(86, 15);
			this.labelTrigSource.TabIndex = 0;
			this.labelTrigSource.Tag = "";
			this.labelTrigSource.Text = "Trigger Source:";
			// 
			// checkBoxEnabled
			// 
			this.checkBoxEnabled.AutoSize = true;
			this.checkBoxEnabled.Location = new System.Drawing.Point(13, 21);
			this.checkBoxEnabled.Name = "checkBoxEnabled";
			this.checkBoxEnabled.Size = new System.Drawing.Size(147, 19);
			this.checkBoxEnabled.TabIndex = 9;
			this.checkBoxEnabled.Text = "Enable trigger function";
			this.checkBoxEnabled.UseVisualStyleBackColor = true;
			this.checkBoxEnabled.CheckedChanged += new System.EventHandler(this.checkBoxEnabled_CheckedChanged);
			// 
			// errorProvider1
			// 
			this.errorProvider1.BlinkStyle = System.Windows.Forms.ErrorBlinkStyle.NeverBlink;
			this.errorProvider1.ContainerControl = this;
			this.errorProvider1.Icon = ((System.Drawing.Icon)(resources.GetObject("errorProvider1.Icon")));
			// 
			// SettingsTrigger
			// 
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit;
			this.Controls.Add(this.panelControls);
			this.Controls.Add(this.checkBoxEnabled);
			this.Font = new System.Drawing.Font("Segoe UI", 9F);
			this.Margin = new System.Windows.Forms.Padding(3, 4, 3, 4);
			this.Name = "SettingsTrigger";
			this.Size = new System.Drawing.Size(353, 267);
			this.Load += new System.EventHandler(this.SettingsTrigger_Load);
			this.panelControls.ResumeLayout(false);
			this.panelControls.PerformLayout();
			((System.ComponentModel.ISupportInitialize)(this.pictureBoxTrigIndicator)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.errorProvider1)).EndInit();
			this.ResumeLayout(false);
			this.PerformLayout();

		}
	}
}
