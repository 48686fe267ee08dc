' Stand-in for Windows' ADO type library (ADODB), which is COM and is not on this machine.
' Only the members that COleDbClient calls. No OLE DB provider is installed here, so Open refuses.
Namespace ADODB

    Public Class Connection
        Private m_sConnectionString As String

        Public Property ConnectionString() As String
            Get
                Return m_sConnectionString
            End Get
            Set(ByVal Value As String)
                m_sConnectionString = Value
            End Set
        End Property

        Public Sub Open()
            Throw New NotSupportedException("ADODB.Connection cannot open """ & m_sConnectionString & """: no OLE DB provider is installed on this machine.")
        End Sub

        ' Open never succeeds here, so there is nothing to close.
        Public Sub Close()
        End Sub
    End Class

End Namespace
