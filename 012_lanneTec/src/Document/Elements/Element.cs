/*
 * Base for every document element: each subclass renders itself as plain text, as HTML and as a
 * list of Open XML elements. The run-level counters are static, so all elements share their values
 * during one generation pass, and Init sets them back to zero before a pass starts.
 */
using lanneTec.Document.Generators;
using System.Collections.Generic;
using DocumentFormat.OpenXml;

namespace lanneTec.Document.Elements
{
    public abstract class Element
    {

        protected static int _SyntaxTabRunLevel;
        protected static int _StructureContainerRunLevel;
        protected static int _ParagraphContainerRunLevel;
        protected static int _ListRunLevel;
        protected static int _TableRunLevel;

        internal Element _Parent;

        public abstract string GetPlainText();

        public abstract string GetHTML();

        public abstract List<OpenXmlElement> GetDOCX(DOM poDOM);

        internal static void Init()
        {
            _SyntaxTabRunLevel = 0;
            _StructureContainerRunLevel = 0;
            _ParagraphContainerRunLevel = 0;
            _ListRunLevel = 0;
            _TableRunLevel = 0;
        }


    }
}
