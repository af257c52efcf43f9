/*
 * Describes one command to run as public fields whose defaults form a ready example: a program, a
 * parameter template, flags for checking the parameter as a file name, and lists for testing the
 * parameter string.
 */
using System;
using System.Collections.Generic;

namespace ValbeTo
{
    /// <summary>
    /// Eine auszuführender Command
    /// </summary>
    public class CommandDefinition
    {
        public string CommandID = "Edit TXT Files";
        public int CommandVersion = 1;
        public string DisplayName = "Mit Texteditor öffnen";
        public string Description = "";
        public string Program = "notepad.exe";
        public string Parameter = "\"{PARAM}\"";
        public bool ParameterIsFilename = true;
        public bool ParameterPathExistsCheck = true;
        public string ParameterDefaultString = "";
        public string ParameterFilenameExtension = "txt";

        #region Vergleichslisten für den Parameter-String

        /// <summary>
        /// The three lists have no initializer and stay null until a caller assigns them.
        /// </summary>
        public List<string> ParameterWhiteList;

        public List<string> ParameterBlackList;

        /// <summary>
        /// Ausnahmen zur Blacklist
        /// </summary>
        public List<string> ParameterBlackExceptionList;

        #endregion

    }
}
