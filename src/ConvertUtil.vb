' Maps column type codes between type systems. SqlDbType, OleDbType and AdoceType each map to a
' .NET Type, SqlDbType maps to a narrower SqlDbType chosen by column width, and OleDbType maps to
' AdoceType. Each function is a shared, stateless lookup built on one Select Case that assigns a
' local and returns it. A value with no Case, or with an empty Case body, leaves that local at its
' default. The ToCLRType overloads then return Nothing and ToADOCeType returns the zero value of
' AdoceType, so callers must check before using the result.
Imports System.Data.SqlTypes
Imports System.Data.OleDb
Imports InTheHand.Data.Adoce
Imports System.Data.SqlDbType
Public Class ConvertUtil
    ''' <summary>
    ''' Example: BigInt gives Int64 and Timestamp gives Byte(); SqlDbType values not listed give
    ''' Nothing.
    ''' </summary>
    Public Shared Function ToCLRType(ByVal sqldbtype As SqlDbType) As Type
        Dim oCLRType As Type
        Select Case sqldbtype
            Case System.Data.SqlDbType.BigInt
                oCLRType = GetType(Int64)
            Case System.Data.SqlDbType.Binary
                oCLRType = GetType(Byte())
            Case System.Data.SqlDbType.Bit
                oCLRType = GetType(Boolean)
            Case System.Data.SqlDbType.Char
                oCLRType = GetType(String)
            Case System.Data.SqlDbType.DateTime
                oCLRType = GetType(System.DateTime)
            Case System.Data.SqlDbType.Decimal
                oCLRType = GetType(Decimal)
            Case System.Data.SqlDbType.Float
                oCLRType = GetType(Double)
            ' Image, Binary, VarBinary and Timestamp all map to Byte(), so the Type alone cannot
            ' tell them apart.
            Case System.Data.SqlDbType.Image
                oCLRType = GetType(Byte())
            Case System.Data.SqlDbType.Int
                oCLRType = GetType(Integer)
            Case System.Data.SqlDbType.Money
                oCLRType = GetType(Decimal)
            Case System.Data.SqlDbType.NChar
                oCLRType = GetType(String)
            Case System.Data.SqlDbType.NText
                oCLRType = GetType(String)
            Case System.Data.SqlDbType.NVarChar
                oCLRType = GetType(String)
            ' Real maps to Single and Float to Double, following the storage size of each.
            Case System.Data.SqlDbType.Real
                oCLRType = GetType(Single)
            Case System.Data.SqlDbType.SmallDateTime
                oCLRType = GetType(System.DateTime)
            Case System.Data.SqlDbType.SmallInt
                oCLRType = GetType(Int16)
            ' Money and SmallMoney both map to Decimal, as Decimal does, so the original width is
            ' lost.
            Case System.Data.SqlDbType.SmallMoney
                oCLRType = GetType(Decimal)
            Case System.Data.SqlDbType.Text
                oCLRType = GetType(String)
            Case System.Data.SqlDbType.Timestamp
                oCLRType = GetType(Byte())
            Case System.Data.SqlDbType.TinyInt
                oCLRType = GetType(Byte)
            Case System.Data.SqlDbType.UniqueIdentifier
                oCLRType = GetType(System.Guid)
            Case System.Data.SqlDbType.VarBinary
                oCLRType = GetType(Byte())
            Case System.Data.SqlDbType.VarChar
                oCLRType = GetType(String)
            Case System.Data.SqlDbType.Variant
                oCLRType = GetType(Object)
        End Select
        Return oCLRType
    End Function
    ''' <summary>
    ''' OleDbType overload; Empty and IDispatch have empty bodies and return Nothing, and Error maps
    ''' to the Exception type.
    ''' </summary>
    Public Shared Function ToCLRType(ByVal oledbtype As OleDbType) As Type
        Dim oCLRType As Type
        Select Case oledbtype
            Case OleDbType.BigInt
                oCLRType = GetType(Int64)
            Case OleDbType.Binary, OleDbType.VarBinary, OleDbType.LongVarBinary
                oCLRType = GetType(Byte())
            Case OleDbType.Boolean
                oCLRType = GetType(Boolean)
            Case OleDbType.BSTR, OleDbType.Char, OleDbType.WChar, OleDbType.VarChar, OleDbType.LongVarChar, OleDbType.VarWChar
                oCLRType = GetType(String)
            Case OleDbType.Currency, OleDbType.Decimal, OleDbType.Numeric, OleDbType.VarNumeric
                oCLRType = GetType(Decimal)
            Case OleDbType.Date, OleDbType.Filetime, OleDbType.DBDate, OleDbType.DBTimeStamp
                oCLRType = GetType(System.DateTime)
            ' DBTime alone maps to TimeSpan, since it carries a time of day; the other date codes
            ' give DateTime.
            Case OleDbType.DBTime
                oCLRType = GetType(System.TimeSpan)
            Case OleDbType.Double
                oCLRType = GetType(Double)
            Case OleDbType.Empty
            Case OleDbType.Error
                oCLRType = GetType(System.Exception)
            Case OleDbType.Guid
                oCLRType = GetType(System.Guid)
            Case OleDbType.IDispatch
            Case OleDbType.Integer
                oCLRType = GetType(Integer)
            Case OleDbType.IUnknown, OleDbType.PropVariant
                oCLRType = GetType(System.Object)
            Case OleDbType.Variant
                oCLRType = GetType(System.Object)
            Case OleDbType.Single
                oCLRType = GetType(Single)
            Case OleDbType.SmallInt
                oCLRType = GetType(Int16)
            ' TinyInt is signed and maps to SByte, while UnsignedTinyInt maps to Byte.
            Case OleDbType.TinyInt
                oCLRType = GetType(SByte)
            Case OleDbType.UnsignedBigInt
                oCLRType = GetType(UInt64)
            Case OleDbType.UnsignedInt
                oCLRType = GetType(UInt32)
            Case OleDbType.UnsignedSmallInt
                oCLRType = GetType(UInt16)
            Case OleDbType.UnsignedTinyInt
                oCLRType = GetType(Byte)
        End Select
        Return oCLRType
    End Function
    ''' <summary>
    ''' AdoceType overload covers only the cases listed; any other value returns Nothing.
    ''' </summary>
    Public Shared Function ToCLRType(ByVal adocetype As AdoceType) As Type
        Dim oCLRType As Type
        Select Case adocetype
            Case AdoceType.Date
                oCLRType = GetType(System.DateTime)
            Case AdoceType.Integer
                oCLRType = GetType(Integer)
            Case AdoceType.LongVarBinary, AdoceType.VarBinary
                oCLRType = GetType(Byte())
            Case AdoceType.LongVarWChar, AdoceType.VarWChar
                oCLRType = GetType(String)
            ' SmallInt is widened to Integer here, while UnsignedSmallInt keeps a 16-bit UShort.
            Case AdoceType.SmallInt
                oCLRType = GetType(Integer)
            Case AdoceType.UnsignedInt
                oCLRType = GetType(UInteger)
            Case AdoceType.UnsignedSmallInt
                oCLRType = GetType(UShort)
            Case AdoceType.Boolean
                oCLRType = GetType(Boolean)
            Case AdoceType.Double
                oCLRType = GetType(Double)
        End Select
        Return oCLRType
    End Function
    ''' <summary>
    ''' Reduces a SqlDbType to a smaller set using the column width. Character types become their N
    ''' forms up to 255 and NText above it, and binary types keep their type up to 510 and become
    ''' Image above it. Examples: VarChar width 100 gives NVarChar, VarChar width 300 gives NText,
    ''' and VarBinary width 600 gives Image.
    ''' </summary>
    Public Shared Function ToSqlDbType4SQLCe(ByVal sqldbtype As SqlDbType, ByVal columnwidth As Integer) As SqlDbType
        Dim oSqlDbType As SqlDbType
        Select Case sqldbtype
            Case System.Data.SqlDbType.Char
                ' The limit is inclusive: a width of exactly 255 still maps to NChar.
                If columnwidth <= 255 Then
                    oSqlDbType = System.Data.SqlDbType.NChar
                Else
                    oSqlDbType = System.Data.SqlDbType.NText
                End If
            Case System.Data.SqlDbType.VarChar
                If columnwidth <= 255 Then
                    oSqlDbType = System.Data.SqlDbType.NVarChar
                Else
                    oSqlDbType = System.Data.SqlDbType.NText
                End If
            Case System.Data.SqlDbType.NChar
                If columnwidth <= 255 Then
                    oSqlDbType = System.Data.SqlDbType.NChar
                Else
                    oSqlDbType = System.Data.SqlDbType.NText
                End If
            Case System.Data.SqlDbType.NVarChar
                If columnwidth <= 255 Then
                    oSqlDbType = System.Data.SqlDbType.NVarChar
                Else
                    oSqlDbType = System.Data.SqlDbType.NText
                End If
            ' The small date and money types are widened to their full forms, and Text becomes
            ' NText whatever the width.
            Case System.Data.SqlDbType.SmallDateTime
                oSqlDbType = System.Data.SqlDbType.DateTime
            Case System.Data.SqlDbType.SmallMoney
                oSqlDbType = System.Data.SqlDbType.Money
            Case System.Data.SqlDbType.Text
                oSqlDbType = System.Data.SqlDbType.NText
            Case System.Data.SqlDbType.VarBinary
                ' Binary widths use a limit of 510 inclusive; 511 and above map to Image.
                If columnwidth <= 510 Then
                    oSqlDbType = System.Data.SqlDbType.VarBinary
                Else
                    oSqlDbType = System.Data.SqlDbType.Image
                End If
            Case System.Data.SqlDbType.Binary
                If columnwidth <= 510 Then
                    oSqlDbType = System.Data.SqlDbType.Binary
                Else
                    oSqlDbType = System.Data.SqlDbType.Image
                End If
            ' Any type not listed passes through unchanged; for example, Int stays Int.
            Case Else
                oSqlDbType = sqldbtype
        End Select
        Return oSqlDbType
    End Function
    ''' <summary>
    ''' Maps OleDbType onto the smaller AdoceType set, losing range or precision on the way.
    ''' Decimal, Currency and Single become Double, BigInt becomes Integer, and every string code
    ''' except LongVarChar becomes VarWChar.
    ''' </summary>
    Public Shared Function ToADOCeType(ByVal oledbtype As OleDbType) As AdoceType
        Dim fldtype As AdoceType
        Select Case oledbtype
            Case OleDbType.BigInt
                fldtype = AdoceType.Integer
            Case OleDbType.LongVarBinary
                fldtype = AdoceType.LongVarBinary
            ' Binary has an empty body, so it returns the default zero value of AdoceType rather
            ' than VarBinary.
            Case OleDbType.Binary
            Case OleDbType.VarBinary
                fldtype = AdoceType.VarBinary
            Case OleDbType.Boolean
                fldtype = AdoceType.Boolean
            Case OleDbType.BSTR, OleDbType.Char, OleDbType.WChar, OleDbType.VarChar
                fldtype = AdoceType.VarWChar
            Case OleDbType.LongVarChar
                fldtype = AdoceType.LongVarWChar
            Case OleDbType.VarWChar
                fldtype = AdoceType.VarWChar
            Case OleDbType.Currency, OleDbType.Decimal, OleDbType.Numeric, OleDbType.VarNumeric
                fldtype = AdoceType.Double
            Case OleDbType.Date, OleDbType.Filetime, OleDbType.DBDate, OleDbType.DBTimeStamp
                fldtype = AdoceType.Date
            ' DBTime is stored as Date, so only the time part of the value matters.
            Case OleDbType.DBTime
                fldtype = AdoceType.Date
            Case OleDbType.Double
                fldtype = AdoceType.Double
            ' Empty, Error, Guid, IDispatch and the variant codes have empty bodies and return the
            ' zero value of AdoceType.
            Case OleDbType.Empty
            Case OleDbType.Error
            Case OleDbType.Guid
            Case OleDbType.IDispatch
            Case OleDbType.Integer
                fldtype = AdoceType.Integer
            Case OleDbType.Variant, OleDbType.IUnknown, OleDbType.PropVariant
            Case OleDbType.Single
                fldtype = AdoceType.Double
            Case OleDbType.SmallInt
                fldtype = AdoceType.SmallInt
            ' TinyInt is widened to SmallInt.
            Case OleDbType.TinyInt
                fldtype = AdoceType.SmallInt
            ' UnsignedBigInt is narrowed to UnsignedInt, so values above the 32-bit range do not
            ' fit.
            Case OleDbType.UnsignedBigInt
                fldtype = AdoceType.UnsignedInt
            Case OleDbType.UnsignedInt
                fldtype = AdoceType.UnsignedInt
            Case OleDbType.UnsignedSmallInt
                fldtype = AdoceType.UnsignedSmallInt
            ' UnsignedTinyInt has an empty body and returns the zero value of AdoceType.
            Case OleDbType.UnsignedTinyInt
        End Select
        Return fldtype
    End Function
End Class
