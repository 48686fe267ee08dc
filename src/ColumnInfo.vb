' Holds the schema facts for one database column as a plain mutable record: name and table, type
' codes in three systems plus a CLR type, length, precision and scale, key and foreign-key links,
' default, nullability, identity and two ordinal positions. The constructor sets every field to
' Nothing, zero or False. Each property then reads or writes its field directly, with no checks
' and no derived values. Nothing here keeps related fields in agreement, so whatever fills the
' record decides whether DATA_TYPE, SqlDBType, OleDbType and CLRType describe the same type.
Imports System.Data.OleDb

Public NotInheritable Class ColumnInfo
    Private m_szColumnName As String
    Private m_szDefaultValue As String
    Private m_bHasDefault As Boolean      'This flag indicates whether the column has default values.
    ''' <summary>
    ''' Raw integer type code kept apart from the SqlDbType and OleDbType fields; setting one never
    ''' updates the others.
    ''' </summary>
    Private m_nDataType As Integer
    Private m_szTableName As String
    ''' <summary>
    ''' Backs both MAXIMUM_LENGTH and CHARACTER_MAXIMUM_LENGTH, so the two properties always hold
    ''' the same value.
    ''' </summary>
    Private m_nMaxLength As Integer
    ''' <summary>
    ''' Precision and scale are stored as given with no range check; for example, 10 and 2 describe
    ''' a number with ten digits, two of them after the point.
    ''' </summary>
    Private nNumericPrecision As Integer
    Private nNumericScale As Integer
    Private m_bPrimaryKey As Boolean
    Private m_bForeignKey As Boolean
    Private m_szForeignKeyQuery As String  'Foreign key query string.
    ''' <summary>
    ''' Together with m_sForeignKeyTableName, names the column that a foreign key points at; both
    ''' stay Nothing for a column with no foreign key.
    ''' </summary>
    Private m_sForeignKeyColumnName As String
    Private m_sForeignKeyTableName As String

    Private m_bIsNullable As Boolean
    Private m_bIsIdentity As Boolean

    Private m_oSqlDbType As System.Data.SqlDbType
    Private m_oOleDbType As System.Data.OleDb.OleDbType
    ''' <summary>
    ''' Nothing until set; ConvertUtil.ToCLRType can derive a Type from either the SqlDbType or the
    ''' OleDbType value.
    ''' </summary>
    Private m_oCLRType As Type
    ''' <summary>
    ''' Two separate positions; nothing in this class copies or compares one with the other.
    ''' </summary>
    Private m_iOrdinalPosition As Integer
    Private m_iOrdinalPositionNew As Integer
    Public Sub New()

        'Purpose: setup table data info
        'Comment: This is the constructor.
        m_sForeignKeyTableName = Nothing
        ' A new instance reports SqlDbType.BigInt and OleDbType.Empty until these are set.
        m_oSqlDbType = System.Data.SqlDbType.BigInt
        m_oOleDbType = System.Data.OleDb.OleDbType.Empty
        ' Callers reading CLRType on a fresh instance get Nothing and must check for it before
        ' use.
        m_oCLRType = Nothing

        m_bIsIdentity = False
        m_szColumnName = Nothing
        m_nDataType = 0
        m_szTableName = Nothing
        m_nMaxLength = 0
        nNumericPrecision = 0
        nNumericScale = 0
        m_iOrdinalPosition = 0
        ' Both positions start at zero, so an unset position cannot be told apart from a stored
        ' zero.
        m_iOrdinalPositionNew = 0
        m_bPrimaryKey = False
        m_bForeignKey = False
        m_szForeignKeyQuery = Nothing
        ' A new column has no default and is not nullable.
        m_bHasDefault = False
        m_szDefaultValue = Nothing
        m_bIsNullable = False
        m_sForeignKeyColumnName = Nothing
    End Sub
    ''' <summary>
    ''' Independent of ORDINAL_POSITION; setting one leaves the other as it was.
    ''' </summary>
    Public Property ORDINAL_POSITION_NEW() As Integer
        Get
            Return m_iOrdinalPositionNew
        End Get
        Set(ByVal Value As Integer)
            m_iOrdinalPositionNew = Value
        End Set
    End Property
    Public Property ORDINAL_POSITION() As Integer
        Get
            Return m_iOrdinalPosition
        End Get
        Set(ByVal Value As Integer)
            m_iOrdinalPosition = Value
        End Set
    End Property
    Public Property CLRType() As Type
        Get
            Return m_oCLRType
        End Get
        Set(ByVal Value As Type)
            m_oCLRType = Value
        End Set
    End Property
    Public Property OleDbType() As System.Data.OleDb.OleDbType
        Get
            Return m_oOleDbType
        End Get
        Set(ByVal Value As System.Data.OleDb.OleDbType)
            m_oOleDbType = Value
        End Set
    End Property
    Public Property SqlDBType() As System.Data.SqlDbType
        Get
            Return m_oSqlDbType
        End Get
        Set(ByVal Value As System.Data.SqlDbType)
            m_oSqlDbType = Value
        End Set
    End Property
    ''' <summary>
    ''' Paired with FOREIGN_KEY_TABLE_NAME; neither is checked against the FOREIGN_KEY flag.
    ''' </summary>
    Public Property FOREIGN_KEY_COLUMN_NAME() As String
        Get
            Return m_sForeignKeyColumnName
        End Get
        Set(ByVal Value As String)
            m_sForeignKeyColumnName = Value
        End Set
    End Property
    Public Property FOREIGN_KEY_TABLE_NAME() As String
        Get
            Return m_sForeignKeyTableName
        End Get
        Set(ByVal Value As String)
            m_sForeignKeyTableName = Value
        End Set
    End Property

    Public Property IS_IDENTITY() As Boolean
        Get
            Return m_bIsIdentity
        End Get
        Set(ByVal Value As Boolean)
            m_bIsIdentity = Value
        End Set
    End Property

    Public Property IS_NULLABLE() As Boolean
        Get
            Return m_bIsNullable
        End Get
        Set(ByVal Value As Boolean)
            m_bIsNullable = Value
        End Set
    End Property
    ''' <summary>
    ''' Stored as text exactly as given; setting it does not set HAS_DEFAULT, and clearing
    ''' HAS_DEFAULT does not clear it.
    ''' </summary>
    Public Property DEFAULT_VALUE() As String
        Get
            Return m_szDefaultValue
        End Get
        Set(ByVal Value As String)
            m_szDefaultValue = Value
        End Set
    End Property

    Public Property HAS_DEFAULT() As Boolean
        Get
            Return m_bHasDefault
        End Get
        Set(ByVal Value As Boolean)
            m_bHasDefault = Value
        End Set
    End Property
    ''' <summary>
    ''' Separate from the FOREIGN_KEY flag; a query can be stored while the flag is False, and the
    ''' reverse.
    ''' </summary>
    Public Property FOREIGN_KEY_QUERY() As String
        Get
            Return m_szForeignKeyQuery
        End Get
        Set(ByVal Value As String)
            m_szForeignKeyQuery = Value
        End Set
    End Property
    ''' <summary>
    ''' Writes the same field as CHARACTER_MAXIMUM_LENGTH: setting MAXIMUM_LENGTH to 50 makes
    ''' CHARACTER_MAXIMUM_LENGTH return 50.
    ''' </summary>
    Public Property MAXIMUM_LENGTH() As Int32
        Get
            Return m_nMaxLength
        End Get
        Set(ByVal Value As Int32)
            m_nMaxLength = Value
        End Set
    End Property
    Public Property FOREIGN_KEY() As Boolean
        Get
            Return m_bForeignKey
        End Get
        Set(ByVal Value As Boolean)
            m_bForeignKey = Value
        End Set
    End Property
    Public Property PRIMARY_KEY() As Boolean
        Get
            Return m_bPrimaryKey
        End Get
        Set(ByVal Value As Boolean)
            m_bPrimaryKey = Value
        End Set
    End Property
    Public Property NUMERIC_SCALE() As Integer
        Get
            Return nNumericScale
        End Get
        Set(ByVal Value As Integer)
            nNumericScale = Value
        End Set
    End Property

    Public Property NUMERIC_PRECISION() As Integer
        Get
            Return nNumericPrecision
        End Get
        Set(ByVal Value As Integer)
            nNumericPrecision = Value
        End Set
    End Property
    ''' <summary>
    ''' Alias of MAXIMUM_LENGTH over the shared length field; a later write through either property
    ''' replaces the earlier one.
    ''' </summary>
    Public Property CHARACTER_MAXIMUM_LENGTH() As Int32
        Get
            Return m_nMaxLength
        End Get
        Set(ByVal Value As Int32)
            m_nMaxLength = Value
        End Set
    End Property
    Public Property TABLE_NAME() As String
        Get
            Return m_szTableName
        End Get
        Set(ByVal Value As String)
            m_szTableName = Value
        End Set
    End Property
    Public Property COLUMN_NAME() As String
        Get
            Return m_szColumnName
        End Get
        Set(ByVal Value As String)
            m_szColumnName = Value
        End Set
    End Property
    ''' <summary>
    ''' Raw integer code with no conversion to or from the SqlDBType or OleDbType properties.
    ''' </summary>
    Public Property DATA_TYPE() As Integer
        Get
            Return m_nDataType
        End Get
        Set(ByVal Value As Integer)
            m_nDataType = Value
        End Set
    End Property
End Class
