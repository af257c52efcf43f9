#region "Using namespace"

using System;
using System.Collections.Generic;

using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Wordprocessing;

using lanneTec.Document.Blocks;
using lanneTec.Document.Elements;
using lanneTec.Document.Generators.Attributes;
using Attribute = lanneTec.Document.Generators.Attributes.Attribute;

#endregion

namespace lanneTec.Document.Containers
{
    /// <summary>
    /// Containers can exist inside other containers, but it is not guaranteed that
    /// blocks can exist inside containers or vice versa.
    /// </summary>
    public sealed class StructureContainer : Container
    {
        /// <summary>
        /// Adds a block as the last chlid of the container.
        /// </summary>
        /// <param name="poBlock">Block to be added.</param>
        public void AddBlock(Blocks.Block poBlock)
        {
            // The parent is set after adding; a block added to two containers keeps only the last
            // one as its parent.
            _Elements.Add(poBlock);
            poBlock._Parent = this;
        }

        /// <summary>
        /// Adds a container as the last chlid of the container.
        /// </summary>
        /// <param name="poContainer">Container to be added.</param>
        public void AddContainer(Containers.Container poContainer)
        {
            _Elements.Add(poContainer);
            poContainer._Parent = this;
        }


        /// <summary>
        /// Adds a set of blocks as the last chlid of the container.
        /// </summary>
        /// <param name="poBlocks">Blocks to be added.</param>
        public void AddBlocks(Block[] poBlocks)
        {
            // The whole array goes in before parents are set; a null entry throws in the loop with
            // the list already changed.
            this._Elements.AddRange(poBlocks);
            foreach (Block oBlock in poBlocks)
            {
                oBlock._Parent = this;
            }
        }

        /// <summary>
        /// Generates the plain text export for each block in this container.
        /// </summary>
        /// <returns></returns>
        public override string? GetPlainText()
        {
            string? psExportText = null;
            // The run level goes up during the children so elements can tell they are inside a
            // structure container; an exception leaves it raised.
            ++_StructureContainerRunLevel;

            psExportText = "";
            foreach (Element oChild in _Elements)
            {
                // Blank lines go only before blocks that follow some text, so nested containers
                // join with no separator.
                if (!String.IsNullOrEmpty(psExportText))
                {
                    if (oChild is Block)
                    {
                        psExportText += "\n\n";
                    }
                }
                psExportText += oChild.GetPlainText();

            }
            --_StructureContainerRunLevel;

            return psExportText;

        }

        /// <summary>
        /// Recurisve export routine that generates the htmlexport of the container.
        /// </summary>
        /// <returns></returns>
        public override string? GetHTML()
        {
            string? psExportText = null;
            // The level is saved before it goes up, so the opening and closing div tags use the
            // same indent, one less than the children.
            int iSyntaxTabRunLevel = _SyntaxTabRunLevel;
            ++_SyntaxTabRunLevel;
            ++_StructureContainerRunLevel;
            psExportText = "";
            foreach (Element oChild in _Elements)
            {
                psExportText += oChild.GetHTML();
            }

            string sResult = "\n" + GetSyntaxTabString(iSyntaxTabRunLevel) + "<div class=\"" + GetHTMLAttributeStyleName() + "\"" + GetHTMLTagAttributeString(" ", "") + ">" + psExportText + "\n" + GetSyntaxTabString(iSyntaxTabRunLevel) + "</div>";

            --_SyntaxTabRunLevel;
            --_StructureContainerRunLevel;
            return sResult;
        }

        public override List<OpenXmlElement>? GetDOCX(Document.DOM poDOM)
        {
            List<OpenXmlElement> oOpenXmlElements = new List<OpenXmlElement>();
            _StructureContainerRunLevel++;
            foreach (Element oChild in _Elements)
            {
                List<OpenXmlElement>? oChildResult = oChild.GetDOCX(poDOM);
                // A child returning null makes AddRange throw, so every child must return a list,
                // even an empty one.
                oOpenXmlElements.AddRange(oChildResult);
            }
            _StructureContainerRunLevel--;
            return oOpenXmlElements;
        }

        #region "Constructors"

        /// <summary>
        /// Structure container constructor
        /// </summary>
        /// <param name="poAttributes">Attributes of the container.</param>
        public StructureContainer(Attribute[]? poAttributes = null): base(poAttributes)
        {
        }

        /// <summary>
        /// Structure container constructor
        /// </summary>
        /// <param name="poBlocks">Blocks contained in the container</param>
        /// <param name="poAttributes">Attributes of the container</param>
        public StructureContainer(Blocks.Block[] poBlocks, Attribute[]? poAttributes = null) : base(poAttributes)
        {
            // The blocks become children in array order and get this container as their parent.
            this.AddBlocks(poBlocks);
        }
        #endregion
    }
}
