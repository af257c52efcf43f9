/*
 * Builds plain text from a DOM by joining the text of each structure container after resetting the
 * shared run levels. It then trims the result, which removes the leading newline that blocks such
 * as TOFBlock emit.
 */
using lanneTec.Document.Elements;

namespace lanneTec.Document.Generators
{
    public sealed class TXTGenerator : Generator
    {

        public string GetDebugText(DOM poDOM)
        {
            string lsPlain;

            Element.Init();

            lsPlain = "";

            foreach (StyleableElement loContainer in poDOM._StructContainers)
            {
                lsPlain += loContainer.GetPlainText();
            }

            lsPlain = lsPlain.Trim();

            return lsPlain;
        }
    }
}
