/*
 * Produces an HTML page from a DOM by joining the HTML of each structure container. The result is
 * wrapped in a head holding one stylesheet link and a body, and CreateAsFile writes that page to
 * disk.
 */
using lanneTec.Document.Elements;
using System.IO;

namespace lanneTec.Document.Generators
{
    public sealed class HTMLGenerator : Generator
    {

        /// <summary>
        /// Escapes angle brackets and turns line breaks into br tags; for example, a&lt;b followed
        /// by a newline and c becomes a&amp;lt;b&lt;br /&gt;c.
        /// </summary>
        public static string PrepareForHTML(string psText)
        {
            return psText.Replace("<", "&lt;").Replace(">", "&gt;").Replace("\n", "<br />");
        }



        /// <summary>
        /// Overwrites any existing file at the output path; the template path becomes the
        /// stylesheet href.
        /// </summary>
        public void CreateAsFile(DOM poDOM, string psTemplatePath, string psOutputPath)
        {
            StreamWriter lStreamWriter = new StreamWriter(psOutputPath, false);
            lStreamWriter.Write(GetDebugText(poDOM, psTemplatePath));
            lStreamWriter.Close();
        }

        public string GetDebugText(DOM poDOM, string psStylsheetPath)
        {
            string lsHTML;
            string lsStyles;

            // Resets the shared run levels so that nesting left over from an earlier pass does not
            // carry into this one.
            Element.Init();

            lsHTML = "";
            lsStyles = "<head><link rel=\"stylesheet\" href=\"" + psStylsheetPath + "\"></head>";

            foreach (StyleableElement loContainer in poDOM._StructContainers)
            {
                // The markup of all containers is collected and wrapped once in a single html and
                // body shell below.
                lsHTML += loContainer.GetHTML();
            }

            lsHTML = lsHTML.Trim();
            lsHTML = "<html>\n" + lsStyles + "\n<body>\n" + lsHTML + "\n</body></html>";

            return lsHTML;
        }
    }
}
