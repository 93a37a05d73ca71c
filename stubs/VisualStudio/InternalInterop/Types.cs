// Stand-in for Visual Studio's Microsoft.Internal.VisualStudio.Interop (ships with Visual Studio
// only): the types the shell framework names on the paths the package takes (option page, UI
// contexts, feature flags). The shell stand-in offers none of these services, so the framework
// takes its plain paths (the option page keeps its settings in the registry).
using System;
using Microsoft.VisualStudio.Shell.Interop;

namespace Microsoft.Internal.VisualStudio.Shell.Interop
{
    [System.Runtime.InteropServices.Guid("2E4D4F66-7F3B-4D6C-9F34-2D8A0F9B1E01")]
    public interface SVsUnifiedSettingsManager { }

    [System.Runtime.InteropServices.Guid("2E4D4F66-7F3B-4D6C-9F34-2D8A0F9B1E02")]
    public interface SVsUnifiedSettingsMetadata { }

    [System.Runtime.InteropServices.Guid("2E4D4F66-7F3B-4D6C-9F34-2D8A0F9B1E03")]
    public interface SVsFeatureFlags { }

    public interface IVsFeatureFlags
    {
        bool IsFeatureEnabled(string name, bool defaultValue);
    }

    public interface IVsProfileLazyImportControl
    {
        void CompletePendingLazyImportsForLoadedPackages();
    }

    public struct ContextStateInfo
    {
        public Guid Context;
        public UIContextState State;
    }

    public delegate void UnderLockCallback(ContextStateInfo[] states);

    public interface IVsUIContextManagerPrivate
    {
        void InvokeCallbackUnderLock(Guid[] contexts, UnderLockCallback callback);
    }
}
