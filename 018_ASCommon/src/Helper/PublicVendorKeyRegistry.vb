Imports System.Globalization
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports System.Xml.Linq
Imports NLog

Namespace Helper
Public NotInheritable Class PublicVendorKeyRegistry

  ''' <summary>
  ''' Only shared members are used, so no instance is ever created.
  ''' </summary>
  Private Sub New()
  End Sub


#Region "Configuration"

  ''' <summary>
  ''' Name der Herstellerschlüssel-Liste im Verzeichnis des Codes.
  ''' </summary>
  Public Const KeysFileName As String = "dorvitecNativeCore.dll"

  ''' <summary>
  ''' Schlüssel des Kunden in der Store-Info.
  ''' </summary>
  Public Const InfoCustomerName As String = "CustomerName"

  ''' <summary>
  ''' Kennung des Kunden in der Store-Info.
  ''' </summary>
  Public Const InfoCustomerId As String = "CustomerId"

  ''' <summary>
  ''' Schlüssel der Listenversion in der Store-Info.
  ''' </summary>
  Public Const InfoVersion As String = "Version"

  ''' <summary>
  ''' Schlüssel des Erstelldatums in der Store-Info.
  ''' </summary>
  Public Const InfoCreatedAt As String = "CreatedAt"

  ''' <summary>
  ''' Schlüssel des Erstellers in der Store-Info.
  ''' </summary>
  Public Const InfoCreatedBy As String = "CreatedBy"

#End Region


#Region "Data Types"

  ''' <summary>
  ''' Reifeklasse des Herstellerschlüssels.
  ''' </summary>
  Public Enum KeyStatus
    ''' <summary>
    ''' Aktueller Schlüssel - darf signieren und verifizieren.
    ''' </summary>
    Active

    ''' <summary>
    ''' Schlüssel vergangener Versionen - darf signierte Daten noch
    ''' verifizieren, aber keine neuen Signaturen erzeugen.
    ''' </summary>
    Legacy
  End Enum

  ''' <summary>
  ''' Art der Applikation.
  ''' </summary>
  Public Enum VendorType
    DORVITEC
    Customer
  End Enum

  ''' <summary>
  ''' Eintrag eines Herstellerschlüssels.
  ''' </summary>
  Public NotInheritable Class Entry
    Public Sub New(peStatus As KeyStatus, peApplicationVendorType As VendorType, psName As String, psApplicationVendorGuid As String, psPublicKey As String, Optional psOwner As String = Nothing)
      If String.IsNullOrWhiteSpace(psName) Then
        Throw New InvalidOperationException("Ungültiger Eintrag in PublicVendorKeyRegistry: Name fehlt.")
      End If

      _Name = psName.Trim

      ' This guards against integers cast to the enums, such as CType(5, KeyStatus), which carry
      ' no defined member.
      If Not [Enum].IsDefined(GetType(KeyStatus), peStatus) OrElse
         Not [Enum].IsDefined(GetType(VendorType), peApplicationVendorType) Then
        Throw New InvalidOperationException("Ungültiger Eintrag in PublicVendorKeyRegistry '" & Name & "': Status oder ApplicationVendorType ist ungültig.")
      End If

      _Status = peStatus
      _ApplicationVendorType = peApplicationVendorType

      Dim lgVendorGuid As Guid
      ' Text that does not parse and the empty Guid are both rejected, so every entry has a usable
      ' lookup Guid.
      If String.IsNullOrWhiteSpace(psApplicationVendorGuid) OrElse
         Not Guid.TryParse(psApplicationVendorGuid.Trim, lgVendorGuid) OrElse
         lgVendorGuid = Guid.Empty Then
        Throw New InvalidOperationException("Ungültiger Eintrag in PublicVendorKeyRegistry '" & Name & "': ApplicationVendorGuid '" & psApplicationVendorGuid & "' ist ungültig.")
      End If
      _ApplicationVendorGuid = lgVendorGuid

      Dim loParams As RSAParameters
      If Not TryParse(psPublicKey, loParams) Then
        Throw New InvalidOperationException("Ungültiger Eintrag in PublicVendorKeyRegistry '" & Name & "': Public Key ist nicht lesbar.")
      End If

      ' Only the modulus and exponent are kept in Base64. Inputs that differ only in formatting or
      ' extra elements give the same PublicKey string.
      _PublicKey = ToCanonicalXml(loParams)
      _Parameters = loParams
      _Fingerprint = GetFingerprint(loParams)
      ' A blank owner is stored as Nothing.
      _Owner = If(String.IsNullOrWhiteSpace(psOwner), Nothing, psOwner.Trim)
    End Sub


#Region "Properties"

    ''' <summary>
    ''' Interner Name.
    ''' </summary>
    Public ReadOnly Property Name As String


    ''' <summary>
    ''' Public Key Guid der Vendor.
    ''' </summary>
    Public ReadOnly Property ApplicationVendorGuid As Guid


    ''' <summary>
    ''' Public Key der Vendor im kanonischen XML.
    ''' </summary>
    Public ReadOnly Property PublicKey As String


    ''' <summary>
    ''' Reifeklasse des Herstellerschlüssels.
    ''' </summary>
    Public ReadOnly Property Status As KeyStatus


    ''' <summary>
    ''' Art der Applikation.
    ''' </summary>
    Public ReadOnly Property ApplicationVendorType As VendorType


    ''' <summary>
    ''' Beschreibender Eigentümer des Herstellerschlüssels.
    ''' </summary>
    Public ReadOnly Property Owner As String


    ''' <summary>
    ''' Fingerabdruck des Public Key (SHA-256) als lesbare Textdarstellung.
    ''' </summary>
    Public ReadOnly Property Fingerprint As String


    ''' <summary>
    ''' True wenn der Herstellerschlüssel bereits überholt ist und nicht
    ''' mehr zum Signieren verwendet wird.
    ''' </summary>
    Public ReadOnly Property IsLegacy As Boolean
      Get
        Return Status = KeyStatus.Legacy
      End Get
    End Property


    ''' <summary>
    ''' True wenn der Herstellerschlüssel zum Signieren von Lizenzen dient.
    ''' </summary>
    Public ReadOnly Property IsLicenseKey As Boolean
      Get
        ' This depends only on the type, so a Legacy DORVITEC key still counts as a licence key.
        ' FindLicenseKey therefore returns it too.
        Return ApplicationVendorType = VendorType.DORVITEC
      End Get
    End Property


    ''' <summary>
    ''' Public Key als RSAParameters für Signatur- und Verschlüsselungsaufrufe.
    ''' </summary>
    Friend ReadOnly Property Parameters As RSAParameters

