Imports System.Data.SqlClient
Imports System.Reflection
Imports auditDAO.Attributes
Imports auditDAO.Queries
Imports auditDAO.Records
Imports Npgsql
Imports ServiceInterchanger.Helper

Namespace Handlers

	''' <summary>
	''' Reads and writes records of type T in the table named by T's TableName attribute, one column
	''' per public field carrying ColumnName. KeyColumn marks the key, ReadOnlyCA columns are read but
	''' never written, Encrypted columns are encrypted on write and decrypted on read. Values in
	''' WhereConditions are compared as given, so a query on an encrypted column passes the encrypted
	''' value. The service was written for MS SQL Server; PostgreSQL stands in through Npgsql.
	''' Every statement runs on the connection and transaction opened by BeginTransaction.
	''' </summary>
	Public Class MSSQLDataHandler(Of T As Record)

		Private Class Column
			Public Name As String
			Public Field As FieldInfo
			Public IsKey As Boolean
			Public IsEncrypted As Boolean
			Public IsReadOnly As Boolean
		End Class

		' The table and its columns depend on T alone: read once per record type.
		Private Shared ReadOnly msTable As String = GetType(T).GetCustomAttribute(Of TableName)().Name
		Private Shared ReadOnly moColumns As List(Of Column) = ReadColumns()

		Private ReadOnly msConnectionString As String

		Public ReadOnly Property DBConnection As NpgsqlConnection
		Public ReadOnly Property Transaction As NpgsqlTransaction

		Public Sub New(psConnectionString As String)
			msConnectionString = psConnectionString
		End Sub

		Private Shared Function ReadColumns() As List(Of Column)
			Dim loColumns As New List(Of Column)
			For Each loField As FieldInfo In GetType(T).GetFields()
				Dim loName As ColumnName = loField.GetCustomAttribute(Of ColumnName)()
				If loName IsNot Nothing Then
					Dim loEncrypted As Encrypted = loField.GetCustomAttribute(Of Encrypted)()
					Dim loReadOnly As ReadOnlyCA = loField.GetCustomAttribute(Of ReadOnlyCA)()
					loColumns.Add(New Column With {.Name = loName.Name, .Field = loField,
										.IsKey = loField.GetCustomAttribute(Of KeyColumn)() IsNot Nothing,
										.IsEncrypted = loEncrypted IsNot Nothing AndAlso loEncrypted.IsEncrypted,
										.IsReadOnly = loReadOnly IsNot Nothing AndAlso loReadOnly.IsReadOnly})
				End If
			Next
			Return loColumns
		End Function

