/*
 * Adds a list of generator attributes to elements and reads style names and HTML tag attributes
 * from that list.
 */
using lanneTec.Document.Generators;
using lanneTec.Document.Generators.Attributes;
using System;
using System.Collections.Generic;
using Attribute = lanneTec.Document.Generators.Attributes.Attribute;

namespace lanneTec.Document.Elements
{
    public abstract class StyleableElement : Element
    {
        protected List<Attribute> _Attributes = new List<Attribute>();

        public StyleableElement(Attribute[] poAttributes = null)
        {
            if(poAttributes != null)
            {
                _Attributes.AddRange(poAttributes);
            }
        }

        /// <summary>
        /// Matches the exact runtime type, so subclasses of the requested type are not found; the
        /// first match wins, and null means there is none.
        /// </summary>
        public Attribute GetAttribute(Type poAttributeType)
        {
            foreach (Attribute loAttribute in _Attributes)
            {
                if (loAttribute.GetType() == poAttributeType)
                {
                    return loAttribute;
                }
            }

            return null;

        }

        /// <summary>
        /// Returns an empty string when no HTMLStyle is attached, so callers emit an empty class
        /// name instead of failing.
        /// </summary>
        public string GetHTMLAttributeStyleName()
        {
            HTMLStyle loStyle = (HTMLStyle)GetAttribute(typeof(HTMLStyle));

            if (loStyle != null)
            {
                return loStyle.StyleName;
            } else
            {
                return "";
            }           
        }

        public string GetDOCXAttributeStyleName()
        {
            DOCXStyle loStyle = (DOCXStyle)GetAttribute(typeof(DOCXStyle));

            if (loStyle != null)
            {
                return loStyle.StyleName;
            }
            else
            {
                return "";
            }
        }

        /// <summary>
        /// Joins every HTMLTagAttribute as a name="value" pair, with pairs separated by spaces, and
        /// wraps the result in the leading and trailing strings; for example, id a and lang de give
        /// id="a" lang="de". With no such attributes the result is empty and the wrappers are left
        /// off.
        /// </summary>
        protected string GetHTMLTagAttributeString(string psLeadingString = "", string psTrailingString = "")
        {
            string lsResult;

            lsResult = "";

            foreach (Attribute loAttribute in _Attributes)
            {
                if(loAttribute.GetType() == typeof(HTMLTagAttribute))
                {
                    HTMLTagAttribute loTagAttribute = (HTMLTagAttribute)loAttribute;

                    lsResult += " " + loTagAttribute.Identifier + "=\"" + loTagAttribute.Value + "\"";
                }
            }

            // Trim removes the space placed before the first pair.
            lsResult = lsResult.Trim();

            if (!String.IsNullOrEmpty(lsResult))
            {
                lsResult = psLeadingString + lsResult + psTrailingString;
            }

            return lsResult;

        }

        /// <summary>
        /// Returns plCount tab characters; zero or a negative count gives an empty string.
        /// </summary>
        protected string GetSyntaxTabString(int plCount)
        {
            string lsResult = "";

            for(int liIndex = 0; liIndex <= plCount -1; liIndex++)
            {
                lsResult += "\t";
            }

            return lsResult;
        }

    }
}
