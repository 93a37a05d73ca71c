namespace MultiPlotVisualization
{
   partial class SettingChannels
   {
      private System.ComponentModel.IContainer components = null;

      protected override void Dispose(bool disposing)
      {
         if (disposing && (components != null))
         {
            components.Dispose();
         }
         base.Dispose(disposing);
      }

      #region Component Designer generated code

      private void InitializeComponent()
      {
         this.components = new System.ComponentModel.Container();
         System.Windows.Forms.DataGridViewCellStyle sourceCellStyle = new System.Windows.Forms.DataGridViewCellStyle();
         this.labelCurvesHint = new System.Windows.Forms.Label();
         this.labelCurves = new System.Windows.Forms.Label();
         this.labelChart = new System.Windows.Forms.Label();
         this.CurveGrid = new System.Windows.Forms.DataGridView();
         this.CurveSource = new System.Windows.Forms.DataGridViewTextBoxColumn();
         this.CurveName = new System.Windows.Forms.DataGridViewTextBoxColumn();
         this.LineTicks = new System.Windows.Forms.DataGridViewButtonColumn();
         this.CurveColor = new System.Windows.Forms.DataGridViewButtonColumn();
         this.Chart1 = new System.Windows.Forms.DataGridViewCheckBoxColumn();
         this.Chart2 = new System.Windows.Forms.DataGridViewCheckBoxColumn();
         this.Chart3 = new System.Windows.Forms.DataGridViewCheckBoxColumn();
         this.Chart4 = new System.Windows.Forms.DataGridViewCheckBoxColumn();
         this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
         ((System.ComponentModel.ISupportInitialize)(this.CurveGrid)).BeginInit();
         this.SuspendLayout();
         // 
         // labelCurvesHint
         // 
         this.labelCurvesHint.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
         this.labelCurvesHint.AutoSize = true;
         this.labelCurvesHint.Location = new System.Drawing.Point(-3, 214);
         this.labelCurvesHint.Name = "labelCurvesHint";
         this.labelCurvesHint.Size = new System.Drawing.Size(388, 20);
         this.labelCurvesHint.TabIndex = 14;
         this.labelCurvesHint.Text = "Curve appear as soon as the first data point was received.";
         // 
         // labelCurves
         // 
         this.labelCurves.Location = new System.Drawing.Point(-3, 0);
         this.labelCurves.Name = "labelCurves";
         this.labelCurves.Size = new System.Drawing.Size(83, 23);
         this.labelCurves.TabIndex = 13;
         this.labelCurves.Text = "Curves:";
         this.labelCurves.TextAlign = System.Drawing.ContentAlignment.BottomLeft;
         // 
         // labelChart
         // 
         this.labelChart.Location = new System.Drawing.Point(293, 0);
         this.labelChart.Name = "labelChart";
         this.labelChart.Size = new System.Drawing.Size(83, 23);
         this.labelChart.TabIndex = 12;
         this.labelChart.Text = "--Chart--";
         this.labelChart.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
         this.labelChart.Visible = false;
         // 
         // CurveGrid
         // 
         this.CurveGrid.AllowUserToAddRows = false;
         this.CurveGrid.AllowUserToDeleteRows = false;
         this.CurveGrid.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
            | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
         this.CurveGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
         this.CurveGrid.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.CurveSource,
            this.CurveName,
            this.LineTicks,
            this.CurveColor,
            this.Chart1,
            this.Chart2,
            this.Chart3,
            this.Chart4});
         this.CurveGrid.Location = new System.Drawing.Point(0, 26);
         this.CurveGrid.MultiSelect = false;
         this.CurveGrid.Name = "CurveGrid";
         this.CurveGrid.RowHeadersVisible = false;
         this.CurveGrid.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.False;
         this.CurveGrid.Size = new System.Drawing.Size(439, 182);
         this.CurveGrid.TabIndex = 9;
         this.CurveGrid.CellClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.CurveGrid_CellClick);
         this.CurveGrid.CellContentClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.CurveGrid_CellContentClick);
         this.CurveGrid.CellPainting += new System.Windows.Forms.DataGridViewCellPaintingEventHandler(this.CurveGrid_CellPaint);
         this.CurveGrid.MouseMove += new System.Windows.Forms.MouseEventHandler(this.CurveGrid_MouseMove);
         // 
         // CurveSource
         // 
         this.CurveSource.DataPropertyName = "CurveId";
         sourceCellStyle.ForeColor = System.Drawing.Color.DimGray;
         sourceCellStyle.SelectionBackColor = System.Drawing.Color.LightGray;
         sourceCellStyle.SelectionForeColor = System.Drawing.Color.DimGray;
         this.CurveSource.DefaultCellStyle = sourceCellStyle;
         this.CurveSource.HeaderText = "Source";
         this.CurveSource.Name = "CurveSource";
         this.CurveSource.ReadOnly = true;
         this.CurveSource.Resizable = System.Windows.Forms.DataGridViewTriState.False;
         this.CurveSource.ToolTipText = "The name you gave the curve in the @Plot expression";
         // 
         // CurveName
         // 
         this.CurveName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
         this.CurveName.DataPropertyName = "CurveDisplayName";
         this.CurveName.HeaderText = "Name";
         this.CurveName.Name = "CurveName";
         this.CurveName.Resizable = System.Windows.Forms.DataGridViewTriState.False;
         this.CurveName.ToolTipText = "The name you give to this curve in the chart";
         // 
         // LineTicks
         // 
         this.LineTicks.DataPropertyName = "CurveLineTicks";
         this.LineTicks.FillWeight = 70F;
         this.LineTicks.HeaderText = "Tick Marks";
         this.LineTicks.Name = "LineTicks";
         this.LineTicks.Resizable = System.Windows.Forms.DataGridViewTriState.False;
         this.LineTicks.ToolTipText = "Selects tick marks at data points";
         this.LineTicks.Width = 70;
         // 
         // CurveColor
         // 
         this.CurveColor.DataPropertyName = "CurveColor";
         this.CurveColor.FillWeight = 70F;
         this.CurveColor.HeaderText = "Color";
         this.CurveColor.Name = "CurveColor";
         this.CurveColor.Resizable = System.Windows.Forms.DataGridViewTriState.False;
         this.CurveColor.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic;
         this.CurveColor.ToolTipText = "The curve\'s color";
         this.CurveColor.Width = 70;
         // 
         // Chart1
         // 
         this.Chart1.DataPropertyName = "ChartAssignment0";
         this.Chart1.HeaderText = "1";
         this.Chart1.Name = "Chart1";
         this.Chart1.Resizable = System.Windows.Forms.DataGridViewTriState.False;
         this.Chart1.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic;
         this.Chart1.ToolTipText = "Shows this curve in chart 1";
         this.Chart1.Visible = false;
         this.Chart1.Width = 20;
         // 
         // Chart2
         // 
         this.Chart2.DataPropertyName = "ChartAssignment1";
         this.Chart2.HeaderText = "2";
         this.Chart2.Name = "Chart2";
         this.Chart2.Resizable = System.Windows.Forms.DataGridViewTriState.False;
         this.Chart2.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic;
         this.Chart2.ToolTipText = "Shows this curve in chart 2";
         this.Chart2.Visible = false;
         this.Chart2.Width = 20;
         // 
         // Chart3
         // 
         this.Chart3.DataPropertyName = "ChartAssignment2";
         this.Chart3.HeaderText = "3";
         this.Chart3.Name = "Chart3";
         this.Chart3.Resizable = System.Windows.Forms.DataGridViewTriState.False;
         this.Chart3.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic;
         this.Chart3.ToolTipText = "Shows this curve in chart 3";
         this.Chart3.Visible = false;
         this.Chart3.Width = 20;
         // 
         // Chart4
         // 
         this.Chart4.DataPropertyName = "ChartAssignment3";
         this.Chart4.HeaderText = "4";
         this.Chart4.Name = "Chart4";
         this.Chart4.Resizable = System.Windows.Forms.DataGridViewTriState.False;
         this.Chart4.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic;
         this.Chart4.ToolTipText = "Shows this curve in chart 4";
         this.Chart4.Visible = false;
         this.Chart4.Width = 20;
         // 
         // toolTip1
         // 
         this.toolTip1.IsBalloon = true;
         // 
         // SettingChannels
         // 
         this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit;
         this.Controls.Add(this.labelCurvesHint);
         this.Controls.Add(this.labelCurves);
         this.Controls.Add(this.labelChart);
         this.Controls.Add(this.CurveGrid);
         this.Font = new System.Drawing.Font("Segoe UI", 9F);
         this.Margin = new System.Windows.Forms.Padding(3, 4, 3, 4);
         this.Name = "SettingChannels";
         this.Size = new System.Drawing.Size(439, 248);
         this.Load += new System.EventHandler(this.SettingChannels_Load);
         ((System.ComponentModel.ISupportInitialize)(this.CurveGrid)).EndInit();
         this.ResumeLayout(false);
         this.PerformLayout();
      }

      #endregion

      private System.Windows.Forms.DataGridView CurveGrid;
      private System.Windows.Forms.Label labelChart;
      private System.Windows.Forms.Label labelCurves;
      private System.Windows.Forms.Label labelCurvesHint;
      private System.Windows.Forms.ToolTip toolTip1;
      private System.Windows.Forms.DataGridViewTextBoxColumn CurveSource;
      private System.Windows.Forms.DataGridViewTextBoxColumn CurveName;
      private System.Windows.Forms.DataGridViewButtonColumn LineTicks;
      private System.Windows.Forms.DataGridViewButtonColumn CurveColor;
      private System.Windows.Forms.DataGridViewCheckBoxColumn Chart1;
      private System.Windows.Forms.DataGridViewCheckBoxColumn Chart2;
      private System.Windows.Forms.DataGridViewCheckBoxColumn Chart3;
      private System.Windows.Forms.DataGridViewCheckBoxColumn Chart4;
   }
}
