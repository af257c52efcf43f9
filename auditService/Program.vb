Imports System.IO
Imports System.Threading

''' <summary>
''' Starts the auditService in the foreground with SystemConfig.xml beside the program (or the file
''' given as first argument) and runs it until Ctrl+C.
''' </summary>
Public Module Program

    Public Function Main(args As String()) As Integer
        Dim lsConfigFile As String = If(args.Length > 0, args(0), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SystemConfig.xml"))
        Dim loHost As New ServiceHost(lsConfigFile)
        Dim loStop As New ManualResetEvent(False)
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               e.Cancel = True
                                               loStop.Set()
                                           End Sub
        loHost.Start()
        Console.WriteLine("auditService listens on {0} - Ctrl+C ends it.", loHost.Prefix)
        loStop.WaitOne()
        loHost.Stop()
        Return 0
    End Function

End Module
