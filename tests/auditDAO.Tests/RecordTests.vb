Imports System.IO
Imports System.Reflection
Imports System.Xml.Serialization
Imports auditDAO
Imports auditDAO.Attributes
Imports auditDAO.Queries
Imports auditDAO.Records
Imports Record = auditDAO.Records.Record
Imports Xunit

''' <summary>
''' Unit tests of the records' attribute metadata and of Query serialization. They need no database.
''' </summary>
Public Class RecordTests

    <Fact>
    Public Sub And_LinksConditionsInTurn_AndTheQuerySurvivesTheXmlTheServiceIsSentAs()
        Dim oFirst As New WhereCondition("id_pruefung", ConditionOperators.Equal, Guid.NewGuid)
        Dim oSecond As New WhereCondition("id_benutzer", ConditionOperators.NotEqual, 7)
        Dim oThird As New WhereCondition("geloescht", ConditionOperators.Equal, False)
        ' And returns its argument, so a chained call appends each condition to the end of the
        ' chain: first, then second, then third.
        Assert.Same(oThird, oFirst.And(oSecond).And(oThird))
        Assert.Same(oSecond, oFirst.AndCondition)
        Assert.Same(oThird, oSecond.AndCondition)

        Dim oQuery As New Query
        oQuery.OrConditions.Add(oFirst)
        oQuery.OrConditions.Add(New WhereCondition("name", ConditionOperators.Equal, "A"))
        oQuery.OrderClauses.Add(New OrderClause("istgruppe", SortTypes.Descending))
        ' No SortType is given here; the round trip below shows it defaults to Ascending.
        oQuery.OrderClauses.Add(New OrderClause With {.ColumnName = "name"})
        Dim oSerializer As New XmlSerializer(GetType(Query))
        Dim oText As New StringWriter
        oSerializer.Serialize(oText, oQuery)
        Dim oBack = CType(oSerializer.Deserialize(New StringReader(oText.ToString)), Query)

        Assert.Equal(2, oBack.OrConditions.Count)
        Dim oChain = oBack.OrConditions(0)
        ' Value is an Object, so this equality holds only if deserialization restores a Guid
        ' rather than a string. The integer 7 below is checked the same way.
        Assert.Equal(oFirst.Value, oChain.Value)
        Assert.Equal(ConditionOperators.NotEqual, oChain.AndCondition.Operator)
        Assert.Equal(7, oChain.AndCondition.Value)
        Assert.Equal("geloescht", oChain.AndCondition.AndCondition.ColumnName)
        Assert.Equal(New SortTypes() {SortTypes.Descending, SortTypes.Ascending}, oBack.OrderClauses.Select(Function(o) o.SortType).ToArray)
    End Sub

    <Fact>
    Public Sub SetRandomData_FillsOnlyTheMarkedFields()
        Dim oRecord As New TemplatesRecord
        ' Autoincrement is read through the type, so it is shared state. SetRandomData is expected
        ' to raise it by exactly one.
        Dim nBefore = Record.Autoincrement

        oRecord.SetRandomData()

        Assert.NotEqual(Guid.Empty, oRecord.ID)
        ' Name and BindingVendor get ten alphanumeric characters, Version falls between 0 and 999,
        ' and CreateDate falls within the last minute.
        Assert.Matches("^[a-zA-Z0-9]{10}$", oRecord.Name)
        Assert.Matches("^[a-zA-Z0-9]{10}$", oRecord.BindingVendor)
        Assert.InRange(oRecord.Version, 0, 999)
        Assert.InRange(oRecord.CreateDate, Now.AddMinutes(-1), Now)
        Assert.Equal(nBefore + 1, Record.Autoincrement)

        Dim oUser As New UsersRecord With {.Name = "Eva"}
        ' SetRandomData leaves Name as it was set here while still filling the empty ID.
        oUser.SetRandomData()
        Assert.Equal("Eva", oUser.Name)
        Assert.NotEqual(Guid.Empty, oUser.ID)
    End Sub

    <Fact>
    Public Sub EveryRecord_HasATable_TheKeyId_AndDistinctLowerCaseColumns()
        Dim oTypes = GetType(Record).Assembly.GetTypes().Where(Function(t) t.IsSubclassOf(GetType(Record))).ToList
        ' This is the number of record types. Adding or removing a record changes it, and this
        ' count then has to follow.
        Assert.Equal(25, oTypes.Count)
        For Each oType In oTypes
            Assert.False(String.IsNullOrEmpty(oType.GetCustomAttribute(Of TableName)()?.Name), oType.Name)
            ' Only public fields carrying ColumnName are mapped to columns.
            Dim oColumns = oType.GetFields().Select(Function(f) f.GetCustomAttribute(Of ColumnName)()).Where(Function(c) c IsNot Nothing).Select(Function(c) c.Name).ToList
            Assert.Equal(oColumns.Count, oColumns.Distinct.Count)
            Assert.All(oColumns, Sub(c) Assert.Equal(c.ToLowerInvariant, c))
            ' Each record has exactly one key field, and that field is named ID.
            Assert.Equal({"ID"}, oType.GetFields().Where(Function(f) f.GetCustomAttribute(Of KeyColumn)() IsNot Nothing).Select(Function(f) f.Name))
        Next

        ' The login and licences live in the encrypted Identity only; the licence columns of the
        ' database info are written by no application.
        Dim oUser = GetType(UsersRecord)
        Assert.True(oUser.GetField("Identity").GetCustomAttribute(Of Encrypted)().IsEncrypted)
        Assert.Null(oUser.GetField("WinLogin").GetCustomAttribute(Of ColumnName)())
        Assert.True(GetType(DatabaseInfoRecord).GetField("BindingCustomer").GetCustomAttribute(Of ReadOnlyCA)().IsReadOnly)
        ' State has no ReadOnlyCA, which is why the data handler tests can update it while
        ' BindingCustomer stays null.
        Assert.Null(GetType(DatabaseInfoRecord).GetField("State").GetCustomAttribute(Of ReadOnlyCA)())
    End Sub

End Class
