// Stand-in for the outside CefSharp browser library: the DevTools debugger namespace. The program names it in using
// lines but uses nothing from it; a namespace exists only through a type, so it holds this one, which does nothing.
namespace CefSharp.DevTools.Debugger
{
    public sealed class DebuggerClient
    {
        private DebuggerClient()
        {
        }
    }
}
