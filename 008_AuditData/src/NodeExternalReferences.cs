/*
 * Holds a serializable, settable list of UserReference entries, which stays null until assigned.
 */
using NLog;
using NLog.Fluent;
using System;
using System.Collections.Generic;


namespace AuditData
{
  [Serializable]
  public class NodeExternalReferences 
  {
    private List<UserReference> _References;

    public List<UserReference> References
    {
      get { return _References; }
      set { _References = value; }
    }
  }
}
