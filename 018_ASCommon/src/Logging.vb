' Writes method enter and exit trace lines through the NLog logger named "AST", and reads or
' changes the loaded NLog configuration. The two trace methods find the method that called them by
' looking one stack frame up, so they must be called directly from the method being traced. They
' do nothing unless ConfigSettings.ActivateMethodTrace is true, and they log their own failures
' instead of throwing. The other functions look up a target or rule by name in
' LogManager.Configuration; when it is missing they log at Info and return an empty string.
Imports System.Diagnostics
Imports System.Reflection
Imports NLog

Public Class Logging
  Private Shared ReadOnly moLogger As Logger = LogManager.GetLogger("AST")

  Public Shared Sub TraceEnterMethods(poObject As Object, Optional psPostfix As String = "")
    If ConfigSettings.ActivateMethodTrace Then
      Try
        ' Frame 0 is this method itself, so frame 1 is the caller; calling through a helper would
        ' log the helper's name instead.
        Dim loMI As MethodBase = New StackTrace().GetFrame(1).GetMethod()

        ' A method of a generic class reports its open generic declaring type, so the real type
        ' arguments come from the runtime object's base type; e.g. Foo inheriting Base(Of
        ' Customer) logs "Ns.Base`1[Customer].Save.ENTER ".
        If loMI.DeclaringType.ContainsGenericParameters Then
          Dim loGenericTypes = poObject.GetType().BaseType.GenericTypeArguments
          If loGenericTypes.Count = 1 Then
            moLogger.Trace("{0}[{1}].{2}{3}", loMI.DeclaringType.FullName, loGenericTypes(0).Name, loMI.Name, ".ENTER " & psPostfix)
          Else
            'Multiple generig types
            Dim lsGenericTypes = ""
            ' Joins the type argument names with "|", e.g. String and Int32 give "String|Int32";
            ' no arguments give "[]".
            Dim lbFirst As Boolean = True
            For Each lType As Type In loGenericTypes
              If lbFirst Then
                lbFirst = False
              Else
                lsGenericTypes &= "|"
              End If
              lsGenericTypes &= lType.Name
            Next
            moLogger.Trace("{0}[{1}].{2}{3}", loMI.DeclaringType.FullName, lsGenericTypes, loMI.Name, ".ENTER " & psPostfix)
          End If
        Else
          ' Uses the runtime type of poObject, so an inherited method is logged under the subclass
          ' name.
          moLogger.Trace("{0}.{1}{2}", poObject.GetType.FullName, loMI.Name, ".ENTER " & psPostfix)
        End If
      Catch ex As Exception
        ' Any exception, such as one from a null poObject, is logged and swallowed so tracing
        ' cannot break the caller.
        moLogger.Error(ex, ex.Message)
      End Try
    End If
  End Sub

  Public Shared Sub TraceLeaveMethods(poObject As Object, Optional psPostfix As String = "")
    If ConfigSettings.ActivateMethodTrace Then
      Try
        ' Same lookup as TraceEnterMethods, but the suffix is ".EXIT ".
        Dim loMI As MethodBase = New StackTrace().GetFrame(1).GetMethod()

        If loMI.DeclaringType.ContainsGenericParameters Then
          Dim loGenericTypes = poObject.GetType().BaseType.GenericTypeArguments
          If loGenericTypes.Count = 1 Then
            moLogger.Trace("{0}[{1}].{2}{3}", loMI.DeclaringType.FullName, loGenericTypes(0).Name, loMI.Name, ".EXIT " & psPostfix)
          Else
            'Multiple generig types
            Dim lsGenericTypes = ""
            Dim lbFirst As Boolean = True
            For Each lType As Type In loGenericTypes
              If lbFirst Then
                lbFirst = False
              Else
                lsGenericTypes &= "|"
              End If
              lsGenericTypes &= lType.Name
            Next
            moLogger.Trace("{0}[{1}].{2}{3}", loMI.DeclaringType.FullName, lsGenericTypes, loMI.Name, ".EXIT " & psPostfix)
          End If
        Else
          moLogger.Trace("{0}.{1}{2}", poObject.GetType.FullName, loMI.Name, ".EXIT " & psPostfix)
        End If
      Catch ex As Exception
        moLogger.Error(ex, ex.Message)
      End Try
    End If
  End Sub

  Public Shared Function GetNLogFilename(psTargetName As String) As String
    Dim lsFilename As String = ""
    ' Name match ignores case; takes the first match, or Nothing if none matches.
    Dim loFileTarget = (From t In LogManager.Configuration.AllTargets.Where(Function(c) c.Name.ToUpper() = psTargetName.ToUpper())
                        Select t).ElementAtOrDefault(0)
    If loFileTarget Is Nothing Then
      moLogger.Info("loFileTarget is Nothing: {0}", psTargetName)
    Else
      ' DirectCast and CType throw if the target is not a FileTarget or its FileName is not a
      ' SimpleLayout, and nothing here catches that.
      lsFilename = CType(DirectCast(loFileTarget, NLog.Targets.FileTarget).FileName, NLog.Layouts.SimpleLayout).FixedText
    End If
    Return lsFilename
  End Function

#Region "DebugMode"
  Public Shared Function GetMinNLogLevel(psNLogRuleName As String) As String
    Dim lsMinLogLevel As String = ""
    Dim loNLogRule As NLog.Config.LoggingRule = LogManager.Configuration.FindRuleByName(psNLogRuleName)
    If loNLogRule Is Nothing Then
      moLogger.Info("loNLogRule is Nothing: {0}", psNLogRuleName)
    Else
      Dim loLevels As System.Collections.ObjectModel.ReadOnlyCollection(Of NLog.LogLevel) = loNLogRule.Levels
      If loLevels.Count > 0 Then
        ' Returns the name of the rule's first enabled level, or "" when the rule has none.
        lsMinLogLevel = loLevels(0).Name
      End If
    End If
    Return lsMinLogLevel
  End Function

  Public Shared Function SwitchDebugNLogLevel(psNLogRuleName As String, pbDebugOnOff As Boolean) As String
    Dim lsMinLogLevel As String = ""
    Dim loNLogRule As NLog.Config.LoggingRule = LogManager.Configuration.FindRuleByName(psNLogRuleName)
    If loNLogRule Is Nothing Then
      moLogger.Info("loNLogRule is Nothing: {0}", psNLogRuleName)
    Else
      ' A rule with no enabled levels is left unchanged and "" is returned.
      If loNLogRule.Levels.Count > 0 Then
        If pbDebugOnOff Then
          loNLogRule.EnableLoggingForLevel(LogLevel.Debug)
          lsMinLogLevel = "Debug"
        Else
          loNLogRule.DisableLoggingForLevel(LogLevel.Debug)
          ' "Info" is a fixed label and is not read back from the rule.
          lsMinLogLevel = "Info"
        End If
        ' Already-created loggers keep their old level filtering until they are reconfigured.
        LogManager.ReconfigExistingLoggers()
      End If
    End If
    Return lsMinLogLevel
  End Function
#End Region

End Class
