/*
 * Reference to a URI that is passed unchanged to Process.Start, and GetAsURI returns the stored
 * string as it is. A reference is callable only if it passes the regex lists of UserReference and
 * contains no space, tab or line break; the target is not checked for existence. StartAsProcess
 * throws with a message naming the reference when that test fails, and otherwise returns false.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Xml.Serialization;

namespace AuditData
{  
  public class UserURIReference : UserReference
  {
    public override string GetAsURI()
    {
      return this._ReferenceString;
    }

    public bool IsCallableReference(string Reference, List<string> BlackRegexList, List<string> BlackExceptionRegexList, List<string> WhiteRegexList)
    {
      if(isAcceptedByRegex(Reference, BlackRegexList, BlackExceptionRegexList, WhiteRegexList))
      {
        if (Reference.Contains("\n") || Reference.Contains("\r") || Reference.Contains("\t"))
        {
          return false;
        }

        if (Reference.Contains(" "))
        {
          return false;
        }

        return true;
      }
      else
      { 
        return false;
      }
    }

    public override bool StartAsProcess(List<string> BlackRegexList, List<string> BlackExceptionRegexList, List<string> WhiteRegexList)
    {
      if(this.IsCallableReference(ReferenceString, BlackRegexList, BlackExceptionRegexList, WhiteRegexList))
      {
        Process.Start(this.GetAsURI());
      }
      else
      {
        throw new Exception("Die Referenz '"+this.GetAsURI()+"' kann nicht aufgerufen werden. Eventuell wurde die Referenz vom Administrator blockiert!");
      }
      return false;
    }
  }
}
