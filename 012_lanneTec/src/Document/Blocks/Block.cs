/*
 * Abstract base for block elements: it passes optional attributes to StyleableElement and holds a
 * child element list that derived blocks may fill.
 */
using lanneTec.Document.Elements;
using lanneTec.Document.Generators.Attributes;
using System;
using System.Collections.Generic;
using Attribute = lanneTec.Document.Generators.Attributes.Attribute;

namespace lanneTec.Document.Blocks
{
    public abstract class Block : StyleableElement
    {
        internal List<Element> _Elements = new List<Element>();

        public Block(Attribute[] poAttributes = null) :base(poAttributes)
        {

        }
        
    }
}
