using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Xml.Serialization;

namespace AuditData
{  
  public class UserFileReference : UserReference
  {
    public override string GetAsURI()
    {
      Uri oUri = new Uri(this._ReferenceString);

      return oUri.AbsoluteUri;
    }

    public bool IsCallableReference(string Reference, List<string> BlackRegexList, List<string> BlackExceptionRegexList, List<string> WhiteRegexList)
    {
      if(isAcceptedByRegex(Reference, BlackRegexList, BlackExceptionRegexList, WhiteRegexList))
      {
        if (Reference.Contains("\n") || Reference.Contains("\r") || Reference.Contains("\t"))
        {
          return false;
        }

        if (File.Exists(Reference) || Directory.Exists(Reference))
        {
          return true;
        }

        return false;
      }
      else
      { 
        return false;
      }
    }

    public override bool StartAsProcess(List<string> BlackRegexList, List<string> BlackExceptionRegexList, List<string> WhiteRegexList)
    {
      if(this.IsCallableReference(this.ReferenceString, BlackRegexList, BlackExceptionRegexList, WhiteRegexList))
      {
        ProcessStartInfo pInfo = new ProcessStartInfo(this.ReferenceString);
        // Shell execute lets the system open a file or a folder with its associated program.
        pInfo.UseShellExecute = true;

        Process.Start(pInfo);
      }
      else
      {
        throw new Exception("Die Referenz '" + this.ReferenceString + "' kann nicht aufgerufen werden. Eventuell wurde das Ziel verschoben oder durch den Administrator blockiert!");
      }
      // Returns false even after the process was started.
      return false;
    }
  }
}