#Region "Transaction"

		Public Sub BeginTransaction()
			_DBConnection = New NpgsqlConnection(msConnectionString)
			_DBConnection.Open()
			_Transaction = _DBConnection.BeginTransaction()
		End Sub

		Public Sub CommitTransaction()
			_Transaction.Commit()
			CloseConnection()
		End Sub

		''' <summary>
		''' Rolls back what the transaction still holds; after a commit there is nothing left to undo.
		''' </summary>
		Public Sub RollbackTransaction()
			If _Transaction IsNot Nothing AndAlso _Transaction.Connection IsNot Nothing Then _Transaction.Rollback()
			CloseConnection()
		End Sub

		Private Sub CloseConnection()
			_Transaction?.Dispose()
			_DBConnection?.Dispose()
			_Transaction = Nothing
			_DBConnection = Nothing
		End Sub

#End Region

#Region "Statements"

		''' <summary>
		''' Nothing, or a query without conditions, selects all rows.
		''' </summary>
		Public Function SelectObjects(poQuery As Query) As List(Of T)
			Dim loResult As New List(Of T)
			Using loCommand As NpgsqlCommand = NewCommand()
				loCommand.CommandText = "SELECT " & String.Join(", ", moColumns.Select(Function(c) Quote(c.Name))) &
					" FROM " & Quote(msTable) & WhereClause(poQuery, loCommand) & OrderClause(poQuery)
				Using loReader As NpgsqlDataReader = loCommand.ExecuteReader()
					While loReader.Read()
						Dim loRecord As T = Activator.CreateInstance(Of T)()
						For liIndex As Integer = 0 To moColumns.Count - 1
							If Not loReader.IsDBNull(liIndex) Then
								moColumns(liIndex).Field.SetValue(loRecord, FromDbValue(moColumns(liIndex), loReader.GetValue(liIndex)))
							End If
						Next
						loResult.Add(loRecord)
					End While
				End Using
			End Using
			Return loResult
		End Function

		Public Function InsertObjects(poRecords As IEnumerable(Of T)) As Long
			Dim loColumns As List(Of Column) = moColumns.Where(Function(c) Not c.IsReadOnly).ToList
			Dim lsSql As String = "INSERT INTO " & Quote(msTable) & " (" & String.Join(", ", loColumns.Select(Function(c) Quote(c.Name))) &
				") VALUES (" & String.Join(", ", loColumns.Select(Function(c, i) "@p" & i)) & ")"
			Dim lnCount As Long = 0
			For Each loRecord As T In poRecords
				Using loCommand As NpgsqlCommand = NewCommand()
					loCommand.CommandText = lsSql
					For Each loColumn As Column In loColumns
						AddParameter(loCommand, loColumn, loColumn.Field.GetValue(loRecord), True)
					Next
					lnCount += Execute(loCommand)
				End Using
			Next
			Return lnCount
		End Function

		''' <summary>
		''' Writes every column but the ReadOnlyCA ones into the row with the record's key.
		''' </summary>
		Public Function UpdateObjects(poRecords As IEnumerable(Of T)) As Long
			Dim loKey As Column = moColumns.First(Function(c) c.IsKey)
			Dim lnCount As Long = 0
			For Each loRecord As T In poRecords
				Using loCommand As NpgsqlCommand = NewCommand()
					' The key is set to itself as well, so a record without other columns still
					' counts the row it names.
					Dim loSet As List(Of String) = moColumns.Where(Function(c) Not c.IsReadOnly).
						Select(Function(c) Quote(c.Name) & " = " & AddParameter(loCommand, c, c.Field.GetValue(loRecord), True)).ToList
					loCommand.CommandText = "UPDATE " & Quote(msTable) & " SET " & String.Join(", ", loSet) &
						" WHERE " & Quote(loKey.Name) & " = " & AddParameter(loCommand, loKey, loKey.Field.GetValue(loRecord), False)
					lnCount += Execute(loCommand)
				End Using
			Next
			Return lnCount
		End Function

		''' <summary>
		''' Sets the query's ColumnNameValuePairs in every row its conditions select; ReadOnlyCA
		''' columns among the pairs are left as they are.
		''' </summary>
		Public Function UpdateObjects(poQuery As Query) As Long
			Using loCommand As NpgsqlCommand = NewCommand()
				Dim loSet As New List(Of String)
				For Each loPair As ColumnNameValuePair In poQuery.ColumnNameValuePairs
					Dim loColumn As Column = GetColumn(loPair.key)
					If Not loColumn.IsReadOnly Then loSet.Add(Quote(loColumn.Name) & " = " & AddParameter(loCommand, loColumn, loPair.value, True))
				Next
				If loSet.Count = 0 Then Return 0
				loCommand.CommandText = "UPDATE " & Quote(msTable) & " SET " & String.Join(", ", loSet) & WhereClause(poQuery, loCommand)
				Return Execute(loCommand)
			End Using
		End Function

		Public Function DeleteObjects(poRecords As IEnumerable(Of T)) As Long
			Dim loKey As Column = moColumns.First(Function(c) c.IsKey)
			Dim lnCount As Long = 0
			For Each loRecord As T In poRecords
				Using loCommand As NpgsqlCommand = NewCommand()
					loCommand.CommandText = "DELETE FROM " & Quote(msTable) & " WHERE " & Quote(loKey.Name) & " = " &
						AddParameter(loCommand, loKey, loKey.Field.GetValue(loRecord), False)
					lnCount += Execute(loCommand)
				End Using
			Next
			Return lnCount
		End Function

		''' <summary>
		''' Deletes the rows the query's conditions select: a query without conditions deletes all.
		''' </summary>
		Public Function DeleteObjects(poQuery As Query) As Long
			Using loCommand As NpgsqlCommand = NewCommand()
				loCommand.CommandText = "DELETE FROM " & Quote(msTable) & WhereClause(poQuery, loCommand)
				Return Execute(loCommand)
			End Using
		End Function

#End Region

