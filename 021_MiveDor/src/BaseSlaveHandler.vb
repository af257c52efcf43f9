''' <summary>
''' Turns a binding string into a full license group name so callers never build that name
''' themselves. Each public method calls GetLicenseGroupName with the binding and passes the result,
''' with the other arguments unchanged, to the base method of the same name, returning its result as
''' is. Subclasses supply the two abstract properties, a parent group name and a product sub-type.
''' Together with the binding, these fix the group name. No other state is kept here.
''' </summary>
Public MustInherit Class BaseSlaveHandler
	Inherits BaseHandler
	''' <summary>
	''' GetSubType maps these values to the middle part of the group name. None, and any value
	''' outside the enum, both give an empty part.
	''' </summary>
	Public Enum SubType
		[None] = -1
		AddIn = 0
		Template = 1
	End Enum
	Protected MustOverride ReadOnly Property ParentLicenseGroupName As String
	Protected MustOverride ReadOnly Property ProductType As SubType
	Public Function GetCurrentVersionNumber(psBinding As String, psElementName As String) As String
		Return MyBase.GetCurrentVersionNumber(GetLicenseGroupName(psBinding), psElementName)
	End Function
	Public Function GetReleaseDateOfCurrentVersion(psBinding As String, psElementName As String) As Date
		Return MyBase.GetReleaseDateOfCurrentVersion(GetLicenseGroupName(psBinding), psElementName)
	End Function
	Public Function GetAllVersions(psBinding As String, psElementName As String) As List(Of String)
		Return MyBase.GetAllVersions(GetLicenseGroupName(psBinding), psElementName)
	End Function
	Public Function IsNewVersionAvailable(psBinding As String, psElementName As String, psProductVersion As String) As Boolean
		Return MyBase.IsNewVersionAvailable(GetLicenseGroupName(psBinding), psElementName, psProductVersion)
	End Function

	''' <summary>
	''' psFileName defaults to an empty string and is passed on unchanged, so the base download
	''' decides what an empty name means.
	''' </summary>
	Public Function DownloadCurrentVersion(
				  psBinding As String,
				  psElement As String,
				  psDestinationFolder As String,
				  Optional psFileName As String = "") As String
		
		Return MyBase.DownloadCurrentVersion(GetLicenseGroupName(psBinding), psElement, psDestinationFolder, psFileName)
	End Function
	Public Function DownloadVersion(psBinding As String,
									psElement As String,
									psVersion As String,
									psDestinationFolder As String,
									Optional psFileName As String = "") As String
		Return MyBase.DownloadVersion(GetLicenseGroupName(psBinding), psElement, psVersion, psDestinationFolder, psFileName)
	End Function
	Public Function GetReleaseNoteForVersion(psBinding As String,
											 psElementName As String,
											 psProductVersion As String,
											 peLanguage As Language) As String
		Return MyBase.GetReleaseNoteForVersion(GetLicenseGroupName(psBinding), psElementName, psProductVersion, peLanguage)
	End Function
	Public Function GetCurrentReleaseNote(psBinding As String,
										  psElementName As String,
										  peLanguage As Language) As String
		Return MyBase.GetCurrentReleaseNote(GetLicenseGroupName(psBinding), psElementName, peLanguage)
	End Function

	''' <summary>
	''' Watch the argument order: both GetMaintananceEnd overloads take the customer first and the
	''' binding second, while both HasMaintananceForProductEnded overloads take the binding first.
	''' </summary>
	Public Function GetMaintananceEnd(psCustomerName As String, psBinding As String) As Date
		Return MyBase.GetMaintananceEnd(psCustomerName, GetLicenseGroupName(psBinding))
	End Function
	Public Function GetMaintananceEnd(piCustomerNumber As Integer, psBinding As String) As Date
		Return MyBase.GetMaintananceEnd(piCustomerNumber, GetLicenseGroupName(psBinding))
	End Function
	Public Function HasMaintananceForProductEnded(psBinding As String, psCustomerName As String) As Boolean
		Return MyBase.HasMaintananceForProductEnded(GetLicenseGroupName(psBinding), psCustomerName)
	End Function
	Public Function HasMaintananceForProductEnded(psBinding As String, piCustomerNumber As Integer) As Boolean
		Return MyBase.HasMaintananceForProductEnded(GetLicenseGroupName(psBinding), piCustomerNumber)
	End Function
	Public Function GetDownloadLinkForCurrentVersion(psBinding As String, psElementName As String) As String
		Return MyBase.GetDownloadLinkForCurrentVersion(GetLicenseGroupName(psBinding), psElementName)
	End Function
	Public Function GetDownloadLinkForVersion(psBinding As String, psElementName As String, psVersion As String) As String
		Return MyBase.GetDownloadLinkForVersion(GetLicenseGroupName(psBinding), psElementName, psVersion)
	End Function
	''' <summary>
	''' Shadows hides every inherited member with this name, so through a reference of this class or
	''' a subclass only this binding form can be called.
	''' </summary>
	Public Shadows Function GetElementsInLicenseGroup(psBinding As String) As List(Of String)
		Return MyBase.GetElementsInLicenseGroup(GetLicenseGroupName(psBinding))
	End Function

	Public Function GetSetupFileName(psBinding As String,
									 psElementName As String,
									 psVersion As String) As String
		Return MyBase.GetSetupFileName(GetLicenseGroupName(psBinding), psElementName, psVersion)
	End Function
	Public Function GetSetupFileNameOfCurrentVersion(psBinding As String, psElementName As String) As String
		Return MyBase.GetSetupFileNameOfCurrentVersion(GetLicenseGroupName(psBinding), psElementName)
	End Function
	Public Function ElementExists(psBinding As String, psElementName As String) As Boolean
		Return MyBase.ElementExists(GetLicenseGroupName(psBinding), psElementName)
	End Function
	''' <summary>
	''' Joins the parent name, the sub-type part and the binding with underscores, then lowercases
	''' the result and turns spaces into underscores. For example, parent Abc, AddIn and binding My
	''' Word give abc_addins_my_word. With None the middle part is empty, which leaves a double
	''' underscore. A Nothing binding concatenates as empty and leaves a trailing underscore. Only
	''' spaces are replaced, so other characters pass through.
	''' </summary>
	Protected Function GetLicenseGroupName(psBinding As String) As String
		Dim lsLicenseGroupName As String = ParentLicenseGroupName & "_" & GetSubType(ProductType) & "_" & psBinding
		Return lsLicenseGroupName.ToLower.Replace(" ", "_")
	End Function
	''' <summary>
	''' Shared and free of instance state, so it works for any SubType value. Values matching no
	''' branch fall through to an empty string.
	''' </summary>
	Protected Shared Function GetSubType(ByVal peType As SubType) As String
		If peType = SubType.None Then
			Return ""
		Else
			If peType = SubType.AddIn Then
				Return "addins"
			Else
				If peType = SubType.Template Then
					Return "templates"
				Else
					Return ""
				End If
			End If
		End If
	End Function
End Class
