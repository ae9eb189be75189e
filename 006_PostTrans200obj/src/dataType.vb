' Public enumeration numbered explicitly 1 to 11, so an unset dataType variable (0) matches no
' member.
#Region "Enums"

Public Enum dataType
    tHeading = 1
    tDate = 2
    tDouble = 3
    tYesNo10 = 4
    tInteger = 5
    tText = 6
    tCurrency = 7
    tMemo = 8
    tYesNoTF = 9
    tDateBlank = 10
    tYesNo_10 = 11
End Enum


#End Region
