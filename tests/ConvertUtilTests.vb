Imports System.Data.OleDb
Imports InTheHand.Data.Adoce

Public Class ConvertUtilTests
    ''' <summary>
    ''' A single-precision column keeps its fractions on the device: it becomes Double, not an
    ''' integer type.
    ''' </summary>
    <Fact>
    Public Sub ToADOCeType_SingleBecomesDouble()
        Assert.Equal(AdoceType.Double, ConvertUtil.ToADOCeType(OleDbType.Single))
    End Sub
End Class
