/*
 * Carries one HTML attribute name and value pair. StyleableElement.GetHTMLTagAttributeString
 * writes each such attribute into tag markup as name="value", exactly as stored, and its
 * GeneratorType is HTMLGenerator.
 */
using lanneTec.Document.Generators.Attributes;
using System;

namespace lanneTec.Document.Generators.Attributes
{
    public sealed class HTMLTagAttribute : Attribute
    {

        private string _Identifier;
        private string _Value;

        public string Identifier
        {
            get
            {
                return _Identifier;
            }
            set
            {
                _Identifier = value;
            }
        }

        public string Value
        {
            get
            {
                return _Value;
            }
            set
            {
                _Value = value;
            }
        }

        /// <summary>
        /// Stores both strings as given; a null value concatenates as empty text in the generated
        /// markup.
        /// </summary>
        public HTMLTagAttribute(string psIdentifier, string psValue)
        {
            _Identifier = psIdentifier;
            _Value = psValue;
        }

        public override System.Type GeneratorType
        {
            get { return typeof(HTMLGenerator); }
        }
    }
}
