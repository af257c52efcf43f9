' Tests whether a local HTTP listener answers by reading its address from SystemConfig.xml beside
' the executable and loading it into wb. ReloadServiceTest runs on load and on each repeat, then
' either navigates or writes an HTML error page. wb_DocumentCompleted then inspects whatever page
' arrived, using mbIsError to leave error pages alone. The start and stop handlers control a
' Windows service by name and then rerun the test.
Imports System.ServiceProcess ' btnStop_Click, btnStart_Click
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Xml.Linq ' XDocument

Public Class frmMain

  Private msSystemConfig As String = Nothing
  Private msListenerPrefix As String = Nothing
  ''' <summary>
  ''' True once ReloadServiceTest has written its own error page, so the completion handler leaves
  ''' that page untouched.
  ''' </summary>
  Private mbIsError As Boolean = False

  Private Sub wb_DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs) Handles wb.DocumentCompleted
    ' ToUpper makes the search case-insensitive, so a page counts as success if it contains the
    ' word ERFOLGREICH anywhere.
    If InStr(wb.DocumentText.ToUpper, "ERFOLGREICH") = 0 Then

      If Not mbIsError Then
        lbl1.Text = Me.Text & "  [Fehler]"
        pb1.Image = My.Resources.network_server_error
        ' Assigning DocumentText reloads the page and fires this handler again. The appended text
        ' contains ERFOLGREICH once upper-cased, so that second pass appends nothing.
        wb.DocumentText &= "<html><body>Der Verbindungstest zum dorvitec auditService war NICHT erfolgreich!</body></html>"
      End If

    End If
  End Sub

  Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles Me.Load
    Me.Text = "dorvitec auditService - Verbindungstest"
    msSystemConfig = Path.Combine(Application.StartupPath, "SystemConfig.xml")
    ReloadServiceTest()
  End Sub

  Private Sub ReloadServiceTest()
    Try
      ' Reset first so a repeated test does not inherit an earlier failure; status image and label
      ' start as success.
      mbIsError = False
      pb1.Image = My.Resources.network_server_ok
      lbl1.Text = Me.Text
      Dim ErrMsg As String = "Die Datei '" & msSystemConfig & "' wurde nicht gefunden."

      If Not File.Exists(msSystemConfig) Then
        lbl1.Text = Me.Text & "  [Fehler]"
        wb.DocumentText = "<html><body>" & System.Web.HttpUtility.HtmlEncode(ErrMsg) & "</body></html>"
        pb1.Image = My.Resources.network_server_warning
        mbIsError = True
      Else

        Dim xcfg As XDocument = New XDocument
        Using fs As FileStream = New FileStream(msSystemConfig, FileMode.Open, FileAccess.Read)
          xcfg = XDocument.Load(fs)
        End Using
        ' Value on the element sequence gives the first match's text, or Nothing if the element is
        ' absent, which selects the fallback below.
        msListenerPrefix = xcfg.Root.Elements("ServerListenerPrefix").Value

        If msListenerPrefix Is Nothing Then

          If xcfg.Root.Elements("Listeners").Elements("Listener").Count > 0 Then
            Dim matches As MatchCollection = New Regex(":\d+\/[a-zA-z]{0,}/{0,1}$", RegexOptions.IgnoreCase Or RegexOptions.Singleline).Matches(xcfg.Root.Elements("Listeners").Elements("Listener")(0).Value)
            If matches.Count > 0 Then
              msListenerPrefix = "http://localhost" & matches(0).Value
              lbl2.Text = msListenerPrefix
              wb.Navigate(msListenerPrefix)
            Else
              ErrMsg = "<Listener>" & xcfg.Root.Elements("Listeners").Elements("Listener")(0).Value & "</Listener> kann nicht aufgelöst werden."
              mbIsError = True
            End If
          Else
            ErrMsg = "Die Datei '" & msSystemConfig & "'  enthält kein Tag '<Listener>', bzw. <ServerListenerPrefix>'."
            mbIsError = True
          End If

          ' ErrMsg holds whichever message the failing branch set; it is HTML-encoded because it
          ' can contain angle brackets.
          If mbIsError Then
            lbl1.Text = Me.Text & "  [Fehler]"
            wb.DocumentText = "<html><body>" & System.Web.HttpUtility.HtmlEncode(ErrMsg) & "</body></html>"
            pb1.Image = My.Resources.network_server_error
          End If

        Else
          ' Ab Server-Version 1.1.7490 gibt es das TAG ServerListenerPrefix in der SystemConfig.xml
          lbl2.Text = msListenerPrefix
          wb.Navigate(msListenerPrefix)
        End If

      End If
    Catch ex As Exception
      ' Set before DocumentText so the completion handler fired by this error page does not
      ' rewrite it.
      mbIsError = True
      lbl1.Text = Me.Text & "  [Fehler]"
      pb1.Image = My.Resources.network_server_error
      wb.DocumentText = "<html><body>" & msSystemConfig & ": " & System.Web.HttpUtility.HtmlEncode(ex.Message) & "</body></html>"
    End Try
  End Sub

  Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
    End
  End Sub

  Private Sub btnRepeat_Click(sender As Object, e As EventArgs) Handles btnRepeat.Click
    Cursor.Current = Cursors.WaitCursor
    Try
      ReloadServiceTest()
    Catch ex As Exception
      pb1.Image = My.Resources.network_server_error
      wb.DocumentText = "<html><body>" & msSystemConfig & ":<br><br>" & System.Web.HttpUtility.HtmlEncode(ex.Message) & "</body></html>"
    Finally
      Cursor.Current = Cursors.Default
    End Try
  End Sub

  Private Sub btnStart_Click(sender As Object, e As EventArgs)
    Dim srvcList() As ServiceController = ServiceController.GetServices()
    Dim bFound As Boolean = False
    Try

      For Each srvc As ServiceController In srvcList

        ' Exact, case-sensitive name comparison; Exit For means only the first match is handled.
        If srvc.ServiceName.Equals("dorvitecAuditService") Then
          bFound = True

          If srvc.Status <> ServiceControllerStatus.Running Then
            srvc.Start()
            ' Blocks the UI up to 30 seconds; if the service is not running by then, WaitForStatus
            ' throws and the Catch shows the message.
            srvc.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(30))
          End If
          btnRepeat_Click(Nothing, Nothing)
          Exit For
        End If

      Next

      If Not bFound Then
        Throw New Exception("Service 'dorvitecAuditService' nicht gefunden auf " & Environment.MachineName)
      End If

    Catch ex As Exception
      pb1.Image = My.Resources.network_server_error
      wb.DocumentText = "<html><body>" & System.Web.HttpUtility.HtmlEncode(ex.Message) & "</body></html>"
    End Try
  End Sub

  Private Sub btnStop_Click(sender As Object, e As EventArgs)
    Dim srvcList() As ServiceController = ServiceController.GetServices()
    Dim bFound As Boolean = False
    Try

      For Each srvc As ServiceController In srvcList

        If srvc.ServiceName.Equals("dorvitecAuditService") Then
          bFound = True

          ' Mirrors the start handler: stops only if not already stopped, waiting up to 30
          ' seconds, then retests.
          If srvc.Status <> ServiceControllerStatus.Stopped Then
            srvc.Stop()
            srvc.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(30))
          End If
          btnRepeat_Click(Nothing, Nothing)
          Exit For
        End If

      Next

      If Not bFound Then
        Throw New Exception("Service 'dorvitecAuditService' nicht gefunden auf " & Environment.MachineName)
      End If

    Catch ex As Exception
      pb1.Image = My.Resources.network_server_error
      wb.DocumentText = "<html><body>" & System.Web.HttpUtility.HtmlEncode(ex.Message) & "</body></html>"
    End Try
  End Sub

End Class
