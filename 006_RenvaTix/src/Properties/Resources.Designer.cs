namespace RenvaTix.Properties
{
    /// <summary>
    /// Strongly typed access to the images of Properties/Resources.resx (blank placeholders of the
    /// program's own art: Application16, 24, 32 and 48).
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class Resources
    {
        private static global::System.Resources.ResourceManager resourceMan;

        private static global::System.Globalization.CultureInfo resourceCulture;

        internal Resources()
        {
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (object.ReferenceEquals(resourceMan, null))
                {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("RenvaTix.Properties.Resources", typeof(Resources).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture
        {
            get { return resourceCulture; }
            set { resourceCulture = value; }
        }

        internal static global::System.Drawing.Bitmap Application16
        {
            get { return ((global::System.Drawing.Bitmap)(ResourceManager.GetObject("Application16", resourceCulture))); }
        }

        internal static global::System.Drawing.Bitmap Application24
        {
            get { return ((global::System.Drawing.Bitmap)(ResourceManager.GetObject("Application24", resourceCulture))); }
        }

        internal static global::System.Drawing.Bitmap Application32
        {
            get { return ((global::System.Drawing.Bitmap)(ResourceManager.GetObject("Application32", resourceCulture))); }
        }

        internal static global::System.Drawing.Bitmap Application48
        {
            get { return ((global::System.Drawing.Bitmap)(ResourceManager.GetObject("Application48", resourceCulture))); }
        }
    }
}