#End Region


    ''' <summary>
    ''' Textdarstellung des Eintrags.
    ''' </summary>
    Public Overrides Function ToString() As String
      Return Name & " (" & ApplicationVendorGuid.ToString("D") & ", " & Status.ToString & ", " & ApplicationVendorType.ToString & ")"
    End Function

  End Class


  ''' <summary>
  ''' Informationen zur Herstellerschlüssel-Liste - Kunde, Version und Herkunft.
  ''' </summary>
  Public NotInheritable Class KeyListInfo

    ''' <summary>
    ''' Name des Kunden.
    ''' </summary>
    Public Property CustomerName As String


    ''' <summary>
    ''' Kennung des Kunden.
    ''' </summary>
    Public Property CustomerId As String


    ''' <summary>
    ''' Listenversion.
    ''' </summary>
    Public Property Version As Integer


    ''' <summary>
    ''' Erstelldatum der Liste.
    ''' </summary>
    Public Property CreatedAt As Date?


    ''' <summary>
    ''' Ersteller der Liste.
    ''' </summary>
    Public Property CreatedBy As String


    ''' <summary>
    ''' Textdarstellung der Infos.
    ''' </summary>
    Public Overrides Function ToString() As String
      ' CreatedAt is shown in local time. Missing values appear as "-".
      Return "Version " & Version.ToString(CultureInfo.InvariantCulture) & ", Kunde " & If(CustomerName, "-") & " (" & If(CustomerId, "-") & "), erstellt am " & If(Not CreatedAt.HasValue, "-", CreatedAt.Value.ToLocalTime.ToString("dd.MM.yyyy HH:mm:ss", CultureInfo.InvariantCulture)) & " von " & If(CreatedBy, "-")
    End Function

  End Class


  ''' <summary>
  ''' Geladene Herstellerschlüssel-Liste inkl. Infos und Herkunft.
  ''' </summary>
  Public NotInheritable Class KeyList
    Friend Sub New(paKeys() As Entry, poInfo As KeyListInfo, psFilePath As String)
      _Keys = Array.AsReadOnly(paKeys)
      _Info = poInfo
      _FilePath = psFilePath
    End Sub


    ''' <summary>
    ''' Alle Einträge der Liste.
    ''' </summary>
    Public ReadOnly Property Keys As IReadOnlyList(Of Entry)


    ''' <summary>
    ''' Infos zur Liste - Kunde, Version, Erstelldatum.
    ''' </summary>
    Public ReadOnly Property Info As KeyListInfo


    ''' <summary>
    ''' Vollständiger Dateipfad der geladenen Liste.
    ''' </summary>
    Public ReadOnly Property FilePath As String
  End Class


  Private Shared ReadOnly moLogger As Logger = LogManager.GetCurrentClassLogger

  ''' <summary>
  ''' RSAParameters des auditSuiteApplicationMaster.
  ''' </summary>
  Private Shared _moMasterParams As RSAParameters
  Private Shared _msKeysFile As String

  Private Shared ReadOnly _moInitLock As Object = New Object

  ''' <summary>
  ''' Geladene Herstellerschlüssel-Liste. Nothing = nicht initialisiert.
  ''' </summary>
  Private Shared _moKeyList As Lazy(Of KeyList)


  Private Shared ReadOnly Property Current As KeyList
    Get
      ' Volatile.Read pairs with Volatile.Write in Initialize, so readers outside the lock see a
      ' fully constructed Lazy.
      Dim loKeyList As Lazy(Of KeyList) = Volatile.Read(_moKeyList)

      If loKeyList Is Nothing Then
        Throw New InvalidOperationException("PublicVendorKeyRegistry ist nicht initialisiert (Initialize mit dem auditSuiteApplicationMaster fehlt).")
      Else
        Return loKeyList.Value
      End If
    End Get
  End Property


  Public Shared ReadOnly Property DefaultKeysFilePath As String
    Get
      ' The default list lies in the directory of this assembly.
      Return IO.Path.Combine(IO.Path.GetDirectoryName(GetType(PublicVendorKeyRegistry).Assembly.Location), KeysFileName)
    End Get
  End Property


  ''' <summary>
  ''' True wenn Initialize bereits aufgerufen wurde.
  ''' </summary>
  Public Shared ReadOnly Property IsInitialized As Boolean
    Get
      Return Volatile.Read(_moKeyList) IsNot Nothing
    End Get
  End Property


  Public Shared ReadOnly Property LoadedKeyListInfo As KeyListInfo
    Get
      Return Current.Info
    End Get
  End Property


  Public Shared ReadOnly Property LoadedKeysFilePath As String
    Get
      Return Current.FilePath
    End Get
  End Property

#End Region


#Region "Init"

  ''' <summary>
  ''' Initialisiert die PublicVendorKeyRegistry mit dem auditSuiteApplicationMaster.
  ''' Die Herstellerschlüssel-Liste wird lazy beim ersten Zugriff geladen.
  ''' Der auditSuiteApplicationMaster wird aus Sicherheitsgründen aus dem Code
  ''' übergeben - so kann Schadsoftware ihn nicht durch einen eigenen Key ersetzen.
  ''' </summary>
  ''' <param name="psMasterKey">
  ''' Public Key des auditSuiteApplicationMaster.
  ''' </param>
  ''' <param name="psKeysFile">
  ''' Vollständiger Dateipfad der Herstellerschlüssel-Liste. Wenn leer
  ''' oder nicht gesetzt, wird die Datei im Verzeichnis des Codes geladen
  ''' (DefaultKeysFilePath).
  ''' </param>
  Public Shared Sub Initialize(psMasterKey As String, Optional psKeysFile As String = Nothing)
    Dim loParams As RSAParameters
    Dim lsKeysFile As String

    ' The master key is parsed before the lock, so an invalid key throws without touching any
    ' state.
    If Not TryParse(psMasterKey, loParams) Then
      Throw New ArgumentException("Der auditSuiteApplicationMaster ist kein gültiger Public Key.", NameOf(psMasterKey))
    End If

    Dim lsCanonicalMasterKey As String = ToCanonicalXml(loParams)
    ' The full path is used so that relative and absolute forms of the same file compare equal.
    lsKeysFile = IO.Path.GetFullPath(If(String.IsNullOrWhiteSpace(psKeysFile), DefaultKeysFilePath, psKeysFile))

    SyncLock _moInitLock
      ' A repeated Initialize with the same master key (compared by modulus and exponent) and the
      ' same full path (compared case-insensitively) is a no-op. Any other combination throws, and
      ' the loaded list is kept.
      If _moKeyList IsNot Nothing Then
        If Not IsSameKey(_moMasterParams, loParams) Then
          Throw New InvalidOperationException("PublicVendorKeyRegistry ist bereits mit einem anderen auditSuiteApplicationMaster initialisiert.")
        ElseIf Not String.Equals(_msKeysFile, lsKeysFile, StringComparison.OrdinalIgnoreCase) Then
          Throw New InvalidOperationException("PublicVendorKeyRegistry ist bereits mit der Herstellerschlüssel-Liste '" & _msKeysFile & "' initialisiert.")
        Else
          Return
        End If
      End If

      ' Both fields are set before the Lazy is published, and only under the lock.
      _moMasterParams = loParams
      _msKeysFile = lsKeysFile
      ' The Lazy runs the load once even under concurrent first access. With
      ' ExecutionAndPublication, an exception from the load is cached and rethrown on every later
      ' access, so a failed load is never retried. The lambda captures the local path and
      ' canonical master key rather than reading the shared fields.
      Volatile.Write(_moKeyList, New Lazy(Of KeyList)(Function() LoadAndLog(lsKeysFile, lsCanonicalMasterKey), LazyThreadSafetyMode.ExecutionAndPublication))
    End SyncLock
  End Sub


  ''' <summary>
  ''' Lädt die Herstellerschlüssel-Liste (sofern noch nicht geschehen). Schlägt das
  ''' Laden fehl, erfolgt kein späterer Wiederholungsversuch - der Fehler muss
  ''' beim Programmstart abgefangen werden.
  ''' </summary>
  Public Shared Sub EnsureLoaded()
    ' Reading Current forces the load and throws if Initialize has not run.
    Dim loForce = Current
  End Sub


  ''' <summary>
  ''' Prüft ob psPublicKey zum Verifizieren zugelassen ist (in der Liste enthalten).
  ''' </summary>
  Public Shared Function IsAllowedForVerify(psPublicKey As String) As Boolean
    ' Active and Legacy keys both pass. Only signing excludes Legacy.
    Return FindByPublicKey(psPublicKey) IsNot Nothing
  End Function


  ''' <summary>
  ''' Prüft ob psPublicKey zum Signieren zugelassen ist.
  ''' Legacy-Schlüssel sind ausgenommen.
  ''' </summary>
  Public Shared Function IsAllowedForSigning(psPublicKey As String) As Boolean
    Dim loKey As Entry = FindByPublicKey(psPublicKey)
    Dim lbAllowed As Boolean = loKey IsNot Nothing AndAlso Not loKey.IsLegacy
    Return lbAllowed
  End Function


  ''' <summary>
  ''' Prüft ob psPublicKey ein Legacy-Key ist.
  ''' </summary>
  Public Shared Function IsLegacyKey(psPublicKey As String) As Boolean
    Dim loKey As Entry = FindByPublicKey(psPublicKey)
    Dim lbAllowed As Boolean = loKey IsNot Nothing AndAlso loKey.IsLegacy
    Return lbAllowed
  End Function


  ''' <summary>
  ''' Prüft ob der psPublicKey zum Signieren zugelassen ist. Dies gilt wenn er enthalten
  ''' und nicht Legacy ist.
  ''' </summary>
  Public Shared Sub EnsureAllowedForSigning(psPublicKey As String)
    If Not IsAllowedForSigning(psPublicKey) Then
      Throw New Exception("Der Herstellerschlüssel ist zum Signieren nicht zugelassen.")
    End If
  End Sub


  ''' <summary>
  ''' Alle Einträge der Herstellerschlüssel-Liste.
  ''' </summary>
  Public Shared Function GetAll() As IReadOnlyList(Of Entry)
    Return Current.Keys
  End Function


  ''' <summary>
  ''' Aktiver DORVITEC-Schlüssel.
  ''' </summary>
  Public Shared Function GetActiveDorvitecKey() As Entry
    ' Exactly one match is guaranteed by ValidateKeys once loading succeeds.
    Return Current.Keys.Single(Function(poKey As Entry) poKey.ApplicationVendorType = VendorType.DORVITEC AndAlso poKey.Status = KeyStatus.Active)
  End Function


  ''' <summary>
  ''' Sucht den Herstellerschlüssel zum Public Key psPublicKey.
  ''' Nothing wenn unbekannt.
  ''' </summary>
  Public Shared Function FindByPublicKey(psPublicKey As String) As Entry
    Dim loParams As RSAParameters
    Dim loKeys As IReadOnlyList(Of Entry)

    ' Current is read before the input is checked, so an uninitialized registry throws even for
    ' invalid input.
    loKeys = Current.Keys
    If Not TryParse(psPublicKey, loParams) Then
      Return Nothing
    Else
      ' Matching compares modulus and exponent bytes, so whitespace or element order in the XML
      ' does not matter.
      Return loKeys.FirstOrDefault(Function(poKey As Entry) IsSameKey(poKey.Parameters, loParams))
    End If
  End Function


  ''' <summary>
  ''' Sucht den Lizenz-Schlüssel zur Vendor-Guid psApplicationVendorGuid.
  ''' Nothing wenn unbekannt.
  ''' </summary>
  Public Shared Function FindLicenseKey(psApplicationVendorGuid As String) As Entry
    Dim loEntry As Entry = FindByVendorGuid(psApplicationVendorGuid)
    If loEntry IsNot Nothing AndAlso loEntry.IsLicenseKey Then
      Return loEntry
    End If

    Return Nothing
  End Function


  ''' <summary>
  ''' Sucht den Herstellerschlüssel zur Application-Vendor-Guid psApplicationVendorGuid.
  ''' Nothing wenn unbekannt.
  ''' </summary>
  Public Shared Function FindByVendorGuid(psApplicationVendorGuid As String) As Entry
    Dim lgGuid As Guid
    Dim loKeys As IReadOnlyList(Of Entry)

    loKeys = Current.Keys
    If String.IsNullOrWhiteSpace(psApplicationVendorGuid) OrElse
       Not Guid.TryParse(psApplicationVendorGuid.Trim, lgGuid) Then
      Return Nothing
    Else
      Return loKeys.FirstOrDefault(Function(poKey As Entry) poKey.ApplicationVendorGuid = lgGuid)
    End If
  End Function


  ''' <summary>
  ''' Sucht den Herstellerschlüssel zur Application-Vendor-Guid pgApplicationVendorGuid.
  ''' Nothing wenn unbekannt.
  ''' </summary>
  Public Shared Function FindByVendorGuid(pgApplicationVendorGuid As Guid) As Entry
    Return Current.Keys.FirstOrDefault(Function(poKey As Entry) poKey.ApplicationVendorGuid = pgApplicationVendorGuid)
  End Function


  ''' <summary>
  ''' Sucht den Herstellerschlüssel zum Namen psName. Groß-/Kleinschreibung ist
  ''' irrelevant. Nothing wenn unbekannt.
  ''' </summary>
  Public Shared Function FindByName(psName As String) As Entry
    Dim loKeys As IReadOnlyList(Of Entry)

    loKeys = Current.Keys
    If String.IsNullOrWhiteSpace(psName) Then
      Return Nothing
    Else
      ' The name is trimmed and compared case-insensitively. ValidateKeys ensures at most one
      ' entry can match.
      Return loKeys.FirstOrDefault(Function(poKey As Entry) String.Equals(poKey.Name, psName.Trim, StringComparison.OrdinalIgnoreCase))
    End If
  End Function


  ''' <summary>
  ''' This needs no loaded list or Initialize call. It returns Nothing for unparsable input.
  ''' </summary>
  Public Shared Function GetFingerprint(psPublicKey As String) As String
    Dim loParams As RSAParameters

    If Not TryParse(psPublicKey, loParams) Then
      Return Nothing
    Else
      Return GetFingerprint(loParams)
    End If
  End Function

#End Region


#Region "Loading & Validation"

  ''' <summary>
  ''' Lädt die Herstellerschlüssel-Liste psFile und entschlüsselt sie mit dem
  ''' auditSuiteApplicationMaster psMasterKey.
  ''' </summary>
  Public Shared Function ReadKeyList(psFile As String, psMasterKey As String) As KeyList
    ' This reads and validates only. It neither needs nor changes the registry state.
    Dim loMasterParams As RSAParameters
    Dim loStore As SignedStoreHandler.ItemStore
    Dim loItem As SignedStoreHandler.DataBlock
    Dim loList As List(Of Entry)
    Dim laKeys() As Entry

    If Not TryParse(psMasterKey, loMasterParams) Then
      Throw New ArgumentException("Der auditSuiteApplicationMaster ist kein gültiger Public Key.", NameOf(psMasterKey))
    End If

    ' A missing file fails before any attempt to open it.
    If Not IO.File.Exists(psFile) Then
      Throw New InvalidOperationException("Die Herstellerschlüssel-Liste '" & psFile & "' wurde nicht gefunden.")
    Else
      Try
        loStore = SignedStoreHandler.ItemStore.OpenEncrypted(psFile, ToCanonicalXml(loMasterParams))
      Catch ex As Exception
        ' Any failure from OpenEncrypted is reported with the file name and keeps the original as
        ' inner exception.
        Throw New InvalidOperationException("Ungültige Herstellerschlüssel-Liste '" & psFile & "': " & ex.Message, ex)
      End Try
    End If

    Try
      loItem = loStore.GetDataBlock(CType(3, SignedStoreHandler.DataBlockId))
      ' Keys block fehlt.
      If loItem Is Nothing Then
        Throw New InvalidOperationException("Der Block " & CType(3, SignedStoreHandler.DataBlockId).ToString & " fehlt.")
      End If

      loList = New List(Of Entry)
      For Each loValue As SignedStoreHandler.CollectionItem In loItem.Items
        Dim loEntry As Entry = ParseStoreValue(loValue.Value)

        ' Key muss unter seiner ApplicationVendorGuid im Store liegen.
        If Not loItem.GetItem(loEntry.ApplicationVendorGuid.ToString("D")) Is loValue Then
          Throw New InvalidOperationException("Der Eintrag '" & loEntry.Name & "' steht nicht unter seiner ApplicationVendorGuid.")
        Else
          loList.Add(loEntry)
        End If
      Next
      laKeys = loList.ToArray

      ValidateKeys(laKeys, loMasterParams)

      Return New KeyList(laKeys, ReadInfo(loStore), IO.Path.GetFullPath(psFile))

    Catch ex As InvalidOperationException
      Throw New InvalidOperationException("Ungültige Herstellerschlüssel-Liste '" & psFile & "': " & ex.Message, ex)
    Catch ex As FormatException
      Throw New InvalidOperationException("Ungültige Herstellerschlüssel-Liste '" & psFile & "': " & ex.Message, ex)
    Catch ex As XmlException
      Throw New InvalidOperationException("Ungültige Herstellerschlüssel-Liste '" & psFile & "': " & ex.Message, ex)
    End Try
  End Function


  ''' <summary>
  ''' Wertet einen einzelnen Eintrag des Key-Stores aus.
  ''' </summary>
  Public Shared Function ParseStoreValue(psValue As String) As Entry
    Dim loEntry As XElement
    Dim lsName As String
    Dim lsStatus As String
    Dim lsType As String
    Dim loKeyValue As XElement

    If String.IsNullOrWhiteSpace(psValue) Then
      Throw New InvalidOperationException("Leerer Eintrag in der Herstellerschlüssel-Liste.")
    End If

    ' Malformed XML throws an XmlException, which ReadKeyList wraps.
    loEntry = XElement.Parse(psValue)
    If loEntry.Name <> "VendorKey" Then
      Throw New InvalidOperationException("Unbekannter Eintrag '" & loEntry.Name.ToString & "' in der Herstellerschlüssel-Liste.")
    End If

    ' Converting a missing attribute yields Nothing. A missing Name or Guid is then rejected by
    ' the Entry constructor.
    lsName = loEntry.Attribute("Name")
    lsStatus = loEntry.Attribute("Status")
    lsType = loEntry.Attribute("Type")
    ' Enum.IsDefined with a string matches member names exactly and case-sensitively. "active" or
    ' "0" is rejected here instead of being accepted by Enum.Parse.
    If lsStatus Is Nothing OrElse Not [Enum].IsDefined(GetType(KeyStatus), lsStatus) OrElse
       lsType Is Nothing OrElse Not [Enum].IsDefined(GetType(VendorType), lsType) Then
      Throw New InvalidOperationException("Ungültiger Status oder Typ beim Eintrag '" & lsName & "' in der Herstellerschlüssel-Liste.")
    End If

    loKeyValue = loEntry.Element("RSAKeyValue")
    If loKeyValue Is Nothing Then
      Throw New InvalidOperationException("Public Key fehlt beim Eintrag '" & lsName & "' in der Herstellerschlüssel-Liste.")
    Else
      Return New Entry(CType([Enum].Parse(GetType(KeyStatus), lsStatus), KeyStatus),
                       CType([Enum].Parse(GetType(VendorType), lsType), VendorType),
                       lsName, loEntry.Attribute("Guid"), loKeyValue.ToString(SaveOptions.DisableFormatting), loEntry.Attribute("Owner"))
    End If
  End Function


  Private Shared Function LoadAndLog(psFile As String, psMasterKey As String) As KeyList
    Dim loList As KeyList

    Try
      loList = ReadKeyList(psFile, psMasterKey)

      ' Counts are grouped per status and type. For example: "Active/DORVITEC 1, Legacy/Customer
      ' 2".
      moLogger.Info("Herstellerschlüssel-Liste '" & psFile & "' geladen (" & loList.Info.ToString & "): " &
                    String.Join(", ",
                          loList.Keys.GroupBy(Function(poKey As Entry) poKey.Status.ToString & "/" & poKey.ApplicationVendorType.ToString).
                                      Select(Function(poGroup As IGrouping(Of String, Entry)) poGroup.Key & " " & poGroup.Count.ToString(CultureInfo.InvariantCulture))))
      Return loList
    Catch ex As Exception
      moLogger.Error(ex, "Herstellerschlüssel-Liste '" & psFile & "' konnte nicht geladen werden.")
      ' The bare Throw keeps the original stack trace after logging.
      Throw
    End Try
  End Function


  Private Shared Function ReadInfo(poStore As SignedStoreHandler.ItemStore) As KeyListInfo
    Dim loItem As SignedStoreHandler.DataBlock
    Dim lsVersion As String
    Dim liVersion As Integer
    Dim lsCreatedAt As String
    Dim ldCreatedAt As Date
    Dim loInfo As KeyListInfo

    loItem = poStore.GetDataBlock(CType(4, SignedStoreHandler.DataBlockId))
    ' Info-Block fehlt.
    If loItem Is Nothing Then
      Throw New InvalidOperationException("Der Block " & CType(4, SignedStoreHandler.DataBlockId).ToString & " fehlt.")
    Else
      lsVersion = loItem.GetItem(InfoVersion)?.Value
      ' NumberStyles.None accepts digits only, so "+3", " 3" and "-1" are rejected. A missing
      ' Version item gives Nothing, which also fails.
      If Not Int32.TryParse(lsVersion, NumberStyles.None, CultureInfo.InvariantCulture, liVersion) Then
        Throw New InvalidOperationException("Version '" & lsVersion & "' ist ungültig.")
      End If

      lsCreatedAt = loItem.GetItem(InfoCreatedAt)?.Value
      loInfo = New KeyListInfo With {.Version = liVersion,
                                     .CustomerName = loItem.GetItem(InfoCustomerName)?.Value,
                                     .CustomerId = loItem.GetItem(InfoCustomerId)?.Value,
                                     .CreatedBy = loItem.GetItem(InfoCreatedBy)?.Value}
      ' CreatedAt is optional: if the text is missing or unparsable, it stays Nothing without an
      ' error. RoundtripKind keeps the Kind given by a trailing "Z" or an offset.
      If Date.TryParse(lsCreatedAt, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, ldCreatedAt) Then
        loInfo.CreatedAt = ldCreatedAt
      End If

      Return loInfo
    End If
  End Function


  Private Shared Sub ValidateKeys(paKeys() As Entry, poMaster As RSAParameters)
    For i As Integer = 0 To paKeys.Length - 1
      ' The master key that unlocks the file must not also appear as an entry.
      If IsSameKey(paKeys(i).Parameters, poMaster) Then
        Throw New InvalidOperationException("Fehlkonfiguration: Der auditSuiteApplicationMaster ist als Arbeitsschlüssel '" & paKeys(i).Name & "' eingetragen.")
      End If

      ' Each pair is checked once. Names are compared case-insensitively, so "Foo" and "foo"
      ' conflict. The first clash found throws.
      For j As Integer = i + 1 To paKeys.Length - 1
        With paKeys(i)
          If String.Equals(.Name, paKeys(j).Name, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("Name '" & .Name & "' ist doppelt vorhanden.")
          ElseIf (.ApplicationVendorGuid = paKeys(j).ApplicationVendorGuid) Then
            Throw New InvalidOperationException("ApplicationVendorGuid " & .ApplicationVendorGuid.ToString("D") & " ist bei '" & .Name & "' und '" & paKeys(j).Name & "' eingetragen.")
          ElseIf IsSameKey(.Parameters, paKeys(j).Parameters) Then
            Throw New InvalidOperationException("Public Key ist bei '" & .Name & "' und '" & paKeys(j).Name & "' eingetragen.")
          End If
        End With
      Next
    Next

    Dim laDorvitecKeyNames As String() =
          (From loKey In paKeys Where loKey.ApplicationVendorType = VendorType.DORVITEC AndAlso loKey.Status = KeyStatus.Active Select loKey.Name).ToArray
    ' The list must hold exactly one Active DORVITEC key. Any number of Legacy or Customer keys is
    ' allowed. GetActiveDorvitecKey relies on this for its Single call.
    If laDorvitecKeyNames.Length <> 1 Then
      Throw New InvalidOperationException("Es muss genau ein aktiver DORVITEC-Key eingetragen sein, gefunden: " & If(laDorvitecKeyNames.Length = 0, "keiner", String.Join(", ", laDorvitecKeyNames)) & ".")
    End If

  End Sub

#End Region


#Region "Key Helpers"

  Private Shared Function GetFingerprint(poParams As RSAParameters) As String
    Dim laBytes() As Byte
    Dim loHash As Byte()
    Dim loText As StringBuilder

    ' The hash input is the modulus bytes followed by the exponent bytes. For example, a 256-byte
    ' modulus and a 3-byte exponent give 259 bytes.
    laBytes = poParams.Modulus.Concat(poParams.Exponent).ToArray
    Using loSHA256 = New SHA256CryptoServiceProvider
      loHash = loSHA256.ComputeHash(laBytes)
    End Using

    loText = New StringBuilder
    For i As Integer = 0 To loHash.Length - 1
      ' A space separates each group of two bytes. A 32-byte hash gives 16 groups of 4 hex digits:
      ' 64 digits plus 15 spaces, 79 characters in all.
      If i > 0 AndAlso i Mod 2 = 0 Then
        loText.Append(" "c)
      End If

      loText.Append(loHash(i).ToString("X2", CultureInfo.InvariantCulture))
    Next

    Return loText.ToString
  End Function


  Private Shared Function ToCanonicalXml(poParams As RSAParameters) As String
    Return "<RSAKeyValue>" &
           "<Modulus>" & Convert.ToBase64String(poParams.Modulus) & "</Modulus>" &
           "<Exponent>" & Convert.ToBase64String(poParams.Exponent) & "</Exponent>" &
           "</RSAKeyValue>"
  End Function


  Private Shared Function IsSameKey(poA As RSAParameters, poB As RSAParameters) As Boolean
    ' A key without a modulus never matches, not even another key without one.
    Return poA.Modulus IsNot Nothing AndAlso poB.Modulus IsNot Nothing AndAlso
           poA.Modulus.SequenceEqual(poB.Modulus) AndAlso
           poA.Exponent.SequenceEqual(poB.Exponent)
  End Function


  Private Shared Function TryParse(psPublicKey As String, ByRef poParams As RSAParameters) As Boolean
    poParams = New RSAParameters
    If String.IsNullOrWhiteSpace(psPublicKey) Then
      Return False
    Else
      Try
        Using loRSA = New RSACryptoServiceProvider
          ' Keeps the imported key out of the machine's key container.
          loRSA.PersistKeyInCsp = False
          loRSA.FromXmlString(psPublicKey)
          ' Exporting with False keeps only the public part. Any private values in the input are
          ' dropped.
          poParams = loRSA.ExportParameters(False)
        End Using

        Return poParams.Modulus IsNot Nothing AndAlso poParams.Exponent IsNot Nothing
      Catch
        Return False
      End Try
    End If
  End Function

#End Region

End Class
End Namespace
