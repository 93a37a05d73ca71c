/*
 * Windows Forms tool that relaunches a Visual Studio or Atmel Studio executable with a /resetaddin
 * argument naming a helper add-in. When started with /ide_name and related switches,
 * Configurator_Load reads the current IDE's executable, version and start path from the command
 * line, hides the general panel, launches the reset for that IDE and exits. Otherwise it hides the
 * current-IDE panel and the user picks a version, whose folder is built from a tools environment
 * variable. Launch failures are caught and reported in a message box.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Linq;
using System.Threading;
using System.Windows.Forms;

namespace WindowsFormsApplication1
{
	public class Configurator : Form
	{
		private string currentIdeName;

		private string currentIdeVer;

		/// <summary>
		/// Set only by Configurator_Load from the /ide_startpath switch; it stays null when the
		/// tool starts without /ide_name.
		/// </summary>
		private string currentIdeStartPath;

		private string currentIdeFullName;

		private IContainer components;

		private Button ResetVS2008;

		private Label lbl_VS2010;

		private Label lbl_UsageTip;

		private Panel titlePanel;

		private Button ResetVS2010;

		private Button ResetVS2012;

		private Button ResetAS61;

		private Label lbl_VS2008;

		private Label lbl_VS2012;

		private Label lbl_AS61;

		private Label lbl_Title;

		private Panel PanelGeneralResets;

		private Button button2;

		private Panel currentIdePanel;

		private Button ResetCurrent;

		private Label lbl_currentIdeName;

		private Label lbl_CloseIdesTip;

		private Label lbl_AtmelStudioTip;

		public Configurator()
		{
			this.InitializeComponent();
		}

		public void RunResetAddIn(string dtePath)
		{
			this.RunResetAddIn(dtePath, "devenv.exe");
		}

		/// <summary>
		/// Reads the fields filled in by Configurator_Load. Without them FileName is null,
		/// Process.Start throws, and the catch shows the message instead.
		/// </summary>
		public void RunResetAddInCurrent()
		{
			try
			{
				Process process = new Process();
				process.StartInfo.FileName = this.currentIdeFullName;
				process.StartInfo.Arguments = "/resetaddin Visual.Micro.Visual.Studio.Arduino.Helper";
				process.StartInfo.WorkingDirectory = this.currentIdeStartPath;
				process.StartInfo.UseShellExecute = true;
				process.Start();
			}
			catch
			{
				MessageBox.Show("This version of Visual Studio can not be located. Please run the resetaddin command manually (more info on visualmicro.com)", "Visual Micro");
			}
		}

		/// <summary>
		/// The executable path is the folder plus a backslash plus the name, so "C:\Tools\IDE" and
		/// "devenv.exe" give "C:\Tools\IDE\devenv.exe". The one-second sleep after launching blocks
		/// the UI thread.
		/// </summary>
		public void RunResetAddIn(string dtePath, string exeName)
		{
			try
			{
				Process process = new Process();
				process.StartInfo.FileName = dtePath + "\\" + exeName;
				process.StartInfo.Arguments = "/resetaddin Visual.Micro.Visual.Studio.Arduino.Helper";
				process.StartInfo.WorkingDirectory = dtePath;
				process.StartInfo.UseShellExecute = true;
				process.Start();
				Thread.Sleep(1000);
			}
			catch
			{
				MessageBox.Show("This version of Visual Studio can not be located. Please run the resetaddin command manually (more info on visualmicro.com)", "Visual Micro");
			}
		}

		private void ResetVS2008_Click(object sender, EventArgs e)
		{
			string name = "VS90COMNTOOLS";
			string environmentVariable = Environment.GetEnvironmentVariable(name);
			// "..\IDE" is appended to the variable's value with no separator added, so the value
			// must already end in one. If the variable is unset, the folder is just "..\IDE".
			this.RunResetAddIn(environmentVariable + "..\\IDE");
		}

		private void ResetVS2010_Click(object sender, EventArgs e)
		{
			string name = "VS100COMNTOOLS";
			string environmentVariable = Environment.GetEnvironmentVariable(name);
			this.RunResetAddIn(environmentVariable + "..\\IDE");
		}

		private void ResetVS2012_Click(object sender, EventArgs e)
		{
			string name = "VS110COMNTOOLS";
			string environmentVariable = Environment.GetEnvironmentVariable(name);
			this.RunResetAddIn(environmentVariable + "..\\IDE");
		}

		private void ResetVS2013_Click(object sender, EventArgs e)
		{
			string name = "VS120COMNTOOLS";
			string environmentVariable = Environment.GetEnvironmentVariable(name);
			this.RunResetAddIn(environmentVariable + "..\\IDE");
		}

		private void ResetAS61_Click(object sender, EventArgs e)
		{
			string name = "VS100COMNTOOLS";
			string environmentVariable = Environment.GetEnvironmentVariable(name);
			// Unlike the other handlers, this passes the variable's folder unchanged and names a
			// different executable.
			this.RunResetAddIn(environmentVariable, "atmelstudio.exe");
		}

		private void Configurator_Load(object sender, EventArgs e)
		{
			List<string> list = Enumerable.ToList<string>(Environment.GetCommandLineArgs());
			// Only /ide_name is checked. Each other switch's value is the element after it, so a
			// missing switch gives IndexOf -1, then index 0, which is the program's own path.
			if (list.IndexOf("/ide_name") > -1)
			{
				this.currentIdeName = list[list.IndexOf("/ide_name") + 1];
				this.currentIdeFullName = list[list.IndexOf("/ide_fullname") + 1];
				this.currentIdeVer = list[list.IndexOf("/ide_ver") + 1];
				this.currentIdeStartPath = list[list.IndexOf("/ide_startpath") + 1];
				this.lbl_currentIdeName.Text = "Current ide: " + this.currentIdeName;
				// The version is appended unless the lower-cased name contains "atmelstudio".
				if (this.currentIdeName.ToLower().IndexOf("atmelstudio") == -1)
				{
					this.lbl_currentIdeName.Text = this.lbl_currentIdeName.Text + " (" + this.currentIdeVer + ")";
				}
				this.PanelGeneralResets.Visible = false;
				// RunResetAddInCurrent catches its own launch errors, so the form still exits
				// after any message box closes.
				try
				{
					this.RunResetAddInCurrent();
					Application.Exit();
				}
				catch
				{
				}
			}
			else
			{
				this.currentIdePanel.Visible = false;
			}
		}

		private void ResetCurrent_Click(object sender, EventArgs e)
		{
			this.RunResetAddInCurrent();
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing && this.components != null)
			{
				this.components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			this.ResetVS2008 = new Button();
			this.lbl_VS2010 = new Label();
			this.lbl_UsageTip = new Label();
			this.titlePanel = new Panel();
			this.lbl_CloseIdesTip = new Label();
			this.lbl_Title = new Label();
			this.ResetVS2010 = new Button();
			this.ResetVS2012 = new Button();
			this.ResetAS61 = new Button();
			this.lbl_VS2008 = new Label();
			this.lbl_VS2012 = new Label();
			this.lbl_AS61 = new Label();
			this.PanelGeneralResets = new Panel();
			this.button2 = new Button();
			this.currentIdePanel = new Panel();
			this.ResetCurrent = new Button();
			this.lbl_currentIdeName = new Label();
			this.lbl_AtmelStudioTip = new Label();
			this.titlePanel.SuspendLayout();
			this.PanelGeneralResets.SuspendLayout();
			this.currentIdePanel.SuspendLayout();
			base.SuspendLayout();
			this.ResetVS2008.Location = new Point(15, 13);
			this.ResetVS2008.Name = "ResetVS2008";
			this.ResetVS2008.Size = new Size(74, 23);
			this.ResetVS2008.TabIndex = 0;
			this.ResetVS2008.Text = "Reset";
			this.ResetVS2008.UseVisualStyleBackColor = true;
			this.ResetVS2008.Click += new EventHandler(this.ResetVS2008_Click);
			this.lbl_VS2010.AutoSize = true;
			this.lbl_VS2010.Location = new Point(95, 46);
			this.lbl_VS2010.Name = "lbl_VS2010";
			this.lbl_VS2010.Size = new Size(95, 13);
			this.lbl_VS2010.TabIndex = 1;
			this.lbl_VS2010.Text = "Visual Studio 2010";
			this.lbl_UsageTip.AutoSize = true;
			this.lbl_UsageTip.Font = new Font("Microsoft Sans Serif", 8.25f, FontStyle.Italic, GraphicsUnit.Point, 0);
			this.lbl_UsageTip.Location = new Point(21, 217);
			this.lbl_UsageTip.Name = "lbl_UsageTip";
			this.lbl_UsageTip.Size = new Size(381, 13);
			this.lbl_UsageTip.TabIndex = 2;
			this.lbl_UsageTip.Text = "Use this tool if Visual Micro menu or tool bar items are missing from Visual Studio";
			this.titlePanel.BackColor = SystemColors.ActiveCaption;
			this.titlePanel.Controls.Add(this.lbl_CloseIdesTip);
			this.titlePanel.Controls.Add(this.lbl_Title);
			this.titlePanel.Dock = DockStyle.Top;
			this.titlePanel.Location = new Point(0, 0);
			this.titlePanel.Name = "titlePanel";
			this.titlePanel.Size = new Size(518, 65);
			this.titlePanel.TabIndex = 3;
			this.lbl_CloseIdesTip.AutoSize = true;
			this.lbl_CloseIdesTip.ForeColor = Color.Maroon;
			this.lbl_CloseIdesTip.Location = new Point(31, 44);
			this.lbl_CloseIdesTip.Name = "lbl_CloseIdesTip";
			this.lbl_CloseIdesTip.Size = new Size(362, 13);
			this.lbl_CloseIdesTip.TabIndex = 1;
			this.lbl_CloseIdesTip.Text = "Please close all instances of Visual Studio or Atmel Studio then click 'Reset'";
			this.lbl_Title.AutoSize = true;
			this.lbl_Title.Font = new Font("Microsoft Sans Serif", 14.25f, FontStyle.Regular, GraphicsUnit.Point, 0);
			this.lbl_Title.ForeColor = SystemColors.ButtonHighlight;
			this.lbl_Title.Location = new Point(30, 13);
			this.lbl_Title.Name = "lbl_Title";
			this.lbl_Title.Size = new Size(438, 24);
			this.lbl_Title.TabIndex = 0;
			this.lbl_Title.Text = "Reset Visual Micro in the selected Visual Studio Ide";
			this.ResetVS2010.Location = new Point(15, 42);
			this.ResetVS2010.Name = "ResetVS2010";
			this.ResetVS2010.Size = new Size(74, 23);
			this.ResetVS2010.TabIndex = 4;
			this.ResetVS2010.Text = "Reset";
			this.ResetVS2010.UseVisualStyleBackColor = true;
			this.ResetVS2010.Click += new EventHandler(this.ResetVS2010_Click);
			this.ResetVS2012.Location = new Point(15, 71);
			this.ResetVS2012.Name = "ResetVS2012";
			this.ResetVS2012.Size = new Size(74, 23);
			this.ResetVS2012.TabIndex = 5;
			this.ResetVS2012.Text = "Reset";
			this.ResetVS2012.UseVisualStyleBackColor = true;
			this.ResetVS2012.Click += new EventHandler(this.ResetVS2012_Click);
			this.ResetAS61.Location = new Point(15, 100);
			this.ResetAS61.Name = "ResetAS61";
			this.ResetAS61.Size = new Size(74, 23);
			this.ResetAS61.TabIndex = 6;
			this.ResetAS61.Text = "Reset";
			this.ResetAS61.UseVisualStyleBackColor = true;
			this.ResetAS61.Visible = false;
			this.ResetAS61.Click += new EventHandler(this.ResetAS61_Click);
			this.lbl_VS2008.AutoSize = true;
			this.lbl_VS2008.Location = new Point(95, 18);
			this.lbl_VS2008.Name = "lbl_VS2008";
			this.lbl_VS2008.Size = new Size(95, 13);
			this.lbl_VS2008.TabIndex = 7;
			this.lbl_VS2008.Text = "Visual Studio 2008";
			this.lbl_VS2012.AutoSize = true;
			this.lbl_VS2012.Location = new Point(95, 76);
			this.lbl_VS2012.Name = "lbl_VS2012";
			this.lbl_VS2012.Size = new Size(95, 13);
			this.lbl_VS2012.TabIndex = 8;
			this.lbl_VS2012.Text = "Visual Studio 2012";
			this.lbl_AS61.AutoSize = true;
			this.lbl_AS61.Location = new Point(95, 106);
			this.lbl_AS61.Name = "lbl_AS61";
			this.lbl_AS61.Size = new Size(84, 13);
			this.lbl_AS61.TabIndex = 9;
			this.lbl_AS61.Text = "Atmel Studio 6.1";
			this.lbl_AS61.Visible = false;
			this.PanelGeneralResets.Controls.Add(this.button2);
			this.PanelGeneralResets.Controls.Add(this.ResetVS2010);
			this.PanelGeneralResets.Controls.Add(this.lbl_AS61);
			this.PanelGeneralResets.Controls.Add(this.ResetVS2008);
			this.PanelGeneralResets.Controls.Add(this.lbl_VS2012);
			this.PanelGeneralResets.Controls.Add(this.lbl_VS2010);
			this.PanelGeneralResets.Controls.Add(this.lbl_VS2008);
			this.PanelGeneralResets.Controls.Add(this.ResetVS2012);
			this.PanelGeneralResets.Controls.Add(this.ResetAS61);
			this.PanelGeneralResets.Location = new Point(25, 80);
			this.PanelGeneralResets.Name = "PanelGeneralResets";
			this.PanelGeneralResets.Size = new Size(456, 129);
			this.PanelGeneralResets.TabIndex = 10;
			this.button2.Location = new Point(15, -34);
			this.button2.Name = "button2";
			this.button2.Size = new Size(74, 23);
			this.button2.TabIndex = 0;
			this.button2.Text = "Reset";
			this.button2.UseVisualStyleBackColor = true;
			this.button2.Click += new EventHandler(this.ResetVS2008_Click);
			this.currentIdePanel.Controls.Add(this.ResetCurrent);
			this.currentIdePanel.Controls.Add(this.lbl_currentIdeName);
			this.currentIdePanel.Location = new Point(25, 80);
			this.currentIdePanel.Name = "currentIdePanel";
			this.currentIdePanel.Size = new Size(456, 29);
			this.currentIdePanel.TabIndex = 11;
			this.ResetCurrent.Location = new Point(15, 3);
			this.ResetCurrent.Name = "ResetCurrent";
			this.ResetCurrent.Size = new Size(74, 23);
			this.ResetCurrent.TabIndex = 0;
			this.ResetCurrent.Text = "Reset";
			this.ResetCurrent.UseVisualStyleBackColor = true;
			this.ResetCurrent.Click += new EventHandler(this.ResetCurrent_Click);
			this.lbl_currentIdeName.AutoSize = true;
			this.lbl_currentIdeName.Font = new Font("Microsoft Sans Serif", 9.75f, FontStyle.Regular, GraphicsUnit.Point, 0);
			this.lbl_currentIdeName.ForeColor = Color.Maroon;
			this.lbl_currentIdeName.Location = new Point(99, 7);
			this.lbl_currentIdeName.Name = "lbl_currentIdeName";
			this.lbl_currentIdeName.Size = new Size(117, 16);
			this.lbl_currentIdeName.TabIndex = 7;
			this.lbl_currentIdeName.Text = "Visual Studio 2008";
			this.lbl_AtmelStudioTip.AutoSize = true;
			this.lbl_AtmelStudioTip.Font = new Font("Microsoft Sans Serif", 8.25f, FontStyle.Italic, GraphicsUnit.Point, 0);
			this.lbl_AtmelStudioTip.Location = new Point(22, 235);
			this.lbl_AtmelStudioTip.Name = "lbl_AtmelStudioTip";
			this.lbl_AtmelStudioTip.Size = new Size(477, 13);
			this.lbl_AtmelStudioTip.TabIndex = 12;
			this.lbl_AtmelStudioTip.Text = "Atmel Studio users need to run this tool from within the ide. Tools>Visual Micro>Reset User Interface";
			base.AutoScaleDimensions = new SizeF(6f, 13f);
			base.AutoScaleMode = AutoScaleMode.Font;
			base.ClientSize = new Size(518, 257);
			base.Controls.Add(this.lbl_AtmelStudioTip);
			base.Controls.Add(this.currentIdePanel);
			base.Controls.Add(this.PanelGeneralResets);
			base.Controls.Add(this.titlePanel);
			base.Controls.Add(this.lbl_UsageTip);
			base.MaximizeBox = false;
			base.Name = "Configurator";
			this.Text = "Visual Micro | User Interface Tools";
			base.Load += new EventHandler(this.Configurator_Load);
			this.titlePanel.ResumeLayout(false);
			this.titlePanel.PerformLayout();
			this.PanelGeneralResets.ResumeLayout(false);
			this.PanelGeneralResets.PerformLayout();
			this.currentIdePanel.ResumeLayout(false);
			this.currentIdePanel.PerformLayout();
			base.ResumeLayout(false);
			base.PerformLayout();
		}
	}
}
