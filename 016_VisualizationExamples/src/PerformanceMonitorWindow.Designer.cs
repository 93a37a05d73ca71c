namespace VisualizationExamples
{
  partial class PerformanceMonitorWindow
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

    private void InitializeComponent()
    {
      this.memoryUsageGraph = new PerformanceMonitorControl();
      this.SuspendLayout();
      // 
      // memoryUsageGraph
      // 
      this.memoryUsageGraph.Dock = System.Windows.Forms.DockStyle.Fill;
      this.memoryUsageGraph.Location = new System.Drawing.Point(0, 0);
      this.memoryUsageGraph.Name = "memoryUsageGraph";
      this.memoryUsageGraph.Size = new System.Drawing.Size(273, 169);
      this.memoryUsageGraph.TabIndex = 0;
      // 
      // PerformanceMonitorWindow
      // 
      this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.ClientSize = new System.Drawing.Size(273, 169);
      this.Controls.Add(this.memoryUsageGraph);
      this.Name = "PerformanceMonitorWindow";
      this.Text = "Micro Performance Monitor";
      this.ResumeLayout(false);

    }

    private PerformanceMonitorControl memoryUsageGraph;
  }
}
