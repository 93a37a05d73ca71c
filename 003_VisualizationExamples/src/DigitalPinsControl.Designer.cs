namespace VisualizationExamples
{
    partial class DigitalPinsControl
    {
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

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.UIRefreshTimer = new System.Windows.Forms.Timer(this.components);
            this.SuspendLayout();
            // 
            // UIRefreshTimer
            // 
            this.UIRefreshTimer.Interval = 120;
            this.UIRefreshTimer.Tick += new System.EventHandler(this.UIRefreshTimer_Tick);
            // 
            // DigitalPinsControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.SystemColors.Window;
            this.Name = "DigitalPinsControl";
            this.Size = new System.Drawing.Size(280, 60);
            this.Paint += new System.Windows.Forms.PaintEventHandler(this.MicroDebugDigitalPinVisualizer_Paint);
            this.Resize += new System.EventHandler(this.DigitalPinsControl_Resize);
            this.ResumeLayout(false);
            this.Click += new System.EventHandler(this.DigitalPinsControl_Click);

        }

        #endregion

        private System.Windows.Forms.Timer UIRefreshTimer;

    }
}
