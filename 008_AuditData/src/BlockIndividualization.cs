/*
 * Serializable holders for user text attached to a block. BlockIndividualization says where its
 * paragraphs go relative to the block text (before, replacing, after, or removing it), with After
 * as the default. Each UserParagraph carries text, a style and an optional margin title and text.
 */
using System;
using System.Collections.Generic;


namespace AuditData
{
  [Serializable]
  public class BlockIndividualization
  {
    public enum IndividualTextPositions { Before = 0, Replace = 1, After = 2, Remove = 3 }

    IndividualTextPositions _TextPosition = IndividualTextPositions.After;
    public IndividualTextPositions TextPosition { get => _TextPosition; set => _TextPosition = value; }

    List<UserParagraph> _Paragraphs;
    public List<UserParagraph> Paragraphs { get => _Paragraphs; set => _Paragraphs = value; }
  }

  [Serializable]
  public class UserParagraph
  {
    string _Text;
    public string Text { get => _Text; set => _Text = value; }

    string _Style;
    public string Style { get => _Style; set => _Style = value; }

    string _MarginalieTitle;
    public string MarginalieTitle { get => _MarginalieTitle; set => _MarginalieTitle = value; }

    string _MarginalieText;
    public string MarginalieText { get => _MarginalieText; set => _MarginalieText = value; }
  }
}
