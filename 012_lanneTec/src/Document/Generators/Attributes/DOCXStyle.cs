/*
 * Holds a Word paragraph style name that elements read through GetDOCXAttributeStyleName and pass
 * to DOCXGenerator.AddParagraphStyle; its GeneratorType is DOCXGenerator.
 */
using System;

namespace lanneTec.Document.Generators.Attributes
{
    public sealed class DOCXStyle : Attribute
    {
        private string _StyleName;

        public string StyleName
        {
            get
            {
                return _StyleName;
            }
            set
            {
                _StyleName = value;
            }
        }

        public DOCXStyle(string psStyleName)
        {
            _StyleName = psStyleName;
        }

        public override Type GeneratorType
        {
            get { return typeof(DOCXGenerator); }
        }

    }
}
