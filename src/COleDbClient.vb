' Reads table and column metadata from an OLE DB data source through the connection string held in
' the one shared field. GetTables returns the provider's table schema rows. GetColumns builds one
' ColumnInfo per column by combining the column, primary key and foreign key schema tables with
' the auto-increment column found through ADOX. GetOleDbType maps each raw provider type code to
' the OleDbType stored on the column, which ConvertUtil then turns into a CLR type. The connection
' string must be set before either public method is called, because each one opens its own
' connection from it.
Imports System
Imports System.Data
Imports System.Data.OleDb
Public NotInheritable Class COleDbClient
    Private m_sconnectionstring As String = Nothing

    Public Sub New()
    End Sub

    Public Sub New(ByVal sConnectionString As String)
        Me.m_sconnectionstring = sConnectionString
    End Sub

    Public Property ConnectionString() As String
        Get
            Return m_sconnectionstring
        End Get
        Set(ByVal Value As String)
            m_sconnectionstring = Value
        End Set
    End Property
    Public Function GetTables() As DataTable
        Dim conn As New OleDbConnection(m_sconnectionstring)
        conn.Open()
        ' The fourth restriction is TABLE_TYPE, so only rows typed TABLE come back. The DataTable
        ' stays usable after the connection closes because it is disconnected.
        Dim dt As DataTable = conn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
        conn.Close()
        conn = Nothing
        Return dt
    End Function
    Public Function GetColumns(ByVal sTableName As String) As ColumnInfo()

        Dim conn As New OleDbConnection(m_sconnectionstring)
        conn.Open()

        ' The restrictions are catalog, schema, table name and column name, so this yields one row
        ' per column of sTableName.
        Dim dt_cols As DataTable = conn.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, sTableName, Nothing})
        Dim dtr As DataRow
        Dim dt_pkeys As DataTable
        Dim dt_fkeys As DataTable

        Dim i As Integer

        ' The auto-increment column is looked up once through a separate ADO connection, then
        ' compared with each column by trimmed lower-case name.
        Dim autoincrement As String = AutoIncrementColumn(sTableName)
        Dim columns As ColumnInfo()
        Dim columnList As ColumnInfo()

        columns = New ColumnInfo(dt_cols.Rows.Count - 1) {}

        For i = 0 To dt_cols.Rows.Count - 1
            columns(i) = New ColumnInfo
            With columns(i)

                .TABLE_NAME = dt_cols.Rows(i).Item("TABLE_NAME").ToString()
                .COLUMN_NAME = dt_cols.Rows(i).Item("Column_NAME").ToString()
                .DATA_TYPE = Integer.Parse(dt_cols.Rows(i).Item("DATA_TYPE").ToString())
                .OleDbType = GetOleDbType(.DATA_TYPE)
                .CLRType = ConvertUtil.ToCLRType(.OleDbType)
                .ORDINAL_POSITION = Integer.Parse(dt_cols.Rows(i).Item("ORDINAL_POSITION").ToString())
                .HAS_DEFAULT = Boolean.Parse(dt_cols.Rows(i).Item("Column_HASDEFAULT").ToString())
                If .HAS_DEFAULT Then
                    .DEFAULT_VALUE = dt_cols.Rows(i).Item("Column_DEFAULT").ToString()
                End If
                If Boolean.Parse(dt_cols.Rows(i).Item("IS_NULLABLE").ToString()) Then
                    .IS_NULLABLE = True
                End If

                ' MAXIMUM_LENGTH comes from the character length for WChar and Boolean columns and
                ' from the numeric precision for SmallInt, Integer and Currency columns; every
                ' other type gets 0.
                Select Case .DATA_TYPE
                    Case OleDbType.WChar, OleDbType.Boolean
                        .MAXIMUM_LENGTH = Integer.Parse(dt_cols.Rows(i).Item("CHARACTER_MAXIMUM_LENGTH").ToString())
                    Case OleDbType.SmallInt, OleDbType.Integer, OleDbType.Currency
                        .MAXIMUM_LENGTH = Integer.Parse(dt_cols.Rows(i).Item("NUMERIC_PRECISION").ToString())
                    Case Else
                        .MAXIMUM_LENGTH = 0
                End Select

                If Not IsDBNull(dt_cols.Rows(i).Item("CHARACTER_MAXIMUM_LENGTH")) Then
                    .CHARACTER_MAXIMUM_LENGTH = Integer.Parse(dt_cols.Rows(i).Item("CHARACTER_MAXIMUM_LENGTH").ToString())
                End If
                If Not IsDBNull(dt_cols.Rows(i).Item("NUMERIC_PRECISION")) Then
                    .NUMERIC_PRECISION = Integer.Parse(dt_cols.Rows(i).Item("NUMERIC_PRECISION").ToString())
                End If
                If Not IsDBNull(dt_cols.Rows(i).Item("NUMERIC_SCALE")) Then
                    .NUMERIC_SCALE = Integer.Parse(dt_cols.Rows(i).Item("NUMERIC_SCALE").ToString())
                End If
                If autoincrement.Trim.ToLower = dt_cols.Rows(i).Item("Column_NAME").ToString.Trim.ToLower Then
                    .IS_IDENTITY = True
                End If

                ' The key tables are fetched again for every column. A column is marked primary
                ' when its trimmed lower-case name equals any key row's column name.
                dt_pkeys = conn.GetOleDbSchemaTable(OleDbSchemaGuid.Primary_Keys, New Object() {Nothing, Nothing, sTableName})

                For Each dtr In dt_pkeys.Rows
                    If dtr.Item("Column_NAME").ToString.Trim.ToLower = dt_cols.Rows(i).Item("Column_NAME").ToString.Trim.ToLower Then
                        .PRIMARY_KEY = True
                    End If
                Next
                dt_pkeys = Nothing

                ' The sixth restriction is FK_TABLE_NAME, so these rows are keys in which this
                ' table is the referencing side. If a column matches several rows, the last row's
                ' referenced column and table win.
                dt_fkeys = conn.GetOleDbSchemaTable(OleDbSchemaGuid.Foreign_Keys, New Object() {Nothing, Nothing, Nothing, Nothing, Nothing, sTableName})
                For Each dtr In dt_fkeys.Rows

                    If dtr.Item("FK_COLUMN_NAME").ToString.Trim.ToLower = dt_cols.Rows(i).Item("Column_NAME").ToString.Trim.ToLower Then
                        .FOREIGN_KEY = True

                        .FOREIGN_KEY_QUERY = String.Format("select {0} from [{1}]", dtr.Item("PK_Column_NAME").ToString.Trim.ToLower, dtr.Item("PK_TABLE_NAME").ToString.Trim.ToLower)

                        .FOREIGN_KEY_COLUMN_NAME = dtr.Item("PK_Column_NAME").ToString.Trim.ToLower
                        .FOREIGN_KEY_TABLE_NAME = dtr.Item("PK_TABLE_NAME").ToString.Trim.ToLower
                    End If
                Next
                dt_fkeys = Nothing

            End With
        Next

        conn.Dispose()
        conn.Close()
        conn = Nothing

        ' Columns are re-slotted by their 1-based ordinal, e.g. ordinal 3 goes to index 2, so the
        ' result follows table order rather than schema row order. This needs the ordinals to run
        ' from 1 to the column count without gaps.
        columnList = New ColumnInfo(columns.Length - 1) {}

        For Each col As ColumnInfo In columns
            columnList(col.ORDINAL_POSITION - 1) = col
        Next

        Return columnList

    End Function
    ''' <summary>
    ''' Maps a provider type code to the OleDbType kept on ColumnInfo: Numeric becomes Decimal, Date
    ''' becomes DBTimeStamp and WChar becomes VarChar, while the other listed codes map to
    ''' themselves. An unlisted code falls through and returns 0, which is OleDbType.Empty.
    ''' </summary>
    Private Function GetOleDbType(ByVal datatype As Integer) As OleDbType
        Select Case datatype
            Case OleDbType.SmallInt
                Return OleDbType.SmallInt ' //2 'DBTYPE_I2
            Case OleDbType.Integer
                Return OleDbType.Integer ' //3 'DBTYPE_I4
            Case OleDbType.Single
                Return OleDbType.Single '//4 'DBTYPE_R4
            Case OleDbType.Double
                Return OleDbType.Double '//5 'DBTYPE_R8
            Case OleDbType.Currency
                Return OleDbType.Currency '  //6 'DBTYPE_CY
            Case OleDbType.Numeric
                Return OleDbType.Decimal '  //14 'DBTYPE_DECIMAL
            Case OleDbType.UnsignedTinyInt
                Return OleDbType.UnsignedTinyInt ' //17 'DBTYPE_UI1
            Case OleDbType.Date
                Return OleDbType.DBTimeStamp '//135 'DBTYPE_DBTIMESTAMP
            Case OleDbType.WChar
                Return OleDbType.VarChar '//200 'DBTYPE_STR
            Case OleDbType.Binary
                Return OleDbType.Binary  '//128 'DBTYPE_BYTES
            Case OleDbType.Boolean
                Return OleDbType.Boolean '  //11 'DBTYPE_BOOL
        End Select

    End Function
    ''' <summary>
    ''' Opens the table through an ADOX catalog and returns the name of the column whose
    ''' AutoIncrement property is true, or an empty string when no column has it. If several columns
    ''' have it, the last one in column order is returned.
    ''' </summary>
    Private Function AutoIncrementColumn(ByVal tablename As String) As String

        Dim con As New ADODB.Connection
        Dim cat As New ADOX.Catalog

        con.ConnectionString = m_sconnectionstring
        con.Open()
        cat.ActiveConnection = con
        Dim tbl As ADOX.Table = cat.Tables(tablename)

        Dim col As ADOX.Column
        AutoIncrementColumn = ""
        For Each col In tbl.Columns

            If col.Properties("AutoIncrement").Value = True Then

                AutoIncrementColumn = col.Name

            End If

        Next
        con.Close()

    End Function

End Class
