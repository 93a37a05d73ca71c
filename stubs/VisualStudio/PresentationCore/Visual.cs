// Stand-in for WPF's PresentationCore (not in Mono): the types the shell utilities' DpiAwareness
// names. No WPF visual is ever made here.
namespace System.Windows.Media
{
    public abstract class Visual : System.Windows.DependencyObject { }
}

namespace System.Windows
{
    public struct DpiScale
    {
        public DpiScale(double dpiScaleX, double dpiScaleY) { DpiScaleX = dpiScaleX; DpiScaleY = dpiScaleY; }
        public double DpiScaleX { get; }
        public double DpiScaleY { get; }
    }
}
