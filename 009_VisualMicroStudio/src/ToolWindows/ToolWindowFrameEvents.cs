namespace Visual.Micro.Studio.ToolWindows
{
    using Microsoft.VisualStudio;
    using Microsoft.VisualStudio.Shell.Interop;

    /// <summary>
    /// The view helper of a tool window made by CreateToolWindow2: receives the frame's
    /// notifications for the user control it shows. The control stays alive when the frame closes,
    /// so the add-in can show the same window again.
    /// </summary>
    public sealed class ToolWindowFrameEvents : IVsWindowFrameNotify3
    {
        private readonly IVsWindowFrame _frame;
        private readonly object _userControl;

        public ToolWindowFrameEvents(IVsWindowFrame frame, object userControl)
        {
            _frame = frame;
            _userControl = userControl;
        }

        public int OnClose(ref uint pgrfSaveOptions) => VSConstants.S_OK;
        public int OnShow(int fShow) => VSConstants.S_OK;
        public int OnMove(int x, int y, int w, int h) => VSConstants.S_OK;
        public int OnSize(int x, int y, int w, int h) => VSConstants.S_OK;
        public int OnDockableChange(int fDockable, int x, int y, int w, int h) => VSConstants.S_OK;
    }
}
