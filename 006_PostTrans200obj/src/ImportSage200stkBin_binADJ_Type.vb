' Friend enumeration of five members numbered zero to four in declaration order, visible only
' inside this assembly.
#Region "Enumeration Declarations"

Friend Enum ImportSage200stkBin_binADJ_Type
    Movement
    Found
    Wo
    movIN
    movOUT
End Enum

#End Region
