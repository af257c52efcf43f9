/*
 * Serializable node comment with text and a style, placed before, instead of, or after the node
 * text; After is the default.
 */
using System;


namespace AuditData
{
  [Serializable]
  public class NodeComment
  {
    public enum TextPositions { Before = 0, Replace = 1, After = 2 }

    TextPositions _TextPosition = TextPositions.After;
    public TextPositions TextPosition { get => _TextPosition; set => _TextPosition = value; }

    string _Text;
    public string Text { get => _Text; set => _Text = value; }

    string _Style;
    public string Style { get => _Style; set => _Style = value; }
  }
}
