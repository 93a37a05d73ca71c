/*
 * Hosts the new-solution form as a Visual Studio tool window pane. The constructor builds a
 * MainViewModel and the NewArduinoSolution control and sets the control as the pane's content.
 * Once the shell creates the window, its frame is handed to the control so the form can close
 * itself, and disposing the pane closes that frame through the control.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows;
using Microsoft.VisualStudio.Shell;
using Microsoft.VisualStudio.Shell.Interop;

namespace Visual.Micro.WPFDialog
{
    /// <summary>
    /// This GUID is the identity under which the shell registers and finds this tool window type.
    /// </summary>
    [Guid("A7F92E80-AB3C-4B53-8D83-9D1B3F18D301")]
    public class NewArduinoToolWindow : ToolWindowPane
    {
        private readonly NewArduinoSolution control;

        public MainViewModel ViewModel { get; }

        public NewArduinoToolWindow() : base(null)
        {
            try
            {
                this.Caption = "New Arduino Portable Solution";

                // Pass ViewModel into the view (UserControl)
                ViewModel = new MainViewModel();

                control = new NewArduinoSolution(ViewModel);
                    
                this.Content = control;
            }
            catch (Exception caught)
            {
                Exception ex = caught.InnerException ?? caught;
                // Construction failures are rethrown with the inner exception's full text, so
                // errors from loading the MCU platform show up in the message.
                throw new Exception("NewArduinoToolWindow constructor failed: " + ex?.ToString());
            }
        }
        public NewArduinoSolution ThemedWindow
        {
            get { return control; }
        }
        public override void OnToolWindowCreated()
        {
            if (control != null)
            {
                // The frame only exists once the shell has created the window, which is why it is
                // passed here and not in the constructor.
                IVsWindowFrame frame = base.Frame as IVsWindowFrame;

                if (frame != null)
                {
                    control.SetWindowFrame(frame);
                }
            }
        }
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Closing goes through the control, which closes the frame on the main thread
                // without saving.
                control?.OnToolWindowClosing();
            }
            base.Dispose(disposing);
        }
    }
}
