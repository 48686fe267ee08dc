' Stand-in for Windows' ADOX type library, which is COM and is not on this machine.
' Only the members that COleDbClient calls. A catalog lists the tables of its open connection,
' and ADODB.Connection.Open refuses here, so no catalog is ever filled.
Imports System.Collections.ObjectModel

Namespace ADOX

    Public Class Catalog
        Private m_oConnection As ADODB.Connection
        Private ReadOnly m_colTables As New Tables

        Public Property ActiveConnection() As ADODB.Connection
            Get
                Return m_oConnection
            End Get
            Set(ByVal Value As ADODB.Connection)
                m_oConnection = Value
            End Set
        End Property

        Public ReadOnly Property Tables() As Tables
            Get
                Return m_colTables
            End Get
        End Property
    End Class

    Public Class Tables
        Inherits KeyedCollection(Of String, Table)

        Protected Overrides Function GetKeyForItem(ByVal item As Table) As String
            Return item.Name
        End Function
    End Class

    Public Class Table
        Public Property Name As String
        Public ReadOnly Property Columns As New Collection(Of Column)
    End Class

    Public Class Column
        Public Property Name As String
        Public ReadOnly Property Properties As New Properties
    End Class

    Public Class Properties
        Inherits KeyedCollection(Of String, [Property])

        Protected Overrides Function GetKeyForItem(ByVal item As [Property]) As String
            Return item.Name
        End Function
    End Class

    Public Class [Property]
        Public Property Name As String
        Public Property Value As Object
    End Class

End Namespace
