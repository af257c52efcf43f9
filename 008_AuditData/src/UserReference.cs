/*
 * Abstract base for named user references serialized as XML, with the three listed subclasses as
 * the allowed concrete types. Each subclass decides how ReferenceString becomes a URI and how it
 * is launched. isAcceptedByRegex is the shared gate: patterns are matched case-insensitively
 * anywhere in the value, a blacklist hit rejects the value unless an exception pattern also
 * matches, and a non-empty whitelist then requires at least one match.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace AuditData
{  
  [Serializable]
  [XmlInclude(typeof(UserURIReference))]
  [XmlInclude(typeof(UserFileReference))]
  [XmlInclude(typeof(UserCMDParameterReference))]
  public abstract class UserReference
  {
    string _Name;
    public string Name { get => _Name; set => _Name = value; }


    protected string _ReferenceString;
    public string ReferenceString { get => _ReferenceString; set => _ReferenceString = value; }

    public abstract string GetAsURI();
    public abstract bool StartAsProcess(List<string> BlackRegexList, List<string> BlackExceptionRegexList, List<string> WhiteRegexList);

    protected static bool isAcceptedByRegex(string ValueToCheck, List<string> RegexBlackList, List<string> RegexBlackExceptionList, List<string> RegexWhiteList)
    {
      foreach(string sRegex in RegexBlackList)
      {
        System.Text.RegularExpressions.Regex oRegEx = new System.Text.RegularExpressions.Regex(sRegex, System.Text.RegularExpressions.RegexOptions.IgnoreCase);
        if(oRegEx.Match(ValueToCheck).Success)
        {
          bool bFoundWhiteEx = false;
          foreach (string sRegexW in RegexBlackExceptionList)
          {
            System.Text.RegularExpressions.Regex oRegExW = new System.Text.RegularExpressions.Regex(sRegexW, System.Text.RegularExpressions.RegexOptions.IgnoreCase);
            if (oRegExW.Match(ValueToCheck).Success)
            {
              bFoundWhiteEx = true;
              break;
            }
          }
          if (bFoundWhiteEx)
          {
            // A matching exception leaves the blacklist loop entirely, so blacklist patterns after
            // the one that matched are not checked for this value.
            break;
          }
          else
          {
            return false;
          }
        }
      }

      // A null or empty whitelist accepts anything not blacklisted. The two black lists are
      // enumerated directly, so they must not be null.
      if(RegexWhiteList == null || RegexWhiteList.Count == 0)
      {
        return true;
      }

      foreach (string sRegex in RegexWhiteList)
      {
        System.Text.RegularExpressions.Regex oRegEx = new System.Text.RegularExpressions.Regex(sRegex, System.Text.RegularExpressions.RegexOptions.IgnoreCase);
        if (oRegEx.Match(ValueToCheck).Success)
        {
          return true;
        }
      }

      return false;
    }
  }
}
