// Stand-in for System.Windows.Application of WPF's PresentationFramework (not in Mono).
// Called member only: Visual Studio's ThreadHelper asks for Application.Current to find the UI
// thread's dispatcher; no WPF application runs here, so it is null.
namespace System.Windows
{
    public class Application : System.Windows.Threading.DispatcherObject
    {
        public static Application Current => null;
    }
}
