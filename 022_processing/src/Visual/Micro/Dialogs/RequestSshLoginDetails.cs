/*
 * Shows a modal task dialog that asks for the password of a named SSH host. A text box serves as
 * the dialog's custom control, with OK and Cancel buttons, and the method returns whatever was
 * typed.
 */
namespace Visual.Micro.Dialogs
{
	using System.Threading;
	using System.Windows.Forms;
	using System.Xml.Serialization;

	public class RequestSshLoginDetails
	{

       public static string  OpenDialogPromptUserPassword(string sHostName)
		{ 
		

			TextBox p	= new TextBox();
			p.Name			= "pwd";
				
			Visual.Micro.vTaskDialog.Forms.VDialog vbi	= new Visual.Micro.vTaskDialog.Forms.VDialog();
			vbi.WindowTitle					= "Visual Micro - Ssh Authentication";
			vbi.MainInstruction				= "Enter the password for '" + sHostName + "'";
			vbi.MainIcon					= Visual.Micro.vTaskDialog.Forms.VDialogIcon.Shield ;
			vbi.CustomControl				= p;
			vbi.Content						= "The remote server requires a password.";
			p.Focus();
			
			vbi.Buttons						= new Visual.Micro.vTaskDialog.Forms.VDialogButton []{new  Visual.Micro.vTaskDialog.Forms.VDialogButton(Visual.Micro.vTaskDialog.Forms.VDialogResult.Ok),new Visual.Micro.vTaskDialog.Forms.VDialogButton(Visual.Micro.vTaskDialog.Forms.VDialogResult.Cancel)}  ;
			vbi.MainIcon					= Visual.Micro.vTaskDialog.Forms.VDialogIcon.Lock;
			vbi.DefaultButton				= Visual.Micro.vTaskDialog.Forms.VDialogDefaultButton.Ok;
			vbi.CustomControl.Focus();

			// Cancel returns an empty string, so a caller cannot tell a cancel from an empty
			// password. Any other result, including OK, returns the text box contents.
			if (vbi.Show()	== Visual.Micro.vTaskDialog.Forms.VDialogResult.Cancel)
				return "";
			else
				return p.Text ;

			
		}


	}


}
