/*
 * A UserReference that is launched as the parameter of a configured command. CommandID selects a
 * CommandDefinition from the supplied list. IsCallableReference checks a string against that
 * definition's regex lists, a set of refused characters and an optional path-existence check.
 * StartAsCommand runs the definition's program with the string inserted, and StartAsProcess always
 * throws.
 */
using ValbeTo;
using NLog;

using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Xml.Serialization;

namespace AuditData
{
  /// <summary>
  /// Implementierung von UserReference für Kommandozeilenübergabe.
  /// </summary>
  public class UserCMDParameterReference : UserReference
  {
    public string CommandID = "";

    public override string GetAsURI()
    {
      Uri loUri = new Uri(_ReferenceString);
      return loUri.AbsoluteUri;
    }

    public bool IsCallableReference(string Reference, List<CommandDefinition> CommandList)
    {
      CommandDefinition loCMDDef = CommandList.Find(i => i.CommandID == this.CommandID);

      if (loCMDDef != null)
      {
        if (UserReference.isAcceptedByRegex(Reference, loCMDDef.ParameterBlackList, loCMDDef.ParameterBlackExceptionList, loCMDDef.ParameterWhiteList))
        {
          // Line breaks, tabs and double quotes are refused because the string is spliced into the
          // argument text in StartAsCommand.
          if (Reference.Contains("\n") || Reference.Contains("\r") || Reference.Contains("\t") || Reference.Contains("\""))
          { return false; }

          // With this check on, only an existing file or directory passes.
          if (loCMDDef.ParameterPathExistsCheck)
            if (System.IO.File.Exists(Reference) || System.IO.Directory.Exists(Reference))
              return true;
            else
              return false;

          return true;
        }
        else
          return false;
      }
      else
        return false;
    }

    public override bool StartAsProcess(List<string> BlackRegexList, List<string> BlackExceptionRegexList, List<string> WhiteRegexList)
    { throw new Exception("Falsche Aufruf von Kommando mit Parameter. Rufen Sie StartAsCommand auf!"); }

    public bool StartAsCommand(List<CommandDefinition> CommandList)
    {
      CommandDefinition loCMDDef = CommandList.Find(i => i.CommandID == this.CommandID);

      if (loCMDDef != null)
      { 
        if (IsCallableReference(this.ReferenceString, CommandList))
        {

          // File.Exists needs a real file path, so a bare program name is not resolved through
          // PATH here.
          if (!System.IO.File.Exists(loCMDDef.Program))
            throw new Exception("Das Programm '" + loCMDDef.Program + "' konnte nicht gefunden werden!");

          // Every {PARAM} in the template is replaced; for example, the template -o {PARAM} with
          // the reference D:\x.txt gives -o D:\x.txt.
          ProcessStartInfo lo = new ProcessStartInfo(loCMDDef.Program, loCMDDef.Parameter.Replace("{PARAM}", this.ReferenceString));
          lo.UseShellExecute = true;
          Process.Start(lo);

          return true;
        }
        else throw new Exception("Die Referenz '" + this.ReferenceString + "' als Parameter für ein Kommando kann nicht aufgerufen werden. Eventuell wurde das Ziel durch den Administrator blockiert!");
      }
      else throw new Exception("Die Definition \"" + this.CommandID + "\" für einen Programmaufruf konnte nicht in der Datei \"SystemConfig.xml\" gefunden werden. Bitte wenden Sie sich an den Systemadministrator.");
    }


  }
}
