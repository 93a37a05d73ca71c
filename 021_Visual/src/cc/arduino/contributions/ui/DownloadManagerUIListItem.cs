/*
 * Tree node that records errors keyed by their message. Errors is created empty on first access,
 * and clearErrorMessages sets it to null so the next access starts a fresh dictionary. AddError
 * uses Dictionary.Add, so adding the same key twice throws ArgumentException. getErrorMessages
 * returns the keys, not the exceptions' messages.
 */
namespace cc.arduino.contributions.ui {
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Windows.Forms;
    
    
    public class DownloadManagerUIListItem : System.Windows.Forms.TreeNode {
        
        private System.Collections.Generic.Dictionary<string, System.Exception> _errors;
        
        public System.Collections.Generic.Dictionary<string, System.Exception> Errors {
            get {
                if ((this._errors == null)) {
                    this._errors = new System.Collections.Generic.Dictionary<string, System.Exception>();
                }
                return this._errors;
            }
            set {
                this._errors = value;
            }
        }
        
        public void AddError(string s) {
            this.Errors.Add(s, new System.Exception(s));
        }
        
        public void AddError(string s, System.Exception ex) {
            this.Errors.Add(s, ex);
        }
        
        public string[] getErrorMessages() {
            return this.Errors.Keys.ToArray();
        }
        
        public void clearErrorMessages() {
            this.Errors = null;
        }
    }
}
