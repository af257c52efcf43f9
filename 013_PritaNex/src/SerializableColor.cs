/*
 * Wraps a Color so that XmlSerializer can store it as an HTML colour string attribute, while the
 * implicit conversions let it stand in for Color in code.
 */
using System;
using System.Drawing;

namespace PritaNex
{
    [Serializable]
    public struct SerializableColor
    {
        private Color m_color;

        public SerializableColor(Color color)
        {
            m_color = color;
        }

        /// <summary>
        /// The Color itself is skipped by XML serialization; ColorHtml carries the value.
        /// </summary>
        [System.Xml.Serialization.XmlIgnore]
        public Color Color
        {
            get
            {
                return m_color;
            }
            set
            {
                m_color = value;
            }
        }

        [System.Xml.Serialization.XmlAttribute]
        public String ColorHtml
        {
            get
            {
                // Known colours give their name, for example "Red", and others give "#RRGGBB".
                return ColorTranslator.ToHtml(Color);
            }
            set
            {
                Color = ColorTranslator.FromHtml(value);
            }
        }

        public static implicit operator Color(SerializableColor colorEx)
        {
            return colorEx.Color;
        }

        public static implicit operator SerializableColor(Color color)
        {
            return new SerializableColor(color);
        }
    }
}
