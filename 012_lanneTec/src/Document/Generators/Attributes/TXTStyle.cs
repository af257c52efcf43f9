/*
 * Holds a prefix and a postfix string for plain-text output and ties them to TXTGenerator through
 * GeneratorType. The prefix is read and written through the property named Refix, and the postfix
 * through Postfix. Both strings are stored as given by the constructor.
 */
using System;

namespace lanneTec.Document.Generators.Attributes
{
    public sealed class TXTStyle : Attribute
    {
        private string _Prefix;
        private string _Postfix;

        public string Refix
        {
            get
            {
                return _Prefix;
            }
            set
            {
                _Prefix = value;
            }
        }

        public string Postfix
        {
            get
            {
                return _Postfix;
            }
            set
            {
                _Postfix = value;
            }
        }
                        
        public TXTStyle(string psPrefix, string psPostfix)
        {
            _Prefix = psPrefix;
            _Postfix = psPostfix;
        }

        public override Type GeneratorType
        {
            get { return typeof(TXTGenerator); }
        }

    }
}
