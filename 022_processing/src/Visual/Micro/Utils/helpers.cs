using System;
using System.Resources;

namespace Visual.Micro.Utils
{
    class CodeTextManipluation
    {
        // Function to remove C comments
        public static bool stripComments(ref string sIn)
        {
            // Uses the state-machine stripper. oldstripComments is not used by this path.
            return CodeTextCommentStripper.cppCommentStripper(ref sIn);
        }

        // Function to remove C comments
        public static bool oldstripComments(ref string sIn)
        {
            // Handles line comments first, then blanks out block comments in place. An
            // unterminated block shows a message and returns false.
            if (sIn.IndexOf("//") > -1)
            {
                //assumeing end of line comments cannot possible use block comment!
                string[] Lines = sIn.Split('\n');
                System.IO.StringWriter result = new System.IO.StringWriter();
                int n = 0;
                foreach (string line in Lines)
                {
                    string linetemp = line.TrimEnd();
                    int index = linetemp.IndexOf("//");
                    int endBraceIndex = linetemp.IndexOf("*/");
                    if (!(endBraceIndex > index)) //we havent found the end of a block comment in this line. therefore we can process the comments as normal
                    {
                        // A whole-line comment becomes a single space so the line count stays the
                        // same.
                        if (linetemp.IndexOf("//") == 0)
                            linetemp = " ";  //leave it so that it retains the same line position
                        if (linetemp.IndexOf("//") > -1)
                            linetemp = linetemp.Substring(0, linetemp.IndexOf("//"));
                    }
                    result.Write(linetemp);
                    if (n < Lines.Length - 1)
                        result.Write("\n");
                    n++;

                }
                sIn = result.ToString();
            }
             

            int startPos = -1;
            int endPos = -1;

            // Each block comment is overwritten with spaces of the same line lengths, keeping the
            // line and column of the code after it.
            startPos = sIn.IndexOf("/*"); //will remove all block comments first 
            while(startPos >-1)
            {
                endPos = sIn.IndexOf("*/");
                if (endPos == -1)
                {
                    System.Windows.Forms.MessageBox.Show("Northwind IDE Debug: Unterminated comment in program source "+ sIn);
                    return false;
                }
                string s = sIn.Substring(startPos, endPos + 1 - (startPos - 1));
                string[] Lines = s.Split('\n');
                System.IO.StringWriter result = new System.IO.StringWriter();
                int n = 0;
                foreach (string line in Lines)
                {                   
                   
                        //leave it so that it retains the same line position
                        string replacementline = " ";
                        // PadLeft never shortens, so an empty line inside the comment becomes one
                        // space.
                        replacementline = replacementline.PadLeft(line.Length, ' ');
                        result.Write(replacementline);
                    
                    if (n < Lines.Length - 1)
                        result.Write("\n");
                    n++;

                }
                // Replace changes every identical copy of this comment text, not only this one.
                sIn = sIn.Replace(s, result.ToString());
                startPos = sIn.IndexOf("/*");
            }



            return true;
        }
    }


    class CodeTextCommentStripper
    {
        // Function to remove C comments
        internal static bool cppCommentStripper(ref string inputText)
        {
            System.IO.StringWriter result = new System.IO.StringWriter();

            // A '\n' is written after every line, the last one included, so the output gains a
            // trailing newline.
            string[] Lines = inputText.Split('\n');
            bool inMultiLineComment = false;
            for (int i = 0; i < Lines.Length; i++)
            {
                // Only the block-comment state carries into the next line.
                inMultiLineComment = cppLineCommentStripper(ref Lines[i], result, inMultiLineComment);
                result.Write("\n");
            }
            inputText = result.ToString();
            return true;

        }

        private enum states { code, slash, star1, star2, singleLineComment, multiLineComment, stringLiteral, escape };
        /**
        * returns <code>true</code> if the next line of input would also occur
        * within a multi-line comment.
        *
        * pump out the non-comment parts of the line to output.
        */
        private static bool cppLineCommentStripper(ref string inputTextLine, System.IO.StringWriter output, bool inMultiLineComment)
        {
            // Strings and // comments never carry across lines. Only an open block comment does.
            states state = (states)(inMultiLineComment ? states.multiLineComment : states.code);


            for (int i = 0; i < inputTextLine.Length; i++)
            {
                char c = inputTextLine[i];
                switch (state)
                {
                    case states.code:
                        switch (c)
                        {
                            case '/':
                                state = CodeTextCommentStripper.states.slash;
                                break;
                            case '"':
                                state = CodeTextCommentStripper.states.stringLiteral;
                                output.Write(c);
                                break;
                            default:
                                output.Write(c);
                                break;
                        } // end switch
                        break;
                    // A "/" followed by another char is written back with that char. A "/" that
                    // ends the line is dropped.
                    case states.slash:
                        switch (c)
                        {
                            case '*':
                                state = CodeTextCommentStripper.states.star1;
                                break;
                            case '/':
                                state = CodeTextCommentStripper.states.singleLineComment;
                                break;
                            default:
                                state = CodeTextCommentStripper.states.code;
                                output.Write('/');
                                output.Write(c);
                                break;
                        } // end switch
                        break;

                    case states.star1:
                        if (c == '*')
                            state = CodeTextCommentStripper.states.star2;
                        else
                            state = CodeTextCommentStripper.states.multiLineComment;
                        break;

                    case states.star2:
                        if (c == '/')
                            state = CodeTextCommentStripper.states.code;
                        else if (c == '*')
                            state = CodeTextCommentStripper.states.star2;
                        else
                            state = CodeTextCommentStripper.states.multiLineComment;
                        break;
                    // Reached once a char follows "//". The rest of the line is discarded and the
                    // next line starts as code.
                    case states.singleLineComment:
                        return false;  //ignore EOL comments
                    case states.multiLineComment:
                        if (c == '*')
                            state = CodeTextCommentStripper.states.star2;
                        break;
                    // Comment markers inside quotes are copied as text.
                    case states.stringLiteral:
                        switch (c)
                        {
                            case '"':
                                state = CodeTextCommentStripper.states.code;
                                break;
                            case '\\':
                                state = CodeTextCommentStripper.states.escape;
                                break;
                        } // end switch
                        output.Write(c);
                        break;

                    // The char after a backslash is copied without ending the string, so \" stays
                    // inside it.
                    case states.escape:
                        state = CodeTextCommentStripper.states.stringLiteral;
                        output.Write(c);
                        break;
                } // end switch
            } // end for

            return state == CodeTextCommentStripper.states.multiLineComment
                || state == CodeTextCommentStripper.states.star1
                || state == CodeTextCommentStripper.states.star2;
        } // end cppComments
    }
}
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
        public SoftwareTermsConditions()
        {
            InitializeComponent();
        }

        public string txtLicKey
        {
            get { return txtLicenseKey.Text; }
        }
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
