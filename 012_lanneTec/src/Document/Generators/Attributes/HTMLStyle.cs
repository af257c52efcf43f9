/*
 * Holds an HTML class name that elements read through GetHTMLAttributeStyleName and place in a
 * class attribute, as TOFBlock does for its div.
 */
using System;

namespace lanneTec.Document.Generators.Attributes
{
    public sealed class HTMLStyle : Attribute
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

        public HTMLStyle(string psStyleName)
        {
            _StyleName = psStyleName;
        }

        public override Type GeneratorType
        {
            get { return typeof(DOCXGenerator); }
        }
                
    }
}
