Imports System.IO
Imports System.Net
Imports System.Xml.Linq

''' <summary>
''' Reads the update server by license group. Every group is a folder below UpdateBaseURL that holds
''' its catalogue "index.xml" and the setup files as &lt;group&gt;/&lt;element&gt;/&lt;version&gt;/&lt;setup file&gt;:
''' <code>
''' &lt;LicenseGroup&gt;
'''   &lt;Element Name="..."&gt;
'''     &lt;Version Number="1.2.0" ReleaseDate="2024-05-31" SetupFile="..."&gt;
'''       &lt;ReleaseNote Language="DE"&gt;...&lt;/ReleaseNote&gt;
'''     &lt;/Version&gt;
'''   &lt;/Element&gt;
'''   &lt;Maintenance Customer="..." CustomerNumber="4711" End="2025-12-31" /&gt;
''' &lt;/LicenseGroup&gt;
''' </code>
''' Errors of the server (not reachable, 404) reach the caller as WebException.
''' </summary>
Public Class BaseHandler
	Public Enum Language
		DE = 0
		EN = 1
	End Enum

	''' <summary>
	''' The base URL of the update server, from the setting UpdateBaseURL in SystemConfig.xml. The
	''' application sets it once at start.
	''' </summary>
	Public Shared Property UpdateBaseURL As String

	''' <summary>
	''' A page of the update server for the proxy test.
	''' </summary>
	Public Shared ReadOnly Property ProxyTestUrl As String
		Get
			Return UpdateBaseURL
		End Get
	End Property

	Public Function GetCurrentVersionNumber(psLicenseGroup As String, psElementName As String) As String
		Return GetAllVersions(psLicenseGroup, psElementName).LastOrDefault()
	End Function
	Public Function GetReleaseDateOfCurrentVersion(psLicenseGroup As String, psElementName As String) As Date
		Return ParseDate(GetCurrentVersion(psLicenseGroup, psElementName).@ReleaseDate)
	End Function
	''' <summary>
	''' All version numbers of the element, the oldest first.
	''' </summary>
	Public Function GetAllVersions(psLicenseGroup As String, psElementName As String) As List(Of String)
		Return GetVersionNumbers(GetElement(LoadLicenseGroup(psLicenseGroup), psElementName))
	End Function
	Public Function IsNewVersionAvailable(psLicenseGroup As String, psElementName As String, psProductVersion As String) As Boolean
		Dim lsCurrent As String = GetCurrentVersionNumber(psLicenseGroup, psElementName)
		Return lsCurrent IsNot Nothing AndAlso CompareVersions(lsCurrent, psProductVersion) > 0
	End Function

	Public Function DownloadCurrentVersion(psLicenseGroup As String,
										   psElement As String,
										   psDestinationFolder As String,
										   Optional psFileName As String = "") As String
		Return Download(psLicenseGroup, psElement, GetCurrentVersion(psLicenseGroup, psElement), psDestinationFolder, psFileName)
	End Function
	''' <summary>
	''' Stores the setup file in the folder, under its own name unless psFileName is given, and
	''' returns the full path.
	''' </summary>
	Public Function DownloadVersion(psLicenseGroup As String,
									psElement As String,
									psVersion As String,
									psDestinationFolder As String,
									Optional psFileName As String = "") As String
		Return Download(psLicenseGroup, psElement, GetVersion(psLicenseGroup, psElement, psVersion), psDestinationFolder, psFileName)
	End Function

	''' <summary>
	''' The note in the given language, or an empty string where there is none.
	''' </summary>
	Public Function GetReleaseNoteForVersion(psLicenseGroup As String,
											 psElementName As String,
											 psProductVersion As String,
											 peLanguage As Language) As String
		Return GetReleaseNote(GetVersion(psLicenseGroup, psElementName, psProductVersion), peLanguage)
	End Function
	Public Function GetCurrentReleaseNote(psLicenseGroup As String, psElementName As String, peLanguage As Language) As String
		Return GetReleaseNote(GetCurrentVersion(psLicenseGroup, psElementName), peLanguage)
	End Function

	''' <summary>
	''' The end of the customer's maintenance for the group; Date.MinValue where the group lists
	''' no maintenance for the customer.
	''' </summary>
	Public Function GetMaintananceEnd(psCustomerName As String, psLicenseGroup As String) As Date
		Return GetMaintananceEnd(LoadLicenseGroup(psLicenseGroup).Root.Elements("Maintenance").FirstOrDefault(Function(m) m.@Customer = psCustomerName))
	End Function
	Public Function GetMaintananceEnd(piCustomerNumber As Integer, psLicenseGroup As String) As Date
		Return GetMaintananceEnd(LoadLicenseGroup(psLicenseGroup).Root.Elements("Maintenance").FirstOrDefault(Function(m) m.@CustomerNumber = CStr(piCustomerNumber)))
	End Function
	Public Function HasMaintananceForProductEnded(psLicenseGroup As String, psCustomerName As String) As Boolean
		Return GetMaintananceEnd(psCustomerName, psLicenseGroup) < Date.Today
	End Function
	Public Function HasMaintananceForProductEnded(psLicenseGroup As String, piCustomerNumber As Integer) As Boolean
		Return GetMaintananceEnd(piCustomerNumber, psLicenseGroup) < Date.Today
	End Function

	Public Function GetDownloadLinkForCurrentVersion(psLicenseGroup As String, psElementName As String) As String
		Return GetDownloadLink(psLicenseGroup, psElementName, GetCurrentVersion(psLicenseGroup, psElementName))
	End Function
	Public Function GetDownloadLinkForVersion(psLicenseGroup As String, psElementName As String, psVersion As String) As String
		Return GetDownloadLink(psLicenseGroup, psElementName, GetVersion(psLicenseGroup, psElementName, psVersion))
	End Function
	Public Function GetElementsInLicenseGroup(psLicenseGroup As String) As List(Of String)
		Return LoadLicenseGroup(psLicenseGroup).Root.Elements("Element").Select(Function(e) e.@Name).ToList()
	End Function
	Public Function GetSetupFileName(psLicenseGroup As String, psElementName As String, psVersion As String) As String
		Return GetVersion(psLicenseGroup, psElementName, psVersion).@SetupFile
	End Function
	Public Function GetSetupFileNameOfCurrentVersion(psLicenseGroup As String, psElementName As String) As String
		Return GetCurrentVersion(psLicenseGroup, psElementName).@SetupFile
	End Function
	Public Function ElementExists(psLicenseGroup As String, psElementName As String) As Boolean
		Return GetElementsInLicenseGroup(psLicenseGroup).Contains(psElementName)
	End Function

	Private Shared Function GetGroupUrl(psLicenseGroup As String) As String
		Return UpdateBaseURL.TrimEnd("/"c) & "/" & Uri.EscapeDataString(psLicenseGroup)
	End Function
	''' <summary>
	''' Fetches the group's catalogue anew on every public call (once), so each answer is the
	''' server's current one.
	''' </summary>
	Private Shared Function LoadLicenseGroup(psLicenseGroup As String) As XDocument
		Using loClient As New WebClient
			loClient.Encoding = Text.Encoding.UTF8
			Return XDocument.Parse(loClient.DownloadString(GetGroupUrl(psLicenseGroup) & "/index.xml"))
		End Using
	End Function
	''' <summary>
	''' An element the group does not list has no versions.
	''' </summary>
	Private Shared Function GetElement(poGroup As XDocument, psElementName As String) As XElement
		Return If(poGroup.Root.Elements("Element").FirstOrDefault(Function(e) e.@Name = psElementName), New XElement("Element"))
	End Function
	''' <summary>
	''' The element's version numbers, the oldest first.
	''' </summary>
	Private Shared Function GetVersionNumbers(poElement As XElement) As List(Of String)
		Dim lsVersions As List(Of String) = poElement.Elements("Version").Select(Function(v) v.@Number).ToList()
		lsVersions.Sort(AddressOf CompareVersions)
		Return lsVersions
	End Function
	Private Shared Function GetVersion(psLicenseGroup As String, psElementName As String, psVersion As String) As XElement
		Return FindVersion(GetElement(LoadLicenseGroup(psLicenseGroup), psElementName), psLicenseGroup, psElementName, psVersion)
	End Function
	''' <summary>
	''' The newest version of the element, from one fetch of the catalogue.
	''' </summary>
	Private Shared Function GetCurrentVersion(psLicenseGroup As String, psElementName As String) As XElement
		Dim loElement As XElement = GetElement(LoadLicenseGroup(psLicenseGroup), psElementName)
		Return FindVersion(loElement, psLicenseGroup, psElementName, GetVersionNumbers(loElement).LastOrDefault())
	End Function
	Private Shared Function FindVersion(poElement As XElement, psLicenseGroup As String, psElementName As String, psVersion As String) As XElement
		Dim loVersion As XElement = poElement.Elements("Version").FirstOrDefault(Function(v) v.@Number = psVersion)
		If loVersion Is Nothing Then Throw New ArgumentException("Version '" & psVersion & "' of '" & psElementName & "' not found in license group '" & psLicenseGroup & "'.")
		Return loVersion
	End Function
	Private Shared Function GetReleaseNote(poVersion As XElement, peLanguage As Language) As String
		Dim loNote As XElement = poVersion.Elements("ReleaseNote").FirstOrDefault(Function(n) n.@Language = peLanguage.ToString())
		Return If(loNote Is Nothing, "", loNote.Value)
	End Function
	Private Shared Function GetDownloadLink(psLicenseGroup As String, psElementName As String, poVersion As XElement) As String
		Return GetGroupUrl(psLicenseGroup) & "/" & Uri.EscapeDataString(psElementName) & "/" & Uri.EscapeDataString(poVersion.@Number) & "/" &
			Uri.EscapeDataString(poVersion.@SetupFile)
	End Function
	Private Shared Function Download(psLicenseGroup As String, psElement As String, poVersion As XElement, psDestinationFolder As String, psFileName As String) As String
		If String.IsNullOrEmpty(psFileName) Then psFileName = poVersion.@SetupFile
		Dim lsTarget As String = Path.Combine(psDestinationFolder, psFileName)
		Using loClient As New WebClient
			loClient.DownloadFile(GetDownloadLink(psLicenseGroup, psElement, poVersion), lsTarget)
		End Using
		Return lsTarget
	End Function
	Private Shared Function GetMaintananceEnd(poMaintenance As XElement) As Date
		Return If(poMaintenance Is Nothing, Date.MinValue, ParseDate(poMaintenance.@End))
	End Function
	Private Shared Function ParseDate(psDate As String) As Date
		Return Date.Parse(psDate, Globalization.CultureInfo.InvariantCulture)
	End Function
	''' <summary>
	''' Compares dotted numbers part by part ("1.10" is newer than "1.9"); other texts ordinally.
	''' </summary>
	Private Shared Function CompareVersions(psA As String, psB As String) As Integer
		Dim loA As Version = Nothing, loB As Version = Nothing
		If Version.TryParse(psA, loA) AndAlso Version.TryParse(psB, loB) Then Return loA.CompareTo(loB)
		Return String.CompareOrdinal(psA, psB)
	End Function
End Class
