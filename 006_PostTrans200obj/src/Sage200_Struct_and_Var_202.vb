' Declares two public enumerations that use sequential values from zero, except where a member has
' an explicit value or an alias.
#Region "Enums"
''' <summary>
''' Since no member before the aliases has an initializer, Sage200nom is 0 and Sage200ProCostItem is
''' 46.
''' </summary>
Public Enum zSage200importType
    Sage200nom
    Sage20trans_adj
    Sage200Trans
    Sage200TransAdj
    Sage200TransNom
    Sage200TransCash
    Sage200CostCentre
    Sage200Depart
    Sage200priceBand
    Sage200nomRepCat
    Sage200stkLoc
    Sage200cust
    Sage200supp
    Sage200asset
    Sage200custCont
    Sage200custDel
    Sage200suppCont
    Sage200stkPrdGrp
    Sage200stk
    Sage200stkBin
    Sage200stkBinTake
    Sage200ordVal
    Sage200disc
    Sage200discStk
    Sage200discGrp
    Sage200discLink_stk
    Sage200discLink_grp
    Sage200manBOM
    Sage200manBOMitem
    Sage200manLabour
    Sage200manMachine
    Sage200manTool
    Sage200manOpReg
    Sage200manOpRegRes
    Sage200TransReceipt
    Sage200manLabourGrp
    Sage200manMachineGrp
    Sage200manToolGrp
    Sage200proj
    Sage200projGroup
    Sage200projItem
    Sage200projRes
    Sage200projTime
    Sage200projExp
    Sage200projExpItem
    Sage200ProjAdj
    Sage200ProCostItem
    ' The names ImportCommon gives the manufacturing resource group imports.
    Sage200labResGroup = Sage200manLabourGrp
    ''' <summary>
    ''' Aliases share values 35, 36 and 37 with their targets, so converting one of these values to
    ''' text may give either name.
    ''' </summary>
    Sage200macResGroup = Sage200manMachineGrp
    Sage200tooResGroup = Sage200manToolGrp

End Enum


''' <summary>
''' Zeros is 0 by default, and the other two members carry explicit hexadecimal values.
''' </summary>
Public Enum InitialCrcValue
    Zeros
    NonZero1 = &HFFFF
    NonZero2 = &H1D0F
End Enum


#End Region
