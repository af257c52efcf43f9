/*
 * Post-processes an HTML file that has already been written, replacing placeholder tokens with TOC
 * or TOF markup gathered from the DOM's structure containers. Each update reads the whole file
 * into memory, substitutes the text and overwrites the file. UpdateTOC and UpdateTOF are
 * independent, and each one reads and rewrites the file separately.
 */
#region "Using namespace"

using System;
using System.Collections.Generic;
using System.IO;

using lanneTec;
using lanneTec.Document.Blocks;
using lanneTec.Document.Containers;

#endregion

namespace lanneTec.Document.Renderers
{
    /// <summary>
    /// Exports html containers as formatted html.
    /// </summary>
    public sealed class CEFSharpRenderer : Renderer
    {

        //Properties
        private string _HTMLFile;
        private bool _ShowWord;
        private DOM _DOM;

        #region "CEFSharpRenderer"
        /// <summary>
        /// Default constructor for the CEFSharpRenderer class.
        /// </summary>
        public CEFSharpRenderer(DOM poDOM, string psHTMLFilename, bool pbShowBrowser)
        {
            _HTMLFile = psHTMLFilename;
            _ShowWord = pbShowBrowser;
            _DOM = poDOM;
        }
        #endregion

        public void UpdateTOC()
        {
            StreamReader HTMLstream = new StreamReader(_HTMLFile);
            string sAllHTML = HTMLstream.ReadToEnd();
            HTMLstream.Close();

            string sTOCText = "";

            foreach (Container oContainer in _DOM._StructContainers)
            {
                sTOCText += oContainer.GetHTMLTOCRefEntries().HTML;
            }

            // Replace substitutes every occurrence of "#TOC#". When the token is absent, the file
            // is rewritten unchanged.
            sAllHTML = sAllHTML.Replace("#TOC#", sTOCText);

            // Overwrites the whole file with the substituted text.
            StreamWriter writer = new StreamWriter(_HTMLFile);
            writer.Write(sAllHTML);
            writer.Close();
        }

        public void UpdateTOF()
        {
            StreamReader HTMLstream = new StreamReader(_HTMLFile);
            string sAllHTML = HTMLstream.ReadToEnd();
            HTMLstream.Close();

            List<Container.TOFTypeTags> aTOFClasses = new List<Container.TOFTypeTags>();   // TOF list table classes which have been found

            foreach (StructureContainer oContainer in _DOM._StructContainers)
            {
                oContainer.GetHTMLTOFRefClasses(aTOFClasses);

            }

            foreach (Container.TOFTypeTags oTOFClass in aTOFClasses)
            {
                // Each group fills its own token, for example "#TOF:Figure#". A null TypeName
                // yields "#TOF:#". Tokens whose type has no labels stay in the file as they are.
                sAllHTML = sAllHTML.Replace("#TOF:" + oTOFClass.TypeName + "#",oTOFClass.HTML);
            }


            StreamWriter writer = new StreamWriter(_HTMLFile);
            writer.Write(sAllHTML);
            writer.Close();
        }
     
    }
}
