using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Microsoft.VisualStudio.PlatformUI;

namespace Visual.Micro.WPFDialog
{
    /// <summary>
    /// Puts the Visual Studio theme's brushes into an element's resources under the Vm* keys the
    /// dialog's controls read (the system colours where no theme is present), and themes the element.
    /// </summary>
    public static class VsThemeHelper
    {
        public static void ApplyThemeResources(FrameworkElement element, bool followThemeChanges)
        {
            Set(element, "VmControlBackground", EnvironmentColors.ToolWindowBackgroundBrushKey, SystemColors.WindowBrush);
            Set(element, "VmControlText", EnvironmentColors.ToolWindowTextBrushKey, SystemColors.WindowTextBrush);
            Set(element, "VmControlBorder", EnvironmentColors.ToolWindowBorderBrushKey, SystemColors.ActiveBorderBrush);
            Set(element, "VmMouseOverBrush", EnvironmentColors.ToolWindowButtonHoverActiveBrushKey, SystemColors.ControlLightBrush);
            Set(element, "VmSelectionBrush", EnvironmentColors.SystemHighlightBrushKey, SystemColors.HighlightBrush);
            Set(element, "VmSelectionTextBrush", EnvironmentColors.SystemHighlightTextBrushKey, SystemColors.HighlightTextBrush);
            if (element is Control control)
            {
                control.SetResourceReference(Control.BackgroundProperty, "VmControlBackground");
                control.SetResourceReference(Control.ForegroundProperty, "VmControlText");
            }
            if (followThemeChanges)
            {
                VSColorTheme.ThemeChanged += e => ApplyThemeResources(element, false);
            }
        }

        private static void Set(FrameworkElement element, string key, object themeKey, Brush fallback)
        {
            element.Resources[key] = element.TryFindResource(themeKey) as Brush ?? fallback;
        }
    }
}
