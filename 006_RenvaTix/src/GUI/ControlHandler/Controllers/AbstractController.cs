using System.Drawing;
using RenviVik;

namespace RenvaTix.GUI.ControlHandler.Controllers
{
    /// <summary>
    /// Base of the controllers of the main window: each one is built on the loaded engine, works
    /// for the main form and names and pictures the kind of record it shows.
    /// </summary>
    public abstract class AbstractController
    {
        /// <summary>
        /// The engine all server and data work of the controller goes through.
        /// </summary>
        protected readonly AMEngine.Engine moAMEngine;

        /// <summary>
        /// The main form; the derived controllers set it in their constructors.
        /// </summary>
        protected frmMain moFrmMain;

        protected abstract NLog.Logger moLogger { get; }

        protected AbstractController(AMEngine.Engine poAMEngine)
        {
            Logging.TraceEnterMethods(this);
            moAMEngine = poAMEngine;
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// The image of the kind of record this controller shows, in the given size.
        /// </summary>
        public abstract Image GetEntityImage(PritaNex.IconHandler.ImageSizes Size);

        /// <summary>
        /// The display name of the kind of record this controller shows.
        /// </summary>
        public abstract string GetEntityName();
    }
}
