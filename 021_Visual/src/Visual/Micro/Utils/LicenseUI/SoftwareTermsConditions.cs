/*
 * A WinForms user control that shows terms text above an acceptance check box, with a licence key
 * box and label below it. The designer code starts the key box and label disabled, matching the
 * unticked box, and the CheckedChanged handler switches both with the tick. The hosting form reads
 * the key, the acceptance state and the proxy, version and expiry properties; none of them is
 * checked here.
 */
using System;

namespace Visual.Micro.Utils.LicenseUI
{

    /// <summary>
    /// Terms panel whose licence key box and label are enabled only while the acceptance box is
    /// ticked.
    /// </summary>
    public class SoftwareTermsConditions : System.Windows.Forms.UserControl
    {
        private System.Windows.Forms.CheckBox cbUserHadReadConditions;
        private System.Windows.Forms.TextBox txtLicenseKey;
        private System.Windows.Forms.Label lblLicenseKey;
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.RichTextBox DebugLicenseIntro;
        private System.Windows.Forms.WebBrowser webBrowser1;
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Layout is suspended while the controls are created and docked, and resumed only after
        /// all of them are added. The terms text comes from the control's resource file under the
        /// key DebugLicenseIntro.Text.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(SoftwareTermsConditions));
            this.cbUserHadReadConditions = new System.Windows.Forms.CheckBox();
            this.txtLicenseKey = new System.Windows.Forms.TextBox();
            this.lblLicenseKey = new System.Windows.Forms.Label();
            this.panel1 = new System.Windows.Forms.Panel();
            this.webBrowser1 = new System.Windows.Forms.WebBrowser();
            this.DebugLicenseIntro = new System.Windows.Forms.RichTextBox();
            this.panel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // cbUserHadReadConditions
            // 
            this.cbUserHadReadConditions.AutoSize = true;
            this.cbUserHadReadConditions.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.cbUserHadReadConditions.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.cbUserHadReadConditions.Location = new System.Drawing.Point(0, 194);
            this.cbUserHadReadConditions.Name = "cbUserHadReadConditions";
            this.cbUserHadReadConditions.Size = new System.Drawing.Size(446, 17);
            this.cbUserHadReadConditions.TabIndex = 1;
            this.cbUserHadReadConditions.Text = "I have read, understood and accept this disclaimer";
            this.cbUserHadReadConditions.UseVisualStyleBackColor = true;
            this.cbUserHadReadConditions.CheckedChanged += new System.EventHandler(this.cbUserHadReadConditions_CheckedChanged);
            // 
            // txtLicenseKey
            // 
            this.txtLicenseKey.Enabled = false;
            this.txtLicenseKey.Location = new System.Drawing.Point(3, 248);
            this.txtLicenseKey.Name = "txtLicenseKey";
            this.txtLicenseKey.Size = new System.Drawing.Size(447, 20);
            this.txtLicenseKey.TabIndex = 2;
            // 
            // lblLicenseKey
            // 
            this.lblLicenseKey.AutoSize = true;
            this.lblLicenseKey.Enabled = false;
            this.lblLicenseKey.Location = new System.Drawing.Point(1, 226);
            this.lblLicenseKey.Name = "lblLicenseKey";
            this.lblLicenseKey.Size = new System.Drawing.Size(354, 13);
            this.lblLicenseKey.TabIndex = 3;
            this.lblLicenseKey.Text = "Please enter your license key and click the \'Activate\' button, or start a trial";
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.webBrowser1);
            this.panel1.Controls.Add(this.DebugLicenseIntro);
            this.panel1.Controls.Add(this.cbUserHadReadConditions);
            this.panel1.Location = new System.Drawing.Point(4, 3);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(446, 211);
            this.panel1.TabIndex = 5;
            // 
            // webBrowser1
            // 
            this.webBrowser1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.webBrowser1.Location = new System.Drawing.Point(0, 0);
            this.webBrowser1.MinimumSize = new System.Drawing.Size(20, 20);
            this.webBrowser1.Name = "webBrowser1";
            this.webBrowser1.ScriptErrorsSuppressed = true;
            this.webBrowser1.Size = new System.Drawing.Size(446, 194);
            this.webBrowser1.TabIndex = 2;
            this.webBrowser1.Url = new System.Uri("http://shop.example/shop/inplace-cart.html?ver=1309", System.UriKind.Absolute);
            // 
            // DebugLicenseIntro
            // 
            this.DebugLicenseIntro.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.DebugLicenseIntro.Dock = System.Windows.Forms.DockStyle.Fill;
            this.DebugLicenseIntro.Location = new System.Drawing.Point(0, 0);
            this.DebugLicenseIntro.Name = "DebugLicenseIntro";
            this.DebugLicenseIntro.ReadOnly = true;
            this.DebugLicenseIntro.Size = new System.Drawing.Size(446, 194);
            this.DebugLicenseIntro.TabIndex = 0;
            this.DebugLicenseIntro.Text = resources.GetString("DebugLicenseIntro.Text");
            // 
            // SoftwareTermsConditions
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.panel1);
            this.Controls.Add(this.lblLicenseKey);
            this.Controls.Add(this.txtLicenseKey);
            this.Name = "SoftwareTermsConditions";
            this.Size = new System.Drawing.Size(454, 272);
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        private System.ComponentModel.IContainer components = null;
        /// <summary>
        /// InitializeComponent must run first, because every property below that touches a control
        /// would otherwise meet a null field.
        /// </summary>
        public SoftwareTermsConditions()
        {
            InitializeComponent();
        }

        public string txtLicKey
        {
            get { return txtLicenseKey.Text; }
            set { txtLicenseKey.Text = value; }
        }

        // Proxy through which the licence server is reached.
        public string ProxyUrl { get; set; } = "";
        public string ProxyName { get; set; } = "";
        public string txtProxyPass { get; set; } = "";

        // A newer release offered by the page, how old a download may be before it is fetched
        // again, and whether this version has expired (today has reached MustUpgradeBy, as the
        // add-in's own expiry check).
        public string newVerUrl { get; set; } = "";
        public int reDownloadAgeDays { get; set; }
        public bool IsExp => DateTime.Today >= TorneZaAPI.SketchBase.MustUpgradeBy;
        /// <summary>
        /// Read live from the check box each time; the host gets no event when it changes.
        /// </summary>
        public bool DisclaimerAccepted
        {
            get { return cbUserHadReadConditions.Checked; }
        }

        private void textBox1_TextChanged(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// Unticking disables the key box but keeps its text, and txtLicKey still returns it.
        /// </summary>
        private void cbUserHadReadConditions_CheckedChanged(object sender, EventArgs e)
        {
            if (cbUserHadReadConditions.Checked)
            {
                txtLicenseKey.Enabled = true;
                lblLicenseKey.Enabled = true;
            }
            else
            {
                txtLicenseKey.Enabled = false;
                lblLicenseKey.Enabled = false;
            }
        }
    }
}
