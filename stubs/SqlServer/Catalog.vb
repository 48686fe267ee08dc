' SQL Server stand-in (not a real SQL Server): runs a T-SQL schema script into an in-memory SQLite
' database and computes, from SQLite's own catalog, the SQL Server catalog views that CSQLClient
' reads (INFORMATION_SCHEMA.COLUMNS, TABLE_CONSTRAINTS, KEY_COLUMN_USAGE, REFERENTIAL_CONSTRAINTS,
' sys.tables, sys.columns).
Imports System.Data
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Public NotInheritable Class Catalog

    ''' <summary>
    ''' Unlike SQL Server's views, these tables have no TABLE_CATALOG or TABLE_SCHEMA columns and
    ''' hold only the columns listed here, so a query that names any other column fails here.
    ''' </summary>
    Private Const SCHEMA As String =
        "ATTACH ':memory:' AS INFORMATION_SCHEMA; ATTACH ':memory:' AS sys;" &
        "CREATE TABLE INFORMATION_SCHEMA.COLUMNS (TABLE_NAME TEXT COLLATE NOCASE, COLUMN_NAME TEXT COLLATE NOCASE, ORDINAL_POSITION INTEGER, COLUMN_DEFAULT TEXT COLLATE NOCASE, IS_NULLABLE TEXT COLLATE NOCASE, DATA_TYPE TEXT COLLATE NOCASE, CHARACTER_MAXIMUM_LENGTH INTEGER, NUMERIC_PRECISION INTEGER, NUMERIC_SCALE INTEGER);" &
        "CREATE TABLE INFORMATION_SCHEMA.TABLE_CONSTRAINTS (CONSTRAINT_NAME TEXT COLLATE NOCASE, TABLE_NAME TEXT COLLATE NOCASE, CONSTRAINT_TYPE TEXT COLLATE NOCASE);" &
        "CREATE TABLE INFORMATION_SCHEMA.KEY_COLUMN_USAGE (CONSTRAINT_NAME TEXT COLLATE NOCASE, TABLE_NAME TEXT COLLATE NOCASE, COLUMN_NAME TEXT COLLATE NOCASE, ORDINAL_POSITION INTEGER);" &
        "CREATE TABLE INFORMATION_SCHEMA.REFERENTIAL_CONSTRAINTS (CONSTRAINT_NAME TEXT COLLATE NOCASE, UNIQUE_CONSTRAINT_NAME TEXT COLLATE NOCASE);" &
        "CREATE TABLE sys.tables (object_id INTEGER, name TEXT COLLATE NOCASE);" &
        "CREATE TABLE sys.columns (object_id INTEGER, name TEXT COLLATE NOCASE, column_id INTEGER, is_identity INTEGER);"

    ' A declared type such as "int IDENTITY(1,1)", "nvarchar(40)" or "decimal(10, 2)".
    Private Shared ReadOnly TypePattern As New Regex("^\s*(\w+)\s*(?:\(\s*(\d+)\s*(?:,\s*(\d+)\s*)?\))?", RegexOptions.Compiled)

    Private ReadOnly m_oConnection As SqliteConnection

    Public Sub New(ByVal schemaScriptPath As String)
        m_oConnection = New SqliteConnection("Data Source=:memory:;Version=3")
        m_oConnection.Open()
        Execute(IO.File.ReadAllText(schemaScriptPath))
        Execute(SCHEMA)
        Fill()
    End Sub

    Public ReadOnly Property Connection() As SqliteConnection
        Get
            Return m_oConnection
        End Get
    End Property

    Private Sub Execute(ByVal sql As String, ByVal ParamArray values As Object())
        Using cmd As New SqliteCommand(sql, m_oConnection)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.Add(New SqliteParameter("@p" & i, values(i)))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function Read(ByVal sql As String, ByVal ParamArray values As Object()) As DataTable
        Using cmd As New SqliteCommand(sql, m_oConnection)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.Add(New SqliteParameter("@p" & i, values(i)))
            Next
            ' Filled by hand: DataTable.Load asks for column metadata that pragma functions lack.
            Dim dt As New DataTable
            Using reader As SqliteDataReader = cmd.ExecuteReader()
                For i As Integer = 0 To reader.FieldCount - 1
                    dt.Columns.Add(reader.GetName(i), GetType(Object))
                Next
                While reader.Read()
                    Dim row(reader.FieldCount - 1) As Object
                    reader.GetValues(row)
                    dt.Rows.Add(row)
                End While
            End Using
            Return dt
        End Using
    End Function

    Private Sub Fill()
        ' Only tables are listed here, while SQL Server's INFORMATION_SCHEMA.COLUMNS also covers
        ' views. object_id counts up from 1 in catalog order rather than using SQL Server's own
        ' ids.
        Dim tables As DataTable = Read("SELECT name FROM main.sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite_%'")
        Dim objectId As Integer = 0
        For Each table As DataRow In tables.Rows
            Dim tableName As String = table("name").ToString()
            objectId += 1
            Execute("INSERT INTO sys.tables VALUES (@p0, @p1)", objectId, tableName)

            Dim keyPosition As Integer = 0
            For Each col As DataRow In Read("SELECT cid, name, type, [notnull], dflt_value, pk FROM pragma_table_info(@p0) ORDER BY cid", tableName).Rows
                Dim declared As String = col("type").ToString()
                Dim match As Match = TypePattern.Match(declared)
                Dim dataType As String = match.Groups(1).Value.ToLower()
                Dim length As Object = DBNull.Value
                Dim precision As Object = DBNull.Value
                Dim scale As Object = DBNull.Value
                Select Case dataType
                    Case "char", "varchar", "nchar", "nvarchar", "binary", "varbinary"
                        ' A max length does not match the digit group, so nvarchar(max) gets
                        ' length 1 here, where SQL Server reports -1.
                        length = If(match.Groups(2).Success, CObj(Integer.Parse(match.Groups(2).Value)), 1)
                    Case "text", "image"
                        length = Integer.MaxValue
                    Case "ntext"
                        length = 1073741823
                    Case "decimal", "numeric"
                        precision = If(match.Groups(2).Success, CObj(Integer.Parse(match.Groups(2).Value)), 18)
                        scale = If(match.Groups(3).Success, CObj(Integer.Parse(match.Groups(3).Value)), 0)
                    Case "tinyint" : precision = 3 : scale = 0
                    Case "smallint" : precision = 5 : scale = 0
                    Case "int" : precision = 10 : scale = 0
                    Case "bigint" : precision = 19 : scale = 0
                    Case "money" : precision = 19 : scale = 4
                    Case "smallmoney" : precision = 10 : scale = 4
                    ' float gets 53 whatever n it was declared with, so float(24) reports 53 here,
                    ' where SQL Server reports 24.
                    Case "float" : precision = 53
                    Case "real" : precision = 24
                End Select
                Dim isKey As Boolean = CInt(col("pk")) > 0
                Dim isNullable As Boolean = CInt(col("notnull")) = 0 AndAlso Not isKey
                Dim defaultValue As Object = If(IsDBNull(col("dflt_value")), DBNull.Value, CObj("(" & col("dflt_value").ToString() & ")"))
                Execute("INSERT INTO INFORMATION_SCHEMA.COLUMNS VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)",
                        tableName, col("name"), CInt(col("cid")) + 1, defaultValue, If(isNullable, "YES", "NO"), dataType, length, precision, scale)
                Execute("INSERT INTO sys.columns VALUES (@p0, @p1, @p2, @p3)",
                        objectId, col("name"), CInt(col("cid")) + 1, If(declared.ToUpper().Contains("IDENTITY"), 1, 0))
                If isKey Then
                    ' Constraint names are made up as PK_<table> and FK_<table>_<id>, not SQL
                    ' Server's declared or generated names. Every foreign key's
                    ' UNIQUE_CONSTRAINT_NAME points at the target's PK_ name, even where SQL
                    ' Server would name a unique constraint.
                    Execute("INSERT INTO INFORMATION_SCHEMA.KEY_COLUMN_USAGE VALUES (@p0, @p1, @p2, @p3)", "PK_" & tableName, tableName, col("name"), col("pk"))
                    keyPosition += 1
                End If
            Next
            If keyPosition > 0 Then
                Execute("INSERT INTO INFORMATION_SCHEMA.TABLE_CONSTRAINTS VALUES (@p0, @p1, 'PRIMARY KEY')", "PK_" & tableName, tableName)
            End If

            For Each fk As DataRow In Read("SELECT id, seq, [table], [from] FROM pragma_foreign_key_list(@p0)", tableName).Rows
                Dim constraintName As String = "FK_" & tableName & "_" & fk("id").ToString()
                If CInt(fk("seq")) = 0 Then
                    Execute("INSERT INTO INFORMATION_SCHEMA.TABLE_CONSTRAINTS VALUES (@p0, @p1, 'FOREIGN KEY')", constraintName, tableName)
                    Execute("INSERT INTO INFORMATION_SCHEMA.REFERENTIAL_CONSTRAINTS VALUES (@p0, @p1)", constraintName, "PK_" & fk("table").ToString())
                End If
                Execute("INSERT INTO INFORMATION_SCHEMA.KEY_COLUMN_USAGE VALUES (@p0, @p1, @p2, @p3)", constraintName, tableName, fk("from"), CInt(fk("seq")) + 1)
            Next
        Next
    End Sub

End Class
