''' <summary>
''' Builds the SQL that the generated data-access classes run, from the table's columns as the
''' provider's own client reads them. Parameter markers are "@" and the column name, and each
''' statement names the parameters that the table wrappers add, in the order they add them.
''' </summary>
''' <remarks>
''' The two Booleans: desktop wrappers pass (True, False), device wrappers (False, True).
''' bracketNames writes [bracketed] names, which SQL Server and Access take; the device databases
''' get plain names. forDevice chains the joins of SelectQuery one after another; the desktop form
''' wraps the joins made so far in parentheses before the next one, as Access requires.
''' </remarks>
Public NotInheritable Class DBWrapper

    Public Enum PROVIDER_TYPE
        PROVIDER_OleDb = 0
        PROVIDER_SQLCLIENT = 1
    End Enum

    Public Enum EnumSQLString
        SelectQuery = 0
        SelectQueryWithCriteria = 1
        Insert = 2
        Update = 3
        Delete = 4
    End Enum

    ''' <summary>
    ''' Insert names every column but identity and hidden ones. Update sets every column but key,
    ''' identity, Guid and hidden ones, then matches the key. Delete and SelectQueryWithCriteria
    ''' match the key. Example: Update on Products(ProductID identity key, Name) gives
    ''' "UPDATE [Products] SET [Name] = @Name WHERE [ProductID] = @ProductID".
    ''' </summary>
    Public Shared Function GetSQLQuery(ByVal provider As PROVIDER_TYPE, ByVal connectionString As String, ByVal sqlString As EnumSQLString, ByVal tableName As String, ByVal hiddenColumnNames As String(), ByVal bracketNames As Boolean, ByVal forDevice As Boolean) As String
        Dim columns As ColumnInfo() = GetColumns(provider, connectionString, tableName)
        Dim table As String = QuoteName(tableName, bracketNames)
        Dim names As New List(Of String)
        Dim markers As New List(Of String)
        Dim keys As New List(Of String)
        Dim col As ColumnInfo

        For Each col In columns
            If col.PRIMARY_KEY Then
                keys.Add(QuoteName(col.COLUMN_NAME, bracketNames) & " = @" & col.COLUMN_NAME)
            End If
        Next

        Select Case sqlString
            Case EnumSQLString.SelectQuery, EnumSQLString.SelectQueryWithCriteria
                For Each col In columns
                    If Not IsHidden(col, hiddenColumnNames) Then
                        names.Add(QuoteName(col.COLUMN_NAME, bracketNames))
                    End If
                Next
                GetSQLQuery = "SELECT " & String.Join(", ", names) & " FROM " & table
                If sqlString = EnumSQLString.SelectQueryWithCriteria Then
                    GetSQLQuery &= " WHERE " & String.Join(" AND ", keys)
                End If
            Case EnumSQLString.Insert
                For Each col In columns
                    If Not col.IS_IDENTITY AndAlso Not IsHidden(col, hiddenColumnNames) Then
                        names.Add(QuoteName(col.COLUMN_NAME, bracketNames))
                        markers.Add("@" & col.COLUMN_NAME)
                    End If
                Next
                GetSQLQuery = "INSERT INTO " & table & " (" & String.Join(", ", names) & ") VALUES (" & String.Join(", ", markers) & ")"
            Case EnumSQLString.Update
                For Each col In columns
                    If Not col.PRIMARY_KEY AndAlso Not col.IS_IDENTITY AndAlso col.CLRType IsNot GetType(Guid) AndAlso Not IsHidden(col, hiddenColumnNames) Then
                        names.Add(QuoteName(col.COLUMN_NAME, bracketNames) & " = @" & col.COLUMN_NAME)
                    End If
                Next
                GetSQLQuery = "UPDATE " & table & " SET " & String.Join(", ", names) & " WHERE " & String.Join(" AND ", keys)
            Case EnumSQLString.Delete
                GetSQLQuery = "DELETE FROM " & table & " WHERE " & String.Join(" AND ", keys)
        End Select
    End Function

    ''' <summary>
    ''' The join query behind GetRecords(True, ...): the table's own columns in ordinal order, then
    ''' for each foreign key, in column order, the next display member of the "|"-separated list,
    ''' read from the referenced table through a left outer join.
    ''' </summary>
    Public Shared Function SelectQuery(ByVal provider As PROVIDER_TYPE, ByVal connectionString As String, ByVal tableName As String, ByVal hiddenColumnNames As String(), ByVal bracketNames As Boolean, ByVal forDevice As Boolean, ByVal foreignKeyDisplayMembers As String) As String
        Dim columns As ColumnInfo() = GetColumns(provider, connectionString, tableName)
        Dim table As String = QuoteName(tableName, bracketNames)
        Dim displayMembers As String() = foreignKeyDisplayMembers.Split("|"c)
        Dim names As New List(Of String)
        Dim strFrom As String = table
        Dim foreignTable As String
        Dim i As Integer = 0
        Dim col As ColumnInfo

        For Each col In columns
            If Not IsHidden(col, hiddenColumnNames) Then
                names.Add(table & "." & QuoteName(col.COLUMN_NAME, bracketNames))
            End If
        Next

        For Each col In columns
            If col.FOREIGN_KEY AndAlso i < displayMembers.Length Then
                If displayMembers(i) <> "" Then
                    foreignTable = QuoteName(col.FOREIGN_KEY_TABLE_NAME, bracketNames)
                    names.Add(foreignTable & "." & QuoteName(displayMembers(i), bracketNames))
                    If Not forDevice AndAlso strFrom <> table Then
                        strFrom = "(" & strFrom & ")"
                    End If
                    strFrom &= " LEFT OUTER JOIN " & foreignTable & " ON " & table & "." & QuoteName(col.COLUMN_NAME, bracketNames) & " = " & foreignTable & "." & QuoteName(col.FOREIGN_KEY_COLUMN_NAME, bracketNames)
                End If
                i += 1
            End If
        Next

        Return "SELECT " & String.Join(", ", names) & " FROM " & strFrom
    End Function

    ''' <summary>
    ''' Reads the columns through the provider's own client.
    ''' </summary>
    Private Shared Function GetColumns(ByVal provider As PROVIDER_TYPE, ByVal connectionString As String, ByVal tableName As String) As ColumnInfo()
        If provider = PROVIDER_TYPE.PROVIDER_OleDb Then
            Return New COleDbClient(connectionString).GetColumns(tableName)
        End If
        Dim client As New CSQLClient
        client.ConnectionString = connectionString
        Return client.GetColumns(tableName)
    End Function

    Private Shared Function QuoteName(ByVal name As String, ByVal bracketNames As Boolean) As String
        If bracketNames Then
            Return "[" & name & "]"
        End If
        Return name
    End Function

    Private Shared Function IsHidden(ByVal col As ColumnInfo, ByVal hiddenColumnNames As String()) As Boolean
        Return hiddenColumnNames IsNot Nothing AndAlso Array.IndexOf(hiddenColumnNames, col.COLUMN_NAME) <> -1
    End Function

End Class
