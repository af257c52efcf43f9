using System;
using System.Collections;

#if TORROBEX
namespace TorroBex
#else
namespace PritaNex
#endif
{
    /// <summary>
    /// The data of one file type that FileAssociationHandler writes under Software\Classes: the
    /// extension key, the type key with its display name and icon, and the shell commands.
    /// </summary>
    public class FileType
    {
        public String ProperName;
        public String FullName;
        public String ContentType;
        public String Extension;
        public String IconPath;
        public Int16 IconIndex;
        public CommandList Commands = new CommandList();

        /// <summary>
        /// Captions[i] is the verb name of the command line in Commands[i].
        /// </summary>
        public class CommandList
        {
            public ArrayList Captions;
            public ArrayList Commands;
        }
    }
}
