#Region "Classes and Data types that are specific to this PostingClass (StockBinImportLib)"

''' <summary>
''' One stock movement between two bin lines for the quantity qty, tied to the spreadsheet row it
''' came from.
''' </summary>
Friend Class ImportSage200stkBin_binADJ ' a class to resolve a stock movement from a simple myBinInName to a myBinOutNAme
    Public qty As Double = 0.0
    Public BinIN As ImportSage200stkBin_BinLine = Nothing
    Public BinOUT As ImportSage200stkBin_BinLine = Nothing
    Public type As ImportSage200stkBin_binADJ_Type
    Public excelRow As Long = 0
End Class
''' <summary>
''' The values of one imported spreadsheet row, kept until that row has been validated and posted.
''' </summary>
Friend Class ImportSage200stkBin_BinLine

    '########################################################################################################################################
    ' whilst reading the import file line by line we need to store the data for each each excel stock line/row before writing it back
    ' we need to store all details before validating & posting it so that we can:
    '   load (using the keys) the required sageline stock line
    '   check that the row we are importing has been posted and validate it
    '   load the stock details and then validate (some checks need the stock Item as well as the lookuptable validation data 
    '   check that we have not previously imported the same stockCode twice since we last wrote out results
    '   we will try not to destroy the user editing etc for this program
    '      its job is to flag errors and or warnings and validations
    '      it also calcs and adds additional data that can be calculated
    '      it can locate missing new warehouse records etc (but does not create them)
    ' 
    ' ways to identify individual stock records
    '          myCodeName (text or master RecId (not accessible))
    '          mySystemName stockbin.system.reference
    '          mySbID (imported field from SageLine 200stkBin)
    '########################################################################################################################################


    Public excelRow As Long = 0

    ' fields needed to resolve which of the composite key fields are filled/blank
    ' these values come from SbID string which can be input 
    Public SbID_StockID As Long = 0
    ''' <summary>
    ''' These hold the keys split from an input SbID, so a caller can tell which composite key parts
    ''' were filled.
    ''' </summary>
    Public SbID_WarehouseID As Long = 0
    Public SbID_LocationID As Long = 0
    Public SbID_BinID As Long = 0
    Public SbID_needsWritingBack As Boolean = False

    ' debug help
    Public CRC_1Changed As Boolean = False
    Public CRC_2Changed As Boolean = False
    Public CRC_3Changed As Boolean = False

    Public SbID As Long = 0
    Public SbStkCode As String = ""
    Public SbLoc As String = ""
    Public SbLocMin As Double = 0
    Public SbLocMax As Double = 0
    Public SbLocReorder As Double = 0
    Public setLocationRecord As Boolean = False
    Public SbLocBin As String = ""
    ''' <summary>
    ''' Keeps this default unless setSbLocBinPri is called. fieldSetFlg(3) tells the two cases
    ''' apart.
    ''' </summary>
    Public SbLocBinPri As Long = 9
    Public SbLocBinWriteBack_Unspecified As Boolean = False
    Public SbInStk As Double = 0
    Public SbInStk_needsWritingBack As Boolean = False
    Public SbNewInStk As Double = 0
    Public SbMovIn As Double = 0
    Public SbMovOut As Double = 0
    Public InStkDiff As Double = 0
    Public SbBatSerial As String = ""
    Public SbSellByDate As Date = DateSerial(1900, 1, 1)
    Public SbUseByDate As Date = DateSerial(1900, 1, 1)
    Public SbSupplier As String = ""


    ' error text descriptions from the data import
    ' specifically when the SB records a stock/bin combination that fails the imposed rules in force
    Public DataErrorText As String = ""

    ' a series of flags to indicate that the current excel line has/has not been posted
    '   excelLinePOSTED means that excel SageLine 200stkBin record has been input and posted 
    '      => for out on interest cases (when sageline SbNewInStk=0)
    '      => for all other amendments and/or adjustments
    '   excelLineUPDATED means that excel SageLine 200stkBin record has been input and updated
    '      => for out on interest cases after posting (when sageline SbNewInStk=0)
    Public excelPOSTED As Boolean = False
    Public excelUPDATED As Boolean = False
    Public ADJfailed As Boolean = False
    Public excelExtraPosted As String = ""
    Public SbDelete As Boolean = False

    ''' <summary>
    ''' Shows which fields were set from the row, so an explicit 0 can be told from the default.
    ''' Indices are 0 min, 1 max, 2 reorder, 3 bin priority, 4 in stock, 5 new in stock, 6 moved in,
    ''' 7 moved out.
    ''' </summary>
    Public fieldSetFlg(8) As Boolean
    Public qtyIN As Double = 0
    Public qtyOUT As Double = 0

    ' qty calculated values
    Public qtyINcalc As Double = 0
    Public qtyOUTcalc As Double = 0


    ' extra, post process, description
    Public Sub setExtraPostedDesc(ByVal desc As String)
        ' Builds a comma-separated list with no leading comma, so "A" then "B" gives "A,B".
        If excelExtraPosted <> "" Then
            excelExtraPosted &= "," & desc
        Else
            excelExtraPosted = desc
        End If
    End Sub
    ''' <summary>
    ''' The new quantity becomes the current one and is marked for writing back. fieldSetFlg(4) is
    ''' left unchanged.
    ''' </summary>
    Public Sub setQtyHasBeenUpdated()
        SbInStk = SbNewInStk
        SbInStk_needsWritingBack = True
    End Sub

    ' setters that store the value and flag the field as set
    Public Sub setSbLocMin(ByVal value As Double)
        SbLocMin = value
        fieldSetFlg(0) = True
    End Sub
    Public Sub setSbLocMax(ByVal value As Double)
        SbLocMax = value
        fieldSetFlg(1) = True
    End Sub
    Public Sub SetSbLocReorder(ByVal value As Double)
        SbLocReorder = value
        fieldSetFlg(2) = True
    End Sub
    ''' <summary>
    ''' The Integer argument is stored in the Long field SbLocBinPri.
    ''' </summary>
    Public Sub setSbLocBinPri(ByVal value As Integer)
        SbLocBinPri = value
        fieldSetFlg(3) = True
    End Sub
    Public Sub setSbInStk(ByVal value As Double)
        SbInStk = value
        fieldSetFlg(4) = True
    End Sub
    Public Sub setSbNewInStk(ByVal value As Double)
        SbNewInStk = value
        fieldSetFlg(5) = True
    End Sub
    Public Sub setSbMovIn(ByVal value As Double)
        SbMovIn = value
        fieldSetFlg(6) = True
    End Sub
    Public Sub setSbMovOut(ByVal value As Double)
        SbMovOut = value
        fieldSetFlg(7) = True
    End Sub


End Class

#End Region
