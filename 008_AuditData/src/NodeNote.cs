/*
 * Serializable holder for a single plain text note.
 */
using System;

namespace AuditData
{
  [Serializable]
  public class NodeNote
  {
    string _Text;
    public string Text { get => _Text; set => _Text = value; }
  }
}