#Region "SQL building"

		Private Function NewCommand() As NpgsqlCommand
			Return New NpgsqlCommand With {.Connection = _DBConnection, .Transaction = _Transaction}
		End Function

		Private Shared Function Quote(psName As String) As String
			Return """" & psName & """"
		End Function

		''' <summary>
		''' A column name from a query must be one of T's columns (case is ignored, "ID" finds "id").
		''' </summary>
		Private Function GetColumn(psName As String) As Column
			Dim loColumn As Column = moColumns.FirstOrDefault(Function(c) String.Equals(c.Name, psName, StringComparison.OrdinalIgnoreCase))
			If loColumn Is Nothing Then Throw New ArgumentException(String.Format("Die Tabelle '{0}' hat keine Spalte '{1}'.", msTable, psName))
			Return loColumn
		End Function

		''' <summary>
		''' Each entry of OrConditions heads a chain of conditions linked through AndCondition: the
		''' conditions of a chain are ANDed, the chains ORed.
		''' </summary>
		Private Function WhereClause(poQuery As Query, poCommand As NpgsqlCommand) As String
			If poQuery Is Nothing OrElse poQuery.OrConditions.Count = 0 Then Return ""
			Dim loChains As New List(Of String)
			For Each loHead As WhereCondition In poQuery.OrConditions
				Dim loParts As New List(Of String)
				Dim loCondition As WhereCondition = loHead
				While loCondition IsNot Nothing
					Dim loColumn As Column = GetColumn(loCondition.ColumnName)
					loParts.Add(Quote(loColumn.Name) & If(loCondition.Operator = ConditionOperators.NotEqual, " <> ", " = ") &
								AddParameter(poCommand, loColumn, loCondition.Value, False))
					loCondition = loCondition.AndCondition
				End While
				loChains.Add("(" & String.Join(" AND ", loParts) & ")")
			Next
			Return " WHERE " & String.Join(" OR ", loChains)
		End Function

		Private Function OrderClause(poQuery As Query) As String
			If poQuery Is Nothing OrElse poQuery.OrderClauses Is Nothing OrElse poQuery.OrderClauses.Count = 0 Then Return ""
			Return " ORDER BY " & String.Join(", ", poQuery.OrderClauses.Select(Function(o) Quote(GetColumn(o.ColumnName).Name) &
												If(o.SortType = SortTypes.Descending, " DESC", " ASC")))
		End Function

		''' <summary>
		''' Adds the value as the command's next parameter and returns its placeholder. The value takes
		''' the type of the column's field (a condition "geloescht = 0" compares with False, an enum is
		''' stored as its number); pbWrite encrypts it for an Encrypted column.
		''' </summary>
		Private Shared Function AddParameter(poCommand As NpgsqlCommand, poColumn As Column, poValue As Object, pbWrite As Boolean) As String
			Dim lsName As String = "@p" & poCommand.Parameters.Count
			Dim loType As Type = poColumn.Field.FieldType
			If poValue Is Nothing Then
				poValue = DBNull.Value
			ElseIf loType.IsEnum Then
				poValue = Convert.ToInt32(poValue)
			ElseIf loType Is GetType(Guid) AndAlso TypeOf poValue Is String Then
				poValue = Guid.Parse(CStr(poValue))
			ElseIf loType IsNot poValue.GetType() AndAlso TypeOf poValue IsNot Guid Then
				poValue = Convert.ChangeType(poValue, loType)
			End If
			If pbWrite AndAlso poColumn.IsEncrypted AndAlso poValue IsNot DBNull.Value Then poValue = CryptoHandler.encryptTripleDES(CStr(poValue))
			poCommand.Parameters.AddWithValue(lsName, poValue)
			Return lsName
		End Function

		Private Shared Function FromDbValue(poColumn As Column, poValue As Object) As Object
			If poColumn.Field.FieldType.IsEnum Then Return [Enum].ToObject(poColumn.Field.FieldType, poValue)
			If poColumn.IsEncrypted Then Return CryptoHandler.decryptTripleDES(CStr(poValue))
			Return poValue
		End Function

		''' <summary>
		''' The callers take SQL Server's error 2627 (unique or primary key violation) for "name already
		''' taken": PostgreSQL's unique violation 23505 is handed on as that SqlException.
		''' </summary>
		Private Shared Function Execute(poCommand As NpgsqlCommand) As Integer
			Try
				Return poCommand.ExecuteNonQuery()
			Catch ex As PostgresException When ex.SqlState = "23505"
				Const lnFlags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static
				Dim loErrorCtor As ConstructorInfo = GetType(SqlError).GetConstructors(lnFlags).OrderBy(Function(c) c.GetParameters.Length).First
				Dim loArgs As Object() = loErrorCtor.GetParameters.Select(Function(p) If(p.ParameterType.IsValueType, Activator.CreateInstance(p.ParameterType), If(p.ParameterType Is GetType(String), "", Nothing))).ToArray
				loArgs(0) = 2627 : loArgs(2) = CByte(14) : loArgs(4) = ex.MessageText
				Dim loErrors As Object = Activator.CreateInstance(GetType(SqlErrorCollection), True)
				GetType(SqlErrorCollection).GetMethod("Add", lnFlags).Invoke(loErrors, {loErrorCtor.Invoke(loArgs)})
				Throw CType(GetType(SqlException).GetMethod("CreateException", lnFlags, Nothing, {GetType(SqlErrorCollection), GetType(String)}, Nothing).
					Invoke(Nothing, {loErrors, ""}), Exception)
			End Try
		End Function

#End Region

	End Class

End Namespace
