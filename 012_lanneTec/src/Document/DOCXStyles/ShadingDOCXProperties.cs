/*
 * Holds optional shading values as plain strings, each left null until a caller sets it.
 */
namespace lanneTec.Document.DOCXStyles
{
    public sealed class ShadingDOCXProperties
    {
        public string? Fill;
        public string? Val;
        public string? Color;
        public string? ThemeFill;
        public string? ThemeFillTint;

        public ShadingDOCXProperties()
        {

        }
    }
}
