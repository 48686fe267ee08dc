''' <summary>
''' Pairs a Windows Forms control with the column it shows, a label caption and two strings for a
''' web counterpart. The wrapper's own Name is stored apart from the wrapped control's Name. The
''' constructors differ only in which members of the control they set. DefaultText is a shared
''' lookup that gives a starting value for a type name.
''' </summary>
Public NotInheritable Class ControlWrapper
    Private m_sName As String
    ''' <summary>
    ''' The bound column description; Nothing until set, including after every constructor.
    ''' </summary>
    Private m_oDBField As ColumnInfo
    Private m_slabeltext As String
    Private m_sWebControl As String
    Private m_sWebControlName As String
    Private m_oControl As System.Windows.Forms.Control

    ''' <summary>
    ''' Creates a bare Control so that Control is not Nothing straight after this constructor; every
    ''' string field starts as Nothing.
    ''' </summary>
    Public Sub New()
        m_oControl = New System.Windows.Forms.Control
        m_slabeltext = Nothing
        m_oDBField = Nothing
        m_sName = Nothing
        m_sWebControl = Nothing
        m_sWebControlName = Nothing
    End Sub
    ''' <summary>
    ''' Stores the given reference as is, so later changes to the control show through the wrapper;
    ''' Nothing is accepted here.
    ''' </summary>
    Public Sub New(ByVal control As System.Windows.Forms.Control)
        m_oControl = control
    End Sub
    ''' <summary>
    ''' Writes the name onto the control, not into the wrapper's Name property, which stays Nothing;
    ''' a Nothing control throws NullReferenceException here.
    ''' </summary>
    Public Sub New(ByVal control As System.Windows.Forms.Control, ByVal name As String)
        m_oControl = control
        m_oControl.Name = name
    End Sub
    ''' <summary>
    ''' Sets the control's Text as well as its Name; LabelText is not touched.
    ''' </summary>
    Public Sub New(ByVal control As System.Windows.Forms.Control, ByVal name As String, ByVal text As String)
        m_oControl = control
        m_oControl.Name = name
        m_oControl.Text = text
    End Sub
    Public Property Control() As System.Windows.Forms.Control
        Get
            Return m_oControl
        End Get
        Set(ByVal Value As System.Windows.Forms.Control)
            m_oControl = Value
        End Set
    End Property
    Public Property DBField() As ColumnInfo
        Get
            Return m_oDBField
        End Get
        Set(ByVal Value As ColumnInfo)
            m_oDBField = Value
        End Set
    End Property
    Public Property LabelText() As String
        Get
            Return m_slabeltext
        End Get
        Set(ByVal Value As String)
            m_slabeltext = Value
        End Set
    End Property
    ''' <summary>
    ''' Independent of Control.Name; the constructors never set it.
    ''' </summary>
    Public Property Name() As String
        Get
            Return m_sName
        End Get
        Set(ByVal Value As String)
            m_sName = Value
        End Set
    End Property
    Public Property WebControl() As String
        Get
            Return m_sWebControl
        End Get
        Set(ByVal Value As String)
            m_sWebControl = Value
        End Set
    End Property
    Public Property WebControlName() As String
        Get
            Return m_sWebControlName
        End Get
        Set(ByVal Value As String)
            m_sWebControlName = Value
        End Set
    End Property
    ''' <summary>
    ''' Matches against Type.Name, so it expects short names such as "Int32", "Int16" or "DateTime":
    ''' "Int32" returns 0, while "System.Int32" or "Guid" returns Nothing. The result is an Object,
    ''' and every numeric match yields an Integer zero whatever numeric type was named.
    ''' </summary>
    Public Shared Function DefaultText(ByVal datatype As String)
        Select Case datatype
            Case GetType(Integer).Name, GetType(Int16).Name
                Return 0
            Case GetType(Integer).Name
                Return 0
            Case GetType(Int32).Name
                Return 0
            Case GetType(Int64).Name
                Return 0
            Case GetType(Decimal).Name
                Return 0
            Case GetType(Double).Name
                Return 0
            Case GetType(Int64).Name
                Return 0
            Case GetType(Single).Name
                Return 0
            Case GetType(System.Int64).Name
                Return 0
            Case GetType(System.Byte).Name
                Return 0
            Case GetType(Boolean).Name
                Return False
            Case GetType(String).Name
                Return ""
            ' The earliest Date value serves as the empty date for DateTime columns.
            Case GetType(DateTime).Name
                Return Date.MinValue
            Case Else
                Return Nothing
        End Select
    End Function
End Class
