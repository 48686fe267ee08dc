' Stand-in for the Pocket PC library InTheHand.Data.Adoce. The generator only writes these
' member names into generated device code; the values follow ADO's DataTypeEnum.
Namespace InTheHand.Data.Adoce

    Public Enum AdoceType
        SmallInt = 2
        [Integer] = 3
        [Double] = 5
        [Date] = 7
        [Boolean] = 11
        UnsignedSmallInt = 18
        UnsignedInt = 19
        VarWChar = 202
        LongVarWChar = 203
        VarBinary = 204
        LongVarBinary = 205
    End Enum

End Namespace
