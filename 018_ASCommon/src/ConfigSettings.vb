''' <summary>
''' Shared settings; ActivateMethodTrace switches Logging's method enter and exit tracing.
''' </summary>
Public Class ConfigSettings
  Public Shared MaxClSrvTimeDiff As Integer = 30
  Public Shared ActivateMethodTrace As Boolean = False
End Class
