/*
 * Static helpers around NLog. The first part traces method entry and exit through a separate "AMT"
 * logger, and only while the public flag is on. The second part reads a file target's name and a
 * rule's first level from the current LogManager configuration. The third part turns Debug on or
 * off for a named rule at runtime. Tracing finds the traced method from its caller's stack frame.
 * Lookup failures log an error through the class logger and return an empty string.
 */
using NLog;
using NLog.Config;
using NLog.Layouts;
using NLog.Targets;
using System;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.Linq;
using System.Reflection;


namespace RenviVik
{
  public class Logging
  {
    /// <summary>
    /// Checked on every trace call; while it is false, both trace methods return without walking
    /// the stack.
    /// </summary>
    public static Boolean ActivateMethodTrace = false;

    /// <summary>
    /// Named logger, so rules can route trace output apart from the class logger.
    /// </summary>
    private static readonly NLog.Logger moTraceLogger = NLog.LogManager.GetLogger("AMT");
    private static readonly NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();


    //-------------------------------------------------------------------------
    public static void TraceEnterMethods(object poObject, string psPostfix="")
    {
      if (ActivateMethodTrace)
      {
        try
        {
          // Frame 0 is this method and frame 1 is its caller, so the traced method must call this
          // directly; any helper in between would be logged instead.
          MethodBase moMethod = new StackTrace().GetFrame(1).GetMethod();

          // For an open generic declaring type, the type arguments come from the base type of
          // poObject's runtime type. For example, an object of class Foo : Repo<int> logs
          // "Ns.Repo`1[Int32].Load.ENTER ".
          if (moMethod.DeclaringType.ContainsGenericParameters)
          {
            System.Type[]  loGenParType = poObject.GetType().BaseType.GenericTypeArguments;
            string         lsGenParamNames = String.Empty;

            if (loGenParType.Count() == 1)
            {
              moTraceLogger.Trace(@"{0}[{1}].{2}{3}", moMethod.DeclaringType.FullName, loGenParType[0].Name, moMethod.Name, ".ENTER " + psPostfix);
            }
            else
            {
              // With more than one argument the names are joined by "|", as in Int32|String; with
              // none, the brackets stay empty.
              Boolean lbFirst = true;

              foreach (System.Type par in loGenParType)
              {
                if (lbFirst)
                {
                  lbFirst = false;
                }
                else
                {
                  lsGenParamNames += "|";
                }

                lsGenParamNames += par.Name;
              }
              moTraceLogger.Trace(@"{0}[{1}].{2}{3}", moMethod.DeclaringType.FullName, lsGenParamNames, moMethod.Name, ".ENTER " + psPostfix);
            }
          }
          else
          {
            // Uses the runtime type of poObject, so an inherited method is logged under the
            // derived class name.
            moTraceLogger.Trace(@"{0}.{1}{2}", poObject.GetType().FullName, moMethod.Name, ".ENTER " + psPostfix);
          }
        }
        catch (Exception ex)
        {
          // Any exception, such as one from a null poObject, is logged and swallowed, so tracing
          // does not throw into the caller.
          moLogger.Error("TraceEnterMethods: {0}", ex);
        }
      }
    }

    //-------------------------------------------------------------------------
    public static void TraceLeaveMethods(object poObject, string psPostfix="")
    {
      if (ActivateMethodTrace)
      {
        try
        {
          // Same frame rule as TraceEnterMethods; the rest mirrors it with ".EXIT ".
          MethodBase moMethod = new StackTrace().GetFrame(1).GetMethod();

          if (moMethod.DeclaringType.ContainsGenericParameters)
          {
            System.Type[] loGenParType = poObject.GetType().BaseType.GenericTypeArguments;
            string lsGenParamNames = String.Empty;

            if (loGenParType.Count() == 1)
            {
              moTraceLogger.Trace(@"{0}[{1}].{2}{3}", moMethod.DeclaringType.FullName, loGenParType[0].Name, moMethod.Name, ".EXIT " + psPostfix);
            }
            else
            {
              Boolean lbFirst = true;

              foreach (System.Type par in loGenParType)
              {
                if (lbFirst)
                {
                  lbFirst = false;
                }
                else
                {
                  lsGenParamNames += "|";
                }

                lsGenParamNames += par.Name;
              }

              moTraceLogger.Trace(@"{0}[{1}].{2}{3}", moMethod.DeclaringType.FullName, lsGenParamNames, moMethod.Name, ".EXIT " + psPostfix);
            }
          }
          else
          {
            moTraceLogger.Trace(@"{0}.{1}{2}", poObject.GetType().FullName, moMethod.Name, ".EXIT " + psPostfix);
          }
        }
        catch (Exception ex)
        {
          moLogger.Error("TraceLeaveMethods {0}", ex);
        }
      }
    }

    //-------------------------------------------------------------------------
    public static String GetLogFilename(string psTargetName)
    {
      string lsLogfile = string.Empty;
      FileTarget lsTarget;

      // The cast throws if a target with that name exists but is not a FileTarget; only a missing
      // target reaches the error branch.
      lsTarget = (FileTarget)LogManager.Configuration.FindTargetByName(psTargetName);

      if (lsTarget == null)
      {
        moLogger.Error("GetNLogFilename: Could not obtain Filename for Target '{0}'", psTargetName);
      }
      else
      {
        // Returns the file name as the fixed text of its SimpleLayout.
        lsLogfile = ((SimpleLayout)lsTarget.FileName).FixedText;
      }

      return lsLogfile;
    }

    //----------------------------------------------------------------------------
    public static String GetMinLogLevel(string psNLogRuleName)
    {
      String lsLogLevel = string.Empty;
      LoggingRule lsRule = LogManager.Configuration.FindRuleByName(psNLogRuleName);

      if (lsRule == null)
      {
        moLogger.Error("GetMinLogLevel: Could not obtain Loglevel for Rule '{0}'", psNLogRuleName);
      }
      else
      {
        ReadOnlyCollection<LogLevel> myLevels = lsRule.Levels;
        // Returns the first entry of the rule's level list, or an empty string if the rule has no
        // levels enabled.
        if (myLevels.Count > 0)
        {
          lsLogLevel = myLevels[0].Name;
        }
      }
      return lsLogLevel;
    }

    //----------------------------------------------------------------------------
    public static String SwitchLogLevel(string psNLogRuleName, Boolean pbDebugOnOff)
    {
      String lsLogLevel = string.Empty;
      LoggingRule lsRule = NLog.LogManager.Configuration.FindRuleByName(psNLogRuleName);

      if (lsRule == null)
      {
        moLogger.Error("SwitchLogLevel: Could not obtain Loglevel for Rule '{0}'", psNLogRuleName);
      }
      else
      {
        // A rule with no enabled levels is left unchanged, returns empty and logs nothing.
        if (lsRule.Levels.Count > 0)
        {
          if (pbDebugOnOff)
          {
            // Debug einschalten
            lsRule.EnableLoggingForLevel(LogLevel.Debug);
            lsLogLevel = "Debug";
          }
          else
          {
            // Debug ausschalten
            lsRule.DisableLoggingForLevel(LogLevel.Debug);
            // Fixed label returned to the caller; it is not read back from the rule.
            lsLogLevel = "Info";
          }

          // Makes loggers that already exist pick up the changed rule; otherwise they keep their
          // previous level settings.
          LogManager.ReconfigExistingLoggers();
          moLogger.Info("Switched LogLevel to '{0}'", lsLogLevel);
        }
      }
      
      return lsLogLevel;
    }
  }
}
