/*
 * Empty common base type for the HTML and plain text generators shown here.
 */
namespace lanneTec.Document.Generators
{
    public abstract class Generator
    {

    }
}
