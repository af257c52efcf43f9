Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports MiveDor
Imports UpdateServer
Imports Xunit

''' <summary>
''' The add-in handler against the update server stand-in, which serves a temporary folder. The
''' binding "Muster Revision" names the group "oa_vollversion_addins_muster_revision".
''' </summary>
Public Class UpdateHandlerTests
  Implements IDisposable

  Private Const csBinding As String = "Muster Revision"
  Private ReadOnly msRoot As String = Path.Combine(Path.GetTempPath(), "MiveDorTests_" & Guid.NewGuid().ToString("N"))
  Private ReadOnly moServer As FolderServer
  Private ReadOnly moHandler As New OAAddInHandler()

  Public Sub New()
    ' The folder under the root carries the group name the binding maps to; the download link
    ' asserted below ends with this same path.
    Dim lsGroup As String = Path.Combine(msRoot, "oa_vollversion_addins_muster_revision")
    Directory.CreateDirectory(Path.Combine(lsGroup, "Kontenabgleich", "1.10.0"))
    ' The versions are listed out of order so the test can show they are ordered by number, not as
    ' text: compared as strings, "1.9.2" would sort after "1.10.0", yet the handler must report
    ' 1.10.0 as the newest.
    File.WriteAllText(Path.Combine(lsGroup, "index.xml"),
      "<LicenseGroup>" &
      "<Element Name=""Kontenabgleich"">" &
      "<Version Number=""1.9.2"" ReleaseDate=""2024-03-01"" SetupFile=""Kontenabgleich_1.9.2.zip"" />" &
      "<Version Number=""1.10.0"" ReleaseDate=""2024-09-15"" SetupFile=""Kontenabgleich_1.10.0.zip"">" &
      "<ReleaseNote Language=""DE"">Neue Prüfregeln</ReleaseNote><ReleaseNote Language=""EN"">New audit rules</ReleaseNote></Version>" &
      "<Version Number=""1.2.0"" ReleaseDate=""2023-01-10"" SetupFile=""Kontenabgleich_1.2.0.zip"" />" &
      "</Element>" &
      "<Maintenance Customer=""Muster GmbH"" CustomerNumber=""4711"" End=""2099-12-31"" />" &
      "<Maintenance Customer=""Alt AG"" CustomerNumber=""815"" End=""2020-06-30"" />" &
      "</LicenseGroup>")
    ' Only the newest version's setup file exists on disk, under group, element and version
    ' folders. Its bytes are compared after the download.
    File.WriteAllBytes(Path.Combine(lsGroup, "Kontenabgleich", "1.10.0", "Kontenabgleich_1.10.0.zip"), {80, 75, 5, 6, 1, 2, 3})
    ' xUnit makes a new instance for each test, so every test gets its own folder, port and
    ' server.
    Dim lsPrefix As String = "http://localhost:" & FreePort() & "/updates/"
    moServer = New FolderServer(msRoot, lsPrefix)
    moServer.Start()
    ' UpdateBaseURL is set through the type, not the handler instance, so each constructor points
    ' it at its own server, given without the trailing slash.
    BaseHandler.UpdateBaseURL = lsPrefix.TrimEnd("/"c)
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    moServer.Dispose()
    Directory.Delete(msRoot, True)
  End Sub

  ''' <summary>
  ''' Binds port 0 on loopback so the system picks a free port, reads that port and releases it. The
  ''' port is only likely to stay free until it is used.
  ''' </summary>
  Private Shared Function FreePort() As Integer
    Dim loListener As New TcpListener(IPAddress.Loopback, 0)
    loListener.Start()
    FreePort = CType(loListener.LocalEndpoint, IPEndPoint).Port
    loListener.Stop()
  End Function

  <Fact>
  Public Sub VersionsAreListedInOrderAndTheNewestIsCurrent()
    Assert.Equal({"1.2.0", "1.9.2", "1.10.0"}, moHandler.GetAllVersions(csBinding, "Kontenabgleich"))
    Assert.Equal("1.10.0", moHandler.GetCurrentVersionNumber(csBinding, "Kontenabgleich"))
    Assert.Equal(New Date(2024, 9, 15), moHandler.GetReleaseDateOfCurrentVersion(csBinding, "Kontenabgleich"))
    Assert.True(moHandler.IsNewVersionAvailable(csBinding, "Kontenabgleich", "1.9.2"))
    Assert.False(moHandler.IsNewVersionAvailable(csBinding, "Kontenabgleich", "1.10.0"))
    Assert.Equal("New audit rules", moHandler.GetCurrentReleaseNote(csBinding, "Kontenabgleich", BaseHandler.Language.EN))
    ' Version 1.9.2 has no ReleaseNote elements, and the handler answers with an empty string
    ' instead of throwing.
    Assert.Equal("", moHandler.GetReleaseNoteForVersion(csBinding, "Kontenabgleich", "1.9.2", BaseHandler.Language.DE))
    Assert.True(moHandler.ElementExists(csBinding, "Kontenabgleich"))
  End Sub

  <Fact>
  Public Sub TheCurrentVersionIsDownloaded()
    ' The file is saved in the given folder under the setup file name of the newest version.
    Dim lsTarget As String = moHandler.DownloadCurrentVersion(csBinding, "Kontenabgleich", msRoot)
    Assert.Equal(Path.Combine(msRoot, "Kontenabgleich_1.10.0.zip"), lsTarget)
    Assert.Equal(New Byte() {80, 75, 5, 6, 1, 2, 3}, File.ReadAllBytes(lsTarget))
    Assert.EndsWith("/oa_vollversion_addins_muster_revision/Kontenabgleich/1.10.0/Kontenabgleich_1.10.0.zip", moHandler.GetDownloadLinkForCurrentVersion(csBinding, "Kontenabgleich"))
  End Sub

  <Fact>
  Public Sub MaintenanceEndsPerCustomerAndIsOverWithoutAnEntry()
    ' Maintenance end can be looked up by customer name or by customer number; 815 is the second
    ' entry's number. Note that GetMaintananceEnd takes the customer first, while
    ' HasMaintananceForProductEnded takes the binding first.
    Assert.Equal(New Date(2099, 12, 31), moHandler.GetMaintananceEnd("Muster GmbH", csBinding))
    Assert.Equal(New Date(2020, 6, 30), moHandler.GetMaintananceEnd(815, csBinding))
    Assert.False(moHandler.HasMaintananceForProductEnded(csBinding, 4711))
    Assert.True(moHandler.HasMaintananceForProductEnded(csBinding, "Alt AG"))
    ' A customer with no Maintenance entry counts as ended.
    Assert.True(moHandler.HasMaintananceForProductEnded(csBinding, "Unbekannt KG"))
  End Sub

  <Fact>
  Public Sub AnUnreachableServerReachesTheCaller()
    ' A port just released by FreePort has no listener, so the request fails and the WebException
    ' reaches the test unchanged.
    BaseHandler.UpdateBaseURL = "http://localhost:" & FreePort() & "/updates"
    Assert.Throws(Of WebException)(Function() moHandler.GetCurrentVersionNumber(csBinding, "Kontenabgleich"))
  End Sub

End Class
