''' <summary>
''' Resolves the accrued-receipts, issues, sales and stock-value nominal codes for a product group
''' or a stock item, and returns the one picked by a NominalSpecType. Each method walks the supplied
''' nominal-code collection only when the code differs from the last one it saw. It turns each
''' record's database key into a code through acc.curDB.gl.GetCodeByID and caches the four results
''' in instance fields, so repeat calls for the same code only read that cache. The two methods keep
''' separate last-code memories but write the same four fields.
''' </summary>
Public Class SageLine200StkNominalSpec
    Public Enum NominalSpecType As Integer
        AccruedReceipts = 0
        Issues = 1
        Revenue = 2
        Stock = 3
    End Enum
    ''' <summary>
    ''' Cache of the four resolved codes for the most recently loaded code; Nothing means that usage
    ''' had no entry in the collection.
    ''' </summary>
    Dim AccruedReceipts, Issues, Revenue, Stock As String
    Public Function GetNominalSpecForStockGroup(Code As String, nomSpecs As Sage.Accounting.Stock.ProductGroupNominalCodes, nomType As NominalSpecType) As String
        ' The cache is keyed only on Code, so a later call with the same code and a different
        ' collection returns the cached values. The variable starts as Nothing, which compares
        ' equal to an empty Code, so a first call with "" loads nothing and returns Nothing.
        Static LastPGcode As String
        If Code <> LastPGcode Then
            LastPGcode = Code
            ' Cleared first so that a usage missing from the new collection returns Nothing rather
            ' than the previous code's value.
            AccruedReceipts = Nothing : Issues = Nothing : Revenue = Nothing : Stock = Nothing
            For Each NomSpecRec As Sage.Accounting.Stock.ProductGroupNominalCode In nomSpecs
                ' Other usage types are ignored, and if a usage appears twice the later record
                ' wins.
                Select Case NomSpecRec.NominalUsage
                    Case Sage.Accounting.Stock.NominalUsageTypeEnum.NominalUsageAccruedReceipts
                        AccruedReceipts = acc.curDB.gl.GetCodeByID(DirectCast(NomSpecRec, Sage.Accounting.PersistentProductGroupNominalCode).NominalCodeDbKey)
                    Case Sage.Accounting.Stock.NominalUsageTypeEnum.NominalUsageIssues
                        Issues = acc.curDB.gl.GetCodeByID(DirectCast(NomSpecRec, Sage.Accounting.PersistentProductGroupNominalCode).NominalCodeDbKey)
                    Case Sage.Accounting.Stock.NominalUsageTypeEnum.NominalUsageSales
                        Revenue = acc.curDB.gl.GetCodeByID(DirectCast(NomSpecRec, Sage.Accounting.PersistentProductGroupNominalCode).NominalCodeDbKey)
                    Case Sage.Accounting.Stock.NominalUsageTypeEnum.NominalUsageStockValue
                        Stock = acc.curDB.gl.GetCodeByID(DirectCast(NomSpecRec, Sage.Accounting.PersistentProductGroupNominalCode).NominalCodeDbKey)
                End Select
            Next
        End If
        Select Case nomType
            Case NominalSpecType.AccruedReceipts
                Return AccruedReceipts
            Case NominalSpecType.Issues
                Return Issues
            Case NominalSpecType.Revenue
                Return Revenue
            Case NominalSpecType.Stock
                Return Stock
            ' Reached only by an integer outside the four enum values.
            Case Else
                Return ""
        End Select
    End Function

    Public Function GetNominalSpecForStockItem(Code As String, nomSpecs As Sage.Accounting.Stock.StockItemNominalCodes, nomType As NominalSpecType) As String
        ' Same caching as the product-group method, with its own last-code memory that is
        ' independent of the group method's.
        Static LastPGcode As String
        If Code <> LastPGcode Then
            LastPGcode = Code
            AccruedReceipts = Nothing : Issues = Nothing : Revenue = Nothing : Stock = Nothing
            For Each NomSpecRec As Sage.Accounting.Stock.StockItemNominalCode In nomSpecs
                Select Case NomSpecRec.NominalUsageType
                    Case Sage.Accounting.Stock.NominalUsageTypeEnum.NominalUsageAccruedReceipts
                        AccruedReceipts = acc.curDB.gl.GetCodeByID(DirectCast(NomSpecRec, Sage.Accounting.PersistentStockItemNominalCode).NominalCodeDbKey)
                    Case Sage.Accounting.Stock.NominalUsageTypeEnum.NominalUsageIssues
                        Issues = acc.curDB.gl.GetCodeByID(DirectCast(NomSpecRec, Sage.Accounting.PersistentStockItemNominalCode).NominalCodeDbKey)
                    Case Sage.Accounting.Stock.NominalUsageTypeEnum.NominalUsageSales
                        Revenue = acc.curDB.gl.GetCodeByID(DirectCast(NomSpecRec, Sage.Accounting.PersistentStockItemNominalCode).NominalCodeDbKey)
                    Case Sage.Accounting.Stock.NominalUsageTypeEnum.NominalUsageStockValue
                        Stock = acc.curDB.gl.GetCodeByID(DirectCast(NomSpecRec, Sage.Accounting.PersistentStockItemNominalCode).NominalCodeDbKey)
                End Select
            Next
        End If
        Select Case nomType
            Case NominalSpecType.AccruedReceipts
                Return AccruedReceipts
            Case NominalSpecType.Issues
                Return Issues
            Case NominalSpecType.Revenue
                Return Revenue
            Case NominalSpecType.Stock
                Return Stock
            Case Else
                Return ""
        End Select
    End Function
End Class
