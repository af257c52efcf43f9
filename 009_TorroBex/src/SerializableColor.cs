/*
 * Wraps a Color so XmlSerializer writes it as one HTML color string attribute; implicit
 * conversions let it stand in for Color.
 */
using System;
using System.Drawing;
using System.Xml.Serialization;

namespace TorroBex
{
	[System.Serializable]
	public struct SerializableColor
	{
		private Color m_color;

		public SerializableColor(Color color)
		{
			m_color = color;
		}

		[XmlIgnore]
		public Color Color
		{
			get { return m_color; }
			set { m_color = value; }
		}

		[XmlAttribute]
		public string ColorHtml
		{
			get
			{
				// ColorTranslator.ToHtml gives a name or #RRGGBB and drops alpha, so a translucent
				// color reads back opaque.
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

	}//end class SerializableColor

}//end namespace TorroBex
