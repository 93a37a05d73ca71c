using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Visual.Micro.Debugger.Extensions;

namespace VisualizationExamples
{
	public class AnalogGraphWindow : MicroDebugDataVisualizationControlBase
	{
		private Brush brBack;
		private Color textCol;
		private Color backCol;

		private AnalogGraphControl analogGraph;

		void initTheme()
		{
			// Without a runtime package the window falls back to gray, keeps its current ForeColor
			// and passes no package to the graph.
			if (VMRuntimePackage != null)
			{
				textCol = VMRuntimePackage.ThemeColorText;
				backCol = VMRuntimePackage.ThemeColorBarBackground;
				BackColor = backCol;
				ForeColor = textCol;
				analogGraph.VMRuntimePackage = VMRuntimePackage;
			}
			else
			{
				BackColor = Color.Gray;
			}
			// Built after BackColor is settled, so the brush matches whichever branch ran.
			brBack = new SolidBrush(BackColor);
		}

		public AnalogGraphWindow()
		{
			InitializeComponent();

			// Attached only after InitializeComponent, since both handlers use
			// analogGraph, which it creates.
			OnDebugStateChanged += new DebugStateChanged(onDebugStateChanged);
			OnDataExpressionValuesChanged += new ExpressionValuesChanged(onExpressionValuesChanged);
		}


		private void onExpressionValuesChanged(object sender, ExpressionValuesChangedArgs e)
		{
			analogGraph.SetData(e);
		}

		private void onDebugStateChanged(object sender, DebugStateChangedArgs e)
		{
			switch (e.DebuggerState)
			{
				// Only a session start is handled; every other state is ignored.
				case MicroDebuggerStates.DebugStart:
					{
						initTheme();
						analogGraph.ResetData();
					}
					break;
			}
		}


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

		#region Windows Designer generated code

		/// <summary> 
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components = null;

		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.analogGraph = new VisualizationExamples.AnalogGraphControl();
			this.SuspendLayout();
			// 
			// analogGraph
			// 
			this.analogGraph.Dock = System.Windows.Forms.DockStyle.Fill;
			this.analogGraph.Location = new System.Drawing.Point(0, 0);
			this.analogGraph.Name = "analogGraph";
			this.analogGraph.Size = new System.Drawing.Size(273, 169);
			this.analogGraph.TabIndex = 0;
			// 
			// AnalogGraphWindow
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(273, 169);
			this.Controls.Add(this.analogGraph);
			this.Name = "AnalogGraphWindow";
			this.Text = "AnalogGraphWindow";
			this.ResumeLayout(false);

		}

		#endregion
	}
}
