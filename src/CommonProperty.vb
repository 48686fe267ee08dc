''' <summary>
''' Carries the settings for one generated form as one mutable object: project file, output path,
''' table, connection string and provider, language, template, output type, form and class names,
''' form size, layout flag, data source, hidden and image columns, and a collection of controls.
''' Enum fields start at VBDotNet, GridOnTop, WindowForm and PROVIDER_OleDb. The string and array
''' fields start as Nothing. Each property hands out and accepts references directly with no
''' validation. Code that changes an array or collection obtained from a getter therefore changes
''' this object's state, and every holder of the same instance sees the change.
''' </summary>
Public NotInheritable Class CommonProperty

    ''' <summary>
    ''' Hidden columns are kept twice, as names here and as integer indices below; the class never
    ''' syncs the two lists.
    ''' </summary>
    Dim m_arr_sHideColumns As String() = Nothing
    ''' <summary>
    ''' Nothing until assigned, so callers must check for Nothing before reading Length or indexing.
    ''' </summary>
    Dim m_arrHideColumns()  As Integer = Nothing
    ''' <summary>
    ''' Kept as a single string rather than an array; the class never parses it or compares it with
    ''' the other hidden-column fields.
    ''' </summary>
    Dim m_sHideColumnsNewIndex As String = Nothing

    ''' <summary>
    ''' Created empty for each instance, so ImageColumns is not Nothing unless a caller assigns
    ''' Nothing.
    ''' </summary>
    Dim m_arrImageColumns As New Collection

    Dim m_sProjectName As String = Nothing
    Dim m_sTableName As String = Nothing
    Dim m_sPath As String = Nothing
    Dim m_eLanguageType As EnumLanguage = EnumLanguage.VBDotNet
    Dim m_eTemplate As EnumTemplate = EnumTemplate.GridOnTop
    Dim m_sConnectionString As String = Nothing
    Dim m_eOutputType As EnumOutputForm = EnumOutputForm.WindowForm
    ''' <summary>
    ''' Provider defaults to OleDb; callers that use another provider must set ConnectionType as
    ''' well as ConnectionString.
    ''' </summary>
    Dim m_eConnectionType As DBWrapper.PROVIDER_TYPE = DBWrapper.PROVIDER_TYPE.PROVIDER_OleDb
    Dim m_sFormName As String = Nothing
    ''' <summary>
    ''' The only string field with no initializer; it still starts as Nothing like the others.
    ''' </summary>
    Dim m_sDALClassName As String
    ''' <summary>
    ''' Created empty for each instance and shared by reference with anyone who reads Controls.
    ''' </summary>
    Dim m_colControls As New Collection
    Dim m_oFormSize As New Size
    ''' <summary>
    ''' Off by default, so FormSize and the control settings are used as set unless a caller turns
    ''' it on.
    ''' </summary>
    Dim m_bAutoLayout As Boolean = False
    Dim m_sDataSource As String = Nothing

    Public Property Template() As EnumTemplate
        Get
            Return m_eTemplate
        End Get
        Set(ByVal Value As EnumTemplate)
            m_eTemplate = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the stored array itself, not a copy; changing an element changes this object's list.
    ''' </summary>
    Public Property HiddenColumnNames() As String()
        Get
            Return m_arr_sHideColumns
        End Get
        Set(ByVal Value As String())
            m_arr_sHideColumns = Value
        End Set
    End Property
    ''' <summary>
    ''' The setter replaces the whole collection, Nothing included, and drops the instance created
    ''' at construction.
    ''' </summary>
    Public Property ImageColumns() As Collection
        Get
            Return m_arrImageColumns
        End Get
        Set(ByVal Value As Collection)
            m_arrImageColumns = Value
        End Set
    End Property
    ''' <summary>
    ''' Index form of the hidden columns; it can disagree with HiddenColumnNames, since the two are
    ''' set separately.
    ''' </summary>
    Public Property HideColumns() As Integer()
        Get
            Return m_arrHideColumns
        End Get
        Set(ByVal Value As Integer())
            m_arrHideColumns = Value
        End Set
    End Property
    Public Property HideColumnsNewIndex() As String
        Get
            Return m_sHideColumnsNewIndex
        End Get
        Set(ByVal Value As String)
            m_sHideColumnsNewIndex = Value
        End Set
    End Property
    Public Property DataSource() As String
        Get
            Return m_sDataSource
        End Get
        Set(ByVal Value As String)
            m_sDataSource = Value
        End Set
    End Property
    Public Property ProjectFileName() As String
        Get
            Return m_sProjectName
        End Get
        Set(ByVal Value As String)
            m_sProjectName = Value
        End Set
    End Property
    Public Property AutoLayout() As Boolean
        Get
            Return m_bAutoLayout
        End Get
        Set(ByVal Value As Boolean)
            m_bAutoLayout = Value
        End Set
    End Property
    Public Property FormSize() As Size
        Get
            Return m_oFormSize
        End Get
        Set(ByVal Value As Size)
            m_oFormSize = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the live collection; items added through the getter belong to this object.
    ''' </summary>
    Public Property Controls() As Collection
        Get
            Return m_colControls
        End Get
        Set(ByVal value As Collection)
            m_colControls = value
        End Set
    End Property
    Public Property DALClassName() As String
        Get
            Return m_sDALClassName
        End Get
        Set(ByVal value As String)
            m_sDALClassName = value
        End Set
    End Property
    Public Property FormName() As String
        Get
            Return m_sFormName
        End Get
        Set(ByVal value As String)
            m_sFormName = value
        End Set
    End Property
    Public Property OutputType() As EnumOutputForm
        Get
            Return m_eOutputType
        End Get
        Set(ByVal value As EnumOutputForm)
            m_eOutputType = value
        End Set
    End Property
    Public Property ConnectionType() As DBWrapper.PROVIDER_TYPE
        Get
            Return m_eConnectionType
        End Get
        Set(ByVal value As DBWrapper.PROVIDER_TYPE)
            m_eConnectionType = value
        End Set
    End Property
    Public Property ConnectionString() As String
        Get
            Return m_sConnectionString
        End Get
        Set(ByVal value As String)
            m_sConnectionString = value
        End Set
    End Property
    Public Property Language() As EnumLanguage
        Get
            Return m_eLanguageType
        End Get
        Set(ByVal value As EnumLanguage)
            m_eLanguageType = value
        End Set
    End Property
    Public Property Path() As String
        Get
            Return m_sPath
        End Get
        Set(ByVal value As String)
            m_sPath = value
        End Set
    End Property
    Public Property TableName() As String
        Get
            Return m_sTableName
        End Get
        Set(ByVal value As String)
            m_sTableName = value
        End Set
    End Property
End Class
