Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports ASTest
Imports Xunit

''' <summary>
''' The connection test's reading of SystemConfig.xml, run as frmMain_Load runs it (ReloadServiceTest on
''' the file next to the program), here on a file of the test's own. lbl2 shows the address that is
''' opened; lbl1 ends in "[Fehler]" on an error.
''' </summary>
Public Class ConfigReadingTests

  ''' <summary>
  ''' Each run gets its own temp folder. With Nothing, no file is written, so the form is pointed at
  ''' a path that does not exist.
  ''' </summary>
  Private Shared Function RunTest(psConfigXml As String) As frmMain
    Dim lsFile As String = Path.Combine(Path.GetTempPath(), "ASTest_" & Guid.NewGuid().ToString("N"), "SystemConfig.xml")
    If psConfigXml IsNot Nothing Then
      Directory.CreateDirectory(Path.GetDirectoryName(lsFile))
      File.WriteAllText(lsFile, psConfigXml)
    End If
    Dim loForm As New frmMain()
    ' The private field and method are reached by reflection, so renaming either breaks these
    ' tests only at run time.
    GetType(frmMain).GetField("msSystemConfig", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(loForm, lsFile)
    GetType(frmMain).GetMethod("ReloadServiceTest", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(loForm, Nothing)
    ' Results are already in the labels, so the folder can go before the asserts.
    If psConfigXml IsNot Nothing Then Directory.Delete(Path.GetDirectoryName(lsFile), True)
    Return loForm
  End Function

  Private Shared Function LabelText(poForm As Form, psName As String) As String
    ' The search is recursive; (0) throws when no control has that name.
    Return poForm.Controls.Find(psName, True)(0).Text
  End Function

  <Fact>
  Public Sub ThePrefixComesFromServerListenerPrefix()
    Using loForm As frmMain = RunTest("<SystemConfig><ServerListenerPrefix>http://localhost:7799/auditServer/</ServerListenerPrefix>" &
                                      "<Listeners><Listener>http://+:7798/other/</Listener></Listeners></SystemConfig>")
      ' <ServerListenerPrefix> wins even when a <Listener> is also present.
      Assert.Equal("http://localhost:7799/auditServer/", LabelText(loForm, "lbl2"))
      Assert.DoesNotContain("[Fehler]", LabelText(loForm, "lbl1"))
    End Using
  End Sub

  <Fact>
  Public Sub WithoutServerListenerPrefixTheFirstListenerIsOpenedOnLocalhost()
    ' Only the first listener counts, and its "+" host becomes localhost in the opened address.
    Using loForm As frmMain = RunTest("<SystemConfig><Listeners><Listener>http://+:7799/auditServer/</Listener>" &
                                      "<Listener>http://+:7798/other/</Listener></Listeners></SystemConfig>")
      Assert.Equal("http://localhost:7799/auditServer/", LabelText(loForm, "lbl2"))
      Assert.DoesNotContain("[Fehler]", LabelText(loForm, "lbl1"))
    End Using
    ' A listener address with no port is expected to give an error and an empty address.
    Using loForm As frmMain = RunTest("<SystemConfig><Listeners><Listener>http://+/audit/server/</Listener></Listeners></SystemConfig>")
      Assert.Equal("", LabelText(loForm, "lbl2"))
      Assert.EndsWith("[Fehler]", LabelText(loForm, "lbl1"))
    End Using
  End Sub

  <Fact>
  Public Sub AMissingFileOrAFileWithoutAddressIsAnError()
    ' Nothing stands for a missing file; the empty <Listeners> gives a file with no address at
    ' all.
    For Each lsConfig As String In {Nothing, "<SystemConfig><Listeners /></SystemConfig>"}
      Using loForm As frmMain = RunTest(lsConfig)
        Assert.Equal("", LabelText(loForm, "lbl2"))
        Assert.EndsWith("[Fehler]", LabelText(loForm, "lbl1"))
      End Using
    Next
  End Sub

  <Fact>
  Public Sub AnUnreadableFileIsAnError()
    ' The element is never closed, so the XML cannot be parsed.
    Using loForm As frmMain = RunTest("<SystemConfig><ServerListenerPrefix>")
      Assert.EndsWith("[Fehler]", LabelText(loForm, "lbl1"))
    End Using
  End Sub

End Class
