Imports System.Data
Imports System.Data.SqlClient
''' <summary>
''' Reads column metadata from SQL Server, the counterpart of COleDbClient. Each call opens its own
''' connection from the stored connection string, so that string must be set before any call.
''' </summary>
Public NotInheritable Class CSQLClient
    Private m_sconnectionstring As String = Nothing

    ''' <summary>
    ''' The query is ordered by ORDINAL_POSITION, so row i of the result becomes element i of the
    ''' returned array.
    ''' </summary>
    Private Const SQL_COLUMNS As String = "SELECT TABLE_NAME, COLUMN_NAME, ORDINAL_POSITION, COLUMN_DEFAULT, IS_NULLABLE, DATA_TYPE, CHARACTER_MAXIMUM_LENGTH, NUMERIC_PRECISION, NUMERIC_SCALE FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = @table ORDER BY ORDINAL_POSITION"
    ''' <summary>
    ''' Identity is read from the sys catalog views because INFORMATION_SCHEMA.COLUMNS has no
    ''' identity flag. The result is one name per identity column.
    ''' </summary>
    Private Const SQL_IDENTITY As String = "SELECT c.name FROM sys.columns c INNER JOIN sys.tables t ON t.object_id = c.object_id WHERE t.name = @table AND c.is_identity = 1"
    Private Const SQL_PRIMARY_KEYS As String = "SELECT k.COLUMN_NAME FROM INFORMATION_SCHEMA.TABLE_CONSTRAINTS c INNER JOIN INFORMATION_SCHEMA.KEY_COLUMN_USAGE k ON k.CONSTRAINT_NAME = c.CONSTRAINT_NAME WHERE c.TABLE_NAME = @table AND c.CONSTRAINT_TYPE = 'PRIMARY KEY'"
    ''' <summary>
    ''' Pairs each foreign-key column with the referenced key column at the same ORDINAL_POSITION
    ''' within its constraint. A two-column key therefore yields two rows, each naming its own
    ''' referenced column.
    ''' </summary>
    Private Const SQL_FOREIGN_KEYS As String = "SELECT fk.COLUMN_NAME, pk.TABLE_NAME AS PK_TABLE_NAME, pk.COLUMN_NAME AS PK_COLUMN_NAME FROM INFORMATION_SCHEMA.REFERENTIAL_CONSTRAINTS r INNER JOIN INFORMATION_SCHEMA.KEY_COLUMN_USAGE fk ON fk.CONSTRAINT_NAME = r.CONSTRAINT_NAME INNER JOIN INFORMATION_SCHEMA.KEY_COLUMN_USAGE pk ON pk.CONSTRAINT_NAME = r.UNIQUE_CONSTRAINT_NAME AND pk.ORDINAL_POSITION = fk.ORDINAL_POSITION WHERE fk.TABLE_NAME = @table"

    Public Property ConnectionString() As String
        Get
            Return m_sconnectionstring
        End Get
        Set(ByVal Value As String)
            m_sconnectionstring = Value
        End Set
    End Property

    ''' <summary>
    ''' The table's columns in ORDINAL_POSITION order. A table that does not exist throws
    ''' ArgumentException, as COleDbClient throws when its catalog has no such table.
    ''' </summary>
    Public Function GetColumns(ByVal sTableName As String) As ColumnInfo()
        ' Uses whatever connection string was set last. Each call builds and opens a new
        ' SqlConnection.
        Dim conn As New SqlConnection(m_sconnectionstring)
        ' One connection serves all four queries. Because it is already open, the adapter in Query
        ' leaves it open, and it is closed before any row is converted.
        conn.Open()

        Dim dt_cols As DataTable = Query(conn, SQL_COLUMNS, sTableName)
        Dim dt_identity As DataTable = Query(conn, SQL_IDENTITY, sTableName)
        Dim dt_pkeys As DataTable = Query(conn, SQL_PRIMARY_KEYS, sTableName)
        Dim dt_fkeys As DataTable = Query(conn, SQL_FOREIGN_KEYS, sTableName)
        conn.Close()
        If dt_cols.Rows.Count = 0 Then
            Throw New ArgumentException("Table """ & sTableName & """ does not exist.", "sTableName")
        End If

        ' VB array bounds are upper indexes, so Rows.Count - 1 gives exactly one slot per column.
        ' The table has already been checked to have at least one column.
        Dim columns As ColumnInfo() = New ColumnInfo(dt_cols.Rows.Count - 1) {}
        Dim dtr As DataRow
        Dim i As Integer

        For i = 0 To dt_cols.Rows.Count - 1
            columns(i) = New ColumnInfo
            With columns(i)
                .TABLE_NAME = dt_cols.Rows(i).Item("TABLE_NAME").ToString()
                .COLUMN_NAME = dt_cols.Rows(i).Item("COLUMN_NAME").ToString()
                .ORDINAL_POSITION = Integer.Parse(dt_cols.Rows(i).Item("ORDINAL_POSITION").ToString())
                ' Type names without a SqlDbType member of their own: numeric is Decimal,
                ' sql_variant is Variant, rowversion is Timestamp.
                Select Case dt_cols.Rows(i).Item("DATA_TYPE").ToString().ToLower()
                    Case "numeric"
                        .SqlDBType = SqlDbType.Decimal
                    Case "sql_variant"
                        .SqlDBType = SqlDbType.Variant
                    Case "rowversion"
                        .SqlDBType = SqlDbType.Timestamp
                    Case Else
                        ' Every other name parses case-insensitively into SqlDbType, so nvarchar
                        ' becomes NVarChar. A name with no matching member throws
                        ' ArgumentException.
                        .SqlDBType = [Enum].Parse(GetType(SqlDbType), dt_cols.Rows(i).Item("DATA_TYPE").ToString(), True)
                End Select
                .DATA_TYPE = .SqlDBType
                .CLRType = ConvertUtil.ToCLRType(.SqlDBType)
                ' The catalog reports YES or NO, and only the exact text YES makes the column
                ' nullable.
                .IS_NULLABLE = (dt_cols.Rows(i).Item("IS_NULLABLE").ToString() = "YES")
                .HAS_DEFAULT = Not IsDBNull(dt_cols.Rows(i).Item("COLUMN_DEFAULT"))
                If .HAS_DEFAULT Then
                    ' The default is kept as the catalog's text of the expression, not as a typed
                    ' value.
                    .DEFAULT_VALUE = dt_cols.Rows(i).Item("COLUMN_DEFAULT").ToString()
                End If

                ' As in COleDbClient, MAXIMUM_LENGTH is the character length where there is
                ' one, else the numeric precision, else 0; it shares its field with
                ' CHARACTER_MAXIMUM_LENGTH.
                If Not IsDBNull(dt_cols.Rows(i).Item("NUMERIC_PRECISION")) Then
                    ' Example: int gives NUMERIC_PRECISION 10, NUMERIC_SCALE 0 and MAXIMUM_LENGTH
                    ' 10, while nvarchar(50) leaves the precision unset and gives
                    ' CHARACTER_MAXIMUM_LENGTH 50.
                    .NUMERIC_PRECISION = Integer.Parse(dt_cols.Rows(i).Item("NUMERIC_PRECISION").ToString())
                    .MAXIMUM_LENGTH = .NUMERIC_PRECISION
                End If
                If Not IsDBNull(dt_cols.Rows(i).Item("NUMERIC_SCALE")) Then
                    .NUMERIC_SCALE = Integer.Parse(dt_cols.Rows(i).Item("NUMERIC_SCALE").ToString())
                End If
                If Not IsDBNull(dt_cols.Rows(i).Item("CHARACTER_MAXIMUM_LENGTH")) Then
                    .CHARACTER_MAXIMUM_LENGTH = Integer.Parse(dt_cols.Rows(i).Item("CHARACTER_MAXIMUM_LENGTH").ToString())
                End If

                For Each dtr In dt_identity.Rows
                    ' Names are compared trimmed and lowercased, so case differences between the
                    ' catalog results do not block a match. A repeated match only sets the flag
                    ' again.
                    If dtr.Item(0).ToString.Trim.ToLower = .COLUMN_NAME.Trim.ToLower Then
                        .IS_IDENTITY = True
                    End If
                Next
                For Each dtr In dt_pkeys.Rows
                    If dtr.Item("COLUMN_NAME").ToString.Trim.ToLower = .COLUMN_NAME.Trim.ToLower Then
                        .PRIMARY_KEY = True
                    End If
                Next
                ' Filled in COleDbClient's form: lowercased names, the table bracketed.
                For Each dtr In dt_fkeys.Rows
                    If dtr.Item("COLUMN_NAME").ToString.Trim.ToLower = .COLUMN_NAME.Trim.ToLower Then
                        ' If a column matches more than one foreign-key row, the values of the
                        ' last row are kept. Example: CategoryID referencing Categories.CategoryID
                        ' gives the query select categoryid from [categories].
                        .FOREIGN_KEY = True
                        .FOREIGN_KEY_QUERY = String.Format("select {0} from [{1}]", dtr.Item("PK_COLUMN_NAME").ToString.Trim.ToLower, dtr.Item("PK_TABLE_NAME").ToString.Trim.ToLower)
                        .FOREIGN_KEY_COLUMN_NAME = dtr.Item("PK_COLUMN_NAME").ToString.Trim.ToLower
                        .FOREIGN_KEY_TABLE_NAME = dtr.Item("PK_TABLE_NAME").ToString.Trim.ToLower
                    End If
                Next
            End With
        Next

        Return columns
    End Function

    ''' <summary>
    ''' Runs one catalog query with the table name as its @table parameter.
    ''' </summary>
    Private Function Query(ByVal conn As SqlConnection, ByVal sql As String, ByVal sTableName As String) As DataTable
        Dim cmd As New SqlCommand(sql, conn)
        ' The table name goes in as an NVarChar(128) parameter, the length of a SQL Server
        ' identifier, so it is never spliced into the SQL text.
        cmd.Parameters.Add("@table", SqlDbType.NVarChar, 128).Value = sTableName
        Dim dt As New DataTable
        Dim adapter As New SqlDataAdapter(cmd)
        adapter.Fill(dt)
        Return dt
    End Function

End Class
