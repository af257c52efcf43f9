Imports auditDAO
Imports auditDAO.Records
Imports AEZip
Imports ICSharpCode.SharpZipLib.Zip
Imports System.IO
Imports AuditHandler
Imports AuditData
Imports System.Linq
Imports auditDAL
Imports auditDAL.Handlers
Imports AuditHandler.Results
Imports NLog
Imports auditDAO.Queries
Imports ServiceInterchanger.Helper
Imports ASCommon.Logging
Imports dorvitec

Namespace Net.Complex
''' <summary>
''' Die Basisklasse die die Standardfunktionen beinhaltet, 
'''  die von den Abtretungstypen (AbtretungExportTyp, AbtretungImportTyp,...) 
'''  verwendet werden.
''' </summary>
''' <remarks></remarks>
Public MustInherit Class BaseInterchangerComplex
    Inherits InterchangerNET

    ''' <summary>
    ''' Every member has an explicit number, so adding or reordering members leaves existing values
    ''' unchanged. The dataset types are 1 to 9; NONE (0) is the type of a dataset group and ALL
    ''' (10) stands for every type.
    ''' </summary>
    Enum DatasetContentType
        NONE = 0
        Values = 1
        Notes = 2
        AdaptionNodes = 3
        ExternalReferences = 4
        Permissions = 5
        TIMEENTRIES = 6
        AdaptionFlags = 7
        RepetitionAnswersOnly = 8
        PredictedEfforts = 9
        ALL = 10
    End Enum

#Region "Systeminfo"

    ''' <summary>
    ''' Writes one SysteminfosRecord with a fresh Guid and the current local time, mapping product,
    ''' Windows user, version and remark to Sysinfo0 to Sysinfo3 in that order. The insert runs in
    ''' its own transaction; on failure it is rolled back and the exception rethrown, so the leave
    ''' trace is not written in that case.
    ''' </summary>
    Protected Sub WriteSysteminfo(psProduct As String, psWinUser As String, psVersion As String, psRemark As String)
        TraceEnterMethods(Me, "")

        Dim loRec As SysteminfosRecord
        Dim loDH As MSSQLDataHandler(Of SysteminfosRecord)

        loRec = New SysteminfosRecord
        loRec.ID = System.Guid.NewGuid
        loRec.Sysinfo0 = psProduct
        loRec.Sysinfo1 = psWinUser
        loRec.Sysinfo2 = psVersion
        loRec.Sysinfo3 = psRemark
        loRec.SysinfoD = Date.Now

        loDH = New MSSQLDataHandler(Of SysteminfosRecord)(MSSQLConnectionString)
        loDH.BeginTransaction()
        Try
            loDH.InsertObjects(New SysteminfosRecord() {loRec})
            loDH.CommitTransaction()
        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw
        Finally
            loDH = Nothing
        End Try

        TraceLeaveMethods(Me, "")

    End Sub

#End Region

#Region "DB-Operations"

    ''' <summary>
    ''' Serialises the user, user group and group membership tables as XML into three special
    ''' entries of a zip container, each stamped with the current time. The user list must be loaded
    ''' and non-empty, otherwise an exception stops the copy before any entry is added, so a zip
    ''' never receives group tables without the user table; the two group tables are written as
    ''' read, with no such check.
    ''' </summary>
    Protected Sub CopyUserTablesIntoContainer(poZip As AEZip.BaseZipFile)

        Dim loUsers As List(Of UsersRecord)

        TraceEnterMethods(Me, "")

        loUsers = SelectAllUsers()
        ' Nothing (the query gave no list) and an empty list raise different messages, so the log
        ' shows which of the two happened.
        If loUsers Is Nothing Then
            Throw New Exception("Benutzer konnten nicht geladen werden")
        End If
        If loUsers.Count = 0 Then
            Throw New Exception("Keine Benutzer in der Datenbank gefunden")
        End If

        ' The list serialised here is the one SelectAllUsers returned, with WinLogin, Active and
        ' the licence fields already parsed from Identity.
        ContainerStructure.AddSpecialEntryString(poZip, _
                                                 AuditHandler.ContainerStructure.SpecialEntries.AM_UserRecords, _
                                                 Date.Now, _
                                                 ObjectToString(loUsers, DeSerializationType.XML))
        moLogger.Debug("CopyUserTablesIntoContainer[Zip]: UsersRecord added to containerstructure")

        ContainerStructure.AddSpecialEntryString(poZip, _
                                                  AuditHandler.ContainerStructure.SpecialEntries.AM_UsergroupRecords, _
                                                  Date.Now, _
                                                  ObjectToString(SelectAllUsergroups, DeSerializationType.XML))
        moLogger.Debug("CopyUserTablesIntoContainer[Zip]: UsergroupsRecord added to containerstructure")

        ContainerStructure.AddSpecialEntryString(poZip, _
                                                 AuditHandler.ContainerStructure.SpecialEntries.AM_UsergroupUserRecords, _
                                                 Date.Now, _
                                                 ObjectToString(SelectAllUsergroupUserRecords, DeSerializationType.XML))
        moLogger.Debug("CopyUserTablesIntoContainer[Zip]: UsergroupUsersRecord added to containerstructure")

        TraceLeaveMethods(Me, "")

    End Sub

    ''' <summary>
    ''' Same checks and the same three tables as the zip overload, but the lists are assigned to the
    ''' container's properties instead of being serialised into entries.
    ''' UpdateUsersAndGroupsPermissionsCounters calls this overload first, so an empty user table
    ''' stops the counting before it starts.
    ''' </summary>
    Protected Sub CopyUserTablesIntoContainer(poContainer As AuditHandler.Container)

        Dim loUsers As List(Of UsersRecord)

        TraceEnterMethods(Me, "")

        loUsers = SelectAllUsers()
        If loUsers Is Nothing Then
            Throw New Exception("Benutzer konnten nicht geladen werden")
        End If
        If loUsers.Count = 0 Then
            Throw New Exception("Keine Benutzer in der Datenbank gefunden")
        End If

        poContainer.UserRecords = loUsers
        moLogger.Debug("CopyUserTablesIntoContainer[C]: UsersRecord added to containerstructure")

        poContainer.UsergroupRecords = SelectAllUsergroups()
        moLogger.Debug("CopyUserTablesIntoContainer[C]: UsergroupsRecord added to containerstructure")

        poContainer.UsergroupUserRecords = SelectAllUsergroupUserRecords()
        moLogger.Debug("CopyUserTablesIntoContainer[C]: UsergroupUsersRecord added to containerstructure")

        TraceLeaveMethods(Me, "")

    End Sub

    ''' <summary>
    ''' Adds one line per value change to Werte.csv in the zip. Lines come from poSyncValues when it
    ''' is not Nothing; the archive list poAVRL is used only when the sync list is Nothing, even if
    ''' the sync list is empty. Only items whose runtime type is exactly StringVariableItem,
    ''' NumericVariableItem, BooleanVariableItem or DateTimeVariableItem produce a line, because the
    ''' checks compare types with Is rather than TypeOf; any other type, a subclass included, is
    ''' skipped without a trace.
    ''' </summary>
    Protected Sub WriteValuesCSV(poZip As ICSharpCode.SharpZipLib.Zip.ZipFile, _
                                 poSyncValues As List(Of AuditHandler.Results.ItemResultInfo), _
                                 poAVRL As List(Of AuditHandler.Archive.ArchiveValueRecord), _
                                 psWinUser As String)
        TraceEnterMethods(Me, "")

        ' Fixed entry name inside the zip; every call on the same zip appends to this one file.
        Dim lsCSVEntryName As String = "Werte.csv"
        Dim loCSVMS As New MemoryStream
        Dim loCSVEntry As ZipEntry = Nothing
        ' Set only when no entry exists yet; it decides at the end between a fresh entry with
        ' header and an append behind the old bytes.
        Dim lbCreateNewCSV As Boolean = False

        Dim loSB As New System.Text.StringBuilder
        ' One timestamp to the minute for all lines of this call, so the first column is the same
        ' for every line written in one run; the per-value change time in the last column has
        ' seconds.
        Dim ldUpdated As String = Date.Now.ToString("yyyy.MM.dd HH:mm")
        ' Reused across iterations; each branch sets it before the line is built, so no value
        ' leaks from one item to the next.
        Dim lsValue As String = ""
        Dim lnBuffer As Byte()

        'Alten Entry holen und löschen
        If SharpZip.EntryExists(poZip, lsCSVEntryName) Then
            ' The old content is kept in memory and the entry deleted so the same name can be
            ' written again with the old bytes in front. If EntryExists is true but GetEntry
            ' returns Nothing, loCSVMS stays empty and lbCreateNewCSV stays False, so
            ' AppendCSVEntry2Zip gets an empty old buffer and the new lines carry no header.
            loCSVEntry = SharpZip.GetEntry(poZip, lsCSVEntryName)
            If Not loCSVEntry Is Nothing Then
                loCSVMS = SharpZip.ExtractEntryMemoryStream(poZip, loCSVEntry)
                SharpZip.DeleteEntry(poZip, loCSVEntry)
            End If
        Else
            ' Six double-quoted columns separated by semicolons; every data line below keeps this
            ' order: run time, item key, name, value, modifier, change time.
            loSB.AppendLine("""Aktualisiert am"";""ID"";""Frage/Name"";""Wert"";""Geändert von"";""Geändert am""")
            lbCreateNewCSV = True
        End If

        ' The sync list wins even when it is empty; then no lines are added and the archive list
        ' is not looked at.
        If Not poSyncValues Is Nothing Then
            For Each loIRI As ItemResultInfo In poSyncValues
                ' Exact type match; the four branches differ only in the cast and in the quote
                ' handling of string answers.
                If loIRI.Item.GetType() Is GetType(AuditData.DatastoreItems.ClassElements.StringVariableItem) Then
                    Dim loTmp As AuditData.DatastoreItems.ClassElements.StringVariableItem
                    loTmp = loIRI.Item
                    ' A missing assignment or a Nothing value is written as the marker {nicht
                    ' beantwortet}, so unanswered variables still get a line.
                    If loTmp.Assignment Is Nothing OrElse loTmp.Assignment.Value Is Nothing Then
                        lsValue = "{nicht beantwortet}"
                    Else
                        ' Double quotes inside a string answer become single quotes, since every
                        ' field is wrapped in double quotes and nothing doubles them. Example: an
                        ' answer reading He said "yes" is written as He said 'yes'.
                        lsValue = Replace(loTmp.Assignment.Value.ToString, """", "'")
                    End If
                    ' The name column joins the text after the last dot of the root node with the
                    ' node type text from its last dot on, then ': ' and the display name.
                    ' Example: root 'A.B.Root', node type 'X.Y.Variable' and display name 'Q1'
                    ' give 'Root.Variable: Q1'. In the sync branch modifier and change time always
                    ' come from the item.
                    loSB.AppendLine("""" & ldUpdated & """;" & _
                                    """" & loTmp.Key.ToString() & """;" & _
                                    """" & Mid(loTmp.DeclarationNode.RootNode.ToString(), InStrRev(loTmp.DeclarationNode.RootNode.ToString(), ".") + 1) &
                                           Mid(loTmp.GetNodeType().ToString(), InStrRev(loTmp.GetNodeType().ToString(), ".")) & _
                                           ": " & _
                                           loTmp.GetDisplayableName & """;" & _
                                    """" & lsValue & """;" &
                                    """" & loTmp.ValueModifyWinLogin & """;" &
                                    """" & loTmp.ValueModifyDateTime.ToString("yyyy.MM.dd HH:mm:ss") & """")
                    loTmp = Nothing

                ElseIf loIRI.Item.GetType() Is GetType(AuditData.DatastoreItems.ClassElements.NumericVariableItem) Then
                    Dim loTmp As AuditData.DatastoreItems.ClassElements.NumericVariableItem
                    loTmp = loIRI.Item
                    If loTmp.Assignment Is Nothing OrElse loTmp.Assignment.Value Is Nothing Then
                        lsValue = "{nicht beantwortet}"
                    Else
                        ' Numeric answers are written with the value's own ToString and without
                        ' quote replacement, unlike string answers.
                        lsValue = loTmp.Assignment.Value.ToString
                    End If

                    loSB.AppendLine("""" & ldUpdated & """;" & _
                                    """" & loTmp.Key.ToString() & """;" & _
                                    """" & Mid(loTmp.DeclarationNode.RootNode.ToString(), InStrRev(loTmp.DeclarationNode.RootNode.ToString(), ".") + 1) &
                                           Mid(loTmp.GetNodeType().ToString(), InStrRev(loTmp.GetNodeType().ToString(), ".")) & _
                                           ": " & _
                                           loTmp.GetDisplayableName & """;" & _
                                    """" & lsValue & """;" &
                                    """" & loTmp.ValueModifyWinLogin & """;" &
                                    """" & loTmp.ValueModifyDateTime.ToString("yyyy.MM.dd HH:mm:ss") & """")
                    loTmp = Nothing

                ElseIf loIRI.Item.GetType() Is GetType(AuditData.DatastoreItems.ClassElements.BooleanVariableItem) Then
                    Dim loTmp As AuditData.DatastoreItems.ClassElements.BooleanVariableItem
                    loTmp = loIRI.Item
                    If loTmp.Assignment Is Nothing OrElse loTmp.Assignment.Value Is Nothing Then
                        lsValue = "{nicht beantwortet}"
                    Else
                        ' Boolean answers likewise use the value's ToString text without quote
                        ' replacement.
                        lsValue = loTmp.Assignment.Value.ToString
                    End If

                    loSB.AppendLine("""" & ldUpdated & """;" & _
                                    """" & loTmp.Key.ToString() & """;" & _
                                    """" & Mid(loTmp.DeclarationNode.RootNode.ToString(), InStrRev(loTmp.DeclarationNode.RootNode.ToString(), ".") + 1) &
                                           Mid(loTmp.GetNodeType().ToString(), InStrRev(loTmp.GetNodeType().ToString(), ".")) & _
                                           ": " & _
                                           loTmp.GetDisplayableName & """;" & _
                                    """" & lsValue & """;" &
                                    """" & loTmp.ValueModifyWinLogin & """;" &
                                    """" & loTmp.ValueModifyDateTime.ToString("yyyy.MM.dd HH:mm:ss") & """")
                    loTmp = Nothing

                ElseIf loIRI.Item.GetType Is GetType(AuditData.DatastoreItems.ClassElements.DateTimeVariableItem) Then
                    Dim loTmp As AuditData.DatastoreItems.ClassElements.DateTimeVariableItem
                    loTmp = loIRI.Item
                    If loTmp.Assignment Is Nothing OrElse loTmp.Assignment.Value Is Nothing Then
                        lsValue = "{nicht beantwortet}"
                    Else
                        ' Date answers use plain ToString as well, not the fixed yyyy.MM.dd layout
                        ' of the time columns, so their layout follows the value's own formatting.
                        lsValue = loTmp.Assignment.Value.ToString
                    End If

                    loSB.AppendLine("""" & ldUpdated & """;" & _
                                    """" & loTmp.Key.ToString() & """;" & _
                                    """" & Mid(loTmp.DeclarationNode.RootNode.ToString(), InStrRev(loTmp.DeclarationNode.RootNode.ToString(), ".") + 1) &
                                           Mid(loTmp.GetNodeType().ToString(), InStrRev(loTmp.GetNodeType().ToString(), ".")) & _
                                           ": " & _
                                           loTmp.GetDisplayableName & """;" & _
                                    """" & lsValue & """;" &
                                    """" & loTmp.ValueModifyWinLogin & """;" &
                                    """" & loTmp.ValueModifyDateTime.ToString("yyyy.MM.dd HH:mm:ss") & """")
                    loTmp = Nothing

                End If
            Next

        ElseIf Not poAVRL Is Nothing Then

            ' Archive records use the same four exact types and the same value column as the sync
            ' branch; only the last two columns differ, depending on psWinUser.
            For Each loAVR As AuditHandler.Archive.ArchiveValueRecord In poAVRL
                If loAVR.Item.GetType() Is GetType(AuditData.DatastoreItems.ClassElements.StringVariableItem) Then
                    Dim loTmp As AuditData.DatastoreItems.ClassElements.StringVariableItem
                    loTmp = loAVR.Item
                    If loTmp.Assignment Is Nothing OrElse loTmp.Assignment.Value Is Nothing Then
                        lsValue = "{nicht beantwortet}"
                    Else
                        lsValue = Replace(loTmp.Assignment.Value.ToString, """", "'")
                    End If

                    Dim lsLine As String = ""
                    ' lsLine ends with the opening quote of the modifier column, so both branches
                    ' below only add the modifier text and what follows it.
                    lsLine = """" & ldUpdated & """;" & _
                                    """" & loTmp.Key.ToString() & """;" & _
                                    """" & Mid(loTmp.DeclarationNode.RootNode.ToString(), InStrRev(loTmp.DeclarationNode.RootNode.ToString(), ".") + 1) &
                                           Mid(loTmp.GetNodeType().ToString(), InStrRev(loTmp.GetNodeType().ToString(), ".")) & _
                                           ": " & _
                                           loTmp.GetDisplayableName & """;" & _
                                    """" & lsValue & """;" &
                                    """"
                    ' An empty psWinUser keeps the item's own modifier and change time; any other
                    ' value replaces both with psWinUser and the current time. Example: psWinUser
                    ' user1 gives a line ending in "user1" and the current time, whoever last
                    ' changed the item.
                    If psWinUser = "" Then
                        lsLine = lsLine & loTmp.ValueModifyWinLogin & """;" &
                                    """" & loTmp.ValueModifyDateTime.ToString("yyyy.MM.dd HH:mm:ss") & """"
                    Else
                        lsLine = lsLine & psWinUser & """;" &
                                   """" & Date.Now.ToString("yyyy.MM.dd HH:mm:ss") & """"
                    End If

                    loSB.AppendLine(lsLine)
                    loTmp = Nothing

                ElseIf loAVR.Item.GetType() Is GetType(AuditData.DatastoreItems.ClassElements.NumericVariableItem) Then
                    Dim loTmp As AuditData.DatastoreItems.ClassElements.NumericVariableItem
                    loTmp = loAVR.Item
                    If loTmp.Assignment Is Nothing OrElse loTmp.Assignment.Value Is Nothing Then
                        lsValue = "{nicht beantwortet}"
                    Else
                        lsValue = loTmp.Assignment.Value.ToString
                    End If

                    Dim lsLine As String = ""
                    lsLine = """" & ldUpdated & """;" & _
                                    """" & loTmp.Key.ToString() & """;" & _
                                    """" & Mid(loTmp.DeclarationNode.RootNode.ToString(), InStrRev(loTmp.DeclarationNode.RootNode.ToString(), ".") + 1) &
                                           Mid(loTmp.GetNodeType().ToString(), InStrRev(loTmp.GetNodeType().ToString(), ".")) & _
                                           ": " & _
                                           loTmp.GetDisplayableName & """;" & _
                                    """" & lsValue & """;" &
                                    """"
                    If psWinUser = "" Then
                        lsLine = lsLine & loTmp.ValueModifyWinLogin & """;" &
                                    """" & loTmp.ValueModifyDateTime.ToString("yyyy.MM.dd HH:mm:ss") & """"
                    Else
                        lsLine = lsLine & psWinUser & """;" &
                                   """" & Date.Now.ToString("yyyy.MM.dd HH:mm:ss") & """"
                    End If

                    loSB.AppendLine(lsLine)
                    loTmp = Nothing

                ElseIf loAVR.Item.GetType() Is GetType(AuditData.DatastoreItems.ClassElements.BooleanVariableItem) Then
                    Dim loTmp As AuditData.DatastoreItems.ClassElements.BooleanVariableItem
                    loTmp = loAVR.Item
                    If loTmp.Assignment Is Nothing OrElse loTmp.Assignment.Value Is Nothing Then
                        lsValue = "{nicht beantwortet}"
                    Else
                        lsValue = loTmp.Assignment.Value.ToString
                    End If

                    Dim lsLine As String = ""
                    lsLine = """" & ldUpdated & """;" & _
                                    """" & loTmp.Key.ToString() & """;" & _
                                    """" & Mid(loTmp.DeclarationNode.RootNode.ToString(), InStrRev(loTmp.DeclarationNode.RootNode.ToString(), ".") + 1) &
                                           Mid(loTmp.GetNodeType().ToString(), InStrRev(loTmp.GetNodeType().ToString(), ".")) & _
                                           ": " & _
                                           loTmp.GetDisplayableName & """;" & _
                                    """" & lsValue & """;" &
                                    """"
                    If psWinUser = "" Then
                        lsLine = lsLine & loTmp.ValueModifyWinLogin & """;" &
                                    """" & loTmp.ValueModifyDateTime.ToString("yyyy.MM.dd HH:mm:ss") & """"
                    Else
                        lsLine = lsLine & psWinUser & """;" &
                                   """" & Date.Now.ToString("yyyy.MM.dd HH:mm:ss") & """"
                    End If

                    loSB.AppendLine(lsLine)
                    loTmp = Nothing

                ElseIf loAVR.Item.GetType Is GetType(AuditData.DatastoreItems.ClassElements.DateTimeVariableItem) Then
                    Dim loTmp As AuditData.DatastoreItems.ClassElements.DateTimeVariableItem
                    loTmp = loAVR.Item
                    If loTmp.Assignment Is Nothing OrElse loTmp.Assignment.Value Is Nothing Then
                        lsValue = "{nicht beantwortet}"
                    Else
                        lsValue = loTmp.Assignment.Value.ToString
                    End If

                    Dim lsLine As String = ""
                    lsLine = """" & ldUpdated & """;" & _
                                    """" & loTmp.Key.ToString() & """;" & _
                                    """" & Mid(loTmp.DeclarationNode.RootNode.ToString(), InStrRev(loTmp.DeclarationNode.RootNode.ToString(), ".") + 1) &
                                           Mid(loTmp.GetNodeType().ToString(), InStrRev(loTmp.GetNodeType().ToString(), ".")) & _
                                           ": " & _
                                           loTmp.GetDisplayableName & """;" & _
                                    """" & lsValue & """;" &
                                    """"
                    If psWinUser = "" Then
                        lsLine = lsLine & loTmp.ValueModifyWinLogin & """;" &
                                    """" & loTmp.ValueModifyDateTime.ToString("yyyy.MM.dd HH:mm:ss") & """"
                    Else
                        lsLine = lsLine & psWinUser & """;" &
                                   """" & Date.Now.ToString("yyyy.MM.dd HH:mm:ss") & """"
                    End If

                    loSB.AppendLine(lsLine)
                    loTmp = Nothing

                End If

            Next
        End If

        ' Every call encodes in code page 1252, so old and new bytes can be joined byte by byte;
        ' the umlauts of the headers and markers are in this code page, and characters outside it
        ' go through the encoder's fallback.
        lnBuffer = System.Text.Encoding.GetEncoding(1252).GetBytes(loSB.ToString())
        ' A new entry gets the header plus the lines; an existing one gets its old bytes followed
        ' by only the new lines. When both lists are Nothing, a new entry holds just the header
        ' and an existing one is re-added with its old bytes unchanged.
        If lbCreateNewCSV Then
            SharpZip.AddEntryBytes(poZip, lsCSVEntryName, lnBuffer)
        Else
            Me.AppendCSVEntry2Zip(poZip, lsCSVEntryName, loCSVMS, lnBuffer)
        End If

        TraceLeaveMethods(Me, "")

    End Sub

    ''' <summary>
    ''' Adds note lines to Notizen.csv with the same entry handling, run timestamp and name column
    ''' as WriteValuesCSV. Every item in the chosen list gives one line whatever its type, because
    ''' items are read only as BaseItem. The sync list is used when it is not Nothing, otherwise the
    ''' archive list; note modifier and note change time come from the note-specific fields of the
    ''' item.
    ''' </summary>
    Protected Sub WriteNotesCSV(poZip As ICSharpCode.SharpZipLib.Zip.ZipFile, _
                                 poSyncNotes As List(Of AuditHandler.Results.ItemResultInfo), _
                                 poANRL As List(Of AuditHandler.Archive.ArchiveNoteRecord), _
                                 psWinUser As String)
        TraceEnterMethods(Me, "")

        Dim lsCSVEntryName As String = "Notizen.csv"
        Dim loCSVMS As New MemoryStream
        Dim loCSVEntry As ZipEntry = Nothing
        Dim lbCreateNewCSV As Boolean = False

        Dim loSB As New System.Text.StringBuilder
        Dim ldUpdated As String = Date.Now.ToString("yyyy.MM.dd HH:mm")
        Dim lnBuffer As Byte()

        'Alten Entry holen und löschen
        If SharpZip.EntryExists(poZip, lsCSVEntryName) Then
            loCSVEntry = SharpZip.GetEntry(poZip, lsCSVEntryName)
            If Not loCSVEntry Is Nothing Then
                loCSVMS = SharpZip.ExtractEntryMemoryStream(poZip, loCSVEntry)
                SharpZip.DeleteEntry(poZip, loCSVEntry)
            End If
        Else
            loSB.AppendLine("""Aktualisiert am"";""ID"";""Frage/Name"";""Notiz"";""Geändert von"";""Geändert am""")
            lbCreateNewCSV = True
        End If

        If Not poSyncNotes Is Nothing Then
            For Each loIRI As ItemResultInfo In poSyncNotes
                Dim loTmp As AuditData.DatastoreItems.BaseItem
                loTmp = loIRI.Item


                ' An item without a note is logged as GELÖSCHT, so a removed note still leaves a
                ' line, with the note modifier and time the item carries.
                Dim lsNote As String = "GELÖSCHT"
                If Not loTmp.Note Is Nothing Then
                    lsNote = Replace(loTmp.Note.Text, """", "'")
                End If


                loSB.AppendLine("""" & ldUpdated & """;" & _
                                """" & loTmp.Key.ToString() & """;" & _
                                """" & Mid(loTmp.DeclarationNode.RootNode.ToString(), InStrRev(loTmp.DeclarationNode.RootNode.ToString(), ".") + 1) &
                                       Mid(loTmp.GetNodeType().ToString(), InStrRev(loTmp.GetNodeType().ToString(), ".")) & _
                                       ": " & _
                                       loTmp.GetDisplayableName & """;" & _
                                """" & lsNote & """;" &
                                """" & loTmp.NoteModifyWinLogin & """;" &
                                """" & loTmp.NoteModifyDateTime.ToString("yyyy.MM.dd HH:mm:ss") & """")
                loTmp = Nothing
            Next

        ElseIf Not poANRL Is Nothing Then

            For Each loANR As AuditHandler.Archive.ArchiveNoteRecord In poANRL
                Dim loTmp As AuditData.DatastoreItems.BaseItem
                loTmp = loANR.Item

                Dim lsLine As String = ""
                ' Ends with the opening quote of the note column; the branches below supply the
                ' note text, modifier and time.
                lsLine = """" & ldUpdated & """;" & _
                         """" & loTmp.Key.ToString() & """;" & _
                         """" & Mid(loTmp.DeclarationNode.RootNode.ToString(), InStrRev(loTmp.DeclarationNode.RootNode.ToString(), ".") + 1) &
                                Mid(loTmp.GetNodeType().ToString(), InStrRev(loTmp.GetNodeType().ToString(), ".")) & _
                                ": " & _
                                loTmp.GetDisplayableName & """;" & _
                         """"

                ' With an empty psWinUser the current note text (GELÖSCHT when the item has no
                ' note) and the item's own modifier and time are written. Otherwise the note
                ' column is GELÖSCHT, and psWinUser with the current time is recorded.
                If psWinUser = "" Then
                    loSB.AppendLine(lsLine &
                                    If(loTmp.Note Is Nothing, "GELÖSCHT", Replace(loTmp.Note.Text, """", "'")) & """;" & _
                                    """" & loTmp.NoteModifyWinLogin & """;" & _
                                    """" & loTmp.NoteModifyDateTime.ToString("yyyy.MM.dd HH:mm:ss") & """")
                Else
                    loSB.AppendLine(lsLine &
                                   "GELÖSCHT"";" & _
                                   """" & psWinUser & """;" &
                                   """" & Date.Now.ToString("yyyy.MM.dd HH:mm:ss") & """")
                End If
                loTmp = Nothing
            Next
        End If

        lnBuffer = System.Text.Encoding.GetEncoding(1252).GetBytes(loSB.ToString())
        If lbCreateNewCSV Then
            SharpZip.AddEntryBytes(poZip, lsCSVEntryName, lnBuffer)
        Else
            Me.AppendCSVEntry2Zip(poZip, lsCSVEntryName, loCSVMS, lnBuffer)
        End If

        TraceLeaveMethods(Me, "")

    End Sub

    ''' <summary>
    ''' Adds one line per adaption paragraph to Abschnitte.csv with a comma-separated summary of its
    ''' adaptions. Items that are not exactly AdaptionParagraphItem are skipped in both branches.
    ''' The sync branch names adaptions with TypeOf and upper-case labels and throws on a type it
    ''' does not know; the archive branch matches exact types, uses mixed-case labels and leaves out
    ''' anything else, page breaks included. Modifier and date come from the item's general
    ''' ModifyWinLogin and ModifyDate.
    ''' </summary>
    Protected Sub WriteAdaptionNodesCSV(poZip As ICSharpCode.SharpZipLib.Zip.ZipFile, _
                                 poSyncAdaptionNodes As List(Of AuditHandler.Results.ItemResultInfo), _
                                 poAANRL As List(Of AuditHandler.Archive.ArchiveAdaptionNodeRecord), _
                                 psWinUser As String)
        TraceEnterMethods(Me, "")

        Dim lsCSVEntryName As String = "Abschnitte.csv"
        Dim loCSVMS As New MemoryStream
        Dim loCSVEntry As ZipEntry = Nothing
        Dim lbCreateNewCSV As Boolean = False

        Dim loSB As New System.Text.StringBuilder
        Dim ldUpdated As String = Date.Now.ToString("yyyy.MM.dd HH:mm")
        Dim lnBuffer As Byte()

        'Alten Entry holen und löschen
        If SharpZip.EntryExists(poZip, lsCSVEntryName) Then
            loCSVEntry = SharpZip.GetEntry(poZip, lsCSVEntryName)
            If Not loCSVEntry Is Nothing Then
                loCSVMS = SharpZip.ExtractEntryMemoryStream(poZip, loCSVEntry)
                SharpZip.DeleteEntry(poZip, loCSVEntry)
            End If
        Else
            loSB.AppendLine("""Aktualisiert am"";""ID"";""Frage/Name"";""Überabeitung"";""Editiert von"";""Editiert am""")
            lbCreateNewCSV = True
        End If

        ' Summary buffer shared by both branches and reset for each item.
        Dim lsTmpString As String = ""
        If Not poSyncAdaptionNodes Is Nothing Then
            For Each loIRI As ItemResultInfo In poSyncAdaptionNodes

                If loIRI.Item.GetType.Equals(GetType(AuditData.DatastoreItems.Branches.AdaptionParagraphItem)) Then
                    Dim loTmp As AuditData.DatastoreItems.Branches.AdaptionParagraphItem
                    loTmp = loIRI.Item
                    lsTmpString = ""

                    ' Adaptions are summarised in list order. Example: a paragraph adaption with
                    ' the text Intro, then a table and a picture give 'Intro, TABELLE, BILD'.
                    For Each loAdaption As AuditData.DatastoreItems.Adaptions.BaseAdaption In loTmp.Adaptions
                        ' The separator is added before the type check, so it precedes every entry
                        ' after the first; an unknown type throws right after it.
                        If lsTmpString <> "" Then lsTmpString &= ", "
                        ' TypeOf also accepts subclasses, so if one adaption type derives from
                        ' another the first matching branch wins and the branch order matters.
                        If TypeOf loAdaption Is AuditData.DatastoreItems.Adaptions.PargraphAdaption Then
                            lsTmpString &= Replace(DirectCast(loAdaption, AuditData.DatastoreItems.Adaptions.PargraphAdaption).Text,
                                                   """", "'")
                        ElseIf TypeOf loAdaption Is AuditData.DatastoreItems.Adaptions.TableAdaption Then
                            lsTmpString &= "TABELLE"
                        ElseIf TypeOf loAdaption Is AuditData.DatastoreItems.Adaptions.ChartAdaption Then
                            lsTmpString &= "DIAGRAMM"
                        ElseIf TypeOf loAdaption Is AuditData.DatastoreItems.Adaptions.PictureAdaption Then
                            lsTmpString &= "BILD"
                        ElseIf TypeOf loAdaption Is AuditData.DatastoreItems.Adaptions.PagebreakAdaption Then
                            lsTmpString &= "SEITENUMBRUCH"
                        Else
                            ' An adaption type not listed above ends the method with this
                            ' exception; none of the lines of this call are written to the zip,
                            ' because the buffer is only written at the end.
                            Throw New Exception("Der Datentyp '" & loAdaption.GetType.ToString & "' wird in WriteAdaptionNodesCSV nicht abgehandelt!")
                        End If
                    Next

                    ' A deleted paragraph keeps its summary with ' - GELÖSCHT' appended, or
                    ' becomes just GELÖSCHT when nothing was summarised. Example: 'Intro, TABELLE'
                    ' becomes 'Intro, TABELLE - GELÖSCHT'.
                    If loTmp.DeletedState = True Then
                        If lsTmpString = "" Then
                            lsTmpString = "GELÖSCHT"
                        Else
                            lsTmpString &= " - GELÖSCHT"
                        End If
                    End If

                    loSB.AppendLine("""" & ldUpdated & """;" & _
                                    """" & loTmp.Key.ToString() & """;" & _
                                    """" & Mid(loTmp.DeclarationNode.RootNode.ToString(), InStrRev(loTmp.DeclarationNode.RootNode.ToString(), ".") + 1) &
                                           Mid(loTmp.GetNodeType().ToString(), InStrRev(loTmp.GetNodeType().ToString(), ".")) & _
                                           ": " & _
                                           loTmp.GetDisplayableName & """;" & _
                                    """" & lsTmpString & """;" &
                                    """" & loTmp.ModifyWinLogin & """;" &
                                    """" & loTmp.ModifyDate.ToString("yyyy.MM.dd HH:mm:ss") & """")
                    loTmp = Nothing
                End If
            Next

        ElseIf Not poAANRL Is Nothing Then

            For Each loAANR As AuditHandler.Archive.ArchiveAdaptionNodeRecord In poAANRL

                If loAANR.Item.GetType.Equals(GetType(AuditData.DatastoreItems.Branches.AdaptionParagraphItem)) Then
                    Dim loTmp As AuditData.DatastoreItems.Branches.AdaptionParagraphItem
                    loTmp = loAANR.Item
                    lsTmpString = ""

                    For Each loAdaption As AuditData.DatastoreItems.Adaptions.BaseAdaption In loTmp.Adaptions
                        ' Exact type comparison here, and the separator is added only when a known
                        ' type appends text, so skipped types leave no stray comma.
                        If loAdaption.GetType().Equals(GetType(AuditData.DatastoreItems.Adaptions.PargraphAdaption)) Then
                            If lsTmpString <> "" Then lsTmpString &= ", "
                            lsTmpString &= Replace(DirectCast(loAdaption, AuditData.DatastoreItems.Adaptions.PargraphAdaption).Text,
                                                   """", "'")
                        ElseIf loAdaption.GetType().Equals(GetType(AuditData.DatastoreItems.Adaptions.TableAdaption)) Then
                            If lsTmpString <> "" Then lsTmpString &= ", "
                            lsTmpString &= "Tabelle"
                        ElseIf loAdaption.GetType().Equals(GetType(AuditData.DatastoreItems.Adaptions.ChartAdaption)) Then
                            If lsTmpString <> "" Then lsTmpString &= ", "
                            lsTmpString &= "Diagramm"
                        ElseIf loAdaption.GetType().Equals(GetType(AuditData.DatastoreItems.Adaptions.PictureAdaption)) Then
                            If lsTmpString <> "" Then lsTmpString &= ", "
                            lsTmpString &= "Bild"
                        End If
                    Next

                    If loTmp.DeletedState = True Then
                        If lsTmpString = "" Then
                            lsTmpString = "GELÖSCHT"
                        Else
                            lsTmpString &= " - GELÖSCHT"
                        End If
                    End If

                    Dim lsLine As String = ""
                    lsLine = """" & ldUpdated & """;" & _
                             """" & loTmp.Key.ToString() & """;" & _
                             """" & Mid(loTmp.DeclarationNode.RootNode.ToString(), InStrRev(loTmp.DeclarationNode.RootNode.ToString(), ".") + 1) &
                                    Mid(loTmp.GetNodeType().ToString(), InStrRev(loTmp.GetNodeType().ToString(), ".")) & _
                                    ": " & _
                                    loTmp.GetDisplayableName & """;" & _
                             """"

                    ' With an empty psWinUser the summary and the item's modifier and date are
                    ' written; otherwise the column is GELÖSCHT whatever the summary holds, with
                    ' psWinUser and the current time.
                    If psWinUser = "" Then
                        loSB.AppendLine(lsLine & _
                                        lsTmpString & """;" & _
                                        """" & loTmp.ModifyWinLogin & """;" & _
                                        """" & loTmp.ModifyDate.ToString("yyyy.MM.dd HH:mm:ss") & """")
                    Else
                        loSB.AppendLine(lsLine & _
                                        "GELÖSCHT"";" & _
                                        """" & psWinUser & """;" &
                                        """" & Date.Now.ToString("yyyy.MM.dd HH:mm:ss") & """")
                    End If

                    loTmp = Nothing

                End If
            Next
        End If

        lnBuffer = System.Text.Encoding.GetEncoding(1252).GetBytes(loSB.ToString())
        If lbCreateNewCSV Then
            SharpZip.AddEntryBytes(poZip, lsCSVEntryName, lnBuffer)
        Else
            Me.AppendCSVEntry2Zip(poZip, lsCSVEntryName, loCSVMS, lnBuffer)
        End If

        TraceLeaveMethods(Me, "")

    End Sub

    ''' <summary>
    ''' Adds one line per item to Ausblendungen.csv recording whether the item is hidden in the
    ''' document, as Ja or Nein from AdaptionFlags.HideInDocumentFlag, with the flag-specific
    ''' modifier and time. Every item in the chosen list gets a line regardless of its type. As in
    ''' the other writers the archive list only counts when the sync list is Nothing, and a
    ''' non-empty psWinUser turns archive lines into GELÖSCHT lines stamped with that user and the
    ''' current time.
    ''' </summary>
    Protected Sub WriteAdaptionFlagsCSV(poZip As ICSharpCode.SharpZipLib.Zip.ZipFile, _
                                        poSyncAdaptionFlags As List(Of AuditHandler.Results.ItemResultInfo), _
                                        poAAFRL As List(Of AuditHandler.Archive.ArchiveAdaptionFlagRecord), _
                                        psWinUser As String)
        TraceEnterMethods(Me, "")

        Dim lsCSVEntryName As String = "Ausblendungen.csv"
        Dim loCSVMS As New MemoryStream
        Dim loCSVEntry As ZipEntry = Nothing
        Dim lbCreateNewCSV As Boolean = False

        Dim loSB As New System.Text.StringBuilder
        Dim ldUpdated As String = Date.Now.ToString("yyyy.MM.dd HH:mm")
        Dim lnBuffer As Byte()

        'Alten Entry holen und löschen
        If SharpZip.EntryExists(poZip, lsCSVEntryName) Then
            loCSVEntry = SharpZip.GetEntry(poZip, lsCSVEntryName)
            If Not loCSVEntry Is Nothing Then
                loCSVMS = SharpZip.ExtractEntryMemoryStream(poZip, loCSVEntry)
                SharpZip.DeleteEntry(poZip, loCSVEntry)
            End If
        Else
            loSB.AppendLine("""Aktualisiert am"";""ID"";""Frage/Name"";""Ausgeblendet"";""Geändert von"";""Geändert am""")
            lbCreateNewCSV = True
        End If

        If Not poSyncAdaptionFlags Is Nothing Then
            For Each loIRI As ItemResultInfo In poSyncAdaptionFlags
                Dim loTmp As AuditData.DatastoreItems.BaseItem
                loTmp = loIRI.Item

                ' IIf returns Object, hence the ToString; AdaptionFlags is read without a check,
                ' so every item passed in needs it set.
                loSB.AppendLine("""" & ldUpdated & """;" & _
                                """" & loTmp.Key.ToString() & """;" & _
                                """" & Mid(loTmp.DeclarationNode.RootNode.ToString(), InStrRev(loTmp.DeclarationNode.RootNode.ToString(), ".") + 1) &
                                       Mid(loTmp.GetNodeType().ToString(), InStrRev(loTmp.GetNodeType().ToString(), ".")) & _
                                       ": " & _
                                       loTmp.GetDisplayableName & """;" & _
                                """" & IIf(loTmp.AdaptionFlags.HideInDocumentFlag, "Ja", "Nein").ToString & """;" &
                                """" & loTmp.AdaptionFlagsModifyWinLogin & """;" &
                                """" & loTmp.AdaptionFlagsModifyDateTime.ToString("yyyy.MM.dd HH:mm:ss") & """")
                loTmp = Nothing
            Next

        ElseIf Not poAAFRL Is Nothing Then
            For Each loAAFR As AuditHandler.Archive.ArchiveAdaptionFlagRecord In poAAFRL
                Dim loTmp As AuditData.DatastoreItems.BaseItem
                loTmp = loAAFR.Item

                Dim lsLine As String = ""
                lsLine = """" & ldUpdated & """;" & _
                         """" & loTmp.Key.ToString() & """;" & _
                         """" & Mid(loTmp.DeclarationNode.RootNode.ToString(), InStrRev(loTmp.DeclarationNode.RootNode.ToString(), ".") + 1) &
                                Mid(loTmp.GetNodeType().ToString(), InStrRev(loTmp.GetNodeType().ToString(), ".")) & _
                                ": " & _
                                loTmp.GetDisplayableName & """;" & _
                         """"
                ' Same split as the other archive branches: the item's flag, modifier and time for
                ' an empty psWinUser, otherwise GELÖSCHT with psWinUser and now.
                If psWinUser = "" Then
                    loSB.AppendLine(lsLine & _
                                    IIf(loTmp.AdaptionFlags.HideInDocumentFlag, "Ja", "Nein").ToString & """;" & _
                                    """" & loTmp.AdaptionFlagsModifyWinLogin & """;" & _
                                    """" & loTmp.AdaptionFlagsModifyDateTime.ToString("yyyy.MM.dd HH:mm:ss") & """")
                Else
                    loSB.AppendLine(lsLine & _
                                    "GELÖSCHT"";" & _
                                    """" & psWinUser & """;" &
                                    """" & Date.Now.ToString("yyyy.MM.dd HH:mm:ss") & """")
                End If
                loTmp = Nothing
            Next
        End If

        lnBuffer = System.Text.Encoding.GetEncoding(1252).GetBytes(loSB.ToString())
        If lbCreateNewCSV Then
            SharpZip.AddEntryBytes(poZip, lsCSVEntryName, lnBuffer)
        Else
            Me.AppendCSVEntry2Zip(poZip, lsCSVEntryName, loCSVMS, lnBuffer)
        End If

        TraceLeaveMethods(Me, "")

    End Sub
    ''' <summary>
    ''' Adds one line per item to ExterneReferenzen.csv listing its external references as 'Name
    ''' -&gt; Reference' pairs joined by ', ', with double quotes turned into single quotes. The two
    ''' branches treat a missing reference object differently: the sync branch writes GELÖSCHT, the
    ''' archive branch with an empty psWinUser writes an empty column.
    ''' </summary>
    Protected Sub WriteExternalReferencesCSV(poZip As ICSharpCode.SharpZipLib.Zip.ZipFile, _
                                             poSyncExternalReferences As List(Of AuditHandler.Results.ItemResultInfo), _
                                             poAERRL As List(Of AuditHandler.Archive.ArchiveExternalReferenceRecord), _
                                             psWinUser As String)
        TraceEnterMethods(Me, "")

        Dim lsCSVEntryName As String = "ExterneReferenzen.csv"
        Dim loCSVMS As New MemoryStream
        Dim loCSVEntry As ZipEntry = Nothing
        Dim lbCreateNewCSV As Boolean = False

        Dim loSB As New System.Text.StringBuilder
        Dim ldUpdated As String = Date.Now.ToString("yyyy.MM.dd HH:mm")
        Dim lnBuffer As Byte()

        'Alten Entry holen und löschen
        If SharpZip.EntryExists(poZip, lsCSVEntryName) Then
            loCSVEntry = SharpZip.GetEntry(poZip, lsCSVEntryName)
            If Not loCSVEntry Is Nothing Then
                loCSVMS = SharpZip.ExtractEntryMemoryStream(poZip, loCSVEntry)
                SharpZip.DeleteEntry(poZip, loCSVEntry)
            End If
        Else
            loSB.AppendLine("""Aktualisiert am"";""ID"";""Frage/Name"";""Referenz"";""Geändert von"";""Geändert am""")
            lbCreateNewCSV = True
        End If


        If Not poSyncExternalReferences Is Nothing Then

            For Each loIRI As ItemResultInfo In poSyncExternalReferences
                Dim loTmp As AuditData.DatastoreItems.BaseItem
                loTmp = loIRI.Item

                ' GELÖSCHT stays only when the item has no ExternalReferences object; an object
                ' with an empty References list gives an empty column. Example: references A -> x
                ' and B -> y give 'A -> x, B -> y'.
                Dim lsERL As String = "GELÖSCHT"
                If Not loTmp.ExternalReferences Is Nothing Then
                    lsERL = ""
                    For Each loUR As AuditData.UserReference In loTmp.ExternalReferences.References
                        If lsERL <> "" Then lsERL &= ", "
                        lsERL &= Replace(loUR.Name & " -> " & loUR.ReferenceString, """", "'")
                    Next
                End If

                loSB.AppendLine("""" & ldUpdated & """;" & _
                                """" & loTmp.Key.ToString() & """;" & _
                                """" & Mid(loTmp.DeclarationNode.RootNode.ToString(), InStrRev(loTmp.DeclarationNode.RootNode.ToString(), ".") + 1) &
                                       Mid(loTmp.GetNodeType().ToString(), InStrRev(loTmp.GetNodeType().ToString(), ".")) & _
                                       ": " & _
                                       loTmp.GetDisplayableName & """;" & _
                                """" & lsERL & """;" &
                                """" & loTmp.ExternalReferencesModifyWinLogin & """;" &
                                """" & loTmp.ExternalReferencesModifyDateTime.ToString("yyyy.MM.dd HH:mm:ss") & """")
                loTmp = Nothing
            Next

        ElseIf Not poAERRL Is Nothing Then

            For Each loAERR As AuditHandler.Archive.ArchiveExternalReferenceRecord In poAERRL
                Dim loTmp As AuditData.DatastoreItems.BaseItem
                loTmp = loAERR.Item

                Dim lsFirstPart = ""
                lsFirstPart = """" & ldUpdated & """;" & _
                              """" & loTmp.Key.ToString() & """;" & _
                              """" & Mid(loTmp.DeclarationNode.RootNode.ToString(), InStrRev(loTmp.DeclarationNode.RootNode.ToString(), ".") + 1) &
                                    Mid(loTmp.GetNodeType().ToString(), InStrRev(loTmp.GetNodeType().ToString(), ".")) & _
                                    ": " & _
                                    loTmp.GetDisplayableName & """;" & _
                               """"

                ' Empty psWinUser: the current references with the item's reference modifier and
                ' time. Otherwise the column is GELÖSCHT with psWinUser and the current time, and
                ' the references are not read.
                If psWinUser = "" Then
                    Dim lsERL As String = ""
                    If Not loTmp.ExternalReferences Is Nothing Then
                        lsERL = ""
                        For Each loUR As AuditData.UserReference In loTmp.ExternalReferences.References
                            If lsERL <> "" Then lsERL &= ", "
                            lsERL &= Replace(loUR.Name & " -> " & loUR.ReferenceString, """", "'")
                        Next
                    End If

                    loSB.AppendLine(lsFirstPart & lsERL & """;" & _
                                    """" & loTmp.ExternalReferencesModifyWinLogin & """;" & _
                                    """" & loTmp.ExternalReferencesModifyDateTime.ToString("yyyy.MM.dd HH:mm:ss") & """")
                Else
                    loSB.AppendLine(lsFirstPart & _
                                   "GELÖSCHT"";" & _
                                   """" & psWinUser & """;" &
                                   """" & Date.Now.ToString("yyyy.MM.dd HH:mm:ss") & """")
                End If
                loTmp = Nothing
            Next
        End If

        lnBuffer = System.Text.Encoding.GetEncoding(1252).GetBytes(loSB.ToString())
        If lbCreateNewCSV Then
            SharpZip.AddEntryBytes(poZip, lsCSVEntryName, lnBuffer)
        Else
            Me.AppendCSVEntry2Zip(poZip, lsCSVEntryName, loCSVMS, lnBuffer)
        End If

        TraceLeaveMethods(Me, "")

    End Sub

    ''' <summary>
    ''' Adds one line per given item to Berechtigungen.csv marking its permissions as GELÖSCHT. The
    ''' file has four columns only, so there is no modifier or change time, and the permission
    ''' content itself is never written. A Nothing list adds no lines, leaving just the header in a
    ''' new entry or the old bytes in an existing one.
    ''' </summary>
    Protected Sub WritePermissionsCSV(poZip As ICSharpCode.SharpZipLib.Zip.ZipFile, poBIL As List(Of AuditData.DatastoreItems.BaseItem))

        TraceEnterMethods(Me, "")

        Dim lsCSVEntryName As String = "Berechtigungen.csv"
        Dim loCSVMS As New MemoryStream
        Dim loCSVEntry As ZipEntry = Nothing
        Dim lbCreateNewCSV As Boolean = False

        Dim loSB As New System.Text.StringBuilder
        Dim ldUpdated As String = Date.Now.ToString("yyyy.MM.dd HH:mm")
        Dim lnBuffer As Byte()

        'Alten Entry holen und löschen
        If SharpZip.EntryExists(poZip, lsCSVEntryName) Then
            loCSVEntry = SharpZip.GetEntry(poZip, lsCSVEntryName)
            If Not loCSVEntry Is Nothing Then
                loCSVMS = SharpZip.ExtractEntryMemoryStream(poZip, loCSVEntry)
                SharpZip.DeleteEntry(poZip, loCSVEntry)
            End If
        Else
            loSB.AppendLine("""Aktualisiert am"";""ID"";""Frage/Name"";""Berechtigungen""")
            lbCreateNewCSV = True
        End If


        If Not poBIL Is Nothing Then
            For Each loTmp As AuditData.DatastoreItems.BaseItem In poBIL
                ' Same root-node and node-type join for the name column as the other writers; the
                ' fourth column is the constant GELÖSCHT.
                loSB.AppendLine("""" & ldUpdated & """;" & _
                """" & loTmp.Key.ToString() & """;" & _
                """" & Mid(loTmp.DeclarationNode.RootNode.ToString(), InStrRev(loTmp.DeclarationNode.RootNode.ToString(), ".") + 1) &
                        Mid(loTmp.GetNodeType().ToString(), InStrRev(loTmp.GetNodeType().ToString(), ".")) & _
                       ": " & _
                       loTmp.GetDisplayableName & """;""GELÖSCHT""")
                loTmp = Nothing
            Next
        End If

        lnBuffer = System.Text.Encoding.GetEncoding(1252).GetBytes(loSB.ToString())
        If lbCreateNewCSV Then
            SharpZip.AddEntryBytes(poZip, lsCSVEntryName, lnBuffer)
        Else
            Me.AppendCSVEntry2Zip(poZip, lsCSVEntryName, loCSVMS, lnBuffer)
        End If

        TraceLeaveMethods(Me, "")

    End Sub

    ''' <summary>
    ''' Appends one line per synced time entry to Istzeiten.csv, in the layout of WriteValuesCSV,
    ''' with the modifier and time each entry carries. The one caller, the sync, passes its entries
    ''' and neither task nor user (poTaskID and psWinUser are not read).
    ''' </summary>
    Protected Sub WriteTimeEntriesCSV(poZip As ICSharpCode.SharpZipLib.Zip.ZipFile, _
                                      poSyncTimeEntries As List(Of AuditHandler.Results.TimeEntryRecordResultInfo), _
                                      poTaskID As Guid, _
                                      psWinUser As String)
        TraceEnterMethods(Me, "")

        Dim lsCSVEntryName As String = "Istzeiten.csv"
        Dim loCSVMS As New MemoryStream
        Dim loCSVEntry As ZipEntry = Nothing
        Dim lbCreateNewCSV As Boolean = False

        Dim loSB As New System.Text.StringBuilder
        Dim ldUpdated As String = Date.Now.ToString("yyyy.MM.dd HH:mm")
        Dim lnBuffer As Byte()

        'Alten Entry holen und löschen
        If SharpZip.EntryExists(poZip, lsCSVEntryName) Then
            loCSVEntry = SharpZip.GetEntry(poZip, lsCSVEntryName)
            If Not loCSVEntry Is Nothing Then
                loCSVMS = SharpZip.ExtractEntryMemoryStream(poZip, loCSVEntry)
                SharpZip.DeleteEntry(poZip, loCSVEntry)
            End If
        Else
            ' Ten columns; unlike the item writers there is no name column, the time entry's ID
            ' goes into the second column and the user name into the third.
            loSB.AppendLine("""Aktualisiert am"";""ID"";""Benutzer"";""Von"";""Bis"";""Stunden"";""Tätigkeit"";""Gelöscht"";""Geändert von"";""Geändert am""")
            lbCreateNewCSV = True
        End If

        ' The query projects each result info to its Record; poSyncTimeEntries must not be
        ' Nothing, since a LINQ query over a Nothing source throws.
        For Each loTER As TimeEntriesRecord In From loTERI As AuditHandler.Results.TimeEntryRecordResultInfo In poSyncTimeEntries Select loTERI.Record
            ' Begin and end are written to the minute, the change time to the second; Hours and
            ' DeletedFlag use plain ToString, and Description is the only field with quote
            ' replacement.
            Dim lsLine As String = """" & ldUpdated & """;" & _
                                   """" & loTER.ID.ToString() & """;" & _
                                   """" & loTER.UserName & """;" & _
                                   """" & loTER.BeginDate.ToString("yyyy.MM.dd HH:mm") & """;" & _
                                   """" & loTER.EndDate.ToString("yyyy.MM.dd HH:mm") & """;" & _
                                   """" & loTER.Hours.ToString & """;" & _
                                   """" & Replace(loTER.Description, """", "'") & """;" & _
                                   """" & loTER.DeletedFlag.ToString & """;" & _
                                   """" & loTER.ModifiedBy & """;" & _
                                   """" & loTER.ModifyDate.ToString("yyyy.MM.dd HH:mm:ss") & """"
            loSB.AppendLine(lsLine)
        Next

        lnBuffer = System.Text.Encoding.GetEncoding(1252).GetBytes(loSB.ToString())
        If lbCreateNewCSV Then
            SharpZip.AddEntryBytes(poZip, lsCSVEntryName, lnBuffer)
        Else
            Me.AppendCSVEntry2Zip(poZip, lsCSVEntryName, loCSVMS, lnBuffer)
        End If

        TraceLeaveMethods(Me, "")

    End Sub

    ''' <summary>
    ''' Brings the assessment's data in the database up to the container of a working copy
    ''' (statistics, users, user groups, references, the record) and saves the record back into
    ''' the container, as a restore of the working copy does.
    ''' </summary>
    Protected Sub UpdateAssessmentFromContainer(poAR As AssessmentsRecord, psAssessmentID As String, poContainer As AuditHandler.Container)
        poContainer.BuildAssembly() ' Render everything transient 

        ' Update the corresponding data (functions should exist already as every change must be commited to the container, which would fail before)
        UpdateAssessmentStatistics(poAR, poContainer)
        UpdateAssessmentUsersStatistics(psAssessmentID, poContainer, True) ' ForceCreation is true, so everthing will be exisinting after this method
        UpdateAssessmentUserGroupTable(psAssessmentID, poContainer)
        UpdateAssessmentReferences4Assessment(poAR, poContainer)
        UpdateAssessmentRecord(poAR)
        ' Put the values permanently back in the container
        poContainer.AssessmentRecord = poAR
        poContainer.SaveContainer(False, Nothing, True, True, False)
    End Sub

    ''' <summary>
    ''' Puts one block for a sync at the top of the history log (msHistoryLogFileName): who synced
    ''' and how many values, notes, adaption flags, adaption nodes, references and time entries were
    ''' taken over, skipped or warned about. The block has the begin and end markers of the merge
    ''' blocks the manager writes into the same log.
    ''' </summary>
    Protected Sub WriteHistorySyncLog(poZip As ICSharpCode.SharpZipLib.Zip.ZipFile, _
                                      poSyncResult As AuditHandler.Results.SyncResult, _
                                      psWinUser As String, _
                                      psWinLogin As String)
        TraceEnterMethods(Me, "")

        Dim loLogMS As New MemoryStream
        Dim loLogEntry As ZipEntry = Nothing
        ' Starts True and turns False only once old log content has actually been read out, so a
        ' new entry is created unless there is something to put behind the new block.
        Dim lbCreateNewLog As Boolean = True
        Dim lsTimeStamp As String = Date.Now.ToString("yyyy.MM.dd HH:mm")
        Dim loSB As New System.Text.StringBuilder

        If SharpZip.EntryExists(poZip, msHistoryLogFileName) Then
            loLogEntry = SharpZip.GetEntry(poZip, msHistoryLogFileName)
            If Not loLogEntry Is Nothing Then
                loLogMS = SharpZip.ExtractEntryMemoryStream(poZip, loLogEntry)
                SharpZip.DeleteEntry(poZip, loLogEntry)
                lbCreateNewLog = False
            End If
        End If

        ' Every Sync list of the result is read through Count, so all six must be non-null; the
        ' same timestamp opens and closes the block.
        With poSyncResult
            loSB.AppendLine("-------------------------------")
            loSB.AppendLine(String.Format("{0} -> BeginOfSync", lsTimeStamp))
            loSB.AppendLine(String.Format("Benutzer: {0} ({1})", psWinLogin, psWinUser))
            loSB.AppendLine(String.Format("Aktualisierte Werte: {0}", .SyncValues.Count))
            loSB.AppendLine(String.Format("Aktualisierte Notizen: {0}", .SyncNotes.Count))
            loSB.AppendLine(String.Format("Aktualisierte Ausblendungen: {0}", .SyncAdaptionFlags.Count))
            loSB.AppendLine(String.Format("Aktualisierte Abschnitte: {0}", .SyncAdaptionNodes.Count))
            loSB.AppendLine(String.Format("Aktualisierte Referenzen: {0}", .SyncExternalReferences.Count))
            loSB.AppendLine(String.Format("Aktualisierte Istzeiten: {0}", .SyncTimeEntries.Count))
            loSB.AppendLine(String.Format("Übersprungen: {0}", .SkippedCount))
            loSB.AppendLine(String.Format("Warnungen: {0}", .WarningCount))
            loSB.AppendLine(String.Format("{0} -> EndOfSync", lsTimeStamp))
            loSB.AppendLine("-------------------------------")
        End With

        Dim lnBuffer As Byte() = System.Text.Encoding.GetEncoding(1252).GetBytes(loSB.ToString())
        If lbCreateNewLog Then
            SharpZip.AddEntryBytes(poZip, msHistoryLogFileName, lnBuffer)
        Else
            ' The new block goes before the old log, so the log reads newest first.
            Me.AppendHistoryEntry2Zip(poZip, msHistoryLogFileName, loLogMS, lnBuffer)
        End If

        TraceLeaveMethods(Me, "")

    End Sub

    ''' <summary>
    ''' Writes psFileInZip again with the old bytes from poMS followed by poNewBuffer, so CSV lines
    ''' pile up in the order the writes happen. Every caller in this class deletes the old entry
    ''' before calling. Example: 1200 old bytes and 300 new bytes give a 1500-byte entry with the
    ''' new bytes starting at offset 1200.
    ''' </summary>
    Protected Sub AppendCSVEntry2Zip(poZip As ICSharpCode.SharpZipLib.Zip.ZipFile, psFileInZip As String, poMS As MemoryStream, poNewBuffer As Byte())
        TraceEnterMethods(Me, "")

        Dim loMSBuffer As Byte()
        Dim loMergedBuffer As Byte()

        loMSBuffer = poMS.ToArray
        moLogger.Debug("WriteHistoryCSV.loMSBuffer.Length: " & loMSBuffer.Length.ToString)

        ' ReDim takes the upper bound, hence the -1; two empty buffers give ReDim to -1, a
        ' zero-length array.
        ReDim loMergedBuffer(loMSBuffer.Length + poNewBuffer.Length - 1)
        moLogger.Debug("loMergedBuffer.Length: " & loMergedBuffer.Length.ToString)

        ' Old bytes first at offset 0, the new buffer right behind them, with no separator: each
        ' writer's lines already end in a line break from AppendLine.
        loMSBuffer.CopyTo(loMergedBuffer, 0)
        poNewBuffer.CopyTo(loMergedBuffer, loMSBuffer.Length)

        SharpZip.AddEntryBytes(poZip, psFileInZip, loMergedBuffer)

        TraceLeaveMethods(Me, "")

    End Sub

    ''' <summary>
    ''' Same merge as AppendCSVEntry2Zip with the order reversed, which is what puts the latest sync
    ''' block at the top of the history log. Example: a 400-byte block before a 2000-byte log gives
    ''' 2400 bytes, the old log starting at offset 400.
    ''' </summary>
    Protected Sub AppendHistoryEntry2Zip(poZip As ICSharpCode.SharpZipLib.Zip.ZipFile, psFileInZip As String, poMS As MemoryStream, poNewBuffer As Byte())
        TraceEnterMethods(Me, "")

        Dim loMSBuffer As Byte()
        Dim loMergedBuffer As Byte()

        loMSBuffer = poMS.ToArray
        moLogger.Debug("AppendHistoryEntry2Zip.loMSBuffer.Length: {0}", loMSBuffer.Length.ToString)

        ReDim loMergedBuffer(loMSBuffer.Length + poNewBuffer.Length - 1)
        moLogger.Debug("AppendHistoryEntry2Zip.loMergedBuffer.Length: {0}", loMergedBuffer.Length.ToString)

        poNewBuffer.CopyTo(loMergedBuffer, 0)
        loMSBuffer.CopyTo(loMergedBuffer, poNewBuffer.Length)

        SharpZip.AddEntryBytes(poZip, psFileInZip, loMergedBuffer)
        moLogger.Debug("AppendHistoryEntry2Zip.After: poZip.AddEntry")

        TraceLeaveMethods(Me, "")

    End Sub

#End Region

#Region "V6.0.0"

#Region "DB-Operations"

    ''' <summary>
    ''' Merges time entries from a container into the database for one assessment, one entry at a
    ''' time. An entry whose WinUser matches no database user is skipped; a new ID is inserted with
    ''' the assessment as task and the user's ID and name from the database; an existing ID is
    ''' updated only when the incoming ModifyDate is strictly later. Each insert or update commits
    ''' in its own transaction, so entries handled before a failure stay written.
    ''' </summary>
    Protected Sub UpdateTimeEntries2DB(poAssessmentID As Guid, _
                                       poSourceTERL As List(Of TimeEntriesRecord))
        Dim lsUserName As String

        TraceEnterMethods(Me, "")

        ' A Nothing list returns at once; an empty list passes through the loop and writes
        ' nothing.
        If poSourceTERL Is Nothing Then
            TraceLeaveMethods(Me, "")
            Exit Sub
        End If

        ' One handler serves all entries; each write below opens and commits its own transaction
        ' on it.
        Dim loDH As New MSSQLDataHandler(Of TimeEntriesRecord)(MSSQLConnectionString)
        Try

            For Each loSourceTER As TimeEntriesRecord In poSourceTERL

                lsUserName = ""
                Dim loUserId As Guid = Guid.Empty

                ' SelectUserRecord reads and parses the whole user table for every entry and
                ' matches the login case-insensitively.
                Dim loUsersRecord As UsersRecord = SelectUserRecord(loSourceTER.WinUser)
                If Not loUsersRecord Is Nothing Then

                    lsUserName = loUsersRecord.Name
                    loUserId = loUsersRecord.ID

                    ' Lookup by the entry's own ID, so the same ID coming in again lands on the
                    ' existing row rather than a duplicate.
                    Dim loTargetTER As TimeEntriesRecord = SelectTimeEntriesRecord(loSourceTER.ID)

                    If loTargetTER Is Nothing Then
                        ' The fresh record copies every field from the source except TaskID,
                        ' UserID and UserName, which come from this assessment and the matched
                        ' user.
                        loTargetTER = New TimeEntriesRecord
                        loTargetTER.ID = loSourceTER.ID
                        loTargetTER.TaskID = poAssessmentID
                        loTargetTER.UserID = loUserId
                        loTargetTER.WinUser = loSourceTER.WinUser
                        loTargetTER.UserName = lsUserName
                        loTargetTER.BeginDate = loSourceTER.BeginDate
                        loTargetTER.EndDate = loSourceTER.EndDate
                        loTargetTER.Hours = loSourceTER.Hours
                        loTargetTER.Description = loSourceTER.Description
                        loTargetTER.ModifyDate = loSourceTER.ModifyDate
                        loTargetTER.ModifiedBy = loSourceTER.ModifiedBy
                        loTargetTER.DeletedFlag = loSourceTER.DeletedFlag
                        loTargetTER.ChargedFlag = loSourceTER.ChargedFlag

                        'Insert new time entry record
                        loDH.BeginTransaction()
                        Try
                            loDH.InsertObjects(New List(Of TimeEntriesRecord)({loTargetTER}))
                            loDH.CommitTransaction()
                        Catch ex As Exception
                            loDH.RollbackTransaction()
                            Throw
                        End Try

                    Else
                        'Ckeck time entry from import if it was modified
                        'If TRUE then update record else skip it
                        If loSourceTER.ModifyDate > loTargetTER.ModifyDate Then
                            ' The source record itself is changed and written, so the caller's
                            ' list carries the new TaskID, UserID and UserName afterwards.
                            ' Example: an incoming ModifyDate one minute later than the stored one
                            ' updates the row; an equal date leaves it alone.
                            loSourceTER.TaskID = poAssessmentID
                            loSourceTER.UserID = loUserId
                            loSourceTER.UserName = lsUserName

                            'Update time entry record
                            loDH.BeginTransaction()
                            Try
                                loDH.UpdateObjects(New List(Of TimeEntriesRecord)({loSourceTER}))
                                loDH.CommitTransaction()
                            Catch ex As Exception
                                loDH.RollbackTransaction()
                                Throw
                            End Try
                        End If

                    End If

                End If
            Next

        Catch ex As Exception
            ' Rethrows unchanged; a failing insert or update has already rolled back its own
            ' transaction above.
            Throw

        Finally
            loDH = Nothing

        End Try

        TraceLeaveMethods(Me, "")

    End Sub

    ''' <summary>
    ''' Reads the assessment with this ID in a short transaction of its own. A record is returned
    ''' only when exactly one row matches; zero rows, several rows or a Nothing list give Nothing.
    ''' </summary>
    Protected Function SelectAssessmentRecord(poID As Guid) As AssessmentsRecord
        Dim loARL As List(Of AssessmentsRecord)
        Dim loAR As AssessmentsRecord = Nothing
        Dim loDH As MSSQLDataHandler(Of AssessmentsRecord)
        Dim loQ As Query
        Dim loWC As WhereCondition

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of AssessmentsRecord)(MSSQLConnectionString)
        loDH.BeginTransaction()
        Try

            loQ = New Query
            ' Column names are the database's own; the single condition is added as the only
            ' OrCondition of the query.
            loWC = New WhereCondition("id", ConditionOperators.equal, poID)
            loQ.OrConditions.Add(loWC)

            loARL = loDH.SelectObjects(loQ)
            If Not loARL Is Nothing AndAlso loARL.Count = 1 Then
                loAR = loARL.Item(0)
            End If

            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw
        Finally
            loDH = Nothing
        End Try

        TraceLeaveMethods(Me, "")

        SelectAssessmentRecord = loAR

    End Function

    ''' <summary>
    ''' Looks the assessment up by name; several rows with the same name give Nothing, so a name
    ''' that is not unique cannot be found this way.
    ''' </summary>
    Protected Function SelectAssessmentRecord(psName As String) As AssessmentsRecord
        Dim loARL As List(Of AssessmentsRecord)
        Dim loAR As AssessmentsRecord = Nothing
        Dim loDH As MSSQLDataHandler(Of AssessmentsRecord)
        Dim loQ As Query
        Dim loWC As WhereCondition

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of AssessmentsRecord)(MSSQLConnectionString)
        loDH.BeginTransaction()
        Try

            loQ = New Query
            loWC = New WhereCondition("name", ConditionOperators.equal, psName)
            loQ.OrConditions.Add(loWC)

            loARL = loDH.SelectObjects(loQ)
            If Not loARL Is Nothing AndAlso loARL.Count = 1 Then
                loAR = loARL.Item(0)
            End If

            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw
        Finally
            loDH = Nothing
        End Try

        TraceLeaveMethods(Me, "")

        SelectAssessmentRecord = loAR

    End Function

    ''' <summary>
    ''' Finds the relation row linking one user to one assessment. The assessment ID arrives as text
    ''' and goes through Guid.Parse, which throws a FormatException on malformed text; the catch
    ''' rolls back and rethrows it.
    ''' </summary>
    Protected Function SelectAssessmentUserRecord(lsAssessmentID As String, poUserID As Guid) As AssessmentUserRecord
        Dim loAURL As List(Of AssessmentUserRecord)
        Dim loAUR As AssessmentUserRecord = Nothing
        Dim loDH As MSSQLDataHandler(Of AssessmentUserRecord)
        Dim loQ As Query
        Dim loWC As WhereCondition

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of AssessmentUserRecord)(MSSQLConnectionString)
        loDH.BeginTransaction()
        Try

            loQ = New Query
            loWC = New WhereCondition("id_pruefung", ConditionOperators.equal, Guid.Parse(lsAssessmentID))
            loQ.OrConditions.Add(loWC)

            ' The user condition is attached as AndCondition of the assessment condition, so both
            ' sit in one condition chain.
            loWC.AndCondition = New WhereCondition("id_benutzer", ConditionOperators.equal, poUserID)

            loAURL = loDH.SelectObjects(loQ)
            If Not loAURL Is Nothing AndAlso loAURL.Count = 1 Then
                loAUR = loAURL.Item(0)
            End If

            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw
        Finally
            loDH = Nothing
        End Try

        TraceLeaveMethods(Me, "")

        SelectAssessmentUserRecord = loAUR

    End Function

    ''' <summary>
    ''' Returns every external reference row of a task as the handler returns it, with no
    ''' single-match filter.
    ''' </summary>
    Protected Function SelectExternalReferences(poTaskID As Guid) As List(Of ExternalReferencesRecord)
        Dim loERRL As List(Of ExternalReferencesRecord)
        Dim loDH As MSSQLDataHandler(Of ExternalReferencesRecord)
        Dim loQ As Query
        Dim loWC As WhereCondition

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of ExternalReferencesRecord)(MSSQLConnectionString)

        loDH.BeginTransaction()
        Try
            loQ = New Query
            loWC = New WhereCondition("id_aufgabe", ConditionOperators.equal, poTaskID)
            loQ.OrConditions.Add(loWC)

            loERRL = loDH.SelectObjects(loQ)

            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw

        Finally
            loDH = Nothing

        End Try

        TraceLeaveMethods(Me, "")

        SelectExternalReferences = loERRL

    End Function

    ''' <summary>
    ''' Writes the given relation rows back in one transaction; on an exception the rollback undoes
    ''' the whole batch.
    ''' </summary>
    Protected Friend Sub UpdateAssessmentUserRecords(poAURL As List(Of AssessmentUserRecord))
        Dim loDH As MSSQLDataHandler(Of AssessmentUserRecord)

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of AssessmentUserRecord)(MSSQLConnectionString)

        loDH.BeginTransaction()
        Try
            loDH.UpdateObjects(poAURL)
            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw

        Finally
            loDH = Nothing

        End Try

        TraceLeaveMethods(Me, "")

    End Sub

    ''' <summary>
    ''' Removes every user group relation of the assessment; when there are none, no handler is
    ''' opened. UpdateAssessmentUserGroupTable calls it before inserting the container's rows.
    ''' </summary>
    Protected Sub ClearAssessmentUsergroups(psAssessmentID As String)

        Dim loAUGRL As List(Of AssessmentUsergroupRecord)
        Dim loDH As MSSQLDataHandler(Of AssessmentUsergroupRecord)

        TraceEnterMethods(Me, "")

        loAUGRL = SelectAssessmentUserGroupRecords(psAssessmentID)
        If Not loAUGRL Is Nothing AndAlso loAUGRL.Count > 0 Then
            loDH = New MSSQLDataHandler(Of AssessmentUsergroupRecord)(MSSQLConnectionString)
            loDH.BeginTransaction()
            Try
                loDH.DeleteObjects(loAUGRL)
                loDH.CommitTransaction()

            Catch ex As Exception
                loDH.RollbackTransaction()
                Throw

            Finally
                loDH = Nothing

            End Try
        End If

        TraceLeaveMethods(Me, "")

    End Sub

    ''' <summary>
    ''' Counts a user at most once per permitted item: poUserGuids holds the users already counted
    ''' for the current item and is cleared by the caller at the start of each item. Example: a user
    ''' permitted directly and through a group on the same item gets one count; the same on two
    ''' items gives two.
    ''' </summary>
    Protected Friend Sub CountUserVariable(poUserGuids As List(Of System.Guid), _
                            poUserVarCount As Dictionary(Of System.Guid, Integer), _
                            poUserId As System.Guid)

        ' Adding the user here makes any later call for the same item and user do nothing.
        If Not poUserGuids.Contains(poUserId) Then
            poUserGuids.Add(poUserId)
            If poUserVarCount.ContainsKey(poUserId) Then
                poUserVarCount(poUserId) += 1
            Else
                poUserVarCount.Add(poUserId, 1)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Counts every group permission that reaches a user, without the per-item guard, keyed by user
    ''' ID. Example: a user in two permitted groups of one item gets 2 here but 1 from
    ''' CountUserVariable.
    ''' </summary>
    Protected Friend Sub CountUserGroupVariable(poGroupVarCount As Dictionary(Of System.Guid, Integer), _
                             poUserId As System.Guid)

        If poGroupVarCount.ContainsKey(poUserId) Then
            poGroupVarCount(poUserId) += 1
        Else
            poGroupVarCount.Add(poUserId, 1)
        End If

    End Sub

    ''' <summary>
    ''' Template by ID text; Guid.Parse rejects malformed text, and only exactly one match returns a
    ''' record.
    ''' </summary>
    Protected Function SelectTemplateRecord(psID As String) As TemplatesRecord
        Dim loTRL As List(Of TemplatesRecord)
        Dim loTR As TemplatesRecord = Nothing
        Dim loDH As MSSQLDataHandler(Of TemplatesRecord)
        Dim loQ As Query
        Dim loWC As WhereCondition

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of TemplatesRecord)(MSSQLConnectionString)
        loDH.BeginTransaction()
        Try

            loQ = New Query
            loWC = New WhereCondition("id", ConditionOperators.equal, Guid.Parse(psID))
            loQ.OrConditions.Add(loWC)

            loTRL = loDH.SelectObjects(loQ)
            If Not loTRL Is Nothing AndAlso loTRL.Count = 1 Then
                loTR = loTRL.Item(0)
            End If

            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw
        Finally
            loDH = Nothing
        End Try

        TraceLeaveMethods(Me, "")

        SelectTemplateRecord = loTR

    End Function

    ''' <summary>
    ''' Subject by ID, with the same exactly-one-row rule as the other single lookups.
    ''' </summary>
    Protected Function SelectSubjectRecord(poSubjectID As Guid) As SubjectsRecord
        Dim loSRL As List(Of SubjectsRecord)
        Dim loSR As SubjectsRecord = Nothing
        Dim loDH As MSSQLDataHandler(Of SubjectsRecord)
        Dim loQ As Query
        Dim loWC As WhereCondition

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of SubjectsRecord)(MSSQLConnectionString)
        loDH.BeginTransaction()
        Try

            loQ = New Query
            loWC = New WhereCondition("id", ConditionOperators.equal, poSubjectID)
            loQ.OrConditions.Add(loWC)

            loSRL = loDH.SelectObjects(loQ)
            If Not loSRL Is Nothing AndAlso loSRL.Count = 1 Then
                loSR = loSRL.Item(0)
            End If

            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw
        Finally
            loDH = Nothing
        End Try

        TraceLeaveMethods(Me, "")

        SelectSubjectRecord = loSR

    End Function

    ''' <summary>
    ''' Archive group by name alone; a name used under several parents matches several rows and
    ''' therefore returns Nothing.
    ''' </summary>
    Protected Function SelectArchivesGroup(psGroupname As String) As ArchivesRecord
        Dim loARL As List(Of ArchivesRecord)
        Dim loAR As ArchivesRecord = Nothing
        Dim loDH As MSSQLDataHandler(Of ArchivesRecord)
        Dim loQ As Query
        Dim loWC As WhereCondition

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of ArchivesRecord)(MSSQLConnectionString)
        loDH.BeginTransaction()
        Try

            loQ = New Query
            loWC = New WhereCondition("name", ConditionOperators.equal, psGroupname)
            loQ.OrConditions.Add(loWC)

            loARL = loDH.SelectObjects(loQ)
            If Not loARL Is Nothing AndAlso loARL.Count = 1 Then
                loAR = loARL.Item(0)
            End If

            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw

        Finally
            loDH = Nothing

        End Try


        TraceLeaveMethods(Me, "")

        SelectArchivesGroup = loAR

    End Function

    ''' <summary>
    ''' Narrows the name to one parent, so equal names under different parents can be told apart.
    ''' </summary>
    Protected Function SelectArchivesGroup(psGroupname As String, poParent As Guid) As ArchivesRecord
        Dim loARL As List(Of ArchivesRecord)
        Dim loAR As ArchivesRecord = Nothing
        Dim loDH As MSSQLDataHandler(Of ArchivesRecord)
        Dim loQ As Query
        Dim loWC As WhereCondition

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of ArchivesRecord)(MSSQLConnectionString)
        loDH.BeginTransaction()
        Try

            loQ = New Query
            loWC = New WhereCondition("name", ConditionOperators.equal, psGroupname)
            loQ.OrConditions.Add(loWC)

            loWC.AndCondition = New WhereCondition("parent", ConditionOperators.equal, poParent)

            loARL = loDH.SelectObjects(loQ)
            If Not loARL Is Nothing AndAlso loARL.Count = 1 Then
                loAR = loARL.Item(0)
            End If

            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw

        End Try


        TraceLeaveMethods(Me, "")

        SelectArchivesGroup = loAR

    End Function

    ''' <summary>
    ''' Returns the members of a user group who are also users of the assessment, in the group's
    ''' member order. It returns Nothing when the assessment users or the group members cannot be
    ''' read, and an empty list when nobody qualifies. Example: group members U1, U2, U3 with only
    ''' U1 and U3 in the assessment give U1, U3.
    ''' </summary>
    Protected Function SelectAssessmentUsergroupUserIds(psAssessmentID As String, poUserGroupID As Guid) As List(Of Guid)
        Dim loUGURL As List(Of UsergroupUserRecord)
        Dim loAURL As List(Of AssessmentUserRecord)
        Dim loDH As MSSQLDataHandler(Of UsergroupUserRecord)
        Dim loQ As Query
        Dim loWC As WhereCondition

        TraceEnterMethods(Me, "")

        SelectAssessmentUsergroupUserIds = Nothing

        loAURL = SelectAssessmentUserRecords(psAssessmentID)
        If loAURL Is Nothing Then
            SelectAssessmentUsergroupUserIds = Nothing
            Exit Function
        End If

        loDH = New MSSQLDataHandler(Of UsergroupUserRecord)(MSSQLConnectionString)

        loDH.BeginTransaction()
        Try
            loQ = New Query
            loWC = New WhereCondition("id_benutzergruppe", ConditionOperators.equal, poUserGroupID)
            loQ.OrConditions.Add(loWC)

            loUGURL = loDH.SelectObjects(loQ)
            If Not loUGURL Is Nothing Then
                Dim loUserIDs As New List(Of Guid)
                ' The LINQ query only copies the list; each member is checked against every
                ' assessment user, so the work grows with both counts.
                For Each loUGUR As UsergroupUserRecord In (From loItem As UsergroupUserRecord In loUGURL).ToList
                    Dim lbFound As Boolean = False
                    For Each loAUR As AssessmentUserRecord In loAURL
                        If loAUR.idUser = loUGUR.idUser Then
                            lbFound = True
                            Exit For
                        End If
                    Next
                    If lbFound Then
                        loUserIDs.Add(loUGUR.idUser)
                    End If
                Next
                SelectAssessmentUsergroupUserIds = loUserIDs
            End If

            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw

        Finally
            loDH = Nothing

        End Try

        TraceLeaveMethods(Me, "")

    End Function

    ''' <summary>
    ''' Dataset by ID text; malformed text makes Guid.Parse throw, and only exactly one match
    ''' returns a record.
    ''' </summary>
    Protected Function SelectDatasetRecord(psID As String) As DatasetsRecord
        Dim loDRL As List(Of DatasetsRecord)
        Dim loDR As DatasetsRecord = Nothing
        Dim loDH As MSSQLDataHandler(Of DatasetsRecord)
        Dim loQ As Query
        Dim loWC As WhereCondition

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of DatasetsRecord)(MSSQLConnectionString)
        loDH.BeginTransaction()
        Try

            loQ = New Query
            loWC = New WhereCondition("id", ConditionOperators.equal, Guid.Parse(psID))
            loQ.OrConditions.Add(loWC)

            loDRL = loDH.SelectObjects(loQ)
            If Not loDRL Is Nothing AndAlso loDRL.Count = 1 Then
                loDR = loDRL.Item(0)
            End If

            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw

        Finally
            loDH = Nothing

        End Try

        TraceLeaveMethods(Me, "")

        SelectDatasetRecord = loDR

    End Function

    ''' <summary>
    ''' Dataset by name, parent and type together: the three conditions are chained name, then
    ''' parent, then typ, and exactly one match returns the record.
    ''' </summary>
    Protected Function SelectDatasetRecord(psName As String, poParent As Guid, piFileType As Integer) As DatasetsRecord
        Dim loDRL As List(Of DatasetsRecord)
        Dim loDR As DatasetsRecord = Nothing
        Dim loDH As MSSQLDataHandler(Of DatasetsRecord)
        Dim loQ As Query
        Dim loWC As WhereCondition

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of DatasetsRecord)(MSSQLConnectionString)
        loDH.BeginTransaction()
        Try

            loQ = New Query
            loWC = New WhereCondition("name", ConditionOperators.equal, psName)
            loQ.OrConditions.Add(loWC)

            Dim loWC2 = New WhereCondition("parent", ConditionOperators.equal, poParent)
            Dim loWC3 = New WhereCondition("typ", ConditionOperators.equal, piFileType)

            loWC.AndCondition = loWC2
            loWC2.AndCondition = loWC3


            loDRL = loDH.SelectObjects(loQ)
            If Not loDRL Is Nothing AndAlso loDRL.Count = 1 Then
                loDR = loDRL.Item(0)
            End If

            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw

        Finally
            loDH = Nothing

        End Try

        TraceLeaveMethods(Me, "")

        SelectDatasetRecord = loDR

    End Function

    ''' <summary>
    ''' Archive by ID, same single-match rule.
    ''' </summary>
    Protected Function SelectArchiveRecord(poID As Guid) As ArchivesRecord
        Dim loARL As List(Of ArchivesRecord)
        Dim loAR As ArchivesRecord = Nothing
        Dim loDH As MSSQLDataHandler(Of ArchivesRecord)
        Dim loQ As Query
        Dim loWC As WhereCondition

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of ArchivesRecord)(MSSQLConnectionString)
        loDH.BeginTransaction()
        Try

            loQ = New Query
            loWC = New WhereCondition("id", ConditionOperators.equal, poID)
            loQ.OrConditions.Add(loWC)

            loARL = loDH.SelectObjects(loQ)
            If Not loARL Is Nothing AndAlso loARL.Count = 1 Then
                loAR = loARL.Item(0)
            End If

            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw

        Finally
            loDH = Nothing

        End Try

        TraceLeaveMethods(Me, "")

        SelectArchiveRecord = loAR

    End Function

    ''' <summary>
    ''' Appointment by ID, same single-match rule.
    ''' </summary>
    Protected Function SelectAppointmentsRecord(poID As Guid) As AppointmentsRecord
        Dim loARL As List(Of AppointmentsRecord)
        Dim loAR As AppointmentsRecord = Nothing
        Dim loDH As MSSQLDataHandler(Of AppointmentsRecord)
        Dim loQ As Query
        Dim loWC As WhereCondition

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of AppointmentsRecord)(MSSQLConnectionString)
        loDH.BeginTransaction()
        Try

            loQ = New Query
            loWC = New WhereCondition("id", ConditionOperators.equal, poID)
            loQ.OrConditions.Add(loWC)

            loARL = loDH.SelectObjects(loQ)
            If Not loARL Is Nothing AndAlso loARL.Count = 1 Then
                loAR = loARL.Item(0)
            End If

            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw

        Finally
            loDH = Nothing

        End Try

        TraceLeaveMethods(Me, "")

        SelectAppointmentsRecord = loAR

    End Function


    ''' <summary>
    ''' Named lock by name; a name found on several rows gives Nothing.
    ''' </summary>
    Protected Function SelectNamedLockRecord(psLockName As String) As NamedLocksRecord
        Dim loNLRL As List(Of NamedLocksRecord)
        Dim loNLR As NamedLocksRecord = Nothing
        Dim loDH As MSSQLDataHandler(Of NamedLocksRecord)
        Dim loQ As Query
        Dim loWC As WhereCondition

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of NamedLocksRecord)(MSSQLConnectionString)
        loDH.BeginTransaction()
        Try

            loQ = New Query
            loWC = New WhereCondition("name", ConditionOperators.equal, psLockName)
            loQ.OrConditions.Add(loWC)

            loNLRL = loDH.SelectObjects(loQ)
            If Not loNLRL Is Nothing AndAlso loNLRL.Count = 1 Then
                loNLR = loNLRL.Item(0)
            End If

            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw

        Finally
            loDH = Nothing

        End Try

        TraceLeaveMethods(Me, "")

        SelectNamedLockRecord = loNLR

    End Function

    ''' <summary>
    ''' Finds a user by Windows login by reading the whole user table and splitting each Identity at
    ''' '|': part 0 is the active flag, part 1 the login, part 2 the licence letters. The comparison
    ''' ignores case; WinLogin is set on every record scanned, the active and licence fields only on
    ''' the match. Should two records carry the same login, the last one wins because the loop does
    ''' not stop.
    ''' </summary>
    Protected Function SelectUserRecord(psWinLogin As String) As UsersRecord

        Dim loDH As MSSQLDataHandler(Of UsersRecord)
        Dim loUR As UsersRecord = Nothing

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of UsersRecord)(MSSQLConnectionString)

        loDH.BeginTransaction()
        Try
            Dim loURL As List(Of UsersRecord) = loDH.SelectObjects(Nothing)
            If Not loURL Is Nothing Then
                For Each loItem In loURL
                    With loItem
                        Dim lotmp = Split(.Identity, "|")
                        ' Part 1 is read for every record, so each Identity needs at least two
                        ' parts, and the matching one three.
                        .WinLogin = lotmp(1)
                        If .WinLogin.ToUpper = psWinLogin.ToUpper Then
                            ' Only the text 1 marks an active user; anything else, an empty part
                            ' included, is inactive.
                            .Active = lotmp(0) = "1"
                            ' An M anywhere in the licence part, in either case, sets the AM
                            ' licence. Example: 'M' alone gives LicenseAM True and LicenseAE
                            ' False.
                            .LicenseAM = InStr(lotmp(2).ToUpper, "M") > 0
                            Dim lnPos As Integer
                            ' InStr is 1-based and returns 0 when not found. The level is the rest
                            ' of the license text after the first E and must be numeric as a
                            ' whole. Example: 'ME2' gives level 2, while 'E' or 'E3M' fall back to
                            ' Standard.
                            lnPos = InStr(lotmp(2).ToUpper, "E")
                            .LicenseAE = lnPos > 0
                            If .LicenseAE Then
                                If IsNumeric(Mid(lotmp(2), lnPos + 1)) Then
                                    .UserLevelAE = Mid(lotmp(2), lnPos + 1)
                                Else
                                    .UserLevelAE = UserLevelAE.Standard
                                End If
                            End If
                            loUR = loItem
                        End If
                    End With
                Next
            End If

            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw

        Finally
            loDH = Nothing

        End Try

        TraceLeaveMethods(Me, "")

        SelectUserRecord = loUR

    End Function

    ''' <summary>
    ''' Formats a user's name and login: 'Name (login)' by default, 'Name;login' when pb4Archive is
    ''' set. The first row of the result is used; an unknown ID returns an empty string. Example:
    ''' name N and login L give 'N (L)', or 'N;L' for the archive.
    ''' </summary>
    Protected Function SelectUserNameAndWinLogin(poId As Guid, Optional ByVal pb4Archive As Boolean = False) As String
        Dim loDH As MSSQLDataHandler(Of UsersRecord)
        Dim loUserRecord As UsersRecord
        Dim loURL As List(Of UsersRecord)
        Dim loQ As Query
        Dim loWC As WhereCondition
        Dim lsRetVal As String = ""

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of UsersRecord)(MSSQLConnectionString)
        loDH.BeginTransaction()
        Try
            loQ = New Query
            loWC = New WhereCondition("id", ConditionOperators.equal, poId)
            loQ.OrConditions.Add(loWC)

            loURL = loDH.SelectObjects(loQ)
            ' The transaction ends right after the read; the parsing below works on the loaded
            ' record.
            loDH.CommitTransaction()
            If Not loURL Is Nothing AndAlso loURL.Count > 0 Then
                loUserRecord = loURL.Item(0)
                Dim lotmp = Split(loUserRecord.Identity, "|")
                loUserRecord.WinLogin = lotmp(1)
                If pb4Archive Then
                    lsRetVal = String.Format("{0};{1}", loUserRecord.Name, loUserRecord.WinLogin)
                Else
                    lsRetVal = String.Format("{0} ({1})", loUserRecord.Name, loUserRecord.WinLogin)
                End If
                SelectUserNameAndWinLogin = lsRetVal
                Exit Function

            End If

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw

        Finally
            loDH = Nothing

        End Try

        TraceLeaveMethods(Me, "")

        SelectUserNameAndWinLogin = lsRetVal

    End Function

    ''' <summary>
    ''' Returns part 1 of the user's Identity, the login, when exactly one user has the ID, else an
    ''' empty string. UpdateAssessmentUsersStatistics uses it to get the login a permission
    ''' statistic is read for.
    ''' </summary>
    Protected Function SelectWinLogin(poId As Guid) As String
        Dim loDH As MSSQLDataHandler(Of UsersRecord)
        Dim loURL As List(Of UsersRecord)
        Dim loQ As Query
        Dim loWC As WhereCondition
        Dim lsRetVal As String = ""

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of UsersRecord)(MSSQLConnectionString)
        loDH.BeginTransaction()
        Try
            loQ = New Query
            loWC = New WhereCondition("id", ConditionOperators.equal, poId)
            loQ.OrConditions.Add(loWC)

            loURL = loDH.SelectObjects(loQ)
            loDH.CommitTransaction()
            If Not loURL Is Nothing AndAlso loURL.Count = 1 Then
                Dim lotmp = Split(loURL.Item(0).Identity, "|")
                lsRetVal = lotmp(1)
            End If

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw
        End Try

        TraceLeaveMethods(Me, "")
        SelectWinLogin = lsRetVal

    End Function


    ''' <summary>
    ''' User group by ID; exactly one row returns the record.
    ''' </summary>
    Protected Function SelectUserGroupsRecord(poId As Guid) As UsergroupsRecord
        Dim loUGR As UsergroupsRecord = Nothing
        Dim loDH As MSSQLDataHandler(Of UsergroupsRecord)
        Dim loQ As Query
        Dim loWC As WhereCondition

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of UsergroupsRecord)(MSSQLConnectionString)
        loDH.BeginTransaction()
        Try
            loQ = New Query
            loWC = New WhereCondition("id", ConditionOperators.equal, poId)
            loQ.OrConditions.Add(loWC)

            Dim loUGRL As List(Of UsergroupsRecord) = loDH.SelectObjects(loQ)
            loDH.CommitTransaction()
            If loUGRL.Count = 1 Then
                loUGR = loUGRL(0)
                SelectUserGroupsRecord = loUGR
                Exit Function
            End If

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw

        Finally
            loDH = Nothing

        End Try

        TraceLeaveMethods(Me, "")

        SelectUserGroupsRecord = loUGR

    End Function

    ''' <summary>
    ''' All user groups, unfiltered, as the handler returns them.
    ''' </summary>
    Protected Function SelectAllUsergroups() As List(Of UsergroupsRecord)
        Dim loUGRL As List(Of UsergroupsRecord)
        Dim loDH As MSSQLDataHandler(Of UsergroupsRecord)

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of UsergroupsRecord)(MSSQLConnectionString)
        loDH.BeginTransaction()
        Try
            loUGRL = loDH.SelectObjects(Nothing)

            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw

        Finally
            loDH = Nothing

        End Try

        TraceLeaveMethods(Me, "")
        SelectAllUsergroups = loUGRL

    End Function

    ''' <summary>
    ''' All membership rows of all groups, unfiltered.
    ''' </summary>
    Protected Function SelectAllUsergroupUserRecords() As List(Of UsergroupUserRecord)
        Dim loDH As MSSQLDataHandler(Of UsergroupUserRecord)
        Dim loUGURL As List(Of UsergroupUserRecord)

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of UsergroupUserRecord)(MSSQLConnectionString)
        loDH.BeginTransaction()
        Try
            loUGURL = loDH.SelectObjects(Nothing)

            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw

        Finally
            loDH = Nothing

        End Try

        TraceLeaveMethods(Me, "")
        SelectAllUsergroupUserRecords = loUGURL

    End Function

    ''' <summary>
    ''' Membership rows linking one user to one group; UpdateUsersAndGroupsPermissionsCounters
    ''' counts a group for a user only when this returns exactly one row.
    ''' </summary>
    Protected Function SelectUsergroupUser(poUsergroupID As Guid, poUserID As Guid) As List(Of UsergroupUserRecord)
        Dim loDH As MSSQLDataHandler(Of UsergroupUserRecord)
        Dim loUGURL As List(Of UsergroupUserRecord)
        Dim loQ As Query
        Dim loWC As WhereCondition

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of UsergroupUserRecord)(MSSQLConnectionString)
        loDH.BeginTransaction()
        Try
            loQ = New Query
            loWC = New WhereCondition("id_benutzergruppe", ConditionOperators.equal, poUsergroupID)
            loQ.OrConditions.Add(loWC)
            loWC.AndCondition = New WhereCondition("id_benutzer", ConditionOperators.equal, poUserID)

            loUGURL = loDH.SelectObjects(loQ)

            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw

        Finally
            loDH = Nothing

        End Try

        TraceLeaveMethods(Me, "")

        SelectUsergroupUser = loUGURL

    End Function

    ''' <summary>
    ''' All membership rows of one group.
    ''' </summary>
    Protected Function SelectAllUsergroupUsers(poUsergroupID As Guid) As List(Of UsergroupUserRecord)
        Dim loUGURL As List(Of UsergroupUserRecord)
        Dim loDH As New MSSQLDataHandler(Of UsergroupUserRecord)(MSSQLConnectionString)
        Dim loQ As New Query()
        Dim loWC As WhereCondition

        TraceEnterMethods(Me, "")

        loDH.BeginTransaction()
        Try
            loWC = New WhereCondition("id_benutzergruppe", ConditionOperators.equal, poUsergroupID)
            loQ.OrConditions.Add(loWC)

            loUGURL = loDH.SelectObjects(loQ)

            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw

        End Try

        TraceLeaveMethods(Me, "")

        SelectAllUsergroupUsers = loUGURL

    End Function

    ''' <summary>
    ''' Reads every user and parses Identity for each, filling WinLogin, Active and the licence
    ''' fields with the same rules as SelectUserRecord. Returns Nothing when the handler returns no
    ''' list.
    ''' </summary>
    Protected Function SelectAllUsers() As List(Of UsersRecord)
        Dim loDH As MSSQLDataHandler(Of UsersRecord)
        Dim loUR As List(Of UsersRecord) = Nothing

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of UsersRecord)(MSSQLConnectionString)
        loDH.BeginTransaction()
        Try
            Dim loURL As List(Of UsersRecord) = loDH.SelectObjects(Nothing)
            loDH.CommitTransaction()
            If Not loURL Is Nothing Then
                Dim llTmp As Integer
                For Each loItem In loURL
                    With loItem
                        Dim lotmp = Split(.Identity, "|")
                        .WinLogin = lotmp(1)
                        .Active = lotmp(0) = "1"
                        .LicenseAM = InStr(lotmp(2).ToUpper, "M") > 0
                        llTmp = InStr(lotmp(2).ToUpper, "E")
                        .LicenseAE = llTmp > 0
                        If .LicenseAE Then
                            ' Mid reads the original text after the E found in the upper-cased
                            ' copy. 'E' alone or a non-numeric rest gives Standard.
                            If IsNumeric(Mid(lotmp(2), llTmp + 1)) Then
                                .UserLevelAE = Mid(lotmp(2), llTmp + 1)
                            Else
                                .UserLevelAE = UserLevelAE.Standard
                            End If
                        End If
                    End With
                Next
                loUR = loURL
                SelectAllUsers = loUR
                Exit Function
            End If

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw

        Finally
            loDH = Nothing

        End Try

        TraceLeaveMethods(Me, "")

        SelectAllUsers = loUR

    End Function

    ''' <summary>
    ''' Sums Hours of all time entries of one user on one task; no condition on the deleted flag is
    ''' set, so flagged entries are included. No entries give 0. Example: entries of 1.5 and 2.25
    ''' hours give 3.75.
    ''' </summary>
    Protected Function SelectUserTaskTimes(poUserID As Guid, poTaskID As Guid) As Double
        Dim loTERL As List(Of TimeEntriesRecord)
        Dim lnHours As Double = 0
        Dim loDH As MSSQLDataHandler(Of TimeEntriesRecord)
        Dim loQ As Query
        Dim loWC As WhereCondition

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of TimeEntriesRecord)(MSSQLConnectionString)
        loDH.BeginTransaction()
        Try

            loQ = New Query
            loWC = New WhereCondition("id_benutzer", ConditionOperators.equal, poUserID)
            loQ.OrConditions.Add(loWC)
            loWC.AndCondition = New WhereCondition("id_aufgabe", ConditionOperators.equal, poTaskID)

            loTERL = loDH.SelectObjects(loQ)

            loDH.CommitTransaction()

            If Not loTERL Is Nothing Then
                Dim lnSum As Double
                For Each loTER As TimeEntriesRecord In loTERL
                    lnSum += loTER.Hours
                Next
                lnHours = lnSum
                SelectUserTaskTimes = lnHours
                Exit Function
            End If

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw
        End Try

        TraceLeaveMethods(Me, "")

        SelectUserTaskTimes = lnHours

    End Function

    ''' <summary>
    ''' Time entries of a task sorted ascending by datum_von. Without pbIncludeDeleted only rows
    ''' whose geloescht column is 0 are read. Returns Nothing when the handler returns no list.
    ''' </summary>
    Protected Function SelectTimeEntries4Task(poTaskID As Guid, pbIncludeDeleted As Boolean) As List(Of TimeEntriesRecord)
        Dim loTERL As List(Of TimeEntriesRecord)
        Dim loDH As MSSQLDataHandler(Of TimeEntriesRecord)
        Dim loQ As Query
        Dim loWC As WhereCondition

        TraceEnterMethods(Me, "")

        SelectTimeEntries4Task = Nothing

        loDH = New MSSQLDataHandler(Of TimeEntriesRecord)(MSSQLConnectionString)
        loDH.BeginTransaction()
        Try

            loQ = New Query
            loWC = New WhereCondition("id_aufgabe", ConditionOperators.equal, poTaskID)
            loQ.OrConditions.Add(loWC)
            If Not pbIncludeDeleted Then
                loWC.AndCondition = New WhereCondition("geloescht", ConditionOperators.equal, 0)
            End If
            loQ.OrderClauses = New System.Collections.Generic.List(Of OrderClause)(New AuditDAO.Queries.OrderClause() _
                                                                         {New AuditDAO.Queries.OrderClause() With {.ColumnName = "datum_von", _
                                                                                                                   .SortType = SortTypes.Ascending}})

            loTERL = loDH.SelectObjects(loQ)

            loDH.CommitTransaction()

            If Not loTERL Is Nothing Then
                SelectTimeEntries4Task = loTERL
                Exit Function
            End If

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw
        Finally
            loDH = Nothing
        End Try

        TraceLeaveMethods(Me, "")

    End Function

    ''' <summary>
    ''' Time entries of one task recorded under one Windows login, with no condition on the deleted
    ''' flag.
    ''' </summary>
    Protected Function SelectTimeEntries4CheckOut(poTaskID As Guid, psWinUser As String) As List(Of TimeEntriesRecord)
        Dim loTERL As List(Of TimeEntriesRecord)
        Dim loDH As MSSQLDataHandler(Of TimeEntriesRecord)
        Dim loQ As Query
        Dim loWC As WhereCondition
        Dim loWC2 As WhereCondition

        TraceEnterMethods(Me, "")

        SelectTimeEntries4CheckOut = Nothing

        loDH = New MSSQLDataHandler(Of TimeEntriesRecord)(MSSQLConnectionString)
        loDH.BeginTransaction()
        Try

            loQ = New Query
            loWC = New WhereCondition("id_aufgabe", ConditionOperators.equal, poTaskID)
            loQ.OrConditions.Add(loWC)
            loWC2 = New WhereCondition("winlogin", ConditionOperators.equal, psWinUser)
            loWC.AndCondition = loWC2

            loTERL = loDH.SelectObjects(loQ)

            loDH.CommitTransaction()

            If Not loTERL Is Nothing Then
                SelectTimeEntries4CheckOut = loTERL
                Exit Function
            End If

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw
        Finally
            loDH = Nothing
        End Try

        TraceLeaveMethods(Me, "")

    End Function


    ''' <summary>
    ''' Runs the same query as SelectTimeEntries4CheckOut, filtered on task and login.
    ''' </summary>
    Protected Function SelectContainerTimeEntries4CheckOut(poTaskID As Guid, psWinUser As String) As List(Of TimeEntriesRecord)
        Dim loTERL As List(Of TimeEntriesRecord)
        Dim loDH As MSSQLDataHandler(Of TimeEntriesRecord)
        Dim loQ As Query
        Dim loWC As WhereCondition
        Dim loWC2 As WhereCondition

        TraceEnterMethods(Me, "")

        SelectContainerTimeEntries4CheckOut = Nothing

        loDH = New MSSQLDataHandler(Of TimeEntriesRecord)(MSSQLConnectionString)
        loDH.BeginTransaction()
        Try

            loQ = New Query
            loWC = New WhereCondition("id_aufgabe", ConditionOperators.equal, poTaskID)
            loQ.OrConditions.Add(loWC)
            loWC2 = New WhereCondition("winlogin", ConditionOperators.equal, psWinUser)
            loWC.AndCondition = loWC2

            loTERL = loDH.SelectObjects(loQ)

            loDH.CommitTransaction()

            If Not loTERL Is Nothing Then
                SelectContainerTimeEntries4CheckOut = loTERL
                Exit Function
            End If

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw
        Finally
            loDH = Nothing
        End Try

        TraceLeaveMethods(Me, "")

    End Function

    ''' <summary>
    ''' Time entry by its ID, same single-match rule.
    ''' </summary>
    Protected Function SelectTimeEntriesRecord(poEntryID As Guid) As TimeEntriesRecord
        Dim loTERL As List(Of TimeEntriesRecord)
        Dim loTER As TimeEntriesRecord = Nothing
        Dim loDH As MSSQLDataHandler(Of TimeEntriesRecord)
        Dim loQ As Query
        Dim loWC As WhereCondition

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of TimeEntriesRecord)(MSSQLConnectionString)
        loDH.BeginTransaction()
        Try

            loQ = New Query
            loWC = New WhereCondition("id", ConditionOperators.equal, poEntryID)
            loQ.OrConditions.Add(loWC)

            loTERL = loDH.SelectObjects(loQ)
            If Not loTERL Is Nothing AndAlso loTERL.Count = 1 Then
                loTER = loTERL.Item(0)
            End If

            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw
        Finally
            loDH = Nothing
        End Try

        TraceLeaveMethods(Me, "")

        SelectTimeEntriesRecord = loTER

    End Function

    ''' <summary>
    ''' Reads the template record stored as XML in the AM_TemplateRecord special entry of the zip,
    ''' without touching the database.
    ''' </summary>
    Protected Function SelectTemplateRecordFromZipFile(poZipFile As BaseZipFile) As TemplatesRecord

        TraceEnterMethods(Me, "")

        SelectTemplateRecordFromZipFile = _
            StringToObject(ContainerStructure.ExtractSpecialEntryString(poZipFile, ContainerStructure.SpecialEntries.AM_TemplateRecord), _
                           GetType(TemplatesRecord), DeSerializationType.XML)

    End Function

    ''' <summary>
    ''' Replaces the assessment's user group relation rows with those held in the container.
    ''' Deletion and insertion run in separate transactions, so a failing insert leaves the
    ''' assessment with no group rows. A container without rows only clears the table.
    ''' </summary>
    Protected Sub UpdateAssessmentUserGroupTable(psAssessmentID As String, poC As AuditHandler.Container)

        TraceEnterMethods(Me, "")

        ClearAssessmentUsergroups(psAssessmentID)

        Dim loAUGRL As List(Of AssessmentUsergroupRecord) = poC.AssessmentUsergroupRelationRecords
        Dim loTDH As MSSQLDataHandler(Of AssessmentUsergroupRecord)
        If Not loAUGRL Is Nothing AndAlso loAUGRL.Count > 0 Then
            loTDH = New MSSQLDataHandler(Of AssessmentUsergroupRecord)(MSSQLConnectionString)
            loTDH.BeginTransaction()
            Try
                loTDH.InsertObjects(loAUGRL)
                loTDH.CommitTransaction()

            Catch ex As Exception
                loTDH.RollbackTransaction()
                Throw

            Finally
                loTDH = Nothing

            End Try
            moLogger.Debug("UpdateAssessmentUserGroupTable '{0}' AssessmentUsergroupRecord(s) updated", loAUGRL.Count.ToString)
        Else
            moLogger.Debug("UpdateAssessmentUserGroupTable: no AssessmentUsergroups found....")
        End If

        TraceLeaveMethods(Me, "")

    End Sub

    ''' <summary>
    ''' Gibt das Organisationskürzel des in Audit Edit verbundenen Produktes zurück (unabhängig von der Lizenzgruppe)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function SelectBindingCustomer() As String
        Dim loDIR As List(Of DatabaseInfoRecord)
        Dim loDH As MSSQLDataHandler(Of DatabaseInfoRecord)
        Dim lsRetVal As String = ""

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of DatabaseInfoRecord)(MSSQLConnectionString)
        loDH.BeginTransaction()
        Try

            loDIR = loDH.SelectObjects(Nothing)
            ' The database info table must hold exactly one row; any other count returns an empty
            ' string.
            If Not loDIR Is Nothing AndAlso loDIR.Count = 1 Then
                lsRetVal = loDIR(0).BindingCustomer
            End If
            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw

        Finally
            loDH = Nothing

        End Try

        TraceLeaveMethods(Me, "")

        SelectBindingCustomer = lsRetVal

    End Function

    ''' <summary>
    ''' Gibt die Herstellerbindung des in Audit Edit eingespielten Produktes zurück.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function SelectBindingVendor() As String
        Dim loDIR As List(Of DatabaseInfoRecord)
        Dim loDH As MSSQLDataHandler(Of DatabaseInfoRecord)
        Dim lsRetVal As String = ""

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of DatabaseInfoRecord)(MSSQLConnectionString)
        loDH.BeginTransaction()
        Try

            loDIR = loDH.SelectObjects(Nothing)
            ' Same one-row rule as SelectBindingCustomer; InsertAssessmentUsers compares this
            ' value with the vendor it is given.
            If Not loDIR Is Nothing AndAlso loDIR.Count = 1 Then
                lsRetVal = loDIR(0).BindingVendor
            End If
            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw

        Finally
            loDH = Nothing

        End Try

        TraceLeaveMethods(Me, "")

        SelectBindingVendor = lsRetVal

    End Function

    ''' <summary>
    ''' Inserts one template row in its own transaction.
    ''' </summary>
    Protected Sub InsertTemplateRecord(poTR As TemplatesRecord)
        Dim loDH As MSSQLDataHandler(Of TemplatesRecord)

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of TemplatesRecord)(MSSQLConnectionString)

        loDH.BeginTransaction()
        Try
            loDH.InsertObjects(New List(Of TemplatesRecord)({poTR}))
            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw

        Finally
            loDH = Nothing

        End Try

        TraceLeaveMethods(Me, "")

    End Sub

    ''' <summary>
    ''' Inserts one dataset row in its own transaction.
    ''' </summary>
    Protected Sub InsertDatasetRecord(poASR As DatasetsRecord)
        Dim loDH As MSSQLDataHandler(Of DatasetsRecord)

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of DatasetsRecord)(MSSQLConnectionString)

        loDH.BeginTransaction()
        Try
            loDH.InsertObjects(New List(Of DatasetsRecord)({poASR}))
            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw

        Finally
            loDH = Nothing

        End Try

        TraceLeaveMethods(Me, "")

    End Sub

    ''' <summary>
    ''' Inserts one archive row in its own transaction.
    ''' </summary>
    Protected Sub InsertArchiveRecord(poAR As ArchivesRecord)
        Dim loDH As MSSQLDataHandler(Of ArchivesRecord)

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of ArchivesRecord)(MSSQLConnectionString)

        loDH.BeginTransaction()
        Try
            loDH.InsertObjects(New List(Of ArchivesRecord)({poAR}))
            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw

        End Try

        TraceLeaveMethods(Me, "")

    End Sub

    ''' <summary>
    ''' Inserts all given reference rows in one transaction.
    ''' </summary>
    Protected Sub InsertExternalReferences(poERRL As List(Of ExternalReferencesRecord))
        Dim loDH As MSSQLDataHandler(Of ExternalReferencesRecord)

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of ExternalReferencesRecord)(MSSQLConnectionString)

        loDH.BeginTransaction()
        Try
            loDH.InsertObjects(poERRL)
            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw

        Finally
            loDH = Nothing

        End Try

        TraceLeaveMethods(Me, "")

    End Sub

    ''' <summary>
    ''' Inserts one assessment row in its own transaction.
    ''' </summary>
    Protected Sub InsertAssessmentRecord(poAR As AssessmentsRecord)
        Dim loDH As MSSQLDataHandler(Of AssessmentsRecord)

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of AssessmentsRecord)(MSSQLConnectionString)

        loDH.BeginTransaction()
        Try
            loDH.InsertObjects(New List(Of AssessmentsRecord)({poAR}))
            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw

        Finally
            loDH = Nothing

        End Try

        TraceLeaveMethods(Me, "")

    End Sub

    ''' <summary>
    ''' Writes the record back; UpdateAssessmentFromContainer calls it after the statistics have
    ''' been set on the record in memory.
    ''' </summary>
    Protected Sub UpdateAssessmentRecord(poAR As AssessmentsRecord)
        Dim loDH As MSSQLDataHandler(Of AssessmentsRecord)

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of AssessmentsRecord)(MSSQLConnectionString)

        loDH.BeginTransaction()
        Try
            loDH.UpdateObjects(New List(Of AssessmentsRecord)({poAR}))
            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw

        Finally
            loDH = Nothing

        End Try

        TraceLeaveMethods(Me, "")

    End Sub

    ''' <summary>
    ''' Rebuilds the reference rows of an assessment from the container: all existing rows for the
    ''' assessment are deleted, then one row per user reference of every item in an
    ''' ExternalReferencesSeries filled from the container is inserted. New rows get fresh IDs, so
    ''' row IDs change on every rebuild; modifier and date come from the item's reference change
    ''' fields.
    ''' </summary>
    Protected Sub UpdateAssessmentReferences4Assessment(poAR As AssessmentsRecord, poC As AuditHandler.Container)

        Dim loERRL As List(Of ExternalReferencesRecord)
        Dim loERR As ExternalReferencesRecord

        TraceEnterMethods(Me, "")

        loERRL = SelectExternalReferences(poAR.ID)

        If Not loERRL Is Nothing AndAlso loERRL.Count > 0 Then
            DeleteExternalReferences(loERRL)
        End If

        '2) fill all ExternalReferencesRecords to the assessment
        Dim loSeries As New AuditData.Merge.Series.ExternalReferencesSeries
        ' The series is filled from the container's template record and its four tree handlers;
        ' each action carries an item whose references are read.
        loSeries.Fill(poC.TemplateRecord, poC.DatastoreHandler, poC.ClasstreeHandler, poC.DocumentTreeHandler, poC.DialogTreeHandler)

        If Not loSeries Is Nothing Then
            ' The list read above is reused as the buffer for the new rows.
            loERRL.Clear()

            loERR = Nothing
            For Each loAction As AuditData.Merge.Actions.BaseAction In loSeries.Actions
                For Each loUR As AuditData.UserReference In loAction.Item.ExternalReferences.References
                    loERR = New ExternalReferencesRecord
                    With loUR
                        loERR.ID = Guid.NewGuid
                        loERR.TaskID = poAR.ID
                        loERR.Name = .Name
                        loERR.ReferenceString = .ReferenceString
                        loERR.ModifiedBy = loAction.Item.ExternalReferencesModifyWinLogin
                        loERR.ModifyDate = loAction.Item.ExternalReferencesModifyDateTime
                    End With
                    loERRL.Add(loERR)
                Next
            Next

            ' Nothing is inserted when the container has no references, which leaves the
            ' assessment with none after the delete above.
            If loERRL.Count > 0 Then
                InsertExternalReferences(loERRL)
            End If

        End If

        TraceLeaveMethods(Me, "")

    End Sub

    ''' <summary>
    ''' Sets AllAdaptionFlagsCount in memory to the number of actions in an AdaptionFlagSeries
    ''' filled from the container; the record is not written here.
    ''' </summary>
    Protected Sub UpdateAssessmentAdaptionFlagsCount(poAR As AssessmentsRecord, poC As AuditHandler.Container)

        TraceEnterMethods(Me, "")

        Dim loSeries As New AuditData.Merge.Series.AdaptionFlagSeries
        loSeries.Fill(poC.TemplateRecord, poC.DatastoreHandler, poC.ClasstreeHandler, poC.DocumentTreeHandler, poC.DialogTreeHandler)

        poAR.AllAdaptionFlagsCount = 0
        If Not loSeries Is Nothing Then
            poAR.AllAdaptionFlagsCount = loSeries.Actions.Count
        End If


        TraceLeaveMethods(Me, "")

    End Sub

    ''' <summary>
    ''' Creates the user relations of a new assessment. If the database's binding vendor equals
    ''' psBindingVendor, the users come from the vendor template matching both bindings; without
    ''' such a template the assessment file and row are deleted and an exception reports the licence
    ''' group as unlicensed. Otherwise every active user with E in the licence part is added. All
    ''' new relations are active and inserted in one transaction.
    ''' </summary>
    Protected Sub InsertAssessmentUsers(poAR As AssessmentsRecord, psBindingTemplate As String, psBindingVendor As String, psFQAssessmentFile As String)

        Dim loVTDH As MSSQLDataHandler(Of VendortemplatesRecord)
        Dim loVTURL As List(Of VendortemplateUserRecord)
        Dim loVTUDH As MSSQLDataHandler(Of VendortemplateUserRecord)
        Dim loAURDH As MSSQLDataHandler(Of AssessmentUserRecord)
        Dim loUserDH As MSSQLDataHandler(Of UsersRecord)
        Dim loURL As List(Of UsersRecord)
        Dim loUR As UsersRecord
        Dim loQ As Query
        Dim loWc As WhereCondition
        Dim loWC2 As WhereCondition
        Dim loVTL As List(Of VendortemplatesRecord)

        TraceEnterMethods(Me, "")

        loVTDH = New MSSQLDataHandler(Of VendortemplatesRecord)(MSSQLConnectionString)
        loAURDH = New MSSQLDataHandler(Of AssessmentUserRecord)(MSSQLConnectionString)

        loVTDH.BeginTransaction()
        Try

            Dim loAURL As New List(Of AssessmentUserRecord)
            Dim loAUR As AssessmentUserRecord
            '1) get all users from the selected template (according to the CustomerKey)
            If SelectBindingVendor() = psBindingVendor Then

                ' Both columns are compared with the TripleDES-encrypted form of the parameters,
                ' so a stored value matches only when it is exactly that encrypted text.
                loWc = New WhereCondition("vorlagenbindung", ConditionOperators.equal, ServiceInterchanger.Helper.CryptoHandler.encryptTripleDES(psBindingTemplate))
                loWC2 = New WhereCondition("herstellerbindung", ConditionOperators.equal, ServiceInterchanger.Helper.CryptoHandler.encryptTripleDES(psBindingVendor))
                loWc.AndCondition = loWC2

                loQ = New Query
                loQ.OrConditions.Add(loWc)

                Dim loTmp = loVTDH.SelectObjects(loQ)
                loVTL = loTmp
                ' Only the first matching template is used when several match.
                If loVTL.Count > 0 Then
                    loVTUDH = New MSSQLDataHandler(Of VendortemplateUserRecord)(MSSQLConnectionString)
                    loVTUDH.BeginTransaction()
                    Try
                        Dim loVTUWC As New WhereCondition("id_herstellervorlage", ConditionOperators.equal, loVTL(0).ID)
                        loQ = New Query
                        loQ.OrConditions.Add(loVTUWC)
                        loVTURL = loVTUDH.SelectObjects(loQ)
                        ' Each user of the template becomes an active relation with a fresh ID.
                        For Each loVTUR As VendortemplateUserRecord In (From loItem As VendortemplateUserRecord In loVTURL).ToList
                            loAUR = New AssessmentUserRecord
                            loAUR.ID = Guid.NewGuid
                            loAUR.idAssessment = poAR.ID
                            loAUR.idUser = loVTUR.idUser
                            loAUR.UserIsActive = True
                            loAURL.Add(loAUR)
                        Next
                        loVTUDH.CommitTransaction()
                    Catch ex As Exception
                        loVTUDH.RollbackTransaction()
                        Throw

                    End Try
                Else
                    'error...
                    System.IO.File.Delete(psFQAssessmentFile)
                    ' The assessment row is deleted in its own transaction, so the outer rollback
                    ' after the exception does not bring it back.
                    DeleteAssessmentRecord(poAR)

                    Throw New Exception(String.Format("ERR_Die Lizenzgruppe '{0}' des Herstellers '{1}' ist nicht lizensiert.",
                                                      psBindingTemplate, psBindingVendor))

                End If
            Else
                'get all AE Standard users from the db
                loUserDH = New MSSQLDataHandler(Of UsersRecord)(MSSQLConnectionString)
                loUserDH.BeginTransaction()
                Try
                    loURL = loUserDH.SelectObjects(Nothing)
                    For Each loUR In (From loItem As UsersRecord In loURL).ToList
                        Dim loTmp = Split(loUR.Identity, "|")
                        ' Same Identity layout as SelectUserRecord: part 0 must be 1 and part 2
                        ' must contain an E in either case.
                        If loTmp(0) = "1" AndAlso InStr(loTmp(2).ToUpper, "E") > 0 Then
                            loAUR = New AssessmentUserRecord
                            loAUR.ID = Guid.NewGuid
                            loAUR.idAssessment = poAR.ID
                            loAUR.idUser = loUR.ID
                            loAUR.UserIsActive = True
                            loAURL.Add(loAUR)
                        End If

                    Next
                    loUserDH.CommitTransaction()
                Catch ex As Exception
                    loUserDH.RollbackTransaction()
                    Throw
                End Try

            End If

            ' With no rows to add the assessment stays without users and the outer transaction
            ' still commits.
            If loAURL.Count > 0 Then
                loAURDH.BeginTransaction()
                Try
                    loAURDH.InsertObjects(loAURL)
                    loAURDH.CommitTransaction()
                Catch ex As Exception
                    loAURDH.RollbackTransaction()
                    Throw
                End Try
            End If

            ' The outer transaction on the vendor template handler brackets the reads; it commits
            ' only after the inner inserts have committed.
            loVTDH.CommitTransaction()
        Catch ex As Exception
            loVTDH.RollbackTransaction()
            Throw
        Finally
            loVTDH = Nothing
            loVTUDH = Nothing
            loAURDH = Nothing
            loUserDH = Nothing
        End Try

        TraceLeaveMethods(Me, "")

    End Sub

    ''' <summary>
    ''' Rebuilds Identity from the parsed fields before the update, in the layout SelectUserRecord
    ''' splits: active flag, login, then M and E plus the level. Example: an active user with login
    ''' user1 and only the AM licence gets '1|user1|M'; with AE as well, E and the level follow the
    ''' M.
    ''' </summary>
    Protected Sub UpdateUserRecord(poUR As UsersRecord)
        Dim loDH As MSSQLDataHandler(Of UsersRecord)

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of UsersRecord)(MSSQLConnectionString)
        loDH.BeginTransaction()
        Try
            With poUR
                .Identity = IIf(.Active, "1", "0").ToString & "|" & .WinLogin & "|" &
                      IIf(.LicenseAM, "M", "").ToString &
                      IIf(.LicenseAE, "E" & .UserLevelAE, "").ToString
            End With

            loDH.UpdateObjects(New List(Of UsersRecord)({poUR}))
            loDH.CommitTransaction()
            moLogger.Debug("UpdateUserRecord: {0}", poUR.WinLogin)

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw

        End Try

        TraceLeaveMethods(Me, "")

    End Sub


    ''' <summary>
    ''' Writes one dataset row back in its own transaction.
    ''' </summary>
    Protected Sub UpdateDatasetRecord(poASR As DatasetsRecord)
        Dim loDH As MSSQLDataHandler(Of DatasetsRecord)

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of DatasetsRecord)(MSSQLConnectionString)

        loDH.BeginTransaction()
        Try
            loDH.UpdateObjects(New List(Of DatasetsRecord)({poASR}))
            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw

        Finally
            loDH = Nothing

        End Try

        TraceLeaveMethods(Me, "")

    End Sub

    ''' <summary>
    ''' Deletes one template row in its own transaction.
    ''' </summary>
    Protected Sub DeleteTemplateRecord(poTR As TemplatesRecord)
        Dim loDH As MSSQLDataHandler(Of TemplatesRecord)

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of TemplatesRecord)(MSSQLConnectionString)

        loDH.BeginTransaction()
        Try
            loDH.DeleteObjects(New List(Of TemplatesRecord)({poTR}))
            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw

        Finally
            loDH = Nothing

        End Try

        TraceLeaveMethods(Me, "")

    End Sub

    ''' <summary>
    ''' Deletes all given reference rows in one transaction.
    ''' </summary>
    Protected Sub DeleteExternalReferences(poERL As List(Of ExternalReferencesRecord))
        Dim loDH As MSSQLDataHandler(Of ExternalReferencesRecord)

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of ExternalReferencesRecord)(MSSQLConnectionString)

        loDH.BeginTransaction()
        Try
            loDH.DeleteObjects(poERL)
            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw

        Finally
            loDH = Nothing

        End Try

        TraceLeaveMethods(Me, "")

    End Sub


    ''' <summary>
    ''' Deletes one assessment row in its own transaction.
    ''' </summary>
    Protected Sub DeleteAssessmentRecord(poAR As AssessmentsRecord)
        Dim loDH As MSSQLDataHandler(Of AssessmentsRecord)

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of AssessmentsRecord)(MSSQLConnectionString)

        loDH.BeginTransaction()
        Try
            loDH.DeleteObjects(New List(Of AssessmentsRecord)({poAR}))
            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw

        Finally
            loDH = Nothing
        End Try

        TraceLeaveMethods(Me, "")
    End Sub

    ''' <summary>
    ''' Returns the row count DeleteObjects reports, so 0 shows that no row matched.
    ''' </summary>
    Protected Function DeleteActionsetRecord(poASR As DatasetsRecord) As Long
        Dim lnAffectedRows As Long
        Dim loDH As MSSQLDataHandler(Of DatasetsRecord)

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of DatasetsRecord)(MSSQLConnectionString)

        loDH.BeginTransaction()
        Try
            lnAffectedRows = loDH.DeleteObjects(New List(Of DatasetsRecord)({poASR}))
            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw

        Finally
            loDH = Nothing
        End Try

        TraceLeaveMethods(Me, "")
        DeleteActionsetRecord = lnAffectedRows
    End Function

    ''' <summary>
    ''' Copies counters from the container into the assessment record in memory only: active dialog
    ''' statistics into the Active fields, class statistics into the All variable fields, container
    ''' statistics into the All counts, and predicted effort and workdays from the container's own
    ''' record. A statistic that is Nothing leaves its fields as they were.
    ''' </summary>
    Protected Sub UpdateAssessmentStatistics(poAR As AssessmentsRecord, poContainer As AuditHandler.Container)

        TraceEnterMethods(Me, "")
        moLogger.Debug("UpdateAssessmentStatistics.Assessment '{0}':", poAR.Name)

        Dim loStats As AuditHandler.Statistics.VariablesStatistic = poContainer.GetDialogVariableStatisticActive()
        If Not loStats Is Nothing Then
            poAR.ActiveVariablesUnassigned = loStats.UnassignedVariables
            moLogger.Debug("UpdateAssessmentStatistics.ActiveVariablesUnAssigned: {0}", poAR.ActiveVariablesUnassigned.ToString)
            poAR.ActiveVariablesImportAssigned = loStats.ImportAssignedVariables
            moLogger.Debug("UpdateAssessmentStatistics.ActiveVariablesImportAssigned: {0}", poAR.ActiveVariablesImportAssigned.ToString)
            poAR.ActiveVariablesUserAssigned = loStats.UserAssignedVariables
            moLogger.Debug("UpdateAssessmentStatistics.ActiveVariablesUserAssigned: {0}", poAR.ActiveVariablesUserAssigned.ToString)
            poAR.ActiveVariablesOptional = loStats.OptionalVariables
            moLogger.Debug("UpdateAssessmentStatistics.ActiveVariablesOptional: {0}", poAR.ActiveVariablesOptional.ToString)
            poAR.ActiveVariablesOptionalAssigned = loStats.OptionalAssignedVariables
            moLogger.Debug("UpdateAssessmentStatistics.ActiveVariablesOptionalAssigned: {0}", poAR.ActiveVariablesOptionalAssigned.ToString)
            poAR.ActiveVariablesRepetitionAssignments = loStats.RepetitionAssignments
            moLogger.Debug("UpdateAssessmentStatistics.ActiveVariablesRepetitionAssignments: {0}", poAR.ActiveVariablesRepetitionAssignments.ToString)
            poAR.ActiveVariablesWithPermission = loStats.WithPermission
            moLogger.Debug("UpdateAssessmentStatistics.ActiveVariablesWithPermission: {0}", poAR.ActiveVariablesWithPermission.ToString)
            poAR.ActiveVariablesWithoutPermission = loStats.WithoutPermission
            moLogger.Debug("UpdateAssessmentStatistics.ActiveVariablesWithoutPermission: {0}", poAR.ActiveVariablesWithoutPermission.ToString)
            poAR.ActiveVariablesTotal = loStats.Items
            moLogger.Debug("UpdateAssessmentStatistics.ActiveVariablesTotal: {0}", poAR.ActiveVariablesTotal.ToString)

            poAR.ActiveReferencesCount = loStats.ExternalReferences
            moLogger.Debug("UpdateAssessmentStatistics.ActiveExternalReferences: {0}", poAR.ActiveReferencesCount.ToString)
            poAR.ActiveNotesCount = loStats.Notes
            moLogger.Debug("UpdateAssessmentStatistics.ActiveNotes: {0}", poAR.ActiveNotesCount.ToString)
            poAR.ActiveAdaptionNodesCount = loStats.Adaptions
            moLogger.Debug("UpdateAssessmentStatistics.ActiveAdaptionNodes: {0}", poAR.ActiveAdaptionNodesCount.ToString)
            poAR.ActiveAdaptionFlagsCount = loStats.HidesInDocumentFlags
            moLogger.Debug("UpdateAssessmentStatistics.ActiveAdaptionFlags: {0}", poAR.ActiveAdaptionFlagsCount.ToString)
        End If

        loStats = poContainer.GetClassVariableStatistic()
        If Not loStats Is Nothing Then
            poAR.AllVariablesUnassigned = loStats.UnassignedVariables
            moLogger.Debug("UpdateAssessmentStatistics.AllVariablesUnAssigned: {0}", poAR.AllVariablesUnassigned.ToString)
            poAR.AllVariablesImportAssigned = loStats.ImportAssignedVariables
            moLogger.Debug("UpdateAssessmentStatistics.AllVariablesImportAssigned: {0}", poAR.AllVariablesImportAssigned.ToString)
            poAR.AllVariablesUserAssigned = loStats.UserAssignedVariables
            moLogger.Debug("UpdateAssessmentStatistics.AllVariablesUserAssigned: {0}", poAR.AllVariablesUserAssigned.ToString)
            poAR.AllVariablesOptional = loStats.OptionalVariables
            moLogger.Debug("UpdateAssessmentStatistics.AllVariablesOptional: {0}", poAR.AllVariablesOptional.ToString)
            poAR.AllVariablesOptionalAssigned = loStats.OptionalAssignedVariables
            moLogger.Debug("UpdateAssessmentStatistics.AllVariablesOptionalAssigned: {0}", poAR.AllVariablesOptionalAssigned.ToString)
            poAR.AllVariablesRepetitionAssignments = loStats.RepetitionAssignments
            moLogger.Debug("UpdateAssessmentStatistics.AllVariablesRepetitionAssignments: {0}", poAR.AllVariablesRepetitionAssignments.ToString)
            poAR.AllVariablesWithPermission = loStats.WithPermission
            moLogger.Debug("UpdateAssessmentStatistics.AllVariablesWithPermission: {0}", poAR.AllVariablesWithPermission.ToString)
            poAR.AllVariablesWithoutPermission = loStats.WithoutPermission
            moLogger.Debug("UpdateAssessmentStatistics.AllVariablesWithoutPermission: {0}", poAR.AllVariablesWithoutPermission.ToString)
            poAR.AllVariablesTotal = loStats.Items
            moLogger.Debug("UpdateAssessmentStatistics.AllVariablesTotal: {0}", poAR.AllVariablesTotal.ToString)
        End If

        Dim loContainerStat As AuditHandler.Statistics.ContainerStatistic = poContainer.GetContainerStatistic

        If Not loContainerStat Is Nothing Then
            poAR.AllReferencesCount = loContainerStat.ExternalReferences
            moLogger.Debug("UpdateAssessmentStatistics.AllExternalReferences: {0}", poAR.AllReferencesCount.ToString)
            poAR.AllNotesCount = loContainerStat.Notes
            moLogger.Debug("UpdateAssessmentStatistics.AllNotes: {0}", poAR.AllNotesCount.ToString)
            poAR.AllAdaptionNodesCount = loContainerStat.Adaptions
            moLogger.Debug("UpdateAssessmentStatistics.AllAdaptionNodes: {0}", poAR.AllAdaptionNodesCount.ToString)
            poAR.AllAdaptionFlagsCount = loContainerStat.HidesInDocumentFlags
            moLogger.Debug("UpdateAssessmentStatistics.AllAdaptionFlags: {0}", poAR.AllAdaptionFlagsCount.ToString)
            ' Effort and workdays are taken only when the container has its own assessment record.
            If Not poContainer.AssessmentRecord Is Nothing Then
                poAR.PredictedEffort = poContainer.AssessmentRecord.PredictedEffort
                ' Rounded to two decimals for the log line only; the stored value keeps its
                ' precision.
                moLogger.Debug("UpdateAssessmentStatistics.PredictedEffort: {0}", CStr(Math.Round(poAR.PredictedEffort, 2)))
                poAR.Workdays = poContainer.AssessmentRecord.Workdays
                moLogger.Debug("UpdateAssessmentStatistics.Workdays: {0}", CStr(poAR.Workdays))
            End If
        Else
            moLogger.Error("UpdateAssessmentStatistics: poStats IsNothing")
        End If

        ' ModifyDate is set even when every statistic was Nothing.
        poAR.ModifyDate = Date.Now

        TraceLeaveMethods(Me, "")

    End Sub

    ''' <summary>
    ''' Copies every user relation of the source assessment to the target with new IDs and the same
    ''' counters and active flag, inserts them and puts them into the container. The container is
    ''' left untouched when the source has no relations.
    ''' </summary>
    Protected Sub CopyAssessmentUsers(psSourceAssessmentID As String, psTargetAssessmentID As String, poC As AuditHandler.Container)

        Dim loAURL As List(Of AssessmentUserRecord)
        Dim loNewAURL As List(Of AssessmentUserRecord)
        Dim loAUR As AssessmentUserRecord

        TraceEnterMethods(Me, "")

        loAURL = SelectAssessmentUserRecords(psSourceAssessmentID)
        loNewAURL = New List(Of AssessmentUserRecord)
        If Not loAURL Is Nothing Then
            For Each loNewAUR In loAURL
                loAUR = New AssessmentUserRecord
                With loAUR
                    .ID = Guid.NewGuid
                    .idAssessment = Guid.Parse(psTargetAssessmentID)
                    .idUser = loNewAUR.idUser
                    .TotalVarsUserAssigned = loNewAUR.TotalVarsUserAssigned
                    .VarsUsergroupsAssigned = loNewAUR.VarsUsergroupsAssigned
                    .ActiveVarsUserAssigned = loNewAUR.ActiveVarsUserAssigned
                    .UserGroupsAssigned = loNewAUR.UserGroupsAssigned
                    .VarsUserAssigned = loNewAUR.VarsUserAssigned
                    .VarsUserReported = loNewAUR.VarsUserReported
                    .UserIsActive = loNewAUR.UserIsActive
                    loNewAURL.Add(loAUR)
                End With
            Next
            If loNewAURL.Count > 0 Then
                InsertAssessmentUserRecords(loNewAURL)
                poC.AssessmentUserRelationRecords = loNewAURL
            End If
        End If

        TraceLeaveMethods(Me, "")

    End Sub

    ''' <summary>
    ''' Deletes the given user relations in one transaction.
    ''' </summary>
    Protected Sub DeleteAssessmentUsers(poAURL As List(Of AssessmentUserRecord))
        Dim loADH As MSSQLDataHandler(Of AssessmentUserRecord)

        TraceEnterMethods(Me, "")

        loADH = New MSSQLDataHandler(Of AssessmentUserRecord)(MSSQLConnectionString)

        loADH.BeginTransaction()
        Try
            loADH.DeleteObjects(poAURL)
            loADH.CommitTransaction()

        Catch ex As Exception
            loADH.RollbackTransaction()
            Throw

        Finally
            loADH = Nothing

        End Try

        TraceLeaveMethods(Me, "")

    End Sub

    ''' <summary>
    ''' Deletes the given user group relations in one transaction.
    ''' </summary>
    Protected Sub DeleteAssessmentUsergroups(poAUGRL As List(Of AssessmentUsergroupRecord))
        Dim loADH As MSSQLDataHandler(Of AssessmentUsergroupRecord)

        TraceEnterMethods(Me, "")

        loADH = New MSSQLDataHandler(Of AssessmentUsergroupRecord)(MSSQLConnectionString)

        loADH.BeginTransaction()
        Try
            loADH.DeleteObjects(poAUGRL)
            loADH.CommitTransaction()

        Catch ex As Exception
            loADH.RollbackTransaction()
            Throw

        Finally
            loADH = Nothing

        End Try

        TraceLeaveMethods(Me, "")

    End Sub

    ''' <summary>
    ''' Copies every user group relation of the source assessment to the target with new IDs and the
    ''' same counters, inserts them and stores them in the container when there is at least one.
    ''' </summary>
    Protected Sub CopyAssessmentUserGroups(psSourceAssessmentID As String, psTargetAssessmentID As String, poC As AuditHandler.Container)

        Dim loAUGRL As List(Of AssessmentUsergroupRecord)
        Dim loNewAUGRL As List(Of AssessmentUsergroupRecord)
        Dim loAUGR As AssessmentUsergroupRecord

        TraceEnterMethods(Me, "")

        loAUGRL = SelectAssessmentUserGroupRecords(psSourceAssessmentID)
        loNewAUGRL = New List(Of AssessmentUsergroupRecord)
        If Not loAUGRL Is Nothing Then

            For Each loNewAUGR In loAUGRL
                loAUGR = New AssessmentUsergroupRecord
                With loAUGR
                    .ID = Guid.NewGuid
                    .idAssessment = Guid.Parse(psTargetAssessmentID)
                    .idUsergroup = loNewAUGR.idUsergroup
                    .VariablesAssigned = loNewAUGR.VariablesAssigned
                    .VariablesReported = loNewAUGR.VariablesReported
                    loNewAUGRL.Add(loAUGR)
                End With
            Next

            If loNewAUGRL.Count > 0 Then
                InsertAssessmentUsergroupRecords(loNewAUGRL)
                poC.AssessmentUsergroupRelationRecords = loNewAUGRL
                moLogger.Debug("CopyAssessmentUserGroups '{0}' AssessmentUsergroupRecord(s) copied and inserted", loNewAUGRL.Count.ToString)
            Else
                moLogger.Debug("CopyAssessmentUserGroups: no AssessmentUsergroups found....")
            End If

        End If

        TraceLeaveMethods(Me, "")

    End Sub

    ''' <summary>
    ''' An empty list is a no-op; otherwise all rows go in one transaction.
    ''' </summary>
    Protected Sub InsertAssessmentUserRecords(poAURL As List(Of AssessmentUserRecord))
        Dim loDH As MSSQLDataHandler(Of AssessmentUserRecord)

        TraceEnterMethods(Me, "")

        If poAURL.Count > 0 Then
            loDH = New MSSQLDataHandler(Of AssessmentUserRecord)(MSSQLConnectionString)

            loDH.BeginTransaction()
            Try
                loDH.InsertObjects(poAURL)
                loDH.CommitTransaction()

            Catch ex As Exception
                loDH.RollbackTransaction()
                Throw

            Finally
                loDH = Nothing

            End Try
        End If

        TraceLeaveMethods(Me, "")

    End Sub

    ''' <summary>
    ''' Same as InsertAssessmentUserRecords for user group relations.
    ''' </summary>
    Private Sub InsertAssessmentUsergroupRecords(poAUGRL As List(Of AssessmentUsergroupRecord))
        Dim loDH As MSSQLDataHandler(Of AssessmentUsergroupRecord)

        TraceEnterMethods(Me, "")

        If poAUGRL.Count > 0 Then
            loDH = New MSSQLDataHandler(Of AssessmentUsergroupRecord)(MSSQLConnectionString)

            loDH.BeginTransaction()
            Try
                loDH.InsertObjects(poAUGRL)
                loDH.CommitTransaction()

            Catch ex As Exception
                loDH.RollbackTransaction()
                Throw

            Finally
                loDH = Nothing

            End Try
        End If

        TraceLeaveMethods(Me, "")

    End Sub

    ''' <summary>
    ''' All user relations of one assessment, unfiltered.
    ''' </summary>
    Protected Function SelectAssessmentUserRecords(psAssessmentID As String) As List(Of AssessmentUserRecord)
        Dim loAURL As List(Of AssessmentUserRecord)
        Dim loDH As MSSQLDataHandler(Of AssessmentUserRecord)
        Dim loQ As Query
        Dim loWC As WhereCondition

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of AssessmentUserRecord)(MSSQLConnectionString)

        loDH.BeginTransaction()
        Try

            loQ = New Query
            loWC = New WhereCondition("id_pruefung", ConditionOperators.equal, Guid.Parse(psAssessmentID))
            loQ.OrConditions.Add(loWC)

            loAURL = loDH.SelectObjects(loQ)

            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw

        Finally
            loDH = Nothing

        End Try

        TraceLeaveMethods(Me, "")

        SelectAssessmentUserRecords = loAURL

    End Function

    ''' <summary>
    ''' All user group relations of one assessment, unfiltered.
    ''' </summary>
    Public Function SelectAssessmentUserGroupRecords(psAssessmentID As String) As List(Of AssessmentUsergroupRecord)
        Dim loAUGRL As List(Of AssessmentUsergroupRecord)
        Dim loDH As MSSQLDataHandler(Of AssessmentUsergroupRecord)
        Dim loQ As Query
        Dim loWC As WhereCondition

        TraceEnterMethods(Me, "")

        loDH = New MSSQLDataHandler(Of AssessmentUsergroupRecord)(MSSQLConnectionString)

        loDH.BeginTransaction()
        Try

            loQ = New Query
            loWC = New WhereCondition("id_pruefung", ConditionOperators.equal, Guid.Parse(psAssessmentID))
            loQ.OrConditions.Add(loWC)

            loAUGRL = loDH.SelectObjects(loQ)

            loDH.CommitTransaction()

        Catch ex As Exception
            loDH.RollbackTransaction()
            Throw

        Finally
            loDH = Nothing

        End Try

        TraceLeaveMethods(Me, "")

        SelectAssessmentUserGroupRecords = loAUGRL

    End Function

    ''' <summary>
    ''' Derives per-user and per-group permission counters from a PermissionsSeries and stores the
    ''' results on the container; the database is not written here. Group permissions count towards
    ''' the group and towards each member who belongs to the assessment, user permissions count
    ''' towards the user, and every user reached is counted once per item. A group is kept only if
    ''' its record still exists, and a user's group count is the number of kept groups the user
    ''' belongs to.
    ''' </summary>
    Protected Sub UpdateUsersAndGroupsPermissionsCounters(poPermissionSeries As AuditData.Merge.Series.PermissionsSeries, _
                                                              psAssessmentID As String, _
                                                              poContainer As AuditHandler.Container, _
                                                              poAURL As List(Of AssessmentUserRecord))

        TraceEnterMethods(Me, "")

        ' Puts the user tables into the container first; an empty user table throws here before
        ' any counting.
        CopyUserTablesIntoContainer(poContainer)

        'fill the Users and UserGroups to the AssessmentTable in AuditData.DB
        Dim loManyUsersInaGroup As New Dictionary(Of Guid, List(Of Guid))
        ' Items per user, counted once per item however the user is reached. Group members already
        ' resolved are cached in loManyUsersInaGroup.
        Dim loUserVarCount As New Dictionary(Of Guid, Integer)
        ' Direct user permissions per user.
        Dim loNoteVarCount As New Dictionary(Of Guid, Integer)
        ' Group permissions reaching each user, keyed by user ID.
        Dim loGroupVarCount As New Dictionary(Of Guid, Integer)
        ' Permissions per group, keyed by group ID.
        Dim loGROUPVAR As New Dictionary(Of Guid, Integer)
        Dim loUserGuids As New List(Of Guid)

        For Each loAction As AuditData.Merge.Actions.BaseAction In poPermissionSeries.Actions
            ' Reset per item, which is what makes CountUserVariable count a user only once per
            ' item.
            loUserGuids.Clear()
            For Each loPermission As AuditData.Permissions.BasePermission In loAction.Item.Permissions

                ' Permissions without a legitimated ID are ignored entirely.
                If loPermission.LegitimatedID <> Guid.Empty Then
                    If loPermission.LegitimationType = AuditData.Permissions.LegitimationTypes.ByUsergroup Then

                        If loGROUPVAR.ContainsKey(loPermission.LegitimatedID) Then
                            loGROUPVAR(loPermission.LegitimatedID) += 1
                        Else
                            loGROUPVAR.Add(loPermission.LegitimatedID, 1)
                        End If

                        ' Members of a group already resolved are reused from the cache; a group
                        ' whose lookup returned Nothing is not cached and is queried again on its
                        ' next permission.
                        If loManyUsersInaGroup.ContainsKey(loPermission.LegitimatedID) Then
                            For Each lgUserID In loManyUsersInaGroup(loPermission.LegitimatedID)
                                CountUserVariable(loUserGuids, loUserVarCount, lgUserID)
                                CountUserGroupVariable(loGroupVarCount, lgUserID)
                            Next
                        Else
                            Dim loUserIDs As List(Of Guid) = SelectAssessmentUsergroupUserIds(psAssessmentID, loPermission.LegitimatedID)
                            If Not loUserIDs Is Nothing Then
                                loManyUsersInaGroup.Add(loPermission.LegitimatedID, loUserIDs)
                                For Each lgUserID In loUserIDs
                                    CountUserVariable(loUserGuids, loUserVarCount, lgUserID)
                                    CountUserGroupVariable(loGroupVarCount, lgUserID)
                                Next
                            End If
                        End If

                    ElseIf loPermission.LegitimationType = AuditData.Permissions.LegitimationTypes.ByUser Then

                        If loNoteVarCount.ContainsKey(loPermission.LegitimatedID) Then
                            loNoteVarCount(loPermission.LegitimatedID) += 1
                        Else
                            loNoteVarCount.Add(loPermission.LegitimatedID, 1)
                        End If

                        CountUserVariable(loUserGuids, loUserVarCount, loPermission.LegitimatedID)

                    End If
                End If

            Next
        Next

        ' One relation per permitted group whose record still exists, with the number of its
        ' permissions as VariablesAssigned. Example: group G permitted on two items gives
        ' VariablesAssigned 2.
        Dim loUVG As List(Of AssessmentUsergroupRecord) _
            = (From loGroups As KeyValuePair(Of Guid, Integer) In loGROUPVAR _
            Where SelectUserGroupsRecord(loGroups.Key) IsNot Nothing _
            Select New AssessmentUsergroupRecord With _
            {.ID = Guid.NewGuid, _
             .idAssessment = Guid.Parse(psAssessmentID), _
             .idUsergroup = loGroups.Key, _
             .VariablesAssigned = loGroups.Value}).ToList

        ' Without relations from the caller, the assessment's rows are read from the database.
        If poAURL Is Nothing Then
            poAURL = SelectAssessmentUserRecords(psAssessmentID)

        End If
        For Each loAUR In poAURL
            With loAUR
                moLogger.Debug("UpdateUsersAndGroupsPermissionsCounters: WinLogin: '{0}'", SelectWinLogin(.idUser))

                ' Each counter is reset before it is set, so a user absent from the dictionaries
                ' ends at 0. Example: item A permits user U directly and group G containing U,
                ' item B permits G; then TotalVarsUserAssigned is 2, VarsUsergroupsAssigned 2 and
                ' VarsUserAssigned 1.
                .TotalVarsUserAssigned = 0
                If loUserVarCount.ContainsKey(loAUR.idUser) Then
                    .TotalVarsUserAssigned = loUserVarCount(loAUR.idUser)
                End If
                moLogger.Debug("UpdateUsersAndGroupsPermissionsCounters: TotalVarsUserAssigned: '{0}'", .TotalVarsUserAssigned)

                .VarsUsergroupsAssigned = 0
                If loGroupVarCount.ContainsKey(loAUR.idUser) Then
                    .VarsUsergroupsAssigned = loGroupVarCount(loAUR.idUser)
                End If
                moLogger.Debug("UpdateUsersAndGroupsPermissionsCounters: VarsUsergroupsAssigned: '{0}'", .VarsUsergroupsAssigned)

                .VarsUserAssigned = 0
                If loNoteVarCount.ContainsKey(loAUR.idUser) Then
                    .VarsUserAssigned = loNoteVarCount(loAUR.idUser)
                End If
                moLogger.Debug("UpdateUsersAndGroupsPermissionsCounters: VarsUserAssigned: '{0}'", .VarsUserAssigned)

                ' A group counts for the user only when exactly one membership row links them;
                ' this runs one query per user and group.
                Dim lnCntGroups As Integer = 0
                For Each loAUGR As AssessmentUsergroupRecord In loUVG
                    Dim loUGU As List(Of UsergroupUserRecord)

                    loUGU = SelectUsergroupUser(loAUGR.idUsergroup, loAUR.idUser)
                    If loUGU.Count = 1 Then
                        lnCntGroups += 1
                    End If
                Next
                .UserGroupsAssigned = lnCntGroups
                moLogger.Debug("UpdateUsersAndGroupsPermissionsCounters: UserGroupsAssigned: '{0}'", .UserGroupsAssigned)

            End With
        Next

        ' Both lists go to the container; UpdateAssessmentUsersStatistics copies these counters
        ' into the database rows when called with pbSetDBValues.
        poContainer.AssessmentUserRelationRecords = poAURL
        poContainer.AssessmentUsergroupRelationRecords = loUVG

        TraceLeaveMethods(Me, "")

    End Sub

    ''' <summary>
    ''' Aktualisiert die Statistik in OE für die Benutzer, die über eine Benutzergruppe in diese Prüfung
    '''   aufgenommen worden sind und aktualisiert alle dazugehörigen Werte.
    '''   Wichtig: vor diesem Aufruf muss im Container das Merge-Objekt stehen!
    ''' </summary>
    ''' <param name="psAssessmentID">Die ID der Prüfung</param>
    ''' <param name="poContainer">Der Container mit dem gemergeten Objekt</param>
    ''' <remarks></remarks>
    Protected Friend Sub UpdateAssessmentUsersStatistics(psAssessmentID As String, poContainer As AuditHandler.Container, pbSetDBValues As Boolean)

        Dim loAURL As List(Of AssessmentUserRecord)
        Dim loTempAURL As List(Of AssessmentUserRecord)
        Dim loStats As AuditHandler.Statistics.VariablesStatistic
        Dim loFoundAUR As AssessmentUserRecord

        TraceEnterMethods(Me, "")

        ' Only relations already in the database are updated; with none, the method does nothing,
        ' not even filling the container.
        loAURL = SelectAssessmentUserRecords(psAssessmentID)
        If Not loAURL Is Nothing AndAlso loAURL.Count > 0 Then
            ' The container's relations are read from the database only when it has none; they are
            ' the source of the counters copied below.
            If poContainer.AssessmentUserRelationRecords Is Nothing Then
                poContainer.AssessmentUserRelationRecords = SelectAssessmentUserRecords(psAssessmentID)
            End If
            loTempAURL = poContainer.AssessmentUserRelationRecords

            ' The assessment is read only for this log line.
            moLogger.Debug("UpdateAssessmentUserStatistics.Assessment: {0}", SelectAssessmentRecord(Guid.Parse(psAssessmentID)).Name)

            For Each loAUR As AssessmentUserRecord In loAURL
                moLogger.Debug("UpdateAssessmentUserStatistics.User: {0}", SelectWinLogin(loAUR.idUser))

                ' With pbSetDBValues the counters held in the container are copied onto the
                ' matching database row; a user missing from the container keeps the stored
                ' values. The scan does not stop, so the last container row of a user wins.
                If pbSetDBValues Then
                    loFoundAUR = Nothing
                    For Each loTempAUR As AssessmentUserRecord In loTempAURL
                        If loTempAUR.idUser = loAUR.idUser Then
                            loFoundAUR = loTempAUR
                        End If
                    Next

                    If Not loFoundAUR Is Nothing Then
                        loAUR.TotalVarsUserAssigned = loFoundAUR.TotalVarsUserAssigned
                        loAUR.VarsUserAssigned = loFoundAUR.VarsUserAssigned
                        loAUR.VarsUsergroupsAssigned = loFoundAUR.VarsUsergroupsAssigned
                        loAUR.UserGroupsAssigned = loFoundAUR.UserGroupsAssigned
                        loAUR.PredictedEffort = loFoundAUR.PredictedEffort
                        loAUR.Availability = loFoundAUR.Availability
                    End If

                End If

                'Count only relevant data for each user
                loStats = poContainer.GetDialogVariableStatistic_ByPermission(SelectWinLogin(loAUR.idUser))
                ' The reported count adds the user, import and optional assignments of the
                ' statistic the container returns for the user's login. Example: 4 user, 2 import
                ' and 1 optional assignments give 7.
                loAUR.VarsUserReported = loStats.UserAssignedVariables + loStats.ImportAssignedVariables + loStats.OptionalAssignedVariables

                moLogger.Debug("UpdateAssessmentUserStatistics.VarsUserReported: {0}", loAUR.VarsUserReported.ToString)
                loAUR.ActiveVarsUserAssigned = loStats.Items
                moLogger.Debug("UpdateAssessmentUserStatistics.ActiveVarsUserAssigned: {0}", loAUR.ActiveVarsUserAssigned.ToString)
            Next

            'setzen der Containereigenschaft, da sonst OE_DATA nicht die aktuellen Prüfungsbenutzerbeziehungen besitzt
            'und somit im OE_DATA keine Berechtigten angezeigt werden
            poContainer.AssessmentUserRelationRecords = loAURL

            ' Writes all rows in one transaction, after the container has been given the same
            ' list.
            UpdateAssessmentUserRecords(loAURL)

        End If

        TraceLeaveMethods(Me, "")

    End Sub

#End Region

#End Region
#Region "Nested Types"

    ''' <summary>
    ''' Explicit values: ERROR is the only negative one and OK is 0, the rest are distinct positive
    ''' codes.
    ''' </summary>
    Enum LicenseStatus
        [ERROR] = -1
        OK = 0
        UserNotFound = 1
        UnlicensedApplicationUser = 2
        UserInactive = 3
        CustomerMatchFail = 4
        VendorMatchFail = 5
        IncompatibleInterchangerVersion = 6

    End Enum

#End Region
End Class
End Namespace
