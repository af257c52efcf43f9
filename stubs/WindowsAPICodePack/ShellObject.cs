// Stand-in for the outside Windows API Code Pack shell library (Microsoft.WindowsAPICodePack.Shell). The Windows shell
// property system is not on this platform: IsPlatformSupported says so, and opening a shell object refuses.
using System;

namespace Microsoft.WindowsAPICodePack.Shell
{
    public abstract class ShellObject
    {
        internal ShellObject()
        {
        }

        public static bool IsPlatformSupported
        {
            get { return false; }
        }

        public ShellProperties Properties
        {
            get { throw new PlatformNotSupportedException("The Windows shell property system is not available on this platform."); }
        }
    }

    public class ShellFile : ShellObject
    {
        private ShellFile()
        {
        }

        public static ShellFile FromFilePath(string path)
        {
            throw new PlatformNotSupportedException("The Windows shell is not available on this platform.");
        }
    }

    public class ShellProperties
    {
        private ShellProperties()
        {
        }

        public PropertySystem System { get; }

        public class PropertySystem
        {
            private PropertySystem()
            {
            }

            public ShellProperty<string> Title { get; }
        }
    }

    public class ShellProperty<T>
    {
        private ShellProperty()
        {
        }

        public T Value
        {
            get { throw new PlatformNotSupportedException("The Windows shell property system is not available on this platform."); }
            set { throw new PlatformNotSupportedException("The Windows shell property system is not available on this platform."); }
        }
    }
}
