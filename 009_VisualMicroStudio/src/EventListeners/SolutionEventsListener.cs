namespace Visual.Micro.Studio.EventListeners
{
    using System;
    using Microsoft.VisualStudio;
    using Microsoft.VisualStudio.Shell;
    using Microsoft.VisualStudio.Shell.Interop;

    /// <summary>
    /// Tells the package when a solution has opened (OnSolutionOpening) and when a project is added
    /// to the open solution (OnProjectOpening), from the shell's solution events.
    /// </summary>
    public sealed class SolutionEventsListener : IVsSolutionEvents, IDisposable
    {
        private IVsSolution _solution;
        private uint _cookie;

        public event Action OnSolutionOpening;
        public event Action OnProjectOpening;

        public SolutionEventsListener()
        {
            _solution = Package.GetGlobalService(typeof(SVsSolution)) as IVsSolution;
            _solution?.AdviseSolutionEvents(this, out _cookie);
        }

        public void Dispose()
        {
            if (_solution != null && _cookie != 0)
                _solution.UnadviseSolutionEvents(_cookie);
            _solution = null;
            _cookie = 0;
        }

        public int OnAfterOpenSolution(object pUnkReserved, int fNewSolution)
        {
            OnSolutionOpening?.Invoke();
            return VSConstants.S_OK;
        }

        // Projects opened with their solution are covered by OnAfterOpenSolution; only a project
        // added to the open solution (fAdded) is reported on its own.
        public int OnAfterOpenProject(IVsHierarchy pHierarchy, int fAdded)
        {
            if (fAdded != 0)
                OnProjectOpening?.Invoke();
            return VSConstants.S_OK;
        }

        public int OnQueryCloseProject(IVsHierarchy pHierarchy, int fRemoving, ref int pfCancel) => VSConstants.S_OK;
        public int OnBeforeCloseProject(IVsHierarchy pHierarchy, int fRemoved) => VSConstants.S_OK;
        public int OnAfterLoadProject(IVsHierarchy pStubHierarchy, IVsHierarchy pRealHierarchy) => VSConstants.S_OK;
        public int OnQueryUnloadProject(IVsHierarchy pRealHierarchy, ref int pfCancel) => VSConstants.S_OK;
        public int OnBeforeUnloadProject(IVsHierarchy pRealHierarchy, IVsHierarchy pStubHierarchy) => VSConstants.S_OK;
        public int OnQueryCloseSolution(object pUnkReserved, ref int pfCancel) => VSConstants.S_OK;
        public int OnBeforeCloseSolution(object pUnkReserved) => VSConstants.S_OK;
        public int OnAfterCloseSolution(object pUnkReserved) => VSConstants.S_OK;
    }
}
