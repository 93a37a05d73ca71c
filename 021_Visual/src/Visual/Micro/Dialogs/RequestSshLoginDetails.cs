/*
 * Prompts the user for the SSH password of a named host in a modal task dialog whose custom
 * control is a masked text box. It returns the typed text, or an empty string when the user
 * cancels.
 */
using Newtonsoft.Json;
using System.Windows.Forms;
using Visual.Micro.vTaskDialog;
using Visual.Micro.Utils;
using Visual.Micro.TorneZaAPI;
using Visual.Micro.vTaskDialog.Forms;
using System.Collections.Concurrent;

namespace Visual.Micro.Dialogs
{
    public class RequestSshLoginDetails
    {

        public static string OpenDialogPromptUserPassword(string sHostName)
        {
            TextBox txtPassword = new TextBox();

            txtPassword.Name = "pwd";
            txtPassword.UseSystemPasswordChar = true;

            VDialog theDialog = new VDialog();

            theDialog.WindowTitle = "Visual Micro - Ssh Authentication";
            theDialog.MainInstruction = "Enter the password for '" + sHostName + "'";
            theDialog.MainIcon = VDialogIcon.Question;

            theDialog.CtlToFocus = txtPassword;
            theDialog.CustomControl = txtPassword;

            theDialog.Content = "The remote server requires a password.";
            theDialog.Buttons = new VDialogButton[]
            {
                new VDialogButton(VDialogResult.OK),
                new VDialogButton(VDialogResult.Cancel)
            };

            // This second assignment replaces the Question icon set above, so the dialog shows the
            // Shield icon.
            theDialog.MainIcon = VDialogIcon.Shield;
            theDialog.DefaultButton = VDialogDefaultButton.Button1;

            theDialog.CustomControl.Focus();

            theDialog.Owner = SketchBase.ParentWin32window;

            // Only Cancel yields an empty string, and any other result returns the box's text. An
            // empty password typed with OK therefore looks the same to the caller as a cancel.
            if (theDialog.Show() == VDialogResult.Cancel)
                return "";

            return txtPassword.Text;
        }
    }
}
