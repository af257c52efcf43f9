/*
 * Base for element attributes; each subclass reports the generator type it belongs to.
 */
using System;

namespace lanneTec.Document.Generators.Attributes
{
    public abstract class Attribute
    {
        public abstract Type GeneratorType { get; }
    }
}
