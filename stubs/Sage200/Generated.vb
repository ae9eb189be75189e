' Stand-in for the Sage 200 SDK: the types and members the add-in uses (generated from the survey's use list; behaviour lives in Core.vb and the hand-written files).
Option Strict Off

Namespace Sage.Accounting
Public Enum EnumAccountStatus
    AccountStatusOnHold = 0
    AccountStatusActive = 1
    AccountStatusHold = 2
End Enum
Public Class PersistentCustomerDiscountGroup
Inherits Sage.ObjectStore.PersistentObject
    Public Property Name As String = ""
    Public Property CustomerDiscountGroup As Object
    Public Property Description As String = ""
End Class
Public Partial Class PersistentStockItem
Inherits Sage.ObjectStore.PersistentObject
    Public Property BOMItemType As Object
    Public Property Code As String = ""
    Public Property Name As String = ""
    Public Property ProductGroup As Object
    Public Property StockItemStatus As Object
    Public Property TaxCode As Sage.Accounting.TaxModule.TaxCode
    Public Property LabelPrintingOptionType As Object
    Public Property StockUnitName As Object
    Public Property LandedCostsType As Object
    Public Property TraceableType As Object
    Public Property AllowDuplicateNumbers As Object
    Public Property SOPOrderFulfilmentMethod As Object
    Public Property ShelfLifeType As Object
    Public Property CountryOfOrigin As Object
    Private _TaxCodeDbKey As Object
    Public Property TaxCodeDbKey As Object
    Get
    Return KeyOr(_TaxCodeDbKey, "TaxCode")
    End Get
    Set(v As Object)
    _TaxCodeDbKey = v
    End Set
    End Property
    Public Property ItemType As Object
    Public ReadOnly Property Item As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property PreferredSupplier As Object = New Sage.ObjectStore.DetailObject
    Public Property IsItemTraceable As Object
    Public Property AlternativeItems As Sage.Accounting.Stock.AlternativeItems = New Sage.Accounting.Stock.AlternativeItems With {.IsChildList = True}
    Public Property SearchCategories As Object
    Public Property StockItemPrices As Object
    Public Property Suppliers As Sage.Accounting.Stock.StockItemSuppliers = New Sage.Accounting.Stock.StockItemSuppliers With {.IsChildList = True}
    Public Property IsInUseByBOM As Object
    Public Property StockUnitOfMeasure As Object = New Sage.ObjectStore.DetailObject
    Public Property CostingMethod As Object
    Public Property GetCostOfSale As Object
    Public Property Holding As Object = New Sage.ObjectStore.DetailObject
    Public Property StandardCost As Object
    Public Property Units As Object
    Private _ProductGroupDbKey As Object
    Public Property ProductGroupDbKey As Object
    Get
    Return KeyOr(_ProductGroupDbKey, "ProductGroup")
    End Get
    Set(v As Object)
    _ProductGroupDbKey = v
    End Set
    End Property
    Private _StockItemStatusDbKey As Object
    Public Property StockItemStatusDbKey As Object
    Get
    Return KeyOr(_StockItemStatusDbKey, "StockItemStatus")
    End Get
    Set(v As Object)
    _StockItemStatusDbKey = v
    End Set
    End Property
    Public Property InactiveDate As Object
    Private _CountryOfOriginDbKey As Object
    Public Property CountryOfOriginDbKey As Object
    Get
    Return KeyOr(_CountryOfOriginDbKey, "CountryOfOrigin")
    End Get
    Set(v As Object)
    _CountryOfOriginDbKey = v
    End Set
    End Property
    Public Property TraceableItems As Object
    Public Property Description As String = ""
    Public Property BomStockItemType As Object
    Public Property BuiltBoughtDefaultMake As Object
End Class
Public Class PersistentPOPOrderReturnLine
Inherits Sage.Accounting.NominalSpecLine
    Public Property PrintSequenceNumber As Object
    Public Property AnalysisCode1 As String = ""
    Public Property AnalysisCode2 As String = ""
    Public Property AnalysisCode3 As String = ""
    Public Property AnalysisCode4 As String = ""
    Public Property AnalysisCode5 As String = ""
    Public Property AnalysisCode6 As String = ""
    Public Property AnalysisCode7 As String = ""
    Public Property AnalysisCode8 As String = ""
    Public Property AnalysisCode9 As String = ""
    Public Property AnalysisCode10 As String = ""
    Public Property AnalysisCode11 As String = ""
    Public Property AnalysisCode12 As String = ""
    Public Property AnalysisCode13 As String = ""
    Public Property AnalysisCode14 As String = ""
    Public Property AnalysisCode15 As String = ""
    Public Property AnalysisCode16 As String = ""
    Public Property AnalysisCode17 As String = ""
    Public Property AnalysisCode18 As String = ""
    Public Property AnalysisCode19 As String = ""
    Public Property AnalysisCode20 As String = ""
    Public Property POPOrderReturn As Object
    Public ReadOnly Property POPOrderReturnLine As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property Item As Object
    Public Property SupplierPartRef As Object
    Public Property ItemDescription As String = ""
    Public Property UseDescription As Object
    Public Property WarehouseItem As Sage.Accounting.Stock.WarehouseItem
    Public Property PricingUnit As Object
    Public Property PricingUnitMultiple As Object
    Public Property LineQuantity As Object
    Public Property UnitBuyingPrice As Object
    Public Property UnitDiscountPercent As Object
    Public Property NominalSpecification As Object
    Public Property RequestedDeliveryDate As Object
    Public Property SpareBit1 As Object
    Public Property SpareBit2 As Object
    Public Property SpareBit3 As Object
    Public Property SpareDate1 As Object
    Public Property SpareDate2 As Object
    Public Property SpareDate3 As Object
    Public Property SpareNumber1 As Object
    Public Property SpareNumber2 As Object
    Public Property SpareNumber3 As Object
    Public Property SpareText1 As String = ""
    Public Property SpareText2 As String = ""
    Public Property SpareText3 As String = ""
    Public Property DeliveryDirectFromSupplier As Object
    Public Property DirectDeliveryAddress As Object = New Sage.ObjectStore.DetailObject
    Public Property ItemCode As String = ""
    Public Property LineTotalValue As Object
    Private _TaxCodeDbKey As Object
    Public Property TaxCodeDbKey As Object
    Get
    Return KeyOr(_TaxCodeDbKey, "TaxCode")
    End Get
    Set(v As Object)
    _TaxCodeDbKey = v
    End Set
    End Property
    Public Property UnitDiscountValue As Object
    Public Property LineTaxValue As Object
    Public Property LineDescription As Object
    Public Property TraceableType As Object
    Public Property TaxCode As Sage.Accounting.TaxModule.TaxCode = New Sage.Accounting.TaxModule.TaxCode
    Public Property ConfirmationIntentType As Object
    Public Property RequestedDeliveryDates As Object = New Sage.ObjectStore.DetailObject
    Public Property StoredCharge As Object = New Sage.ObjectStore.DetailObject
    Public Property ChargeValue As Object
    Public Property StockUnitMultiple As Object
    ''' <summary>
    ''' In this stub CancelLine ignores its arguments, changes nothing on the line and always
    ''' returns Nothing; the Sage 200 method does act on the order line it is called on.
    ''' </summary>
    Public Function CancelLine(ParamArray a() As Object) As Object
    Return Nothing
    End Function
    Public Property OnOrderQuantity As Object
    Public Property BuyingUnitDescription As Object
    Public Property LineType As Object
End Class
Public Enum TradingAccountEntryTypeEnum
    TradingAccountEntryTypeDeleted = 0
    TradingAccountEntryTypeReceipt = 1
    TradingAccountEntryTypePayment = 2
    TradingAccountEntryTypeTransfer = 3
    TradingAccountEntryTypeInvoice = 4
    TradingAccountEntryTypeCreditNote = 5
    TradingAccountEntryTypeOpeningBalanceInvoice = 6
    TradingAccountEntryTypeOpeningBalanceCreditNote = 7
End Enum
Public Enum DocumentTypeEnum
    CustomerStatement = 0
    CustomerCreditNote = 1
    CustomerInvoice = 2
    CustomerOrder = 3
    SupplierOrder = 4
    SupplierInvoice = 5
End Enum
Public Enum TransactionDateValidationTypeEnum
    [None] = 0
End Enum
Public Enum TransactionDateValidationClassificationEnum
    [None] = 0
End Enum
Public Enum EnumHeadOfficeStatus
    HeadOffice = 0
    EstablishmentUnderHeadOffice = 1
End Enum
Public Enum TraderPaymentDueFromEnum
    PaymentDueFromCalendarMonth = 0
    PaymentDueFromDocumentDate = 1
    PaymentDueFromEndOfMonth = 2
    PaymentDueFromStartOfMonth = 3
    DueFromCalendarMonth = 4
    DueFromDocumentDate = 5
    DueFromEndOfMonth = 6
    DueFromStartOfMonth = 7
End Enum
Public Class PersistentProductGroupNominalCode
Inherits Sage.ObjectStore.PersistentObject
    Public Property NominalUsage As Object
    Private _NominalCodeDbKey As Object
    Public Property NominalCodeDbKey As Object
    Get
    Return KeyOr(_NominalCodeDbKey, "NominalCode")
    End Get
    Set(v As Object)
    _NominalCodeDbKey = v
    End Set
    End Property
    Public Property NominalCode As Object
End Class
Public Class PersistentStockItemNominalCode
Inherits Sage.ObjectStore.PersistentObject
    Public Property NominalUsageType As Object
    Private _NominalCodeDbKey As Object
    Public Property NominalCodeDbKey As Object
    Get
    Return KeyOr(_NominalCodeDbKey, "NominalCode")
    End Get
    Set(v As Object)
    _NominalCodeDbKey = v
    End Set
    End Property
    Public Property NominalCode As Object
End Class
Public Class PersistentStockItemPrice
Inherits Sage.ObjectStore.PersistentObject
    Public Property PriceBandDbKey As Object
    Public Property StockItemPrice As Object
    Public Property ItemDbKey As Object
    Public Property Price As Object
    Public Property UseStandard As Object
    ''' <summary>
    ''' AddNew here ignores its arguments and always returns Nothing, so no price row is created; in
    ''' Sage 200 the call adds a price entry.
    ''' </summary>
    Public Function AddNew(ParamArray a() As Object) As Object
    Return Nothing
    End Function
    Public Property Currency As Object = New Sage.ObjectStore.DetailObject
End Class
Public Enum EnumExchangeCurrencyType
    CoreCurrency = 0
    EuroCurrency = 1
End Enum
Public Class PersistentBanks
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.PersistentBank)
End Class
Public Class PersistentBank
Inherits Sage.ObjectStore.PersistentObject
    Public Property AccountCode As Object
    Public Property AccountDescription As Object
    Public ReadOnly Property CBAccount As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property BankAccountNominalCostCentre As Object
    Public Property BankAccountNominalDepartment As Object
    Public Property BankAccountNominalNumber As Object
    Private _AccountSYSCurrencyDbKey As Object
    Public Property AccountSYSCurrencyDbKey As Object
    Get
    Return KeyOr(_AccountSYSCurrencyDbKey, "AccountSYSCurrency")
    End Get
    Set(v As Object)
    _AccountSYSCurrencyDbKey = v
    End Set
    End Property
    Public Property AccountSYSCurrency As Object = New Sage.ObjectStore.DetailObject
    Private _AccountSYSCurrencyID As Object
    Public Property AccountSYSCurrencyID As Object
    Get
    Return KeyOr(_AccountSYSCurrencyID, "AccountSYSCurrency")
    End Get
    Set(v As Object)
    _AccountSYSCurrencyID = v
    End Set
    End Property
End Class
Public Enum ControlNominalCodeTypeEnum
    ControlAccountSuspense = 0
    SalesNominalCode = 1
    SalesPurchasesCostOfSalesNominalCode = 2
    InputTaxAccount = 3
    OutputTaxAccount = 4
    DebtorsControl = 5
    CreditorsControl = 6
End Enum
End Namespace

Namespace Sage.Accounting.CRM
Public Class Customer
Inherits Sage.ObjectStore.PersistentObject
End Class
End Namespace

Namespace Sage.Accounting.CashBook
Public Partial Class BankReceiptJournalInstrument
Inherits Sage.ObjectStore.PersistentObject
    Public Property Bank As Object
    Public Property InstrumentDate As Object
    Public Property InstrumentNo As String = ""
    Public Property InstrumentItemNarrative As String = ""
    Public Property SecondReferenceNo As String = ""
    Public Property ChequeCurrency As Object
    Public Property ChequeValue As Object
    Public Property PostingReference As Object = New Sage.ObjectStore.DetailObject
End Class
Public Class BankReceiptJournalInstrumentFactory
Inherits Sage.ObjectStore.FactoryBase(Of BankReceiptJournalInstrumentFactory, Sage.Accounting.CashBook.BankReceiptJournalInstrument)
End Class
Public Partial Class BankTaxReceiptJournalInstrument
Inherits Sage.ObjectStore.PersistentObject
    Public Property Bank As Object
    Public Property InstrumentDate As Object
    Public Property InstrumentNo As String = ""
    Public Property InstrumentItemNarrative As String = ""
    Public Property SecondReferenceNo As String = ""
    Public Property ChequeCurrency As Object
    Public Property ChequeValue As Object
    Public Property PostingReference As Object = New Sage.ObjectStore.DetailObject
End Class
Public Class BankTaxReceiptJournalInstrumentFactory
Inherits Sage.ObjectStore.FactoryBase(Of BankTaxReceiptJournalInstrumentFactory, Sage.Accounting.CashBook.BankTaxReceiptJournalInstrument)
End Class
Public Partial Class BankPaymentJournalInstrument
Inherits Sage.ObjectStore.PersistentObject
    Public Property Bank As Object
    Public Property InstrumentDate As Object
    Public Property InstrumentNo As String = ""
    Public Property InstrumentItemNarrative As String = ""
    Public Property SecondReferenceNo As String = ""
    Public Property ChequeCurrency As Object
    Public Property ChequeValue As Object
    Public Property PostingReference As Object = New Sage.ObjectStore.DetailObject
End Class
Public Class BankPaymentJournalInstrumentFactory
Inherits Sage.ObjectStore.FactoryBase(Of BankPaymentJournalInstrumentFactory, Sage.Accounting.CashBook.BankPaymentJournalInstrument)
End Class
Public Partial Class BankTaxPaymentJournalInstrument
Inherits Sage.ObjectStore.PersistentObject
    Public Property Bank As Object
    Public Property InstrumentDate As Object
    Public Property InstrumentNo As String = ""
    Public Property InstrumentItemNarrative As String = ""
    Public Property SecondReferenceNo As String = ""
    Public Property ChequeCurrency As Object
    Public Property ChequeValue As Object
    Public Property PostingReference As Object = New Sage.ObjectStore.DetailObject
End Class
Public Class BankTaxPaymentJournalInstrumentFactory
Inherits Sage.ObjectStore.FactoryBase(Of BankTaxPaymentJournalInstrumentFactory, Sage.Accounting.CashBook.BankTaxPaymentJournalInstrument)
End Class
Public Class CashBookModuleFactory
Inherits Sage.ObjectStore.FactoryBase(Of CashBookModuleFactory, Sage.Accounting.CashBook.CashBookModule)
End Class
Public Class Banks
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.CashBook.Bank)
End Class
Public Partial Class BanksFactory
Inherits Sage.ObjectStore.FactoryBase(Of BanksFactory, Sage.Accounting.CashBook.Banks)
End Class
Public Class Bank
Inherits Sage.Accounting.PersistentBank
End Class
Public Partial Class BankFactory
Inherits Sage.ObjectStore.FactoryBase(Of BankFactory, Sage.Accounting.CashBook.Bank)
End Class
Public Enum BankAccountCurrencyTypeEnum
    OverseasCurrencyType = 0
End Enum
Public Class CashBookModule
Inherits Sage.ObjectStore.PersistentObject
    Public Property Enabled As Object
End Class
End Namespace

Namespace Sage.Accounting.Commercials
Public Class SOPOrderReturnLineCoordinator
Inherits Sage.ObjectStore.PersistentObject
    Public Property Project As Object
    Public Property RevenueProjectCostItem As Object
End Class
Public Class SOPOrderReturnLineCoordinatorFactory
Inherits Sage.ObjectStore.FactoryBase(Of SOPOrderReturnLineCoordinatorFactory, Sage.Accounting.Commercials.SOPOrderReturnLineCoordinator)
End Class
End Namespace

Namespace Sage.Accounting.Common
Public Class NominalSpecification
Inherits Sage.ObjectStore.PersistentObject
    Public Property Reference As String = ""
    Public Property CostCentre As Object
    Public Property Department As Object
End Class
Public Partial Class NominalSpecificationFactory
Inherits Sage.ObjectStore.FactoryBase(Of NominalSpecificationFactory, Sage.Accounting.Common.NominalSpecification)
End Class
Public Enum TaxTypeEnum
    ecStandard_Rate = 0
    ecReverse_Charge = 1
    ecPostpone_Vat = 2
    ecW_O_Tax = 3
    ecIVA_Same_Basis = 4
    customerPurchaseOrCreditNote = 5
    supplierPurchaseOrCreditNote = 6
End Enum
Public Class WarningArgs
Inherits Sage.ObjectStore.PersistentObject
    Public Property ExceptionFailureIndicator As Object = New Sage.ObjectStore.DetailObject
End Class
Public Class TemporaryDocumentNumberManager
Inherits Sage.ObjectStore.PersistentObject
    Public Shared Property GetNextTemporaryDocumentNumber As Object
End Class
Public Class ConcurrencyLockKey
Inherits Sage.ObjectStore.PersistentObject
    Public Sub New()
    End Sub
    Public Sub New(ParamArray args() As Object)
    Bag("Args") = args
    End Sub
End Class
Public Class ConcurrencyLock
Inherits Sage.ObjectStore.PersistentObject
    ''' <summary>
    ''' AddFieldValue ignores its arguments and returns Nothing here, so the lock key gets no field;
    ''' in Sage 200 the value is added to the lock.
    ''' </summary>
    Public Function AddFieldValue(ParamArray a() As Object) As Object
    Return Nothing
    End Function
End Class
Public Class SYSDocumentLayoutVersions
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.Common.SYSDocumentLayoutVersion)
End Class
Public Class SYSDocumentLayoutVersion
Inherits Sage.ObjectStore.PersistentObject
    Public ReadOnly Property SYSDocumentLayoutVersionID As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property Layout As Object
End Class
Public Class Salutation
Inherits Sage.ObjectStore.PersistentObject
    Public Property Code As String = ""
    Public ReadOnly Property SalutationDBKey As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property Description As String = ""
    Public Property IsDefault As Object
End Class
Public Enum AnalysisCodeArea
    Customer = 0
    Supplier = 1
    SOPandINV = 2
    POPDocument = 3
    StockItem = 4
    BillOfMaterials = 5
    Nominal = 6
    StockTransaction = 7
    NotSet = 8
End Enum
Public Class AnalysisCodeMappingViews
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.Common.AnalysisCodeMappingView)
End Class
Public Class AnalysisCodeMappingView
Inherits Sage.ObjectStore.PersistentObject
    Public Property FriendlyClassName As Object
    Public Property Name As String = ""
    Public Property PropertyName As Object
    Public Property TransactionMode As Object
    Public Property AllowOvertype As Object
    Public Property AnalysisCodeObject As Object = New Sage.ObjectStore.DetailObject
End Class
Public Class AnalysisCodeValue
Inherits Sage.ObjectStore.PersistentObject
    Public Property IsDefault As Object
    Public Property Value As Object
End Class
Public Class IFileAttachmentMetadata
Inherits Sage.ObjectStore.PersistentObject
End Class
Public Class FileAttachmentMetadata
Inherits Sage.Accounting.Common.IFileAttachmentMetadata
    Public Sub New()
    End Sub
    Public Sub New(ParamArray args() As Object)
    Bag("Args") = args
    End Sub
End Class
Public Class Attachment
Inherits Sage.ObjectStore.PersistentObject
    Public Property Description As String = ""
    Public Property TargetURI As Object
End Class
End Namespace

Namespace Sage.Accounting.Contracts.TimesheetsAndExpenses
Public Enum ExpenseReceiptAttachedStatusEnum
    Yes = 0
    No = 1
End Enum
Public Enum TimeRecordStatusEnum
    Draft = 0
    Saved = 1
    Submitted = 2
    Authorised = 3
    Rejected = 4
    [Complete] = 5
End Enum
End Namespace

Namespace Sage.Accounting.Exceptions
Public Class DeleteLastBinException
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class StockLevelBelowZeroException
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class InsufficientFreeStockException
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class StockItemHoldingBelowMinimumLevelException
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class StockItemHoldingBelowReorderLevelException
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class StockItemHoldingExceedsMaximumException
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class StockItemHoldingInsufficientDUPEException
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class InsufficientFreeStockDUPEException
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class Ex20591Exception
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class IdenticalCreditDebitCodesException
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class NoItemsReturnedForRepairException
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class Ex20258Exception
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class Ex20257Exception
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class Ex10279Exception
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class Ex10280Exception
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class Ex20319Exception
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class Ex20320Exception
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class Ex21190Exception
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class Ex21478Exception
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class Ex20277Exception
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class Ex20278Exception
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class Ex20354Exception
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class SageLockViolationException
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class Ex20383Exception
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class Ex20245Exception
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class Ex70128Exception
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class Ex70105Exception
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class Ex70130Exception
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class Ex70148Exception
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class Ex70095Exception
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class Ex70114Exception
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class Ex70096Exception
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class Ex70100Exception
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class Ex70198Exception
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class Ex70102Exception
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class Ex70101Exception
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class Ex70104Exception
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class Ex70203Exception
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class Ex70186Exception
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Enum handleExceptionResponds
    TryAgain = 0
End Enum
Public Class StockItemHoldingInsufficientException
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class Ex20378Exception
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class Ex20355Exception
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class DeliveryDateIsInThePastException
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class PriceStructureHasNoLinkedCustomersException
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class PriceStructureStockItemFreeOfChargeException
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class Ex20934Exception
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class StockItemHasNoLocationException
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
End Namespace

Namespace Sage.Accounting.FixedAssets
Public Class FixedAssetItems
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.FixedAssets.FixedAssetItem)
End Class
Public Class FixedAssetItemsFactory
Inherits Sage.ObjectStore.FactoryBase(Of FixedAssetItemsFactory, Sage.Accounting.FixedAssets.FixedAssetItems)
End Class
Public Class FixedAssetItem
Inherits Sage.ObjectStore.PersistentObject
    Public Property AssetNumber As Object
    Public Property InitialValue As Object
    Public Property AcquiredDate As Object
    Public Property DepreciationType As Object
    Public Property BSDepreciationAccountDetails As Object
    Public Property PLDepreciationAccountDetails As Object
    Public Property ExpectedLife As Object
End Class
Public Class FixedAssetItemFactory
Inherits Sage.ObjectStore.FactoryBase(Of FixedAssetItemFactory, Sage.Accounting.FixedAssets.FixedAssetItem)
End Class
End Namespace

Namespace Sage.Accounting.NominalLedger
Public Partial Class NominalCode
Inherits Sage.ObjectStore.PersistentObject
    Public Property Reference As String = ""
    Public Property NominalAccountType As Object
    Public Property BatchTotalsOnly As Object
    Public Property NominalCategory As Object
    Public ReadOnly Property NLNominalAccount As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public ReadOnly Property NominalCode As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property Name As String = ""
    Public Property JournalsAllowed As Object
    Public Property ShowNominalCodeBalance As Object
    Public Property PeriodsToKeepTransactions As Object
    Public Property NominalLedger As Object = New Sage.ObjectStore.DetailObject
    Public Property NLAccountReportCategoryID As Object
End Class
Public Class NominalCodeFactory
Inherits Sage.ObjectStore.FactoryBase(Of NominalCodeFactory, Sage.Accounting.NominalLedger.NominalCode)
End Class
Public Class NominalCategory
Inherits Sage.ObjectStore.PersistentObject
    Public Property Code As String = ""
    Public Property Description As String = ""
    Public Property NominalReportingCategoryType As Object
    Public Property NominalReportingType As Object
    Public Property NLAccountReportCategory As Object
End Class
Public Class NominalCategoryFactory
Inherits Sage.ObjectStore.FactoryBase(Of NominalCategoryFactory, Sage.Accounting.NominalLedger.NominalCategory)
    Public Function FetchWithNominalCategoryCode(ParamArray a() As Object) As Sage.Accounting.NominalLedger.NominalCategory
    Return FetchWhere("NominalCategoryCode", a(0))
    End Function
End Class
Public Class NominalCodes
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.NominalLedger.NominalCode)
End Class
Public Class NominalSettlementJournalInstrumentItem
Inherits Sage.ObjectStore.PersistentObject
    Public Property NominalSpecification As Object
    Public Property GrossAmount As Object
    Public Property Narrative As String = ""
    Public Property TaxCode As Object
End Class
Public Partial Class PendingNominalBatchEntry
Inherits Sage.ObjectStore.PersistentObject
    Public Property BatchTitle As Object
    Public Property BatchDate As Object
    Public Property JournalType As Object
    Public Property BatchReferenceNo As Object
End Class
Public Class PendingNominalBatchEntryFactory
Inherits Sage.ObjectStore.FactoryBase(Of PendingNominalBatchEntryFactory, Sage.Accounting.NominalLedger.PendingNominalBatchEntry)
End Class
Public Class PendingNominalBatchEntryItem
Inherits Sage.ObjectStore.PersistentObject
    Public Property NominalSpecification As Object
    Public Property Narrative As String = ""
    Public Property DebitAmount As Object
    Public Property CreditAmount As Object
    Public Property TransactionAnalysisCode As Object
    Public Property TaxCode As Object
    Public Property TaxType As Object
    Public Property InstrumentDate As Object
End Class
Public Partial Class NominalManualJournalInstrument
Inherits Sage.ObjectStore.PersistentObject
    Public Property BatchReference As String = ""
    Public Property InstrumentItemNarrative As String = ""
    Public Property InstrumentDate As Object
    Public Property PostingReference As Object = New Sage.ObjectStore.DetailObject
End Class
Public Class NominalManualJournalInstrumentFactory
Inherits Sage.ObjectStore.FactoryBase(Of NominalManualJournalInstrumentFactory, Sage.Accounting.NominalLedger.NominalManualJournalInstrument)
End Class
Public Class NominalJournalInstrumentItem
Inherits Sage.ObjectStore.PersistentObject
    Public Property NominalSpecification As Object
    Public Property Narrative As String = ""
    Public Property TransactionAnalysisCode As Object
    Public Property DebitAmount As Object
    Public Property CreditAmount As Object
    Public Property TaxCode As Object
    Public Property TaxType As Object
End Class
Public Class NominalCodesFactory
Inherits Sage.ObjectStore.FactoryBase(Of NominalCodesFactory, Sage.Accounting.NominalLedger.NominalCodes)
End Class
Public Class ControlNominalCode
Inherits Sage.ObjectStore.PersistentObject
    Public Property NominalSpecification As Object
    Public Property [Type] As Object
End Class
Public Partial Class ControlNominalCodes
Inherits Sage.ObjectStore.PersistentObject
End Class
Public Class ControlNominalCodesFactory
Inherits Sage.ObjectStore.FactoryBase(Of ControlNominalCodesFactory, Sage.Accounting.NominalLedger.ControlNominalCodes)
End Class
Public Class NominalCategories
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.NominalLedger.NominalCategory)
End Class
Public Class NominalCategoriesFactory
Inherits Sage.ObjectStore.FactoryBase(Of NominalCategoriesFactory, Sage.Accounting.NominalLedger.NominalCategories)
End Class
Public Class NominalTransactionAnalysisCodes
Inherits Sage.ObjectStore.PersistentObject
    Public Property GetEnumerator As Object
End Class
Public Class NominalTransactionAnalysisCode
Inherits Sage.ObjectStore.PersistentObject
    Public Property Code As String = ""
    Public Property Description As String = ""
End Class
Public Class NominalTransactionAnalysisCodesFactory
Inherits Sage.ObjectStore.FactoryBase(Of NominalTransactionAnalysisCodesFactory, Sage.Accounting.NominalLedger.NominalTransactionAnalysisCodes)
End Class
Public Class NominalAccountEntryView
Inherits Sage.ObjectStore.PersistentObject
    Public Property AccountCostCentre As Object
    Public Property AccountDepartment As Object
    Public Property AccountNumber As String = ""
    Public Property GoodsValueInBaseCurrency As Object
    Public Property AccountName As String = ""
    Public Property Narrative As String = ""
End Class
End Namespace

Namespace Sage.Accounting.OrderProcessing
Public Enum DocumentStatusEnum
    [Live] = 0
    OnHold = 1
    [Complete] = 2
    Dispute = 3
    Cancel = 4
    Draft = 5
    [Printed] = 6
    EnumDocumentStatusLive = 7
    EnumDocumentStatusOnHold = 8
    EnumDocumentStatusComplete = 9
    EnumDocumentStatusDispute = 10
    EnumDocumentStatusCancelled = 11
    cprnPrinted = 12
    csDraft = 13
    csOnHold = 14
    csEnteredButNotYetApproved = 15
    csInDispute = 16
    csApproved = 17
    csCancelled = 18
End Enum
Public Enum LineTypeEnum
    EnumLineTypeStandard = 0
    EnumLineTypeFreeText = 1
    EnumLineTypeCharge = 2
    EnumLineTypeComment = 3
End Enum
End Namespace

Namespace Sage.Accounting.POP
Public Class POPManageStockItemsCoordinator
Inherits Sage.ObjectStore.PersistentObject
    Public Property SingleStockItem As Object
    Public Property ShowCompleted As Object
    Public Property DoArchived As Object
    ''' <summary>
    ''' Populate does nothing in this stub and returns Nothing, so OrderReturnItems and
    ''' ArchivedOrderReturnItems stay as they were; in Sage 200 the coordinator fills them for the
    ''' chosen stock item.
    ''' </summary>
    Public Function Populate(ParamArray a() As Object) As Object
    Return Nothing
    End Function
    Public Property OrderReturnItems As Object
    Public Property ArchivedOrderReturnItems As Object
End Class
Public Class POPOrderReturnItem
Inherits Sage.ObjectStore.PersistentObject
    Public Property DocumentType As Object
    Public Property DocumentStatus As Object
End Class
Public Enum POPDocumentTypeEnum
    Order = 0
End Enum
Public Class POPManageOrdersCoordinator
Inherits Sage.ObjectStore.PersistentObject
    Public Property ShowCompleted As Object
    Public Property DoArchived As Object
    Public Property DocumentDateFrom As Object
    Public Property DocumentDateTo As Object
    Public Property SingleSupplier As Object
    Public Property OrderReturnNoFrom As Object
    Public Property Items As Object
    Public Property ArchivedItems As Object
End Class
Public Class POPOrderItem
Inherits Sage.ObjectStore.PersistentObject
End Class
Public Partial Class POPOrderReturn
Inherits Sage.ObjectStore.PersistentObject
    Public Property DocumentDate As Object
    Public Property RequestedDeliveryDate As Object
    Public Property DocumentNo As String = ""
    Public Property DocumentStatus As Object
    Public Property Supplier As Sage.Accounting.PurchaseLedger.Supplier
    Public Property SettlementDiscPercent As Object
    Public Property SettlementDiscountDays As Object
    Public Property ExchangeRate As Object
    Public Property SupplierDocumentNo As String = ""
    Public Property Warehouse As Object
    Public Property DeliveryDirectFromSupplier As Object
    Public Property DirectDeliveryAddress As Object = New Sage.ObjectStore.DetailObject
    Private _SupplierDbKey As Object
    Public Property SupplierDbKey As Object
    Get
    Return KeyOr(_SupplierDbKey, "Supplier")
    End Get
    Set(v As Object)
    _SupplierDbKey = v
    End Set
    End Property
    Public ReadOnly Property POPOrderReturn As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property AuthorisationStatus As Object
    Private _WarehouseDbKey As Object
    Public Property WarehouseDbKey As Object
    Get
    Return KeyOr(_WarehouseDbKey, "Warehouse")
    End Get
    Set(v As Object)
    _WarehouseDbKey = v
    End Set
    End Property
    Public Property DefaultDeliveryAddress As Object = New Sage.ObjectStore.DetailObject
    Public Property DocumentDiscountPercent As Object
    Public Property AnalysisCode1 As String = ""
    Public Property AnalysisCode12 As String = ""
    Public Property AnalysisCode14 As String = ""
    Public Property AnalysisCode15 As String = ""
    Public Property AnalysisCode16 As String = ""
    Public Property AnalysisCode17 As String = ""
    Public Property AnalysisCode18 As String = ""
    Public Property AnalysisCode19 As String = ""
    Public Property AnalysisCode20 As String = ""
    Public Property AnalysisCode2 As String = ""
    Public Property AnalysisCode3 As String = ""
    Public Property AnalysisCode4 As String = ""
    Public Property AnalysisCode5 As String = ""
    Public Property AnalysisCode6 As String = ""
    Public Property AnalysisCode7 As String = ""
    Public Property AnalysisCode8 As String = ""
    Public Property AnalysisCode9 As String = ""
    Public Property AnalysisCode10 As String = ""
    Public Property AnalysisCode11 As String = ""
    Public Property AnalysisCode13 As String = ""
    Public Property SpareText1 As String = ""
    Public Property SpareText2 As String = ""
    Public Property SpareText3 As String = ""
    Public Property SpareBit1 As Object
    Public Property SpareBit2 As Object
    Public Property SpareBit3 As Object
    Public Property SpareNumber1 As Object
    Public Property SpareNumber2 As Object
    Public Property SpareNumber3 As Object
    Public Property SpareDate1 As Object
    Public Property SpareDate2 As Object
    Public Property SpareDate3 As Object
End Class
Public Class POPStandardItemLine
Inherits Sage.Accounting.POP.POPOrderReturnLine
End Class
Public Class POPFreeTextLine
Inherits Sage.Accounting.POP.POPOrderReturnLine
End Class
Public Class POPCommentLine
Inherits Sage.Accounting.POP.POPOrderReturnLine
End Class
Public Class POPAdditionalChargeLine
Inherits Sage.Accounting.POP.POPOrderReturnLine
End Class
Public Class POPOrderReturnLines
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.POP.POPOrderReturnLine)
End Class
Public Partial Class POPOrderReturnLine
Inherits Sage.Accounting.PersistentPOPOrderReturnLine
End Class
Public Class POPAdditionalCharge
Inherits Sage.ObjectStore.PersistentObject
    Public Property Name As String = ""
    Public Property TaxCode As Sage.Accounting.TaxModule.TaxCode = New Sage.Accounting.TaxModule.TaxCode
    Public Property NominalCodeDbKey As Object
    Public ReadOnly Property POPAdditionalCharge As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property ChargeValue As Object
End Class
Public Class POPOrders
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.POP.POPOrder)
End Class
Public Class POPOrder
Inherits Sage.Accounting.POP.POPOrderReturn
End Class
Public Enum POPAuthorisationStatusEnum
    EnumPOPAuthorisationStatusNotRequired = 0
    EnumPOPAuthorisationStatusNotAuthorised = 1
    EnumPOPAuthorisationStatusAuthorised = 2
    EnumPOPAuthorisationStatusQueried = 3
    EnumPOPAuthorisationStatusCancelled = 4
End Enum
Public Partial Class POPLedger
Inherits Sage.ObjectStore.PersistentObject
    Public Property Setting As Object = New Sage.ObjectStore.DetailObject
End Class
Public Class POPOrdReturnLineDelAddress
Inherits Sage.ObjectStore.PersistentObject
    Public Property DeliveryAddressType As Object
    Public Property Source As Object
    Public Property PostalName As String = ""
    Public Property AddressLine1 As String = ""
    Public Property AddressLine2 As String = ""
    Public Property AddressLine3 As String = ""
    Public Property AddressLine4 As String = ""
    Public Property City As String = ""
    Public Property County As String = ""
    Public Property PostCode As String = ""
    Public Property Country As Object
    Public Property Contact As String = ""
    Public Property EmailAddress As String = ""
    Public Property FaxNo As String = ""
    Public Property TelephoneNo As String = ""
End Class
Public Enum POPDeliveryAddressTypeEnum
    Other = 0
    Directly = 1
End Enum
Public Class POPOrderLineCoordinator
Inherits Sage.ObjectStore.PersistentObject
    Public Property Project As Object
    Public Property ProjectCostItem As Object
End Class
Public Class POPOrderLineCoordinatorFactory
Inherits Sage.ObjectStore.FactoryBase(Of POPOrderLineCoordinatorFactory, Sage.Accounting.POP.POPOrderLineCoordinator)
End Class
Public Class POPAdditionalCharges
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.POP.POPAdditionalCharge)
End Class
End Namespace

Namespace Sage.Accounting.POP.Views
Public Class POPArchivedOrderItemView
Inherits Sage.ObjectStore.PersistentObject
End Class
End Namespace

Namespace Sage.Accounting.People
Public Class Persons
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.People.Person)
End Class
Public Class PersonsFactory
Inherits Sage.ObjectStore.FactoryBase(Of PersonsFactory, Sage.Accounting.People.Persons)
End Class
Public Class Person
Inherits Sage.ObjectStore.PersistentObject
    Public Property TSPerson As Object
    Public Property SurnameForename As Object
End Class
Public Class HumanResources
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.People.HumanResource)
End Class
Public Class HumanResourcesFactory
Inherits Sage.ObjectStore.FactoryBase(Of HumanResourcesFactory, Sage.Accounting.People.HumanResources)
End Class
Public Class HumanResource
Inherits Sage.ObjectStore.PersistentObject
    Public Property WorksNumber As Object
    Public Property SurnameForename As Object
    Public Property PersonID As Object
    Public Property ChargeRates As Object
    Public Property CostRates As Object
End Class
Public Class PersonFactory
Inherits Sage.ObjectStore.FactoryBase(Of PersonFactory, Sage.Accounting.People.Person)
End Class
Public Class CostRateType
Inherits Sage.ObjectStore.PersistentObject
    Public Property Code As String = ""
    Public Property Description As String = ""
    Public ReadOnly Property CostRateTypeID As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
End Class
Public Class CostRateTypes
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.People.CostRateType)
End Class
Public Class CostRateTypesFactory
Inherits Sage.ObjectStore.FactoryBase(Of CostRateTypesFactory, Sage.Accounting.People.CostRateTypes)
End Class
Public Class ChargeRateType
Inherits Sage.ObjectStore.PersistentObject
    Public Property Code As String = ""
    Public Property Description As String = ""
    Public ReadOnly Property ChargeRateTypeID As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
End Class
Public Class ChargeRateTypes
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.People.ChargeRateType)
End Class
Public Class ChargeRateTypesFactory
Inherits Sage.ObjectStore.FactoryBase(Of ChargeRateTypesFactory, Sage.Accounting.People.ChargeRateTypes)
End Class
Public Class ChargeRates
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.People.ChargeRate)
End Class
Public Partial Class ChargeRate
Inherits Sage.Accounting.People.ResourceRate
End Class
Public Class CostRates
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.People.CostRate)
End Class
Public Partial Class CostRate
Inherits Sage.Accounting.People.ResourceRate
End Class
End Namespace

Namespace Sage.Accounting.PriceBook
Public Class OrderValueDiscount
Inherits Sage.ObjectStore.PersistentObject
    Public Property ValueDiscountBreaks As Object = New Sage.ObjectStore.DetailObject
    Public Property Currency As Object = New Sage.ObjectStore.DetailObject
    Public ReadOnly Property OrderValueDiscount As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property Name As String = ""
    Public Property Description As String = ""
    Private _CurrencyDbKey As Object
    Public Property CurrencyDbKey As Object
    Get
    Return KeyOr(_CurrencyDbKey, "Currency")
    End Get
    Set(v As Object)
    _CurrencyDbKey = v
    End Set
    End Property
End Class
Public Class OrderValueDiscounts
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.PriceBook.OrderValueDiscount)
End Class
Public Class ValueDiscountBreak
Inherits Sage.ObjectStore.PersistentObject
    Public Property ValueMoreThan As Object
    Public Property DiscountPercentValue As Object
    Public ReadOnly Property ValueDiscountBreak As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property OrderValueDiscountDbKey As Object
End Class
Public Class PriceBands
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.PriceBook.PriceBand)
End Class
Public Class PriceBand
Inherits Sage.ObjectStore.PersistentObject
    Public Property Name As String = ""
    Public Property Currency As Object
    ''' <summary>
    ''' CreateStockItemPrices ignores its arguments and returns Nothing here; no prices are made for
    ''' the band, as they are in Sage 200.
    ''' </summary>
    Public Function CreateStockItemPrices(ParamArray a() As Object) As Object
    Return Nothing
    End Function
    ''' <summary>
    ''' SetPrices changes no prices in this stub and always returns Nothing, unlike the Sage 200
    ''' method, which updates the band's prices.
    ''' </summary>
    Public Function SetPrices(ParamArray a() As Object) As Object
    Return Nothing
    End Function
    Public Property PriceBandType As Object
    Public Property Description As String = ""
    Public Property ActiveDateTimeFrom As Object
    Public Property ActiveDateTimeTo As Object
    Public ReadOnly Property PriceBand As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Private _CurrencyDbKey As Object
    Public Property CurrencyDbKey As Object
    Get
    Return KeyOr(_CurrencyDbKey, "Currency")
    End Get
    Set(v As Object)
    _CurrencyDbKey = v
    End Set
    End Property
    Public Property ThisIsTheStandardBand As Object
End Class
Public Enum NewSellingPriceTerms
    BasedOnOtherPriceBand = 0
End Enum
Public Class CustStockItemDiscounts
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.PriceBook.CustStockItemDiscount)
End Class
Public Class StockItemDiscount
Inherits Sage.ObjectStore.PersistentObject
    Public Property DiscountType As Object
    Public Property FlatRateUsed As Object
    Public Property FlatRateValuePercentage As Object
    Public Property FlatRateValue As Object
    Public Property QuantityBreaks As Object = New Sage.ObjectStore.DetailObject
    Public ReadOnly Property StockItemDiscount As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property Name As String = ""
    Public Property Currency As Object = New Sage.ObjectStore.DetailObject
    Private _StockItemDbKey As Object
    Public Property StockItemDbKey As Object
    Get
    Return KeyOr(_StockItemDbKey, "StockItem")
    End Get
    Set(v As Object)
    _StockItemDbKey = v
    End Set
    End Property
    Public Property StockItem As Sage.Accounting.Stock.StockItem
    Public Property StockItemUnit As Sage.Accounting.Stock.StockItemUnit
    Public Function AddCustomerGroup(ParamArray a() As Object) As Object
    Return Sage.Accounting.PriceBook.DiscountLinks.Link(Me, a(0))
    End Function
    Private _CurrencyDbKey As Object
    Public Property CurrencyDbKey As Object
    Get
    Return KeyOr(_CurrencyDbKey, "Currency")
    End Get
    Set(v As Object)
    _CurrencyDbKey = v
    End Set
    End Property
    Public Property CustomerDiscountGroups As Object
End Class
Public Enum DiscountTypeEnum
    Percentage = 0
    Value = 1
    ConvertValue = 2
    Special = 3
    Amount = 4
End Enum
Public Class StockItemQtyDiscBreak
Inherits Sage.ObjectStore.PersistentObject
    Public Property DiscountOrSurchargeType As Object
    Public Property QuantityMoreThan As Object
    Public Property DiscountValuePercentage As Object
    Public Property DiscountAmountValue As Object
    Public Property DiscountValue As Object
    Public Property StockItemDiscountDbKey As Object
    Public Property DiscountPercentValue As Object
    Public ReadOnly Property StockItemQtyDiscBreak As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
End Class
Public Enum DiscountOrSurchargeTypeEnum
    Surcharge = 0
    Discount = 1
    DiscountOfValue = 2
    NoDiscountOrSurcharge = 3
End Enum
Public Class ProductGroupDiscount
Inherits Sage.ObjectStore.PersistentObject
    Public Property DiscountType As Object
    Public Property FlatRateUsed As Object
    Public Property FlatRateValue As Object
    Public Property QuantityBreaks As Object = New Sage.ObjectStore.DetailObject
    Public ReadOnly Property ProductGroupDiscount As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property Name As String = ""
    Private _ProductGroupDbKey As Object
    Public Property ProductGroupDbKey As Object
    Get
    Return KeyOr(_ProductGroupDbKey, "ProductGroup")
    End Get
    Set(v As Object)
    _ProductGroupDbKey = v
    End Set
    End Property
    Public Property ProductGroup As Object
    Public Function AddCustomerGroup(ParamArray a() As Object) As Object
    Return Sage.Accounting.PriceBook.DiscountLinks.Link(Me, a(0))
    End Function
    Public Property CustomerDiscountGroups As Object
End Class
Public Class ProductGroupQtyDiscBreak
Inherits Sage.ObjectStore.PersistentObject
    Public Property DiscountOrSurchargeType As Object
    Public Property QuantityMoreThan As Object
    Public Property DiscountPercentValue As Object
    Public Property DiscountValue As Object
    Public Property ProductGroupDiscountDbKey As Object
    Public ReadOnly Property ProductGroupQtyDiscBreak As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
End Class
Public Class CustProdGroupDiscounts
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.PriceBook.CustProdGroupDiscount)
End Class
Public Class CustomerDiscountGroups
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.PriceBook.CustomerDiscountGroup)
End Class
Public Class CustomerDiscountGroup
Inherits Sage.Accounting.PersistentCustomerDiscountGroup
End Class
Public Class ProductGroupDiscounts
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.PriceBook.ProductGroupDiscount)
End Class
Public Class StockItemDiscounts
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.PriceBook.StockItemDiscount)
End Class
Public Class StockItemPrice
Inherits Sage.Accounting.PersistentStockItemPrice
End Class
Public Class StockItemPrices
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.PriceBook.StockItemPrice)
End Class
Public Class PriceProfile
Inherits Sage.ObjectStore.PersistentObject
    Public Property Price As Object
End Class
Public Class BestPricePicker
Inherits Sage.ObjectStore.PersistentObject
    Public Property Customer As Object
    Public Property StockItem As Object
    Public Property Quantity As Object
    Public Property StockUnitMultiple As Object
    Public Property PricingUnit As Object
    Public Property TradingUnitMultiple As Object
    Public Property TradingCurrency As Object
End Class
Public Class CustProdGroupDiscount
Inherits Sage.ObjectStore.PersistentObject
    Public ReadOnly Property CustProdGroupDiscount As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property CustomerDiscountGroupDbKey As Object
    Public Property Discount As Object = New Sage.ObjectStore.DetailObject
End Class
Public Class CustStockItemDiscount
Inherits Sage.ObjectStore.PersistentObject
    Public ReadOnly Property CustStockItemDiscount As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property CustomerDiscountGroupDbKey As Object
    Public Property StockItemDiscountDbKey As Object
    Public Property Discount As Object = New Sage.ObjectStore.DetailObject
End Class
Public Enum PriceBandTypeEnum
    Promotion = 0
End Enum
End Namespace

Namespace Sage.Accounting.ProjectCosting
Public Class PCCostItemFactory
Inherits Sage.ObjectStore.FactoryBase(Of PCCostItemFactory, Sage.Accounting.ProjectCosting.PCCostItem)
    Public Function FetchWithCode(ParamArray a() As Object) As Sage.Accounting.ProjectCosting.PCCostItem
    Return Fetch(CStr(a(0)))
    End Function
End Class
Public Class PCProjectItemInfoView
Inherits Sage.ObjectStore.PersistentObject
    Public Property PCProjectItemType As Object
    Public Property PCProjectItem As Sage.Accounting.ProjectCosting.PCProjectItem = New Sage.Accounting.ProjectCosting.PCProjectItem
    Public Property UniqueIdentity As Object
    Public Property Title As String = ""
    Public Property InstanceID As Object
    Private _PCProjectItemID As Object
    Public Property PCProjectItemID As Object
    Get
    Return KeyOr(_PCProjectItemID, "PCProjectItem")
    End Get
    Set(v As Object)
    _PCProjectItemID = v
    End Set
    End Property
    Public Property Code As String = ""
    Public Property PCProjectItemParentID As Object
    Public Property Sequence As Object
End Class
Public Class ProjectHierarchyTreeCoordinator
Inherits Sage.ObjectStore.PersistentObject
End Class
Public Enum PCProjectItemTypeEnum
    Project = 0
    Group = 1
    ProjectItem = 2
    pcSubProjectTemplate = 3
    pcProject = 0
    Department = 5
    Job = 0
    ProjectGroup = 1
    GroupingHeader = 8
    CostItem = 2
End Enum
Public Class PCItem
Inherits Sage.ObjectStore.PersistentObject
    Public Property ShowRevenueBudgets As Object
    Public Property ShowCostBudgets As Object
    Public Property BudgetCostQuantity As Object
    Public Property BudgetCostValue As Object
    Public Property BudgetRevenueQuantity As Object
    Public Property BudgetRevenueValue As Object
    Public Property ProjectAuthoriser As Object = New Sage.ObjectStore.DetailObject
    Public Property BillingContracts As Object
    Public Property PCProjectItemID As Object
    Public Property Title As String = ""
    Public Property Code As String = ""
    Public Property InstanceID As Object
    Public Property AnalysisFieldSelections As Object = New Sage.ObjectStore.DetailObject
    Public Property PCProjectItemParentID As Object
    Public Property DefaultExpenseNominalCode As Object = New Sage.ObjectStore.DetailObject
    Public Property ShowCostUnits As Object
    Public Property UnitCost As Object
    Public Property CostPCUnitOfMeasureID As Object
    Public Property UpliftRatePercentage As Object
    Public Property ShowDefaultCostNominalCode As Object
    Public Property ShowDefaultRevenueNominalCode As Object
    Public Property DefaultRevenueNominalCode As Object = New Sage.ObjectStore.DetailObject
    Public Property ShowDefaultWIPNominalCode As Object
    Public Property DefaultWIPNominalCode As Object = New Sage.ObjectStore.DetailObject
    Public Property PCCostItemID As Object
    Private _PCProjectStatusID As Object
    Public Property PCProjectStatusID As Object
    Get
    Return KeyOr(_PCProjectStatusID, "PCProjectStatus")
    End Get
    Set(v As Object)
    _PCProjectStatusID = v
    End Set
    End Property
    Public Property Description As String = ""
    Public Property PercentageComplete As Object
    Public Property ShowTimeAndMaterialsPricingInfo As Object
    Public Property TimesheetPricingRuleID As Object
    Public Property StockIssuesPricingRuleID As Object
    Public Property OtherCostsPricingRuleID As Object
    Public Property OverrideSubItemCostBudgets As Object
    Public Property OverrideSubItemRevenueBudgets As Object
    Public Property AnalyseBudgetsByTradingPeriod As Object
    Public Property PCProjectStatus As Sage.Accounting.ProjectCosting.PCProjectStatus = New Sage.Accounting.ProjectCosting.PCProjectStatus
    Private _PCProjectItemTypeID As Object
    Public Property PCProjectItemTypeID As Object
    Get
    Return KeyOr(_PCProjectItemTypeID, "PCProjectItemType")
    End Get
    Set(v As Object)
    _PCProjectItemTypeID = v
    End Set
    End Property
    Public Property ShowPercentageComplete As Object
    Public Property StatusNarrative As Object
    Public Property Attachments As Object = New Sage.ObjectStore.DetailObject
    Public Property PCProjectItemType As Object
    Public Property UniqueIdentity As Object
End Class
Public Class PCCostItem
Inherits Sage.ObjectStore.PersistentObject
    Public Property Code As String = ""
    Public Property PCCostItemTypeBO As Object = New Sage.ObjectStore.DetailObject
    Public Property CostPCUnitOfMeasureBO As Object = New Sage.ObjectStore.DetailObject
    Public Property TimesheetPricingRuleID As Object
    Public Property StockIssuesPricingRuleID As Object
    Public Property OtherCostsPricingRuleID As Object
    Public Property AvailableForSelection As Object
    Public Property ShowDefaultCostNominalCode As Object
    Public Property DefaultExpenseNominalCode As Object = New Sage.ObjectStore.DetailObject
    Public Property ShowDefaultRevenueNominalCode As Object
    Public Property DefaultRevenueNominalCode As Object = New Sage.ObjectStore.DetailObject
    Public Property ShowDefaultWIPNominalCode As Object
    Public Property DefaultWIPNominalCode As Object = New Sage.ObjectStore.DetailObject
    Public Property Title As String = ""
    Public Property ShowRevenueBudgets As Object
    Public Property Description As String = ""
    Public Property BudgetCostQuantity As Object
    Public Property BudgetCostValue As Object
    Public Property BudgetRevenueQuantity As Object
    Public Property BudgetRevenueValue As Object
    Public Property ShowCostBudgets As Object
    Public Property ShowCostUnits As Object
    Public Property UnitCost As Object
    Public Property UpliftRatePercentage As Object
    Public Property AnalysisFieldSelections As Object
    Private _PCCostItemTypeID As Object
    Public Property PCCostItemTypeID As Object
    Get
    Return KeyOr(_PCCostItemTypeID, "PCCostItemTypeBO")
    End Get
    Set(v As Object)
    _PCCostItemTypeID = v
    End Set
    End Property
    Private _CostPCUnitOfMeasureID As Object
    Public Property CostPCUnitOfMeasureID As Object
    Get
    Return KeyOr(_CostPCUnitOfMeasureID, "CostPCUnitOfMeasureBO")
    End Get
    Set(v As Object)
    _CostPCUnitOfMeasureID = v
    End Set
    End Property
End Class
Public Class PCProject
Inherits Sage.Accounting.ProjectCosting.PCProjectItem
End Class
Public Enum CostRevenueTypeEnum
    CostAndRevenue = 0
    [None] = 1
    CostOnly = 2
    RevenueOnly = 3
End Enum
Public Class PCProjectCostItem
Inherits Sage.Accounting.ProjectCosting.PCProjectItem
End Class
Public Class PCCostGroup
Inherits Sage.ObjectStore.PersistentObject
    Public ReadOnly Property PCCostGroupID As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property Title As String = ""
    Public Property Description As String = ""
    Public Property ShowCostBudgets As Object
    Public Property BudgetCostQuantity As Object
    Public Property BudgetCostValue As Object
    Public Property ShowRevenueBudgets As Object
    Public Property BudgetRevenueQuantity As Object
    Public Property BudgetRevenueValue As Object
    Public Property AnalysisFieldSelections As Object
    Public Property AvailableForSelection As Object
    Public Property Code As String = ""
    Public Property PCGroupingLevelID As Object
End Class
Public Class PCProjectCostItemFactory
Inherits Sage.ObjectStore.FactoryBase(Of PCProjectCostItemFactory, Sage.Accounting.ProjectCosting.PCProjectCostItem)
End Class
Public Class PCProjectStockMovement
Inherits Sage.ObjectStore.PersistentObject
End Class
Public Class PCProjectStockMovementFactory
Inherits Sage.ObjectStore.FactoryBase(Of PCProjectStockMovementFactory, Sage.Accounting.ProjectCosting.PCProjectStockMovement)
End Class
Public Class PCProjectSalesInvoiceAnalysisCoordinator
Inherits Sage.ObjectStore.PersistentObject
    Public Property UseDetails As Object
    Public Property TransactionAnalysisHeading As Object
    Public Property ProjectAnalysisItems As Object = New Sage.ObjectStore.DetailObject
End Class
Public Class PCProjectSalesInvoiceAnalysisCoordinatorFactory
Inherits Sage.ObjectStore.FactoryBase(Of PCProjectSalesInvoiceAnalysisCoordinatorFactory, Sage.Accounting.ProjectCosting.PCProjectSalesInvoiceAnalysisCoordinator)
End Class
Public Class PCProjectRevenueAnalysisItem
Inherits Sage.ObjectStore.PersistentObject
    Public Property Project As Object
    Public Property ProjectCostItem As Object
    Public Property NominalSpecification As Object
    Public Property TaxCode As Object
    Public Property Narrative As String = ""
    Public Property Quantity As Object
    Public Property GoodsValue As Object
    Public Property TaxAmount As Object
End Class
Public Class PCProjectItem
Inherits Sage.Accounting.ProjectCosting.PCItem
End Class
Public Class PCProjectFactory
Inherits Sage.ObjectStore.FactoryBase(Of PCProjectFactory, Sage.Accounting.ProjectCosting.PCProject)
End Class
Public Class PCProjectSalesCreditNoteAnalysisCoordinator
Inherits Sage.ObjectStore.PersistentObject
    Public Property UseDetails As Object
    Public Property TransactionAnalysisHeading As Object
    Public Property ProjectAnalysisItems As Object = New Sage.ObjectStore.DetailObject
End Class
Public Class PCProjectSalesCreditNoteAnalysisCoordinatorFactory
Inherits Sage.ObjectStore.FactoryBase(Of PCProjectSalesCreditNoteAnalysisCoordinatorFactory, Sage.Accounting.ProjectCosting.PCProjectSalesCreditNoteAnalysisCoordinator)
End Class
Public Class ProjectHierarchyTreeCoordinatorFactory
Inherits Sage.ObjectStore.FactoryBase(Of ProjectHierarchyTreeCoordinatorFactory, Sage.Accounting.ProjectCosting.ProjectHierarchyTreeCoordinator)
End Class
Public Class PCProjectTreeFactory
Inherits Sage.ObjectStore.FactoryBase(Of PCProjectTreeFactory, Sage.Accounting.ProjectCosting.PCProjectTree)
End Class
Public Class PCProjectStatus
Inherits Sage.ObjectStore.PersistentObject
    Public Property Description As String = ""
    Public ReadOnly Property PCProjectStatusID As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property AllowCosts As Object
    Public Property AllowRevenue As Object
End Class
Public Class PCUnitOfMeasure
Inherits Sage.ObjectStore.PersistentObject
    Public ReadOnly Property PCUnitOfMeasureID As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property Name As String = ""
End Class
Public Class PCProjectTemplate
Inherits Sage.Accounting.ProjectCosting.PCProject
End Class
Public Class PCCostGroupFactory
Inherits Sage.ObjectStore.FactoryBase(Of PCCostGroupFactory, Sage.Accounting.ProjectCosting.PCCostGroup)
    Public Function FetchWithCode(ParamArray a() As Object) As Sage.Accounting.ProjectCosting.PCCostGroup
    Return Fetch(CStr(a(0)))
    End Function
End Class
Public Class PCProjectCostGroup
Inherits Sage.Accounting.ProjectCosting.PCProjectItem
End Class
Public Class PCProjectCostGroupFactory
Inherits Sage.ObjectStore.FactoryBase(Of PCProjectCostGroupFactory, Sage.Accounting.ProjectCosting.PCProjectCostGroup)
End Class
Public Class PCProjectLevels
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.ProjectCosting.PCProjectLevel)
End Class
Public Class PCProjectLevelsFactory
Inherits Sage.ObjectStore.FactoryBase(Of PCProjectLevelsFactory, Sage.Accounting.ProjectCosting.PCProjectLevels)
End Class
Public Class PCProjectLevel
Inherits Sage.ObjectStore.PersistentObject
End Class
Public Class PCAnalysisFieldSelections
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.ProjectCosting.PCAnalysisFieldSelection)
End Class
Public Class PCAnalysisFieldSelection
Inherits Sage.ObjectStore.PersistentObject
    Public Property MustSelectFromList As Object
    Public Property SelectionMustAlwaysBeMade As Object
    Public Property AnalysisFieldName As Object
    Public Property DefaultSelection As Object
    Public Property AnalysisFieldValue As Object = New Sage.ObjectStore.DetailObject
    Public Property AnalysisFieldType As Object
    Public Property AnalysisField As Object = New Sage.ObjectStore.DetailObject
    Public Property IgnoreAnalysisFieldValidation As Object
End Class
Public Enum PCAnalysisFieldTypeEnum
    pcaftCustomer = 0
    pcaftSupplier = 1
    pcaftResource = 2
    pcaftProduct = 3
    pcaftBoolean = 4
    pcaftDate = 5
    pcaftTime = 6
    pcaftText = 7
    pcaftNumeric = 8
End Enum
Public Class PCProjectItemFactory
Inherits Sage.ObjectStore.FactoryBase(Of PCProjectItemFactory, Sage.Accounting.ProjectCosting.PCProjectItem)
End Class
Public Class PCAnalysisFieldValues
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.ProjectCosting.PCAnalysisFieldValue)
End Class
Public Class PCAnalysisFieldValuesFactory
Inherits Sage.ObjectStore.FactoryBase(Of PCAnalysisFieldValuesFactory, Sage.Accounting.ProjectCosting.PCAnalysisFieldValues)
    Public Function FetchWithAnalysisFieldID(ParamArray a() As Object) As Sage.Accounting.ProjectCosting.PCAnalysisFieldValues
    Return FetchWhere("AnalysisFieldID", a(0))
    End Function
End Class
Public Class PCAnalysisFieldValue
Inherits Sage.ObjectStore.PersistentObject
    Public Property ValueAsText As Object
End Class
Public Class PCProjects
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.ProjectCosting.PCProject)
End Class
Public Class PCProjectCostOpeningBalance
Inherits Sage.Accounting.ProjectCosting.PCProjectItemAdjustmentCoordinator
End Class
Public Class PCProjectCostOpeningBalanceFactory
Inherits Sage.ObjectStore.FactoryBase(Of PCProjectCostOpeningBalanceFactory, Sage.Accounting.ProjectCosting.PCProjectCostOpeningBalance)
End Class
Public Class PCProjectItemAdjustmentCoordinator
Inherits Sage.ObjectStore.PersistentObject
    Public Property AdjustmentDate As Object
    Public Property Reference As String = ""
    Public Property SecondReference As Object
    Public Property UseJournalNumber As Object
    Public Property ProjectAdjustmentItems As Object = New Sage.ObjectStore.DetailObject
    Public Property JournalNumber As Object
End Class
Public Class PCProjectCostAdjustmentItems
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.ProjectCosting.PCProjectCostAdjustmentItem)
End Class
Public Class PCProjectCostAdjustmentItemsFactory
Inherits Sage.ObjectStore.FactoryBase(Of PCProjectCostAdjustmentItemsFactory, Sage.Accounting.ProjectCosting.PCProjectCostAdjustmentItems)
End Class
Public Class PCProjectRevenueOpeningBalance
Inherits Sage.Accounting.ProjectCosting.PCProjectItemAdjustmentCoordinator
End Class
Public Class PCProjectRevenueOpeningBalanceFactory
Inherits Sage.ObjectStore.FactoryBase(Of PCProjectRevenueOpeningBalanceFactory, Sage.Accounting.ProjectCosting.PCProjectRevenueOpeningBalance)
End Class
Public Class PCProjectRevenueAdjustmentItems
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.ProjectCosting.PCProjectRevenueAdjustmentItem)
End Class
Public Class PCProjectRevenueAdjustmentItemsFactory
Inherits Sage.ObjectStore.FactoryBase(Of PCProjectRevenueAdjustmentItemsFactory, Sage.Accounting.ProjectCosting.PCProjectRevenueAdjustmentItems)
End Class
Public Class PCProjectRevenueAdjustment
Inherits Sage.Accounting.ProjectCosting.PCProjectItemAdjustmentCoordinator
End Class
Public Class PCProjectRevenueAdjustmentFactory
Inherits Sage.ObjectStore.FactoryBase(Of PCProjectRevenueAdjustmentFactory, Sage.Accounting.ProjectCosting.PCProjectRevenueAdjustment)
End Class
Public Class PCProjectCostAdjustment
Inherits Sage.Accounting.ProjectCosting.PCProjectItemAdjustmentCoordinator
End Class
Public Class PCProjectCostAdjustmentFactory
Inherits Sage.ObjectStore.FactoryBase(Of PCProjectCostAdjustmentFactory, Sage.Accounting.ProjectCosting.PCProjectCostAdjustment)
End Class
Public Class PCProjectAdjustmentItem
Inherits Sage.ObjectStore.PersistentObject
    Public Property Project As Object
    Public Property ProjectCostItem As Object
    Public Property Narrative As String = ""
    Public Property TransactionDate As Object
    Public Property NominalSpecification As Object
    Public Property GoodsValue As Object
    ''' <summary>
    ''' CalculateRetainingGoodsValue computes nothing here and returns Nothing whatever the
    ''' arguments, so GoodsValue is left unchanged; in Sage 200 it works out a value.
    ''' </summary>
    Public Function CalculateRetainingGoodsValue(ParamArray a() As Object) As Object
    Return Nothing
    End Function
    Public Property Quantity As Object
    Public Property TaxCode As Object
    Public Property TaxValue As Object
End Class
Public Class PCCostRevenueSummaryViews
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.ProjectCosting.PCCostRevenueSummaryView)
End Class
Public Enum CostRevenueAnalysisEnum
    Costs = 0
    Revenues = 1
End Enum
Public Enum ProjectEnquiryGroupingEnum
    ItemWithinProject = 0
End Enum
Public Class PCCostRevenueSummaryView
Inherits Sage.ObjectStore.PersistentObject
    Public Property PCProjectItemID As Object
End Class
Public Class PCProjectRevenueAdjustmentItem
Inherits Sage.ObjectStore.PersistentObject
    Public Property Project As Object
    Public Property ProjectCostItem As Object
    Public Property Narrative As String = ""
    Public Property TransactionDate As Object
    Public Property NominalSpecification As Object
    Public Property GoodsValue As Object
    Public Property Quantity As Object
    Public Property TaxCode As Object
    Public Property TaxValue As Object
End Class
Public Class PCProjectRevenueAdjustmentItemFactory
Inherits Sage.ObjectStore.FactoryBase(Of PCProjectRevenueAdjustmentItemFactory, Sage.Accounting.ProjectCosting.PCProjectRevenueAdjustmentItem)
End Class
Public Class PCProjectCostAdjustmentItem
Inherits Sage.ObjectStore.PersistentObject
    Public Property Project As Object
    Public Property ProjectCostItem As Object
    Public Property Narrative As String = ""
    Public Property TransactionDate As Object
    Public Property NominalSpecification As Object
    Public Property GoodsValue As Object
    Public Property Quantity As Object
    Public Property CostRate As Object
    Public Property ChargeRate As Object
    Public Property TaxCode As Object
    Public Property TaxValue As Object
    Public Property OverheadUpliftRate As Object
    Public Property OverheadUpliftValue As Object
End Class
Public Class PCProjectCostAdjustmentItemFactory
Inherits Sage.ObjectStore.FactoryBase(Of PCProjectCostAdjustmentItemFactory, Sage.Accounting.ProjectCosting.PCProjectCostAdjustmentItem)
End Class
Public Class PCConfigurableTerms
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.ProjectCosting.PCConfigurableTerm)
End Class
Public Class PCConfigurableTermsFactory
Inherits Sage.ObjectStore.FactoryBase(Of PCConfigurableTermsFactory, Sage.Accounting.ProjectCosting.PCConfigurableTerms)
End Class
Public Class PCConfigurableTerm
Inherits Sage.ObjectStore.PersistentObject
    Public Property DefaultTerm As Object
    Public Property ConfiguredTerm As Object
End Class
Public Class PCTimeMaterialsPriceRules
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.ProjectCosting.PriceModifier)
End Class
Public Class PCTimeMaterialsPriceRulesFactory
Inherits Sage.ObjectStore.FactoryBase(Of PCTimeMaterialsPriceRulesFactory, Sage.Accounting.ProjectCosting.PCTimeMaterialsPriceRules)
End Class
Public Class PriceModifier
Inherits Sage.ObjectStore.PersistentObject
    Public Property RuleName As Object
    Public ReadOnly Property PriceModifierID As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
End Class
Public Class PCGroupingLevels
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.ProjectCosting.PCGroupingLevel)
End Class
Public Class PCGroupingLevelsFactory
Inherits Sage.ObjectStore.FactoryBase(Of PCGroupingLevelsFactory, Sage.Accounting.ProjectCosting.PCGroupingLevels)
End Class
Public Class PCGroupingLevel
Inherits Sage.ObjectStore.PersistentObject
    Public Property Title As String = ""
    Public ReadOnly Property PCGroupingLevelID As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
End Class
Public Class PCCostItemTypes
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.ProjectCosting.PCCostItemType)
End Class
Public Class PCCostItemTypesFactory
Inherits Sage.ObjectStore.FactoryBase(Of PCCostItemTypesFactory, Sage.Accounting.ProjectCosting.PCCostItemTypes)
End Class
Public Class PCCostItemType
Inherits Sage.ObjectStore.PersistentObject
    Public Property Title As String = ""
    Public ReadOnly Property PCCostItemTypeID As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property DefaultExpenseNominalCode As Object = New Sage.ObjectStore.DetailObject
    Public Property DefaultRevenueNominalCode As Object = New Sage.ObjectStore.DetailObject
    Public Property DefaultWIPNominalCode As Object = New Sage.ObjectStore.DetailObject
    Public Property DefaultCostPCUnitOfMeasureBO As Object
    Public Property StockIssuesPricingRuleID As Object
    Public Property TimesheetPricingRuleID As Object
    Public Property OtherCostsPricingRuleID As Object
End Class
Public Class PCUnitOfMeasures
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.ProjectCosting.PCUnitOfMeasure)
End Class
Public Class PCUnitOfMeasuresFactory
Inherits Sage.ObjectStore.FactoryBase(Of PCUnitOfMeasuresFactory, Sage.Accounting.ProjectCosting.PCUnitOfMeasures)
End Class
Public Class PCSetting
Inherits Sage.ObjectStore.PersistentObject
    Public Property AutoGenerateProjectCodes As Object
End Class
Public Class PCSettingFactory
Inherits Sage.ObjectStore.FactoryBase(Of PCSettingFactory, Sage.Accounting.ProjectCosting.PCSetting)
End Class
Public Class PCCostGroups
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.ProjectCosting.PCCostGroup)
End Class
Public Class PCCostGroupsFactory
Inherits Sage.ObjectStore.FactoryBase(Of PCCostGroupsFactory, Sage.Accounting.ProjectCosting.PCCostGroups)
End Class
Public Class PCCostItems
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.ProjectCosting.PCCostItem)
End Class
Public Class PCCostItemsFactory
Inherits Sage.ObjectStore.FactoryBase(Of PCCostItemsFactory, Sage.Accounting.ProjectCosting.PCCostItems)
End Class
Public Enum PCIntegrationOptionTypeEnum
    TimesheetJournal = 0
    StockIssues = 1
End Enum
Public Class PCProjectItemAttachments
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.ProjectCosting.PCProjectItemAttachment)
End Class
Public Class PCProjectItemAttachmentsFactory
Inherits Sage.ObjectStore.FactoryBase(Of PCProjectItemAttachmentsFactory, Sage.Accounting.ProjectCosting.PCProjectItemAttachments)
End Class
Public Class PCProjectItemAttachment
Inherits Sage.ObjectStore.PersistentObject
    Public Property Description As String = ""
End Class
Public Enum PCProjectArchiveStatusEnum
    Active = 0
End Enum
Public Class PCProjectTemplates
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.ProjectCosting.PCProjectTemplate)
End Class
Public Class PCProjectTemplatesFactory
Inherits Sage.ObjectStore.FactoryBase(Of PCProjectTemplatesFactory, Sage.Accounting.ProjectCosting.PCProjectTemplates)
End Class
Public Class PCProjectStatuses
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.ProjectCosting.PCProjectStatus)
End Class
Public Class PCProjectStatusesFactory
Inherits Sage.ObjectStore.FactoryBase(Of PCProjectStatusesFactory, Sage.Accounting.ProjectCosting.PCProjectStatuses)
End Class
Public Class PCProjectsFactory
Inherits Sage.ObjectStore.FactoryBase(Of PCProjectsFactory, Sage.Accounting.ProjectCosting.PCProjects)
End Class
Public Class PCProjectTree
Inherits Sage.ObjectStore.PersistentObject
End Class
End Namespace

Namespace Sage.Accounting.ProjectCosting.Billing
Public Class BillingContract
Inherits Sage.ObjectStore.PersistentObject
    Public Property Customer As Object = New Sage.ObjectStore.DetailObject
    Public Property Quantity As Object
    Public Property UnitPrice As Object
    Public Property UnitOfMeasure As Object = New Sage.ObjectStore.DetailObject
    Public Property PriceQuoted As Object
    Public Property SalesOrderNumber As Object
    Public Property Project As Object
End Class
Public Class BillingContractFactory
Inherits Sage.ObjectStore.FactoryBase(Of BillingContractFactory, Sage.Accounting.ProjectCosting.Billing.BillingContract)
End Class
End Namespace

Namespace Sage.Accounting.ProjectCosting.Integration
Public Class ProjectIssueCoordinator
Inherits Sage.ObjectStore.PersistentObject
    Public Property CostItem As Object
    Public Property StockActivity As Object
End Class
Public Class ProjectIssueCoordinatorFactory
Inherits Sage.ObjectStore.FactoryBase(Of ProjectIssueCoordinatorFactory, Sage.Accounting.ProjectCosting.Integration.ProjectIssueCoordinator)
End Class
Public Class PCProjectPurchaseInvoiceAnalysisCoordinator
Inherits Sage.ObjectStore.PersistentObject
    Public Property UseDetails As Object
    Public Property TransactionAnalysisHeading As Object
    Public Property ProjectAnalysisItems As Object = New Sage.ObjectStore.DetailObject
End Class
Public Class PCProjectPurchaseInvoiceAnalysisCoordinatorFactory
Inherits Sage.ObjectStore.FactoryBase(Of PCProjectPurchaseInvoiceAnalysisCoordinatorFactory, Sage.Accounting.ProjectCosting.Integration.PCProjectPurchaseInvoiceAnalysisCoordinator)
End Class
Public Class PCProjectCostAnalysisItem
Inherits Sage.ObjectStore.PersistentObject
    Public Property Project As Object
    Public Property ProjectCostItem As Object
    Public Property NominalSpecification As Object
    Public Property TaxCode As Object
    Public Property Narrative As String = ""
    Public Property Quantity As Object
    Public Property GoodsValue As Object
    Public Property TaxAmount As Object
End Class
Public Class PCProjectPurchaseCreditNoteAnalysisCoordinator
Inherits Sage.ObjectStore.PersistentObject
    Public Property UseDetails As Object
    Public Property TransactionAnalysisHeading As Object
    Public Property ProjectAnalysisItems As Object = New Sage.ObjectStore.DetailObject
End Class
Public Class PCProjectPurchaseCreditNoteAnalysisCoordinatorFactory
Inherits Sage.ObjectStore.FactoryBase(Of PCProjectPurchaseCreditNoteAnalysisCoordinatorFactory, Sage.Accounting.ProjectCosting.Integration.PCProjectPurchaseCreditNoteAnalysisCoordinator)
End Class
End Namespace

Namespace Sage.Accounting.ProjectCosting.Views
Public Class PCProjectCostItemViews
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.ProjectCosting.Views.PCProjectCostItemView)
    Public Sub New()
    End Sub
    Public Sub New(ParamArray args() As Object)
    MyBase.New(args)
    End Sub
End Class
Public Class PCProjectCostItemView
Inherits Sage.ObjectStore.PersistentObject
    Public Property PCProjectItemParentID As Object
    Public Property Code As String = ""
    Public Property Description As String = ""
End Class
Public Class PCProjectStatusViews
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.ProjectCosting.Views.PCProjectStatusView)
End Class
Public Class PCProjectStatusView
Inherits Sage.ObjectStore.PersistentObject
    Public Property Code As String = ""
    Public Property Title As String = ""
    Public Property PCProjectItemID As Object
    Public Property PCProjectItemTypeID As Object
End Class
Public Class PCProjectCostAndGroupItemViews
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.ProjectCosting.Views.PCProjectCostAndGroupItemView)
    Public Sub New()
    End Sub
    Public Sub New(ParamArray args() As Object)
    MyBase.New(args)
    End Sub
End Class
Public Class PCProjectCostAndGroupItemView
Inherits Sage.ObjectStore.PersistentObject
    Public Property PCProjectItemTypeID As Object
    Public Property PCProjectItemID As Object
    Public Property ProjectItem As Object = New Sage.ObjectStore.DetailObject
    Public Property PCProjectItemParentID As Object
    Public Property Description As String = ""
    Public Property Code As String = ""
    Public Property Title As String = ""
End Class
End Namespace

Namespace Sage.Accounting.PurchaseLedger
Public Class Supplier
Inherits Sage.Accounting.TradeLedger.Trader
End Class
Public Class SupplierFactory
Inherits Sage.ObjectStore.FactoryBase(Of SupplierFactory, Sage.Accounting.PurchaseLedger.Supplier)
End Class
Public Class Suppliers
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.PurchaseLedger.Supplier)
End Class
Public Class SuppliersFactory
Inherits Sage.ObjectStore.FactoryBase(Of SuppliersFactory, Sage.Accounting.PurchaseLedger.Suppliers)
End Class
Public Class SupplierContact
Inherits Sage.ObjectStore.PersistentObject
    Public ReadOnly Property PLSupplierContactDbKey As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property IsDefaultContact As Object
    Public Property Salutation As Object
    Public Property FirstName As Object
    Public Property MiddleName As Object
    Public Property LastName As Object
    Public Property DefaultTelephone As Object = New Sage.ObjectStore.DetailObject
    Public Property DefaultFax As Object = New Sage.ObjectStore.DetailObject
    Public Property DefaultMobile As Object = New Sage.ObjectStore.DetailObject
    Public Property DefaultEmail As Object = New Sage.ObjectStore.DetailObject
    Public Property DefaultWebsite As Object = New Sage.ObjectStore.DetailObject
    Public Property ContactName As Object
    Public Property ContactAddress As Object = New Sage.ObjectStore.DetailObject
    Public Property ContactRoles As Object = New Sage.ObjectStore.DetailObject
    Public Property Telephones As Object = New Sage.ObjectStore.DetailObject
    Public Property Mobiles As Object = New Sage.ObjectStore.DetailObject
    Public Property Faxes As Object = New Sage.ObjectStore.DetailObject
    Public Property Websites As Object = New Sage.ObjectStore.DetailObject
    Public Property Emails As Object = New Sage.ObjectStore.DetailObject
    Private _SalutationDbKey As Object
    Public Property SalutationDbKey As Object
    Get
    Return KeyOr(_SalutationDbKey, "Salutation")
    End Get
    Set(v As Object)
    _SalutationDbKey = v
    End Set
    End Property
End Class
Public Class PurchaseLedger
Inherits Sage.ObjectStore.PersistentObject
    Public Property GenerateAccountReference As Object
    Public Property EarlySettlementDiscountDays As Object
    Public Property EarlySettlementDiscountPercent As Object
    Public Property DefaultTermsAgreed As Object
    Public Property CalendarMonthsToKeepTransactions As Object
    Public Property DefaultPaymentTermsBasis As Object
    Public Property AuthorisationAmount As Object
    Public Property NextAccountNumber As Object
    Public Property OrganisationTaxTerms As Object = New Sage.ObjectStore.DetailObject
End Class
Public Class SupplierContactRole
Inherits Sage.ObjectStore.PersistentObject
    Public Property ContactRoleDbKey As Object
    Public Property IsPreferredContact As Object
End Class
Public Class SupplierContactValues
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.PurchaseLedger.SupplierContactValue)
End Class
Public Class SupplierContactValue
Inherits Sage.ObjectStore.PersistentObject
    Public Property IsPreferredValue As Object
    Public Property PLSupplierContactValueDbKey As Object
    Public Property ValueAreaCode As Object
    Public Property ValueCountryCode As Object
    Public Property ValueSubscriberNumber As Object
    Public Property Value As Object
End Class
Public Class SupplierContacts
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.PurchaseLedger.SupplierContact)
End Class
Public Class SupplierContactsFactory
Inherits Sage.ObjectStore.FactoryBase(Of SupplierContactsFactory, Sage.Accounting.PurchaseLedger.SupplierContacts)
End Class
Public Class SupplierContactViews
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.PurchaseLedger.SupplierContactView)
End Class
Public Class SupplierContactViewsFactory
Inherits Sage.ObjectStore.FactoryBase(Of SupplierContactViewsFactory, Sage.Accounting.PurchaseLedger.SupplierContactViews)
    Public Function FetchWithSupplier(ParamArray a() As Object) As Sage.Accounting.PurchaseLedger.SupplierContactViews
    Dim v As New Sage.Accounting.PurchaseLedger.SupplierContactViews : v.Query.Filters.Add(New Sage.ObjectStore.Filter("Supplier", a(0))) : Return v
    End Function
End Class
Public Class SupplierContactView
Inherits Sage.ObjectStore.PersistentObject
    Public Property ContactRoleName As Object
    Public Property DefaultEmail As Object
End Class
Public Class PurchaseLedgerFactory
Inherits Sage.ObjectStore.FactoryBase(Of PurchaseLedgerFactory, Sage.Accounting.PurchaseLedger.PurchaseLedger)
End Class
Public Class PaymentGroup
Inherits Sage.ObjectStore.PersistentObject
    Public Property Description As String = ""
    Public Property Code As String = ""
End Class
Public Class PaymentGroups
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.PurchaseLedger.PaymentGroup)
End Class
Public Class PaymentGroupsFactory
Inherits Sage.ObjectStore.FactoryBase(Of PaymentGroupsFactory, Sage.Accounting.PurchaseLedger.PaymentGroups)
End Class
End Namespace

Namespace Sage.Accounting.SOP
Public Class SOPManageStockItemsCoordinator
Inherits Sage.ObjectStore.PersistentObject
    Public Property SingleStockItem As Object
    Public Property ShowCompleted As Object
    Public Property DoArchived As Object
    ''' <summary>
    ''' As on the POP coordinator, Populate here fills neither OrderReturnItems nor
    ''' ArchivedOrderReturnItems and returns Nothing; the Sage 200 coordinator loads them for the
    ''' chosen stock item.
    ''' </summary>
    Public Function Populate(ParamArray a() As Object) As Object
    Return Nothing
    End Function
    Public Property OrderReturnItems As Object
    Public Property ArchivedOrderReturnItems As Object
End Class
Public Class SOPOrderReturnItem
Inherits Sage.ObjectStore.PersistentObject
    Public Property DocumentType As Object
    Public Property DocumentStatus As Object
End Class
Public Enum SOPDocumentTypeEnum
    Order = 0
    CreditNote = 1
    Invoice = 2
    ProForma = 3
    Quote = 4
    Repeat = 5
    Returns = 6
    TaxCreditNote = 7
    TaxInvoice = 8
    TOrder = 9
End Enum
Public Class SOPOrderItem
Inherits Sage.Accounting.SOP.Views.SOPOrderItemView
End Class
Public Partial Class SOPManageOrdersCoordinator
Inherits Sage.ObjectStore.PersistentObject
    Public Property ShowCompleted As Object
    Public Property DoArchived As Object
    Public Property DocumentDateFrom As Object
    Public Property DocumentDateTo As Object
    Public Property SingleCustomer As Object
    Public Property OrderReturnNoFrom As Object
    Public Property SingleCustomerOrderNo As Object
End Class
Public Partial Class SOPManageInvoiceCreditCoordinator
Inherits Sage.ObjectStore.PersistentObject
    Public Property DocumentStatusFilter As Object = New Sage.ObjectStore.DetailObject
    Public Property DocumentDateFrom As Object
    Public Property DocumentDateTo As Object
    Public Property SingleCustomer As Object
    Public Property DocumentNoFrom As Object
    Public Property DocumentNoTo As Object
    Public Property CustomerDocumentNo As String = ""
End Class
Public Partial Class SOPInvoiceCredit
Inherits Sage.Accounting.SOP.SOPDocument
    Public Property InvoiceCreditType As Object
    Public Property CustomerDocumentNo As String = ""
    Public Property InvoicedNetValue As Object
    Public Property ExchangeRate As Object
    Public Property PaymentValue As Object
    Public Property PaymentReference As Object
    Public Property PaymentNominalAccountRef As Object
    Public Property ArePricesTaxInclusive As Object
    Public Property SOPInvCredDelAddress As Object = New Sage.ObjectStore.DetailObject
    Public Property DocumentDiscountValue As Object
    Public Property DocumentDiscountPercent As Object
    Public Property SOPInvCredAddress As Object = New Sage.ObjectStore.DetailObject
    Public Property AnalysisCode1 As String = ""
    Public Property AnalysisCode2 As String = ""
    Public Property AnalysisCode3 As String = ""
    Public Property AnalysisCode4 As String = ""
    Public Property AnalysisCode5 As String = ""
    Public Property AnalysisCode6 As String = ""
    Public Property AnalysisCode7 As String = ""
    Public Property AnalysisCode8 As String = ""
    Public Property AnalysisCode9 As String = ""
    Public Property AnalysisCode10 As String = ""
    Public Property AnalysisCode11 As String = ""
    Public Property AnalysisCode12 As String = ""
    Public Property AnalysisCode13 As String = ""
    Public Property AnalysisCode14 As String = ""
    Public Property AnalysisCode15 As String = ""
    Public Property AnalysisCode16 As String = ""
    Public Property AnalysisCode17 As String = ""
    Public Property AnalysisCode18 As String = ""
    Public Property AnalysisCode19 As String = ""
    Public Property AnalysisCode20 As String = ""
    Public Property Currency As Object
    Public Property CustomerType As Object
    Public Property DiscountOrSurchargeType As Object
    Public Property DocumentDiscountPercentValue As Object
    Public Property ExternalReference As String = ""
    Public Property Priority As Object
    Public Property PromisedDeliveryDate As Object
    Public Property RequestedDeliveryDate As Object
    Public Property SettlementDiscountDays As Object
    Public Property SettlementDiscPercent As Object
    Public Property SpareBit1 As Object
    Public Property SpareBit2 As Object
    Public Property SpareBit3 As Object
    Public Property SpareDate1 As Object
    Public Property SpareDate2 As Object
    Public Property SpareDate3 As Object
    Public Property SpareNumber1 As Object
    Public Property SpareNumber2 As Object
    Public Property SpareNumber3 As Object
    Public Property SpareText1 As String = ""
    Public Property SpareText2 As String = ""
    Public Property SpareText3 As String = ""
    Public Property UseInvoiceAddress As Object
    Public Property Warehouse As Object
    Public Property DocumentDueDate As Object
    Public Property DueDate As Object
    Public Property InstrumentDate As Object
    Public Property InstrumentNo As String = ""
    Public Property SecondReferenceNo As String = ""
    Public Property Supplier As Object
    Private _CurrencyDbKey As Object
    Public Property CurrencyDbKey As Object
    Get
    Return KeyOr(_CurrencyDbKey, "Currency")
    End Get
    Set(v As Object)
    _CurrencyDbKey = v
    End Set
    End Property
    Public Property PaymentMethodDbKey As Object
    Private _WarehouseDbKey As Object
    Public Property WarehouseDbKey As Object
    Get
    Return KeyOr(_WarehouseDbKey, "Warehouse")
    End Get
    Set(v As Object)
    _WarehouseDbKey = v
    End Set
    End Property
    Public Property SOPDocDelAddress As Object = New Sage.ObjectStore.DetailObject
    Public Property CashAcctInvoiceAddress As Object = New Sage.ObjectStore.DetailObject
End Class
Public Enum SOPInvoiceCreditTypeEnum
    Credit = 0
    Invoice = 1
End Enum
Public Partial Class SOPManageProformasCoordinator
Inherits Sage.ObjectStore.PersistentObject
    Public Property ShowLive As Object
    Public Property ShowComplete As Object
    Public Property DocumentDateFrom As Object
    Public Property DocumentDateTo As Object
    Public Property SingleCustomer As Object
    Public Property ProformaNoFrom As Object
    Public Property ProformaNoTo As Object
    Public Property SingleCustomerOrderNo As Object
End Class
Public Class SOPProformaItem
Inherits Sage.ObjectStore.PersistentObject
    Public Property DocumentStatus As Object
    Public Property DocumentNo As Object
    Public Property DocumentDate As Object
    Public Property DocumentType As Object
    Public Property AccountReference As String = ""
    Public Property AccountName As String = ""
    Public Property TraderRefNo As String = ""
    Public Property DocumentValue As Object
    Public Property CurrencySymbol As Object
    Public Property ReadyForInvoicePrint As Object
End Class
Public Class SOPQuoteItem
Inherits Sage.ObjectStore.PersistentObject
    Public Property DocumentStatus As Object
    Public Property DocumentNo As Object
    Public Property DocumentDate As Object
    Public Property DocumentType As Object
    Public Property AccountReference As String = ""
    Public Property AccountName As String = ""
    Public Property TraderRefNo As String = ""
    Public Property CurrencySymbol As Object
    Public Property DocumentValue As Object
    Public Property ReadyForInvoicePrint As Object
End Class
Public Partial Class SOPManageQuotesCoordinator
Inherits Sage.ObjectStore.PersistentObject
    Public Property ShowLive As Object
    Public Property ShowComplete As Object
    Public Property DocumentDateFrom As Object
    Public Property DocumentDateTo As Object
    Public Property SingleCustomer As Object
    Public Property QuotationNoFrom As Object
    Public Property QuotationNoTo As Object
    Public Property SingleCustomerOrderNo As Object
End Class
Public Class SOPOrderReturn
Inherits Sage.Accounting.SOP.SOPDocument
End Class
Public Class SOPStandardItemLine
Inherits Sage.Accounting.SOP.SOPInvoiceCreditLine
End Class
Public Class SOPFreeTextLine
Inherits Sage.Accounting.SOP.SOPInvoiceCreditLine
End Class
Public Class SOPCommentLine
Inherits Sage.Accounting.SOP.SOPInvoiceCreditLine
End Class
Public Class SOPAdditionalChargeLine
Inherits Sage.Accounting.SOP.SOPInvoiceCreditLine
End Class
Public Class SOPInvoiceCredits
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.SOP.SOPInvoiceCredit)
End Class
Public Class SOPOrderReturnLines
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.SOP.SOPOrderReturnLine)
End Class
Public Partial Class SOPOrderReturnLine
Inherits Sage.Accounting.NominalSpecLine
    Public Property IsLineDeletable As Object
    ''' <summary>
    ''' CancelLine on a sales line is a no-op in this stub that returns Nothing for any arguments;
    ''' in Sage 200 the call acts on the line.
    ''' </summary>
    Public Function CancelLine(ParamArray a() As Object) As Object
    Return Nothing
    End Function
    Public Property LineType As Object
    Public Property ItemCode As String = ""
    Public Property ItemDescription As String = ""
    Public Property LineQuantity As Object
    Public Property UnitSellingPrice As Object
    Public Property LineTaxValue As Object
    Public Property LineTotalValue As Object
    Public Property AllocatedQuantity As Object
    Public Property AnalysisCode1 As String = ""
    Public Property AnalysisCode2 As String = ""
    Public Property AnalysisCode3 As String = ""
    Public Property AnalysisCode4 As String = ""
    Public Property AnalysisCode5 As String = ""
    Public Property AnalysisCode6 As String = ""
    Public Property AnalysisCode7 As String = ""
    Public Property AnalysisCode8 As String = ""
    Public Property AnalysisCode9 As String = ""
    Public Property AnalysisCode10 As String = ""
    Public Property AnalysisCode11 As String = ""
    Public Property AnalysisCode12 As String = ""
    Public Property AnalysisCode13 As String = ""
    Public Property AnalysisCode14 As String = ""
    Public Property AnalysisCode15 As String = ""
    Public Property AnalysisCode16 As String = ""
    Public Property AnalysisCode17 As String = ""
    Public Property AnalysisCode18 As String = ""
    Public Property AnalysisCode19 As String = ""
    Public Property AnalysisCode20 As String = ""
    Public Property SOPOrderReturn As Object
    Public ReadOnly Property SOPOrderReturnLine As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property TraceableAllocationAdjustment As Object = New Sage.ObjectStore.DetailObject
    Public Property Item As Object
    Public Property UseDescription As Object
    Public Property WarehouseItem As Sage.Accounting.Stock.WarehouseItem
    Public Property FulfilmentMethod As Object
    Public Property SellingUnit As Object
    Public Property StockUnitMultiple As Object
    Public Property ToAllocateQuantityMode As Object
    Public Property TaxCode As Sage.Accounting.TaxModule.TaxCode
    Public Property UnitDiscountPercent As Object
    Public Property PickingListComment As Object
    Public Property DespatchNoteComment As Object
    Public Property ToAllocateQuantity As Object
    Public Property NominalSpecification As Object
    Public Property RequestedDeliveryDate As Object
    Public Property PromisedDeliveryDate As Object
    Public Property SpareBit1 As Object
    Public Property SpareBit2 As Object
    Public Property SpareBit3 As Object
    Public Property SpareDate1 As Object
    Public Property SpareDate2 As Object
    Public Property SpareDate3 As Object
    Public Property SpareNumber1 As Object
    Public Property SpareNumber2 As Object
    Public Property SpareNumber3 As Object
    Public Property SpareText1 As String = ""
    Public Property SpareText2 As String = ""
    Public Property SpareText3 As String = ""
    Public Property CostPrice As Object
    Private _TaxCodeDbKey As Object
    Public Property TaxCodeDbKey As Object
    Get
    Return KeyOr(_TaxCodeDbKey, "TaxCode")
    End Get
    Set(v As Object)
    _TaxCodeDbKey = v
    End Set
    End Property
    Public Property UnitDiscountValue As Object
    Public Property DiscountPercentSpecified As Object
    Public Property LineDescription As Object
    Public Property TraceableType As Object
    Public Property IsLineAmendable As Object
    Public Property ConfirmationIntentType As Object
    Public Property ShowOnCustomerDocs As Object
    Public Property ShowOnPickingListType As Object
    Public Property StoredCharge As Object = New Sage.ObjectStore.DetailObject
    Public Property ChargeValue As Object
    Public Property ItemPrice As Object
    Public Property InvoiceCreditQuantity As Object
    Public Property ItemName As Object
    Public Property NominalAccountNumber As Object
    Public Property LineDiscountPercent As Object
    Public Property SOPInvoiceCreditLine As Object
End Class
Public Class SOPAdditionalCharge
Inherits Sage.ObjectStore.PersistentObject
    Public Property Name As String = ""
    Public Property TaxCode As Sage.Accounting.TaxModule.TaxCode = New Sage.Accounting.TaxModule.TaxCode
    Public Property NominalCodeDbKey As Object
    Public Property Code As String = ""
    Public ReadOnly Property SOPAdditionalCharge As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property ChargeValue As Object
End Class
Public Class SOPPaymentMethods
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.SOP.SOPPaymentMethod)
    Public Sub New()
    End Sub
    Public Sub New(ParamArray args() As Object)
    MyBase.New(args)
    End Sub
End Class
Public Class SOPPaymentMethod
Inherits Sage.ObjectStore.PersistentObject
    Public Property Name As String = ""
    Public ReadOnly Property SOPPaymentMethod As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property PaymentBankAccountDbKey As Object
End Class
Public Partial Class SOPLedger
Inherits Sage.ObjectStore.PersistentObject
    Public Property Setting As Object = New Sage.ObjectStore.DetailObject
End Class
Public Enum SOPAllocationTypeEnum
    SOPAT_QuantityToAllocate = 0
End Enum
Public Enum SOPConfirmationIntentEnum
    sceistGoodsReceived = 0
    sceistService = 1
    sceistNotRequired = 2
    enumConfirmationIntentTypeGoods = 3
    enumConfirmationIntentTypeNoGoods = 4
    enumConfirmationIntentConfirmationNotRequired = 5
End Enum
Public Enum SOPShowOnPickingListEnum
    EnumShowOnPickingListTypeYes = 0
    enumShowOnPickingListTypeShowOnPickingListOnly = 1
End Enum
Public Partial Class SOPPostInvCredCoordinator
Inherits Sage.ObjectStore.PersistentObject
    Public Property SelectorType As Object
    Public Property SingleDocumentNo As Object
End Class
Public Class SOPOrders
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.SOP.SOPOrder)
End Class
Public Partial Class SOPOrder
Inherits Sage.Accounting.SOP.SOPOrderReturn
    Public Property DocumentDueDate As Object
    Public Property PromisedDeliveryDate As Object
    Public Property CustomerDocumentNo As String = ""
    Public Property ExternalReference As String = ""
    Public Property Priority As Object
    Public Property CashAcctInvoiceAddress As Object = New Sage.ObjectStore.DetailObject
    Public Property ExchangeRate As Object
    Public Property SOPDocDelAddress As Object = New Sage.ObjectStore.DetailObject
    Public Property UseInvoiceAddress As Object
    Public Property AnalysisCode1 As String = ""
    Public Property AnalysisCode12 As String = ""
    Public Property AnalysisCode14 As String = ""
    Public Property AnalysisCode15 As String = ""
    Public Property AnalysisCode16 As String = ""
    Public Property AnalysisCode17 As String = ""
    Public Property AnalysisCode18 As String = ""
    Public Property AnalysisCode19 As String = ""
    Public Property AnalysisCode20 As String = ""
    Public Property AnalysisCode2 As String = ""
    Public Property AnalysisCode3 As String = ""
    Public Property AnalysisCode4 As String = ""
    Public Property AnalysisCode5 As String = ""
    Public Property AnalysisCode6 As String = ""
    Public Property AnalysisCode7 As String = ""
    Public Property AnalysisCode8 As String = ""
    Public Property AnalysisCode9 As String = ""
    Public Property AnalysisCode10 As String = ""
    Public Property AnalysisCode11 As String = ""
    Public Property AnalysisCode13 As String = ""
    Public Property SpareText1 As String = ""
    Public Property SpareText2 As String = ""
    Public Property SpareText3 As String = ""
    Public Property SpareBit1 As Object
    Public Property SpareBit2 As Object
    Public Property SpareBit3 As Object
    Public Property SpareNumber1 As Object
    Public Property SpareNumber2 As Object
    Public Property SpareNumber3 As Object
    Public Property SpareDate1 As Object
    Public Property SpareDate2 As Object
    Public Property SpareDate3 As Object
    Public Property Currency As Object
    Public Property CustomerType As Object
    Public Property DiscountOrSurchargeType As Object
    Public Property DocumentDiscountPercentValue As Object
    Public Property RequestedDeliveryDate As Object
    Public Property SettlementDiscountDays As Object
    Public Property SettlementDiscPercent As Object
    Public Property Warehouse As Object
    Public Property DueDate As Object
    Public Property InstrumentDate As Object
    Public Property InstrumentNo As String = ""
    Public Property SecondReferenceNo As String = ""
    Public Property Supplier As Object
    Private _CurrencyDbKey As Object
    Public Property CurrencyDbKey As Object
    Get
    Return KeyOr(_CurrencyDbKey, "Currency")
    End Get
    Set(v As Object)
    _CurrencyDbKey = v
    End Set
    End Property
    Public Property PaymentMethodDbKey As Object
    Private _WarehouseDbKey As Object
    Public Property WarehouseDbKey As Object
    Get
    Return KeyOr(_WarehouseDbKey, "Warehouse")
    End Get
    Set(v As Object)
    _WarehouseDbKey = v
    End Set
    End Property
End Class
Public Enum SOPPostInvCredSelectorTypeEnum
    SingleDocument = 0
    CreditNotes = 1
End Enum
Public Class SOPAdditionalCharges
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.SOP.SOPAdditionalCharge)
End Class
Public Class SOPPrintInvCredCoordinator
Inherits Sage.ObjectStore.PersistentObject
    ''' <summary>
    ''' ClearCriteria resets nothing here; the coordinator's criteria properties keep whatever
    ''' values they had, and the call returns Nothing.
    ''' </summary>
    Public Function ClearCriteria(ParamArray a() As Object) As Object
    Return Nothing
    End Function
    Public Property OrderNumberFrom As Object
    Public Property OrderNumberTo As Object
    Public Property DoPrintInvoices As Object
    ''' <summary>
    ''' ApplyFilters does not fill FilteredOrderList in this stub and returns Nothing; in Sage 200
    ''' the filters select the orders to print.
    ''' </summary>
    Public Function ApplyFilters(ParamArray a() As Object) As Object
    Return Nothing
    End Function
    Public Property FilteredOrderList As Object = New Sage.ObjectStore.DetailObject
    Public Property PrintAll As Object
    Public Property SingleCustomer As Object
    Public Property LockingCoordinator As Object = New Sage.ObjectStore.DetailObject
    ''' <summary>
    ''' PrepareInvoiceCreditsToPrint prepares nothing here, so PreparedItems keeps its initial
    ''' object and the call returns Nothing.
    ''' </summary>
    Public Function PrepareInvoiceCreditsToPrint(ParamArray a() As Object) As Object
    Return Nothing
    End Function
    Public Property PreparedItems As Object = New Sage.ObjectStore.DetailObject
End Class
Public Class SOPQuotes
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.SOP.SOPQuote)
End Class
Public Partial Class SOPQuote
Inherits Sage.Accounting.SOP.SOPOrderReturn
    Public Property DocumentDueDate As Object
    Public Property AnalysisCode1 As String = ""
    Public Property AnalysisCode2 As String = ""
    Public Property AnalysisCode3 As String = ""
    Public Property AnalysisCode4 As String = ""
    Public Property AnalysisCode5 As String = ""
    Public Property AnalysisCode6 As String = ""
    Public Property AnalysisCode7 As String = ""
    Public Property AnalysisCode8 As String = ""
    Public Property AnalysisCode9 As String = ""
    Public Property AnalysisCode10 As String = ""
    Public Property AnalysisCode11 As String = ""
    Public Property AnalysisCode12 As String = ""
    Public Property AnalysisCode13 As String = ""
    Public Property AnalysisCode14 As String = ""
    Public Property AnalysisCode15 As String = ""
    Public Property AnalysisCode16 As String = ""
    Public Property AnalysisCode17 As String = ""
    Public Property AnalysisCode18 As String = ""
    Public Property AnalysisCode19 As String = ""
    Public Property AnalysisCode20 As String = ""
    Public Property Currency As Object
    Public Property CustomerDocumentNo As String = ""
    Public Property CustomerType As Object
    Public Property DiscountOrSurchargeType As Object
    Public Property DocumentDiscountPercentValue As Object
    Public Property ExchangeRate As Object
    Public Property ExternalReference As String = ""
    Public Property Priority As Object
    Public Property PromisedDeliveryDate As Object
    Public Property RequestedDeliveryDate As Object
    Public Property SettlementDiscountDays As Object
    Public Property SettlementDiscPercent As Object
    Public Property SpareBit1 As Object
    Public Property SpareBit2 As Object
    Public Property SpareBit3 As Object
    Public Property SpareDate1 As Object
    Public Property SpareDate2 As Object
    Public Property SpareDate3 As Object
    Public Property SpareNumber1 As Object
    Public Property SpareNumber2 As Object
    Public Property SpareNumber3 As Object
    Public Property SpareText1 As String = ""
    Public Property SpareText2 As String = ""
    Public Property SpareText3 As String = ""
    Public Property UseInvoiceAddress As Object
    Public Property Warehouse As Object
    Public Property DueDate As Object
    Public Property InstrumentDate As Object
    Public Property InstrumentNo As String = ""
    Public Property SecondReferenceNo As String = ""
    Public Property Supplier As Object
    Private _CurrencyDbKey As Object
    Public Property CurrencyDbKey As Object
    Get
    Return KeyOr(_CurrencyDbKey, "Currency")
    End Get
    Set(v As Object)
    _CurrencyDbKey = v
    End Set
    End Property
    Public Property PaymentMethodDbKey As Object
    Private _WarehouseDbKey As Object
    Public Property WarehouseDbKey As Object
    Get
    Return KeyOr(_WarehouseDbKey, "Warehouse")
    End Get
    Set(v As Object)
    _WarehouseDbKey = v
    End Set
    End Property
    Public Property SOPDocDelAddress As Object = New Sage.ObjectStore.DetailObject
    Public Property CashAcctInvoiceAddress As Object = New Sage.ObjectStore.DetailObject
End Class
Public Class SOPInvCredPreparedItem
Inherits Sage.ObjectStore.PersistentObject
    Public Property SYSDocumentLayoutVersionID As Object
    Public Property InvoiceCreditID As Object
End Class
Public Class SOPPrintOrderAckCoordinator
Inherits Sage.ObjectStore.PersistentObject
    ''' <summary>
    ''' ClearCriteria is a no-op here that returns Nothing; SingleOrderNumber keeps its value.
    ''' </summary>
    Public Function ClearCriteria(ParamArray a() As Object) As Object
    Return Nothing
    End Function
    Public Property SingleOrderNumber As Object
    ''' <summary>
    ''' PopulateOrderAcks leaves OrderAckItems untouched in this stub and returns Nothing, whereas
    ''' Sage 200 fills it from the selection.
    ''' </summary>
    Public Function PopulateOrderAcks(ParamArray a() As Object) As Object
    Return Nothing
    End Function
    Public Property OrderAckItems As Object
    ''' <summary>
    ''' UpdatePrintStatus records nothing in this stub and returns Nothing; in Sage 200 the print
    ''' status of the acknowledged orders is updated.
    ''' </summary>
    Public Function UpdatePrintStatus(ParamArray a() As Object) As Object
    Return Nothing
    End Function
End Class
Public Class SOPPrintOrderAckItem
Inherits Sage.ObjectStore.PersistentObject
    Public Property OrderID As Object
End Class
Public Class CustDeliveryAddresses
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.SOP.CustDeliveryAddress)
End Class
Public Class CustDeliveryAddress
Inherits Sage.ObjectStore.PersistentObject
    Public Property PostCode As String = ""
    Private _CountryCodeDbKey As Object
    Public Property CountryCodeDbKey As Object
    Get
    Return KeyOr(_CountryCodeDbKey, "CountryCode")
    End Get
    Set(v As Object)
    _CountryCodeDbKey = v
    End Set
    End Property
    Public Property TaxCode As Sage.Accounting.TaxModule.TaxCode
    Public Property ThisIsDefaultAddress As Object
    Public ReadOnly Property CustDeliveryAddress As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property Description As String = ""
    Public Property PostalName As String = ""
    Public Property Contact As Object
    Public Property AddressLine1 As String = ""
    Public Property AddressLine2 As String = ""
    Public Property AddressLine3 As String = ""
    Public Property AddressLine4 As String = ""
    Public Property City As String = ""
    Public Property County As String = ""
    Public Property Country As Object
    Public Property EmailAddress As String = ""
    Public Property FaxNo As String = ""
    Public Property TelephoneNo As String = ""
    Public Property Customer As Object
    Private _CustomerDbKey As Object
    Public Property CustomerDbKey As Object
    Get
    Return KeyOr(_CustomerDbKey, "Customer")
    End Get
    Set(v As Object)
    _CustomerDbKey = v
    End Set
    End Property
    Public Property CountryCode As Object
End Class
Public Class SOPSetting
Inherits Sage.ObjectStore.PersistentObject
    Public Property AllocateStkOnOrderEntry As Object
    Public Property AllowCashOrders As Object
    Public Property AllowPaymentWithOrder As Object
    Public Property AutoGenOrderReturnNos As Object
    Public Property AmendAnalysisCodes As Object
    Public Property AmendHeaderAnalysisCodes As Object
    Public Property AmendNominalCodes As Object
    Public Property RevenueNominalAcctSameAs As Object
    Public Property UseSameCCDeptAsCustomer As Object
End Class
Public Class SOPOrderItems
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.SOP.SOPOrderItem)
End Class
Public Class SOPInvoiceCreditLine
Inherits Sage.Accounting.SOP.SOPOrderReturnLine
End Class
Public Class SOPProformas
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.SOP.SOPProforma)
End Class
Public Partial Class SOPProforma
Inherits Sage.Accounting.SOP.SOPOrderReturn
    Public Property DocumentDueDate As Object
    Public Property AnalysisCode1 As String = ""
    Public Property AnalysisCode2 As String = ""
    Public Property AnalysisCode3 As String = ""
    Public Property AnalysisCode4 As String = ""
    Public Property AnalysisCode5 As String = ""
    Public Property AnalysisCode6 As String = ""
    Public Property AnalysisCode7 As String = ""
    Public Property AnalysisCode8 As String = ""
    Public Property AnalysisCode9 As String = ""
    Public Property AnalysisCode10 As String = ""
    Public Property AnalysisCode11 As String = ""
    Public Property AnalysisCode12 As String = ""
    Public Property AnalysisCode13 As String = ""
    Public Property AnalysisCode14 As String = ""
    Public Property AnalysisCode15 As String = ""
    Public Property AnalysisCode16 As String = ""
    Public Property AnalysisCode17 As String = ""
    Public Property AnalysisCode18 As String = ""
    Public Property AnalysisCode19 As String = ""
    Public Property AnalysisCode20 As String = ""
    Public Property Currency As Object
    Public Property CustomerDocumentNo As String = ""
    Public Property CustomerType As Object
    Public Property DiscountOrSurchargeType As Object
    Public Property DocumentDiscountPercentValue As Object
    Public Property ExchangeRate As Object
    Public Property ExternalReference As String = ""
    Public Property Priority As Object
    Public Property PromisedDeliveryDate As Object
    Public Property RequestedDeliveryDate As Object
    Public Property SettlementDiscountDays As Object
    Public Property SettlementDiscPercent As Object
    Public Property SpareBit1 As Object
    Public Property SpareBit2 As Object
    Public Property SpareBit3 As Object
    Public Property SpareDate1 As Object
    Public Property SpareDate2 As Object
    Public Property SpareDate3 As Object
    Public Property SpareNumber1 As Object
    Public Property SpareNumber2 As Object
    Public Property SpareNumber3 As Object
    Public Property SpareText1 As String = ""
    Public Property SpareText2 As String = ""
    Public Property SpareText3 As String = ""
    Public Property UseInvoiceAddress As Object
    Public Property Warehouse As Object
    Public Property DueDate As Object
    Public Property InstrumentDate As Object
    Public Property InstrumentNo As String = ""
    Public Property SecondReferenceNo As String = ""
    Public Property Supplier As Object
    Private _CurrencyDbKey As Object
    Public Property CurrencyDbKey As Object
    Get
    Return KeyOr(_CurrencyDbKey, "Currency")
    End Get
    Set(v As Object)
    _CurrencyDbKey = v
    End Set
    End Property
    Public Property PaymentMethodDbKey As Object
    Private _WarehouseDbKey As Object
    Public Property WarehouseDbKey As Object
    Get
    Return KeyOr(_WarehouseDbKey, "Warehouse")
    End Get
    Set(v As Object)
    _WarehouseDbKey = v
    End Set
    End Property
    Public Property SOPDocDelAddress As Object = New Sage.ObjectStore.DetailObject
    Public Property CashAcctInvoiceAddress As Object = New Sage.ObjectStore.DetailObject
End Class
End Namespace

Namespace Sage.Accounting.SOP.Views
Public Class SOPOrderItemView
Inherits Sage.ObjectStore.PersistentObject
    Public Property SOPOrderReturn As Sage.Accounting.SOP.SOPOrderReturn = New Sage.Accounting.SOP.SOPOrderReturn
    Public Property DocumentType As Object
    Public Property DocumentStatus As Object
    Public Property DocumentNo As Object
    Public Property DocumentDate As Date
    Public Property AccountReference As String = ""
    Public Property AccountName As String = ""
    Public Property DocumentValue As Object
    Public Property TraderRefNo As String = ""
    Public Property Order As Object = New Sage.ObjectStore.DetailObject
    Public Property CurrencySymbol As Object
    Public Property ReadyForInvoicePrint As Object
End Class
End Namespace

Namespace Sage.Accounting.SalesLedger
Public Partial Class Customer
Inherits Sage.ObjectStore.PersistentObject
    Public Property Reference As String = ""
    Public Property Name As String = ""
    Public Property OnHold As Object
    Public Property MainAddress As Object = New Sage.ObjectStore.DetailObject
    Public Property DefaultTaxCode As Object = New Sage.ObjectStore.DetailObject
    Public Property OrderPriority As Object
    Public Property PaymentTermsBasis As Object
    Public Property CustomerCreditInfo As Object = New Sage.ObjectStore.DetailObject
    Public Property SLFinanceChargeID As Object
    Public Property OfficeType As Object
    Public Property AssociatedHeadOfficeAccount As Object
    Public Property CountryCode As Sage.Accounting.SystemManager.CountryCode
    Public Property MainTelephoneCountryCode As Object
    Public Property MainTelephoneAreaCode As Object
    Public Property MainTelephoneSubscriberNumber As Object
    Public Property MainFaxCountryCode As Object
    Public Property MainFaxAreaCode As Object
    Public Property MainFaxSubscriberNumber As Object
    Public Property MainWebSite As Object
    Public Property DefaultNominalCode As Object
    Public Property DocumentTypes As Object
    Public Property UseTaxCodeAsDefault As Object
    Public Property DefaultNominalCostCentre As Object
    Public Property DefaultNominalDepartment As Object
    Public Property DefaultNominalAccountNumber As Object
    Public Property SYSCurrencyID As Object
    Public Property PaymentTermsDays As Object
    Public Property EarlySettlementDiscountPercent As Object
    Public Property EarlySettlementDiscountDays As Object
    Public Property GetDocumentTypes As Object
    Public ReadOnly Property SLCustomerAccount As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property Contacts As Object = New Sage.ObjectStore.DetailObject
    Public Property IsDirty As Object
    Public Property ShortName As String = ""
    Public Property TaxRegistrationCode As Object
    Public Property InvoiceDiscountPercent As Object
    Public Property LineDiscountPercent As Object
    Public Property PaymentTermsBasisText As Object
    Public Property AnalysisCode1 As String = ""
    Public Property AnalysisCode2 As String = ""
    Public Property AnalysisCode3 As String = ""
    Public Property AnalysisCode4 As String = ""
    Public Property AnalysisCode5 As String = ""
    Public Property AnalysisCode6 As String = ""
    Public Property AnalysisCode7 As String = ""
    Public Property AnalysisCode8 As String = ""
    Public Property AnalysisCode9 As String = ""
    Public Property AnalysisCode10 As String = ""
    Public Property AnalysisCode11 As String = ""
    Public Property AnalysisCode12 As String = ""
    Public Property AnalysisCode13 As String = ""
    Public Property AnalysisCode14 As String = ""
    Public Property AnalysisCode15 As String = ""
    Public Property AnalysisCode16 As String = ""
    Public Property AnalysisCode17 As String = ""
    Public Property AnalysisCode18 As String = ""
    Public Property AnalysisCode19 As String = ""
    Public Property AnalysisCode20 As String = ""
    Public Property FinanceCharge As Sage.Accounting.SalesLedger.FinanceCharge = New Sage.Accounting.SalesLedger.FinanceCharge
    Public Property SourceAreaType As Object
End Class
Public Class CustomerFactory
Inherits Sage.ObjectStore.FactoryBase(Of CustomerFactory, Sage.Accounting.SalesLedger.Customer)
End Class
Public Class Customers
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.SalesLedger.Customer)
End Class
Public Class CustomersFactory
Inherits Sage.ObjectStore.FactoryBase(Of CustomersFactory, Sage.Accounting.SalesLedger.Customers)
End Class
Public Class SalesLedger
Inherits Sage.ObjectStore.PersistentObject
    Public Property GenerateAccountReference As Object
    Public Property EarlySettlementDiscountDays As Object
    Public Property EarlySettlementDiscountPercent As Object
    Public Property DefaultTermsAgreed As Object
    Public Property CalendarMonthsToKeepTransactions As Object
    Public Property DefaultPaymentTermsDays As Object
    Public Property DefaultPaymentTermsBasis As Object
    Public Property NextAccountNumber As Object
    Public Property OrganisationTaxTerms As Object = New Sage.ObjectStore.DetailObject
End Class
Public Class SalesCreditNoteInvoiceNumber
Inherits Sage.ObjectStore.PersistentObject
    Public Property NextInvoiceNumber As Object
End Class
Public Class SalesCreditNoteInvoiceNumberFactory
Inherits Sage.ObjectStore.FactoryBase(Of SalesCreditNoteInvoiceNumberFactory, Sage.Accounting.SalesLedger.SalesCreditNoteInvoiceNumber)
End Class
Public Partial Class SalesBankPaymentInstrument
Inherits Sage.ObjectStore.PersistentObject
    Public Property SuppressExceedsCreditLimitException As Object
    Public Property NoTransactionsWarningProcessed As Object
    Public Property InstrumentDate As Object
    Public Property InstrumentNo As String = ""
    Public Property SecondReferenceNo As String = ""
    Public Property NetValue As Object
    Public Property PostingReference As Object = New Sage.ObjectStore.DetailObject
    Public Property ActualPostedAccountEntryID As Object
    Public Property CurrencyCoordinator As Sage.Accounting.SystemManager.CurrencyCoordinator = New Sage.Accounting.SystemManager.CurrencyCoordinator
    Public Property ChequeToAccountCurrencyRate As Object = New Sage.ObjectStore.DetailObject
    Public Property Bank As Sage.Accounting.CashBook.Bank
    Public Property Customer As Object
End Class
Public Partial Class SalesBankReceiptInstrument
Inherits Sage.ObjectStore.PersistentObject
    Public Property SuppressExceedsCreditLimitException As Object
    Public Property NoTransactionsWarningProcessed As Object
    Public Property InstrumentDate As Object
    Public Property InstrumentNo As String = ""
    Public Property SecondReferenceNo As String = ""
    Public Property NetValue As Object
    Public Property PostingReference As Object = New Sage.ObjectStore.DetailObject
    Public Property ActualPostedAccountEntryID As Object
    Public Property Bank As Sage.Accounting.CashBook.Bank
    Public Property Customer As Object
    Public Property CurrencyCoordinator As Sage.Accounting.SystemManager.CurrencyCoordinator = New Sage.Accounting.SystemManager.CurrencyCoordinator
    Public Property ChequeToAccountCurrencyRate As Object = New Sage.ObjectStore.DetailObject
End Class
Public Partial Class SalesNominalBankPaymentInstrument
Inherits Sage.ObjectStore.PersistentObject
    Public Property SuppressExceedsCreditLimitException As Object
    Public Property NoTransactionsWarningProcessed As Object
    Public Property InstrumentDate As Object
    Public Property InstrumentNo As String = ""
    Public Property SecondReferenceNo As String = ""
    Public Property NetValue As Object
    Public Property PostingReference As Object = New Sage.ObjectStore.DetailObject
    Public Property ActualPostedAccountEntryID As Object
    Public Property Customer As Object
    Public Property BankNominalSpecification As Object = New Sage.ObjectStore.DetailObject
    Public Property CurrencyCoordinator As Sage.Accounting.SystemManager.CurrencyCoordinator = New Sage.Accounting.SystemManager.CurrencyCoordinator
    Public Property ChequeToAccountCurrencyRate As Object = New Sage.ObjectStore.DetailObject
End Class
Public Partial Class SalesAllocationAdjustment
Inherits Sage.ObjectStore.PersistentObject
    Public Event Warnings(sender As Object, e As Object)
    Public Property Customer As Object
    Public Property AllocationDate As Object
    ''' <summary>
    ''' Both reset handlers and GenerateDiscountInstrument below ignore their arguments and return
    ''' Nothing in this stub, so no allocation state changes and no instrument is produced, unlike
    ''' in Sage 200.
    ''' </summary>
    Public Function ResetDebitAllocationHandler(ParamArray a() As Object) As Object
    Return Nothing
    End Function
    Public Function ResetCreditAllocationHandler(ParamArray a() As Object) As Object
    Return Nothing
    End Function
    Public Property TradingAllocationAdjustmentHelper As Object = New Sage.ObjectStore.DetailObject
    Public Function GenerateDiscountInstrument(ParamArray a() As Object) As Object
    Return Nothing
    End Function
End Class
Public Class SalesBankPaymentInstrumentFactory
Inherits Sage.ObjectStore.FactoryBase(Of SalesBankPaymentInstrumentFactory, Sage.Accounting.SalesLedger.SalesBankPaymentInstrument)
End Class
Public Class SalesBankReceiptInstrumentFactory
Inherits Sage.ObjectStore.FactoryBase(Of SalesBankReceiptInstrumentFactory, Sage.Accounting.SalesLedger.SalesBankReceiptInstrument)
End Class
Public Class SalesNominalBankPaymentInstrumentFactory
Inherits Sage.ObjectStore.FactoryBase(Of SalesNominalBankPaymentInstrumentFactory, Sage.Accounting.SalesLedger.SalesNominalBankPaymentInstrument)
End Class
Public Class SalesAllocationAdjustmentFactory
Inherits Sage.ObjectStore.FactoryBase(Of SalesAllocationAdjustmentFactory, Sage.Accounting.SalesLedger.SalesAllocationAdjustment)
End Class
Public Class SalesAllocationEntryView
Inherits Sage.ObjectStore.PersistentObject
    Public Property AllocateThisTime As Object
End Class
Public Enum CustomerAccountTypeEnum
    SICustomerAccountType_Default = 0
    CashAccount = 1
End Enum
Public Class CustomerContact
Inherits Sage.ObjectStore.PersistentObject
    Public ReadOnly Property SLCustomerContactDbKey As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property Salutation As Object
    Public Property FirstName As Object
    Public Property MiddleName As Object
    Public Property LastName As Object
    Public Property DefaultTelephone As Object = New Sage.ObjectStore.DetailObject
    Public Property DefaultFax As Object = New Sage.ObjectStore.DetailObject
    Public Property DefaultMobile As Object = New Sage.ObjectStore.DetailObject
    Public Property DefaultEmail As Object = New Sage.ObjectStore.DetailObject
    Public Property DefaultWebsite As Object = New Sage.ObjectStore.DetailObject
    Public Property ContactName As Object
    Public Property ContactAddress As Object = New Sage.ObjectStore.DetailObject
    Public Property ContactRoles As Object = New Sage.ObjectStore.DetailObject
    Public Property Telephones As Object = New Sage.ObjectStore.DetailObject
    Public Property Mobiles As Object = New Sage.ObjectStore.DetailObject
    Public Property Faxes As Object = New Sage.ObjectStore.DetailObject
    Public Property Websites As Object = New Sage.ObjectStore.DetailObject
    Public Property Emails As Object = New Sage.ObjectStore.DetailObject
    Private _SalutationDbKey As Object
    Public Property SalutationDbKey As Object
    Get
    Return KeyOr(_SalutationDbKey, "Salutation")
    End Get
    Set(v As Object)
    _SalutationDbKey = v
    End Set
    End Property
    Public Property IsDefaultContact As Object
End Class
Public Class CustomerContactRole
Inherits Sage.ObjectStore.PersistentObject
    Public Property ContactRoleDbKey As Object
    Public Property IsPreferredContact As Object
End Class
Public Class CustomerContactValues
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.SalesLedger.CustomerContactValue)
End Class
Public Class CustomerContactValue
Inherits Sage.ObjectStore.PersistentObject
    Public Property IsPreferredValue As Object
    Public Property SLCustomerContactValueDbKey As Object
    Public Property ValueAreaCode As Object
    Public Property ValueCountryCode As Object
    Public Property ValueSubscriberNumber As Object
    Public Property Value As Object
End Class
Public Class CustomerContacts
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.SalesLedger.CustomerContact)
End Class
Public Class CustomerContactsFactory
Inherits Sage.ObjectStore.FactoryBase(Of CustomerContactsFactory, Sage.Accounting.SalesLedger.CustomerContacts)
End Class
Public Class CustomerContactViews
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.SalesLedger.CustomerContactView)
End Class
Public Class CustomerContactViewsFactory
Inherits Sage.ObjectStore.FactoryBase(Of CustomerContactViewsFactory, Sage.Accounting.SalesLedger.CustomerContactViews)
    Public Function FetchWithCustomer(ParamArray a() As Object) As Sage.Accounting.SalesLedger.CustomerContactViews
    Dim v As New Sage.Accounting.SalesLedger.CustomerContactViews : v.Query.Filters.Add(New Sage.ObjectStore.Filter("Customer", a(0))) : Return v
    End Function
End Class
Public Class CustomerContactView
Inherits Sage.ObjectStore.PersistentObject
    Public Property ContactRoleName As Object
    Public Property DefaultEmail As Object
End Class
Public Class SalesLedgerFactory
Inherits Sage.ObjectStore.FactoryBase(Of SalesLedgerFactory, Sage.Accounting.SalesLedger.SalesLedger)
End Class
Public Class FactorHouse
Inherits Sage.ObjectStore.PersistentObject
    Public Property Name As String = ""
    Public Property PLFactorHouse As Object
End Class
Public Class FactorHouses
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.SalesLedger.FactorHouse)
End Class
Public Class FactorHousesFactory
Inherits Sage.ObjectStore.FactoryBase(Of FactorHousesFactory, Sage.Accounting.SalesLedger.FactorHouses)
End Class
Public Class FinanceCharge
Inherits Sage.ObjectStore.PersistentObject
    Public Property Description As String = ""
    Public Property SLFinanceCharge As Object
End Class
Public Class FinanceCharges
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.SalesLedger.FinanceCharge)
End Class
Public Class FinanceChargesFactory
Inherits Sage.ObjectStore.FactoryBase(Of FinanceChargesFactory, Sage.Accounting.SalesLedger.FinanceCharges)
End Class
Public Partial Class PostedSalesAccountEntry
Inherits Sage.ObjectStore.PersistentObject
End Class
Public Class PostedSalesAccountEntries
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.SalesLedger.PostedSalesAccountEntry)
End Class
End Namespace

Namespace Sage.Accounting.SalesLedger.Views
Public Class TransactionEnquiryViews
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.SalesLedger.Views.TransactionEnquiryView)
End Class
Public Class TransactionEnquiryView
Inherits Sage.ObjectStore.PersistentObject
    Public Property DocumentOutstandingValue As Object
    Public Property EntryType As Object
    Public Property CustomerID As Object
    Public Property DocumentGrossValue As Object
    Public Property DueDate As Date
    Public Property DocumentToBaseCurrencyRate As Object
    Public Property InstrumentNo As String = ""
    Public Property SecondReferenceNo As String = ""
    Public Property InstrumentDate As Object
    Public Property URN As Object
    Public Property SLPostedCustomerTranDbKey As Object
    Public Property DocumentStatus As Object
End Class
End Namespace

Namespace Sage.Accounting.Stock
Public Class StockItems
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.Stock.StockItem)
End Class
Public Class StockItem
Inherits Sage.Accounting.PersistentStockItem
End Class
Public Class StockItemUnit
Inherits Sage.ObjectStore.PersistentObject
    Public Property UnitName As Object
    Public Property MultipleOfStockUnit As Object
    Public Property MultipleOfBaseUnit As Object
    Public ReadOnly Property StockItemUnit As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property UnitDbKey As Object
End Class
Public Enum BOMItemTypeEnum
    Sage200BillOfMaterials = 0
    [None] = 1
    biComponent = 2
    biSubassembly = 3
    biPhantom = 4
    Component = 5
    Built = 6
    Phantom = 7
    Bought = 8
    BuiltInHouse = 6 ' another name of Built
    Purchased = 8 ' another name of Bought
    BoughtComponent = 11
    BuiltAsAComponent = 12
End Enum
Public Enum StockItemStatusEnum
    Active = 0
    Inactive = 1
End Enum
Public Enum LandedCostsTypeEnum
    [None] = 0
    Proportional = 1
    Fixed = 2
End Enum
Public Enum TraceableTypeEnum
    NonTraceable = 0
    Traceable = 1
    Batched = 2
    TraceableTypeBatch = 3
    TraceableTypeSerial = 4
    EnumTraceableTypeBatch = 5
    EnumTraceableTypeSerial = 6
    Batch = 7
    Serial = 8
End Enum
Public Enum SOPOrderFulfilmentMethodEnum
    AllocateNewUseExisting = 0
    AttributeToIndividualOrders = 1
    SeparateAndLinkToReplen = 2
    SOPOFM_FromStock = 3
    SOPOFM_SUPFromWarehouse = 4
    SOPOFM_DirectSupplier = 5
    SOPOfmFromStock = 6
    SOPOfmFromPurchasing = 7
    SOPOfmBuyDirect = 8
End Enum
Public Enum TimeUnitEnum
    [None] = 0
    Days = 1
    Months = 2
    Years = 3
End Enum
Public Class StockItemNominalCode
Inherits Sage.Accounting.PersistentStockItemNominalCode
End Class
Public Enum NominalUsageTypeEnum
    ' a stock item's four usages by the names its import gives them: the same as NominalUsage* below
    AccountsReceivableControl = 8
    IssuesExpense = 9
    SalesGoodsIncomeRevenue = 10
    StockAndWorkInProgress = 11
    ' a product group's four usages by the names its import gives them: the same as NominalUsage* below
    StockReceived = 8
    StockIssue = 9
    SalesRevenue = 10
    StockAdjustment = 11
    NominalUsageAccruedReceipts = 8
    NominalUsageIssues = 9
    NominalUsageSales = 10
    NominalUsageStockValue = 11
    ' and by the names the stock look-up reads
    StockAsset = 11
    Revenue = 10
    CostOfSales = 9
    AccruedReceipts = 8
End Enum
Public Class WarehouseItem
Inherits Sage.Accounting.Stock.PersistentWarehouseItem
End Class
Public Class Warehouse
Inherits Sage.ObjectStore.PersistentObject
    Public Property Name As String = ""
    Public Property County As String = ""
    Public Property EmailAddress As String = ""
    Public Property WebAddress As Object
    Public Property CountryCode As Object
    Public Property WarehouseType As Object
    Public Property Description As String = ""
    Public ReadOnly Property Warehouse As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
End Class
Public Class Warehouses
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.Stock.Warehouse)
End Class
Public Partial Class BinItem
Inherits Sage.ObjectStore.PersistentObject
    Public Property BinName As Object
    Public ReadOnly Property BinItem As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property AllocationPriorityText As Object
    Public Property WarehouseItem As Sage.Accounting.Stock.WarehouseItem = New Sage.Accounting.Stock.WarehouseItem
    Public Property AllocationPriority As Object
    Public Property Warehouse As Sage.Accounting.Stock.Warehouse = New Sage.Accounting.Stock.Warehouse
    Public Property ItemDbKey As Object
End Class
Public Partial Class PersistentWarehouseItem
Inherits Sage.ObjectStore.PersistentObject
    Public Property ReorderLevel As Object
    Public Property MinimumLevel As Object
    Public Property MaximumLevel As Object
    Public Property Warehouse As Sage.Accounting.Stock.Warehouse
    Private _WarehouseDbKey As Object
    Public Property WarehouseDbKey As Object
    Get
    Return KeyOr(_WarehouseDbKey, "Warehouse")
    End Get
    Set(v As Object)
    _WarehouseDbKey = v
    End Set
    End Property
    Public Property Item As Object = New Sage.ObjectStore.DetailObject
    Public Property Holding As Object = New Sage.ObjectStore.DetailObject
End Class
Public Partial Class WarehouseFactory
Inherits Sage.ObjectStore.FactoryBase(Of WarehouseFactory, Sage.Accounting.Stock.Warehouse)
End Class
Public Enum WarehouseTypeEnum
    Normal = 0
    Home = 1
    Returns = 2
    DirectDeliver = 3
    Warehouse = 4
End Enum
Public Class WarehouseItems
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.Stock.WarehouseItem)
End Class
Public Class ProductGroups
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.Stock.ProductGroup)
End Class
Public Class ProductGroup
Inherits Sage.ObjectStore.PersistentObject
    Public Property Code As String = ""
    Public Property StockItemType As Object
    Public Property CostingMethod As Object
    Public Property ProductGroupBatchAttributes As Object
    Public Property Description As String = ""
    Public ReadOnly Property ProductGroup As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property SearchCategories As Object
    Public Property Units As Sage.Accounting.Stock.Units = New Sage.Accounting.Stock.Units With {.IsChildList = True}
End Class
Public Enum StockItemTypeEnum
    Stocked = 0
End Enum
Public Enum CostingMethodTypeEnum
    Averaged = 0
    FIFO = 1
    BatchOrIndividuallySpecific = 2
    AverageCost = 3
    StandardCost = 4
End Enum
Public Class ProductGroupNominalCode
Inherits Sage.Accounting.PersistentProductGroupNominalCode
End Class
Public Partial Class TraceableAdjustmentItem
Inherits Sage.ObjectStore.PersistentObject
    Public Property IdentificationNo As Object
    Public Property IsSelected As Object
    Public Property Quantity As Object
    Public Property AdditionalReference As Object
    Public Property SellByDate As Object
    Public Property UseByDate As Object
    Public Property TraceableItemObject As Object
End Class
Public Class TraceableSOPAllocationAdjustment
Inherits Sage.ObjectStore.PersistentObject
    Public Property AdjustmentItems As Object
End Class
Public Partial Class TraceableGoodsInAdjustment
Inherits Sage.ObjectStore.PersistentObject
End Class
Public Class TraceableItem
Inherits Sage.ObjectStore.PersistentObject
    Public Property StockItem As Object
    Public ReadOnly Property TraceableItem As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property IdentificationNo As Object
    Public Property FreeStockAvailable As Object
    Public Property TraceableBinItems As Object
    Public Property SellByDate As Date
    Public Property UseByDate As Date
    Public Property SupplierRef As Object
    Public Property SupplierName As Object
End Class
Public Class STKTraceItemBatchAttributeCoordinator
Inherits Sage.ObjectStore.PersistentObject
    Public Sub New()
    End Sub
    Public Sub New(ParamArray args() As Object)
    Bag("Args") = args
    End Sub
    Public Property STKTraceItemBatchAttributes As Object = New List(Of Sage.Accounting.Stock.STKTraceItemBatchAttribute)
    Public Property ProductGroup As Sage.Accounting.Stock.ProductGroup = New Sage.Accounting.Stock.ProductGroup
End Class
Public Class STKTraceItemBatchAttribute
Inherits Sage.ObjectStore.PersistentObject
    Public Property Title As String = ""
    Public Property Value As Object
End Class
Public Class ProductGroupBatchAttribute
Inherits Sage.ObjectStore.PersistentObject
    Public Property Title As String = ""
    Public Property IsCompulsory As Object
End Class
Public Class StockDiscoveryGoodsInMovementActivity
Inherits Sage.Accounting.Stock.StockMovementActivity
End Class
Public Class StockGoodsOutMovementActivity
Inherits Sage.Accounting.Stock.StockMovementActivity
End Class
Public Class StockInternalReturnGoodsInMovementActivity
Inherits Sage.Accounting.Stock.StockMovementActivity
End Class
Public Class StockInternalGoodsOutMovementActivity
Inherits Sage.Accounting.Stock.StockMovementActivity
End Class
Public Class StockFOCGoodsOutMovementActivity
Inherits Sage.Accounting.Stock.StockMovementActivity
End Class
Public Class StockRecipientGoodsOutMovementActivity
Inherits Sage.Accounting.Stock.StockMovementActivity
End Class
Public Class StockReturnGoodsOutMovement
Inherits Sage.Accounting.Stock.StockMovementActivity
End Class
Public Class StockWriteOffMovementActivity
Inherits Sage.Accounting.Stock.StockMovementActivity
End Class
Public Class WriteOffCategory
Inherits Sage.ObjectStore.PersistentObject
    Public Property Name As String = ""
    Public ReadOnly Property WriteOffCategory As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
End Class
Public Partial Class LocationMovementTransfer
Inherits Sage.ObjectStore.PersistentObject
    Public Property StockItem As Object
    Public Property LocationTo As Object
    Public Property LocationFrom As Object
    Public Property TransferQuantity As Object
    Public Property TransferDate As Object
    Public Property Reference As String = ""
    Public Property SecondReference As Object
    Public Property AnalysisCode1 As String = ""
    Public Property AnalysisCode2 As String = ""
    Public Property AnalysisCode3 As String = ""
    Public Property AnalysisCode4 As String = ""
    Public Property AnalysisCode5 As String = ""
    Public Property AnalysisCode6 As String = ""
    Public Property AnalysisCode7 As String = ""
    Public Property AnalysisCode8 As String = ""
    Public Property AnalysisCode9 As String = ""
    Public Property AnalysisCode10 As String = ""
    Public Property AnalysisCode11 As String = ""
    Public Property AnalysisCode12 As String = ""
    Public Property AnalysisCode13 As String = ""
    Public Property AnalysisCode14 As String = ""
    Public Property AnalysisCode15 As String = ""
    Public Property AnalysisCode16 As String = ""
    Public Property AnalysisCode17 As String = ""
    Public Property AnalysisCode18 As String = ""
    Public Property AnalysisCode19 As String = ""
    Public Property AnalysisCode20 As String = ""
    Public Property CostPrice As Object
End Class
Public Class StockItemSupplier
Inherits Sage.ObjectStore.PersistentObject
    Public Property SupplierStockCode As Object
    Public Property ListPrice As Object
    Public Property LastBuyingPriceInBase As Object
    Public Property LeadTime As Object
    Public Property LeadTimeUnit As Object
    Public Property QuantityOnOrder As Object
    Public Property DateLastOrder As Object
    Public Property MinimumOrderQuantity As Object
    Public Property DateListPriceChanged As Object
    Private _SupplierDbKey As Object
    Public Property SupplierDbKey As Object
    Get
    Return KeyOr(_SupplierDbKey, "Supplier")
    End Get
    Set(v As Object)
    _SupplierDbKey = v
    End Set
    End Property
    Public Property PricingSource As Object
    Public Property ListBasePrice As Object
    Public Property Supplier As Sage.Accounting.PurchaseLedger.Supplier
    Public Property Preferred As Object
    Public Property ListPriceExpiryDate As Object
    Public Property UsualOrderQuantity As Object
    Public Property CataloguePrice As Object
    Public Property CataloguePriceDate As Object
    Public Property CountryOfOrigin As Object
    Public Property ItemDbKey As Object
    Private _CountryOfOriginDbKey As Object
    Public Property CountryOfOriginDbKey As Object
    Get
    Return KeyOr(_CountryOfOriginDbKey, "CountryOfOrigin")
    End Get
    Set(v As Object)
    _CountryOfOriginDbKey = v
    End Set
    End Property
    Public Property ListPriceInBase As Object
End Class
Public Class WriteOffCategories
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.Stock.WriteOffCategory)
End Class
Public Class Unit
Inherits Sage.ObjectStore.PersistentObject
    Public Property Name As String = ""
    Public Property Unit As Object
    Public Property UseOwnPrice As Object
    Public Property UnitPrecision As Object
    Public Property MultipleOfBaseUnit As Object
    Public Property UnitOfMeasureType As Object
    Public ReadOnly Property UnitDbKey As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
End Class
Public Class Units
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.Stock.Unit)
End Class
Public Class AlternativeItem
Inherits Sage.ObjectStore.PersistentObject
    Public Property StockItemAlternative As Object = New Sage.ObjectStore.DetailObject
    Public Property Preferred As Object
    Public Property StockItemAlternativeName As Object
    Public ReadOnly Property AlternativeItem As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
End Class
Public Class AlternativeItems
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.Stock.AlternativeItem)
End Class
Public Class SearchValue
Inherits Sage.ObjectStore.PersistentObject
    Public Property Name As String = ""
    Public ReadOnly Property SearchValue As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
End Class
Public Class SearchValues
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.Stock.SearchValue)
End Class
Public Class SearchCategories
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.Stock.SearchCategory)
End Class
Public Class SearchCategory
Inherits Sage.ObjectStore.PersistentObject
    Public Property Name As String = ""
    Public ReadOnly Property SearchCategory As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property SearchValues As Object
End Class
Public Class StockItemSearchCatVal
Inherits Sage.ObjectStore.PersistentObject
    Public Property SearchCategoryDbKey As Object
    Public ReadOnly Property StockItemSearchCatVal As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Private _SearchValueDbKey As Object
    Public Property SearchValueDbKey As Object
    Get
    Return KeyOr(_SearchValueDbKey, "SearchValue")
    End Get
    Set(v As Object)
    _SearchValueDbKey = v
    End Set
    End Property
    Public Property ValueName As Object
    Public Property SearchValue As Object
End Class
Public Class StockItemSearchCatVals
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.Stock.StockItemSearchCatVal)
End Class
Public Class ProdGroupSearchCat
Inherits Sage.ObjectStore.PersistentObject
    Public Property SearchCategoryDbKey As Object
End Class
Public Class BinItems
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.Stock.BinItem)
End Class
Public Enum enumBOMTYPE
    BOMTYPE_NONE = 0
End Enum
Public Class ProductGroupNominalCodes
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.Stock.ProductGroupNominalCode)
End Class
Public Class StockItemNominalCodes
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.Stock.StockItemNominalCode)
End Class
Public Enum PricingSourceEnum
    [None] = 0
End Enum
Public Class StockItemSuppliers
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.Stock.StockItemSupplier)
End Class
Public Class ProductGroupUnit
Inherits Sage.Accounting.Stock.Unit
End Class
Public Class ProductGroupUnits
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.Stock.ProductGroupUnit)
End Class
Public Enum UnitTypeEnum
    BaseUnit = 0
    StockUnit = 1
    Stock = 2
End Enum
Public Partial Class StockSettings
Inherits Sage.ObjectStore.PersistentObject
    Public Property UseMultipleLocations As Object
    Public Property UseLandedCosts As Object
    Public Property UsesDynamicFields As Object
    Public Property UseSearchCategories As Object
End Class
Public Class StockItemBuyingPrice
Inherits Sage.ObjectStore.PersistentObject
    Public Property MovementBuyingPrices As Object = New Sage.ObjectStore.DetailObject
End Class
Public Class MovementBuyingPrice
Inherits Sage.ObjectStore.PersistentObject
    Public Property MovementBalance As Object = New Sage.ObjectStore.DetailObject
End Class
Public Enum BOMComponentTypeEnum
    Component = 0
End Enum
Public Class TraceableItems
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.Stock.TraceableItem)
End Class
Public Class TraceableBinItem
Inherits Sage.ObjectStore.PersistentObject
    Public Property FreeStockAvailable As Object
    Public Property WarehouseName As Object
    Public Property BinName As Object
    Public Property TraceableItem As Sage.Accounting.Stock.TraceableItem = New Sage.Accounting.Stock.TraceableItem
    Public Property BinItem As Sage.Accounting.Stock.BinItem = New Sage.Accounting.Stock.BinItem
    Public Property QuantityReserved As Object
    Public Property AllocatedQuantity As Object
End Class
Public Enum StockItemStatus
    Inactive = 0
    Active = 1
End Enum
End Namespace

Namespace Sage.Accounting.Stock.Views
Public Class BinItemWarehouseViews
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.Stock.Views.BinItemWarehouseView)
End Class
Public Class BinItemWarehouseView
Inherits Sage.ObjectStore.PersistentObject
    Public Property BinItem As Sage.Accounting.Stock.BinItem = New Sage.Accounting.Stock.BinItem
End Class
Public Class StockItemWarehouseViews
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.Stock.Views.StockItemWarehouseView)
End Class
Public Class StockItemWarehouseView
Inherits Sage.ObjectStore.PersistentObject
    Public Property WarehouseItem As Sage.Accounting.Stock.WarehouseItem = New Sage.Accounting.Stock.WarehouseItem
End Class
Public Class StockItemUnitViews
Inherits Sage.ObjectStore.PersistentObject
    Public Property Query As Sage.ObjectStore.Query = New Sage.ObjectStore.Query
    ''' <summary>
    ''' Find always returns Nothing here whatever is asked for, so a caller sees no match even where
    ''' the real view would return one; First keeps its initial object.
    ''' </summary>
    Public Function Find(ParamArray a() As Object) As Object
    Return Nothing
    End Function
    Public Property First As Object = New Sage.ObjectStore.DetailObject
End Class
End Namespace

Namespace Sage.Accounting.SystemManager
Public Class DepartmentFactory
Inherits Sage.ObjectStore.FactoryBase(Of DepartmentFactory, Sage.Accounting.SystemManager.Department)
    Public Function FetchWithDepartmentCode(ParamArray a() As Object) As Sage.Accounting.SystemManager.Department
    Return FetchWhere("DepartmentCode", a(0))
    End Function
End Class
Public Class CostCentreFactory
Inherits Sage.ObjectStore.FactoryBase(Of CostCentreFactory, Sage.Accounting.SystemManager.CostCentre)
    Public Function FetchWithCostCentreCode(ParamArray a() As Object) As Sage.Accounting.SystemManager.CostCentre
    Return FetchWhere("CostCentreCode", a(0))
    End Function
End Class
Public Class CountryCode
Inherits Sage.ObjectStore.PersistentObject
    Public Property Code As String = ""
    Public Property Name As String = ""
    Public Property SYSCountryCode As Object
End Class
Public Class SYSDocumentLayoutVersions
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.SystemManager.SYSDocumentLayoutVersion)
End Class
Public Class SYSDocumentLayoutVersionsFactory
Inherits Sage.ObjectStore.FactoryBase(Of SYSDocumentLayoutVersionsFactory, Sage.Accounting.SystemManager.SYSDocumentLayoutVersions)
End Class
Public Class SYSDocumentLayoutVersion
Inherits Sage.ObjectStore.PersistentObject
    Public Property Name As String = ""
    Public Property SYSDocumentTypeID As Object
End Class
Public Class CountryCodes
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.SystemManager.CountryCode)
End Class
Public Class CountryCodesFactory
Inherits Sage.ObjectStore.FactoryBase(Of CountryCodesFactory, Sage.Accounting.SystemManager.CountryCodes)
End Class
Public Class CountryCodeFactory
Inherits Sage.ObjectStore.FactoryBase(Of CountryCodeFactory, Sage.Accounting.SystemManager.CountryCode)
End Class
Public Class CurrencyCoordinator
Inherits Sage.ObjectStore.PersistentObject
    Public Property DefinedCurrencyToRate As Object
    Public Property DefinedCurrencyFromRate As Object
    Public Property CalculateCurrencyRates As Object
End Class
Public Partial Class FinancialCurrency
Inherits Sage.ObjectStore.PersistentObject
    Public Property CurrencyISOCode As Object = New Sage.ObjectStore.DetailObject
    Public Property Name As String = ""
    Public Property Symbol As Object
    Public ReadOnly Property SYSCurrencyID As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property ExchangeRateType As Object
    Public Property CoreCurrencyRate As Object
    Public Property EuroCurrencyRate As Object
    Public Property ThisIsBaseCurrency As Object
    Public Property ThisIsEuroCurrency As Object
    Public Property IsBaseCurrency As Object
End Class
Public Class CompanyDetail
Inherits Sage.ObjectStore.PersistentObject
    Public Property Name As String = ""
    Public Property ContactDetail As Object = New Sage.ObjectStore.DetailObject
End Class
Public Class CompanyDetailFactory
Inherits Sage.ObjectStore.FactoryBase(Of CompanyDetailFactory, Sage.Accounting.SystemManager.CompanyDetail)
End Class
Public Class SYSAccountingPeriods
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.SystemManager.SYSAccountingPeriod)
End Class
Public Class SYSAccountingPeriodsFactory
Inherits Sage.ObjectStore.FactoryBase(Of SYSAccountingPeriodsFactory, Sage.Accounting.SystemManager.SYSAccountingPeriods)
End Class
Public Class SYSAccountingPeriod
Inherits Sage.ObjectStore.PersistentObject
    Public ReadOnly Property SYSAccountingPeriodID As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property StartDate As Object
    Public Property EndDate As Object
End Class
Public Class SYSModuleAccountingPeriods
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.SystemManager.SYSModuleAccountingPeriod)
End Class
Public Class SYSModuleAccountingPeriodsFactory
Inherits Sage.ObjectStore.FactoryBase(Of SYSModuleAccountingPeriodsFactory, Sage.Accounting.SystemManager.SYSModuleAccountingPeriods)
End Class
Public Class SYSModuleAccountingPeriod
Inherits Sage.ObjectStore.PersistentObject
    Public Property SYSModulePostingStatusID As Object
    Public Property AccountingPeriod As Object = New Sage.ObjectStore.DetailObject
End Class
Public Class SYSFinancialYears
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.SystemManager.SYSFinancialYear)
End Class
Public Class SYSFinancialYearsFactory
Inherits Sage.ObjectStore.FactoryBase(Of SYSFinancialYearsFactory, Sage.Accounting.SystemManager.SYSFinancialYears)
End Class
Public Class SYSFinancialYear
Inherits Sage.ObjectStore.PersistentObject
    Public Property StartDate As Object
End Class
Public Class SYSCurrentFinancialYear
Inherits Sage.ObjectStore.PersistentObject
    Public Property StartDate As Object
    Public Property NumberOfPeriodsInYear As Object
End Class
Public Class SYSCurrentFinancialYearFactory
Inherits Sage.ObjectStore.FactoryBase(Of SYSCurrentFinancialYearFactory, Sage.Accounting.SystemManager.SYSCurrentFinancialYear)
End Class
Public Class SystemSetting
Inherits Sage.ObjectStore.PersistentObject
    Public Property UseSegmentedAddress As Object
    Public Property OpenAccountingPeriods As Object
    Public Property TransactionDateValidationTerms As Object = New Sage.ObjectStore.DetailObject
    Public Property UsePeriodExchangeRates As Object
    Public Property UseCostCentreBreakdown As Object
End Class
Public Class SystemSettingFactory
Inherits Sage.ObjectStore.FactoryBase(Of SystemSettingFactory, Sage.Accounting.SystemManager.SystemSetting)
End Class
Public Partial Class FinancialCurrencies
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.SystemManager.FinancialCurrency)
End Class
Public Class FinancialCurrenciesFactory
Inherits Sage.ObjectStore.FactoryBase(Of FinancialCurrenciesFactory, Sage.Accounting.SystemManager.FinancialCurrencies)
End Class
Public Class SYSTraderContactRole
Inherits Sage.ObjectStore.PersistentObject
    Public Property Role As Object
    Public Property UseForCustomerAccounts As Object
    Public Property UseForSupplierAccounts As Object
    Public Property IsDefaultRole As Object
    Public ReadOnly Property SYSTraderContactRoleDbKey As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
End Class
Public Class SYSTraderContactRoles
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.SystemManager.SYSTraderContactRole)
End Class
Public Class SYSTraderContactRolesFactory
Inherits Sage.ObjectStore.FactoryBase(Of SYSTraderContactRolesFactory, Sage.Accounting.SystemManager.SYSTraderContactRoles)
End Class
Public Class Salutations
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.Common.Salutation)
End Class
Public Class SalutationsFactory
Inherits Sage.ObjectStore.FactoryBase(Of SalutationsFactory, Sage.Accounting.SystemManager.Salutations)
End Class
Public Class SalutationFactory
Inherits Sage.ObjectStore.FactoryBase(Of SalutationFactory, Sage.Accounting.Common.Salutation)
    Public Function FetchWithSalutationCode(ParamArray a() As Object) As Sage.Accounting.Common.Salutation
    Return FetchWhere("SalutationCode", a(0))
    End Function
End Class
Public Class SYSCreditPosition
Inherits Sage.ObjectStore.PersistentObject
    Public Property Name As String = ""
    Public ReadOnly Property SYSCreditPositionID As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
End Class
Public Class SYSCreditPositions
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.SystemManager.SYSCreditPosition)
End Class
Public Class SYSCreditPositionsFactory
Inherits Sage.ObjectStore.FactoryBase(Of SYSCreditPositionsFactory, Sage.Accounting.SystemManager.SYSCreditPositions)
End Class
Public Class SYSCreditBureau
Inherits Sage.ObjectStore.PersistentObject
    Public Property Name As String = ""
    Public ReadOnly Property SYSCreditBureauID As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
End Class
Public Class SYSCreditBureaus
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.SystemManager.SYSCreditBureau)
End Class
Public Class SYSCreditBureausFactory
Inherits Sage.ObjectStore.FactoryBase(Of SYSCreditBureausFactory, Sage.Accounting.SystemManager.SYSCreditBureaus)
End Class
Public Class CostCentres
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.SystemManager.CostCentre)
End Class
Public Class CostCentresFactory
Inherits Sage.ObjectStore.FactoryBase(Of CostCentresFactory, Sage.Accounting.SystemManager.CostCentres)
End Class
Public Class CostCentre
Inherits Sage.ObjectStore.PersistentObject
    Public Property Code As String = ""
    Public Property Name As String = ""
End Class
Public Class Departments
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.SystemManager.Department)
End Class
Public Class DepartmentsFactory
Inherits Sage.ObjectStore.FactoryBase(Of DepartmentsFactory, Sage.Accounting.SystemManager.Departments)
End Class
Public Class Department
Inherits Sage.ObjectStore.PersistentObject
    Public Property Code As String = ""
    Public Property Name As String = ""
End Class
Public Partial Class FinancialCurrencyFactory
Inherits Sage.ObjectStore.FactoryBase(Of FinancialCurrencyFactory, Sage.Accounting.SystemManager.FinancialCurrency)
End Class
End Namespace

Namespace Sage.Accounting.TaxModule
Public Class TaxCode
Inherits Sage.ObjectStore.PersistentObject
    Public Property Code As String = ""
    Public Property TaxRate As Object
    Public Property CodeAndName As Object
    Public Property Rate As Object
    Public Property Name As String = ""
    Public Property InputNominalCode As Object = New Sage.ObjectStore.DetailObject
    Public Property OutputNominalCode As Object = New Sage.ObjectStore.DetailObject
    Public Property ECTerms As Object
    Public ReadOnly Property SYSTaxRate As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
End Class
Public Partial Class TaxCodeFactory
Inherits Sage.ObjectStore.FactoryBase(Of TaxCodeFactory, Sage.Accounting.TaxModule.TaxCode)
    Public Function FetchTaxCodeWithCode(ParamArray a() As Object) As Sage.Accounting.TaxModule.TaxCode
    Return Fetch(CStr(a(0)))
    End Function
End Class
Public Class TaxCodesFactory
Inherits Sage.ObjectStore.FactoryBase(Of TaxCodesFactory, Sage.Accounting.TaxModule.TaxCodes)
End Class
Public Class TaxCodes
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.TaxModule.TaxCode)
End Class
End Namespace

Namespace Sage.Accounting.TimesheetAndExpenses
Public Class ExpensesConfig
Inherits Sage.ObjectStore.PersistentObject
    Public Property AllowExpenseUserEntry As Object
    Public Property UseExpenseCategories As Object
End Class
Public Class ExpensesConfigFactory
Inherits Sage.ObjectStore.FactoryBase(Of ExpensesConfigFactory, Sage.Accounting.TimesheetAndExpenses.ExpensesConfig)
End Class
Public Class ExpenseCategoryItem
Inherits Sage.ObjectStore.PersistentObject
    Public Property Code As String = ""
    Public Property Description As String = ""
    Public Property ParentCategoryID As Object
    Public Property TaxCode As Sage.Accounting.TaxModule.TaxCode = New Sage.Accounting.TaxModule.TaxCode
    Public Property CategoryID As Object
    Public Property IsUnitBased As Object
    Public Property UnitRate As Object
    Public Property NominalAccountNumber As Object
End Class
Public Class ExpenseCategoryItems
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.TimesheetAndExpenses.ExpenseCategoryItem)
End Class
Public Class ExpenseCategoryItemsFactory
Inherits Sage.ObjectStore.FactoryBase(Of ExpenseCategoryItemsFactory, Sage.Accounting.TimesheetAndExpenses.ExpenseCategoryItems)
End Class
Public Class ExpenseCategoryGroups
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.TimesheetAndExpenses.ExpenseCategoryGroup)
End Class
Public Class ExpenseCategoryGroupsFactory
Inherits Sage.ObjectStore.FactoryBase(Of ExpenseCategoryGroupsFactory, Sage.Accounting.TimesheetAndExpenses.ExpenseCategoryGroups)
End Class
Public Class ExpenseCategoryGroup
Inherits Sage.ObjectStore.PersistentObject
    Public Property CategoryID As Object
    Public Property Code As String = ""
    Public Property Description As String = ""
End Class
Public Class ExpenseSheetCoordinator
Inherits Sage.ObjectStore.PersistentObject
    Public Property ExpenseClaimSheet As Object = New Sage.ObjectStore.DetailObject
    Public Property ClaimantSupplierDetail As Object
    Public Property CashBookEnabled As Object
    Public Property DefaultBank As Object = New Sage.ObjectStore.DetailObject
    Public Property DefaultNominalBank As Object = New Sage.ObjectStore.DetailObject
End Class
Public Class ExpenseSheetCoordinatorFactory
Inherits Sage.ObjectStore.FactoryBase(Of ExpenseSheetCoordinatorFactory, Sage.Accounting.TimesheetAndExpenses.ExpenseSheetCoordinator)
End Class
Public Class ExpenseSheet
Inherits Sage.ObjectStore.PersistentObject
    Public Property ClaimDate As Object
    Public Property Reference As String = ""
    Public Property ChequeNumber As Object
    Public Property PaymentMethod As Object
    Public Property Currency As Object
    Public Property ToBaseCurrencyRate As Object
    Public Property ClaimNumber As Object
End Class
Public Enum ExpenseSheetStatusEnum
    Submitted = 0
    Saved = 1
End Enum
Public Class ActivityGroup
Inherits Sage.ObjectStore.PersistentObject
    Public Property Children As Object
End Class
Public Class ActivityGroupFactory
Inherits Sage.ObjectStore.FactoryBase(Of ActivityGroupFactory, Sage.Accounting.TimesheetAndExpenses.ActivityGroup)
End Class
Public Class ActivityItem
Inherits Sage.ObjectStore.PersistentObject
    Public Property PCProjectCostItem As Sage.Accounting.ProjectCosting.PCProjectCostItem = New Sage.Accounting.ProjectCosting.PCProjectCostItem
    Public Property ID As Object
    Public Property Code As String = ""
    Public Property Description As String = ""
End Class
Public Class ActivityComponent
Inherits Sage.Accounting.TimesheetAndExpenses.ActivityItem
End Class
Public Class ExpenseRecord
Inherits Sage.ObjectStore.PersistentObject
    Public Property DateIncurred As Object
    Public Property [Date] As Object
    Public Property Description As String = ""
    Public Property ClaimActivityGroup As Object
    Public Property ClaimActivityItem As Object
    Public Property ClaimCategoryGroup As Object
    Public Property ClaimCategoryItem As Object = New Sage.ObjectStore.DetailObject
    Public Property Quantity As Object
    Public Property GrossAmount As Object
    Public Property TaxAmount As Object
    Public Property ReceiptAttached As Object
End Class
Public Enum PaymentMethodEnum
    SupplierAccount = 0
    Cashbook = 1
    [None] = 2
    PayRoll = 3
    BACS = 4
End Enum
Public Class TimesheetsConfig
Inherits Sage.ObjectStore.PersistentObject
    Public Property AllowTimesheetUserEntry As Object
    Public Property RequireTimesheetAuthorisation As Object
    Public Property ProjectIntegration As Object = New Sage.ObjectStore.DetailObject
    Public Property FinancialsIntegration As Object = New Sage.ObjectStore.DetailObject
End Class
Public Class TimesheetsConfigFactory
Inherits Sage.ObjectStore.FactoryBase(Of TimesheetsConfigFactory, Sage.Accounting.TimesheetAndExpenses.TimesheetsConfig)
End Class
Public Class TimeRecord
Inherits Sage.ObjectStore.PersistentObject
    Public Property ActivityGroup As Sage.Accounting.TimesheetAndExpenses.ActivityGroup
    Public Property Resource As Object
    Public Property ActivityItem As Object
    Public Property StartDate As Object
    Public Property PeriodWorkSpan As Object
    Private _ChargeRateID As Object
    Public Property ChargeRateID As Object
    Get
    Return KeyOr(_ChargeRateID, "ChargeRate")
    End Get
    Set(v As Object)
    _ChargeRateID = v
    End Set
    End Property
    Private _CostRateID As Object
    Public Property CostRateID As Object
    Get
    Return KeyOr(_CostRateID, "CostRate")
    End Get
    Set(v As Object)
    _CostRateID = v
    End Set
    End Property
    Public Property ChargeRate As Sage.Accounting.People.ChargeRate
    Public Property TotalCharge As Object
    Public Property CostRate As Sage.Accounting.People.CostRate
    Public Property TotalCost As Object
    Public Property Narrative As String = ""
    ''' <summary>
    ''' SetStatus ignores the status passed and returns Nothing in this stub, so the time record is
    ''' unchanged; in Sage 200 the record's status is set.
    ''' </summary>
    Public Function SetStatus(ParamArray a() As Object) As Object
    Return Nothing
    End Function
    Public Property PostedToPayroll As Object
    Public ReadOnly Property TimeRecordID As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
End Class
Public Class TimeRecordFactory
Inherits Sage.ObjectStore.FactoryBase(Of TimeRecordFactory, Sage.Accounting.TimesheetAndExpenses.TimeRecord)
End Class
Public Class TimeRecordCoordinator
Inherits Sage.ObjectStore.PersistentObject
End Class
Public Class TimeAndExpenseUserProfile
Inherits Sage.ObjectStore.PersistentObject
    Public Property Person As Object
End Class
Public Class TimeAndExpenseUserProfileFactory
Inherits Sage.ObjectStore.FactoryBase(Of TimeAndExpenseUserProfileFactory, Sage.Accounting.TimesheetAndExpenses.TimeAndExpenseUserProfile)
    Public Function FetchByPersonID(ParamArray a() As Object) As Sage.Accounting.TimesheetAndExpenses.TimeAndExpenseUserProfile
    Return FetchWhere("PersonID", a(0))
    End Function
    Public Function FetchByUserNumber(ParamArray a() As Object) As Sage.Accounting.TimesheetAndExpenses.TimeAndExpenseUserProfile
    Return FetchWhere("UserNumber", a(0))
    End Function
End Class
Public Class WorkSpan
Inherits Sage.ObjectStore.PersistentObject
End Class
Public Class WorkSpanFactory
Inherits Sage.ObjectStore.FactoryBase(Of WorkSpanFactory, Sage.Accounting.TimesheetAndExpenses.WorkSpan)
End Class
Public Class TimeRecords
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.TimesheetAndExpenses.TimeRecord)
End Class
Public Class TimeRecordsFactory
Inherits Sage.ObjectStore.FactoryBase(Of TimeRecordsFactory, Sage.Accounting.TimesheetAndExpenses.TimeRecords)
End Class
Public Class ExpenseCategoryItemFactory
Inherits Sage.ObjectStore.FactoryBase(Of ExpenseCategoryItemFactory, Sage.Accounting.TimesheetAndExpenses.ExpenseCategoryItem)
End Class
End Namespace

Namespace Sage.Accounting.TradeLedger
Public Class TraderDocumentTypes
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Accounting.TradeLedger.TraderDocumentType)
End Class
Public Class TraderDocumentType
Inherits Sage.ObjectStore.PersistentObject
    Public Property SYSDocumentLayoutVersionID As Object
    Public Property DocumentType As Object
End Class
Public Class NominalAnalysisItem
Inherits Sage.ObjectStore.PersistentObject
    Public Property NominalSpecification As Sage.Accounting.Common.NominalSpecification
    Public Property Narrative As String = ""
    Public Property Amount As Object
End Class
Public Class TaxAnalysisItem
Inherits Sage.ObjectStore.PersistentObject
    Public Property TaxCode As Sage.Accounting.TaxModule.TaxCode
    Public Property Goods As Object
    Public Property TaxAmount As Object
End Class
Public Class TradingAccountAgedBalanceCoordinator
Inherits Sage.ObjectStore.PersistentObject
    Public Property AgedBalances As Object
End Class
Public Class TradingAccountAgedBalance
Inherits Sage.ObjectStore.PersistentObject
    Public Property Balance As Object
    Public Property AgeInMonths As Object
End Class
Public Partial Class Trader
Inherits Sage.ObjectStore.PersistentObject
    Public Property Reference As String = ""
    Public Property Name As String = ""
    Public Property MainAddress As Object = New Sage.ObjectStore.DetailObject
    Public Property DefaultTaxCode As Object = New Sage.ObjectStore.DetailObject
    Public Property OrderPriority As Object
    Public Property PaymentTermsBasis As Object
    Public Property SupplierPaymentGroup As Object = New Sage.ObjectStore.DetailObject
    Public Property SupplierFactorHouse As Object = New Sage.ObjectStore.DetailObject
    Public ReadOnly Property PLSupplierAccount As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property SupplierCreditInfo As Object = New Sage.ObjectStore.DetailObject
    Public Property PrimaryBank As Object = New Sage.ObjectStore.DetailObject
    Public Property CountryCode As Sage.Accounting.SystemManager.CountryCode
    Public Property MainTelephoneCountryCode As Object
    Public Property MainTelephoneAreaCode As Object
    Public Property MainTelephoneSubscriberNumber As Object
    Public Property MainFaxCountryCode As Object
    Public Property MainFaxAreaCode As Object
    Public Property MainFaxSubscriberNumber As Object
    Public Property MainWebSite As Object
    Public Property DefaultNominalCode As Object
    Public Property DocumentTypes As Object
    Public Property Contacts As Object = New Sage.ObjectStore.DetailObject
    Public Property IsDirty As Object
    Public Property DefaultNominalCostCentre As Object
    Public Property DefaultNominalDepartment As Object
    Public Property DefaultNominalAccountNumber As Object
    Public Property SYSCurrencyID As Object
    Public Property PaymentTermsDays As Object
    Public Property EarlySettlementDiscountPercent As Object
    Public Property EarlySettlementDiscountDays As Object
    Public Property OnHold As Object
    Public Property TaxRegistrationCode As Object
    Public Property PaymentTermsBasisText As Object
    Public Property AnalysisCode1 As String = ""
    Public Property AnalysisCode2 As String = ""
    Public Property AnalysisCode3 As String = ""
    Public Property AnalysisCode4 As String = ""
    Public Property AnalysisCode5 As String = ""
    Public Property AnalysisCode6 As String = ""
    Public Property AnalysisCode7 As String = ""
    Public Property AnalysisCode8 As String = ""
    Public Property AnalysisCode9 As String = ""
    Public Property AnalysisCode10 As String = ""
    Public Property AnalysisCode11 As String = ""
    Public Property AnalysisCode12 As String = ""
    Public Property AnalysisCode13 As String = ""
    Public Property AnalysisCode14 As String = ""
    Public Property AnalysisCode15 As String = ""
    Public Property AnalysisCode16 As String = ""
    Public Property AnalysisCode17 As String = ""
    Public Property AnalysisCode18 As String = ""
    Public Property AnalysisCode19 As String = ""
    Public Property AnalysisCode20 As String = ""
    Public Property ShortName As String = ""
    Public Property FactorHouse As Sage.Accounting.SalesLedger.FactorHouse = New Sage.Accounting.SalesLedger.FactorHouse
End Class
Public Class TradingAccountEntryDrillDown
Inherits Sage.ObjectStore.PersistentObject
    Public Property NominalEntries As Object
End Class
End Namespace

Namespace Sage.Common.Faults
Public Class ApplicationError
Inherits Sage.ObjectStore.PersistentObject
    Public Property Description As String = ""
End Class
End Namespace

Namespace Sage.IO
Public Class IFileInfo
Inherits Sage.ObjectStore.PersistentObject
    Public Property Uri As Object
    Public Property DateTimeModified As Object
End Class
Public Class SageIOFileInfo
Inherits Sage.IO.IFileInfo
End Class
End Namespace

Namespace Sage.Manufacturing.AccountsBusinessObjects
Public Class NominalAccount
Inherits Sage.ObjectStore.PersistentObject
    Public Property NLNominalAccount As Object
End Class
Public Class NominalAccountCollection
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Manufacturing.AccountsBusinessObjects.NominalAccount)
End Class
End Namespace

Namespace Sage.Manufacturing.AccountsBusinessObjects.Factories
Public Class NominalAccountCollectionFactory
Inherits Sage.ObjectStore.FactoryBase(Of NominalAccountCollectionFactory, Sage.Manufacturing.AccountsBusinessObjects.NominalAccountCollection)
End Class
End Namespace

Namespace Sage.Manufacturing.BusinessObjects
Public Enum PeriodFrequency
    Yearly = 0
    HalfYearly = 1
    Quarterly = 2
    FourWeekly = 3
    Monthly = 4
    [None] = 5
End Enum
Public Enum BomVersionStatus
    [New] = 0
    Active = 1
    Obsolete = 2
    Retired = 3
    Hidden = 4
    Historic = 5
    [None] = 6
    Review = 7
End Enum
Public Enum BomHistoryType
    Updated = 0
    Obsoleted = 1
End Enum
Public Enum OperationPhase
    Setup = 0
    Process = 1
    Finish = 2
    Runtime = 3
    Teardown = 4
End Enum
Public Enum OperationResourceType
    Labour = 0
    LabourGroup = 1
    Machine = 2
    MachineGroup = 3
    Tool = 4
    ToolsGroup = 5
    ToolGroup = 6
End Enum
End Namespace

Namespace Sage.Manufacturing.BusinessObjects.Attachments
Public Class BomRecordAttachment
Inherits Sage.Accounting.Common.Attachment
End Class
End Namespace

Namespace Sage.Manufacturing.BusinessObjects.BillOfMaterials
Public Class BomRecord
Inherits Sage.ObjectStore.PersistentObject
    Public Property BuildPackageSelector As Object = New Sage.ObjectStore.DetailObject
    Public Property Reference As Object
    Public Property VersionCoordinator As Object = New Sage.ObjectStore.DetailObject
    Public Property Description As String = ""
    Public Property ChangeReference As String = ""
    Public Property QualityStandard As Object
    Public Property BomVersion As Object
    Public Property BomReasonForHoldObject As Object = New Sage.ObjectStore.DetailObject
    Public Property IsOnHold As Object
    Public Property EffectiveFromDate As Object
    Public Property EffectiveToDate As Object
    Public Property AnalysisCode1 As String = ""
    Public Property AnalysisCode2 As String = ""
    Public Property AnalysisCode3 As String = ""
    Public Property AnalysisCode4 As String = ""
    Public Property AnalysisCode5 As String = ""
    Public Property AnalysisCode6 As String = ""
    Public Property AnalysisCode7 As String = ""
    Public Property AnalysisCode8 As String = ""
    Public Property AnalysisCode9 As String = ""
    Public Property AnalysisCode10 As String = ""
    Public Property AnalysisCode11 As String = ""
    Public Property AnalysisCode12 As String = ""
    Public Property AnalysisCode13 As String = ""
    Public Property AnalysisCode14 As String = ""
    Public Property AnalysisCode15 As String = ""
    Public Property AnalysisCode16 As String = ""
    Public Property AnalysisCode17 As String = ""
    Public Property AnalysisCode18 As String = ""
    Public Property AnalysisCode19 As String = ""
    Public Property AnalysisCode20 As String = ""
    Public Property BomVersionStatus As Object
    Public Property IsCheckedOut As Object
    Public Property HistoryCoordinator As Object = New Sage.ObjectStore.DetailObject
End Class
Public Class BomComponentLine
Inherits Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomLine
    Public Property SequenceNumber As Object
    Public Property LineType As Object
    Public Property ShowCommentOnReport As Object
    Public Property StockCode As String = ""
    Public Property StockItem As Sage.Accounting.Stock.StockItem
    Public Property Description As String = ""
    Public Property DocumentFile As Object
    Public Property CommentText As String = ""
    Public Property UnitOfMeasure As Object
    Public Property Quantity As Object
    Public Property Instructions As String = ""
    Public Property Notes As String = ""
    Public ReadOnly Property BomComponentLineID As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
End Class
Public Enum BomComponentLineType
    Component = 0
    Subassembly = 1
    Phantom = 2
    Comment = 3
    Document = 4
    BomComponent = 5
End Enum
Public Enum BomStockItemType
    Component = 0
    Subassembly = 1
    Phantom = 2
End Enum
Public Class BomOperationLine
Inherits Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomLine
    Public Property SequenceNumber As Object
    Public Property LineType As Object
    Public Property ShowCommentOnReport As Object
    Public Property OPOperationID As Object
    Public Property BomOperationObject As Object
    Public Property DocumentFile As Object
    Public Property CommentText As String = ""
    Public ReadOnly Property BomOperationLineID As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property Description As String = ""
End Class
Public Enum BomOperationLineType
    Operation = 0
    Comment = 1
    Document = 2
    OpComponent = 3
    OpComment = 4
    OpDocument = 5
End Enum
Public Class BomComponentLineCollection
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomComponentLine)
End Class
Public Class BomOperationLineCollection
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomOperationLine)
End Class
Public Class BomRecordCollection
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomRecord)
End Class
Public Class BomSetting
Inherits Sage.ObjectStore.PersistentObject
    Public Property ComponentSequenceInterval As Object
    Public Property ComponentSequenceStart As Object
    Public Property OperationSequenceInterval As Object
    Public Property OperationSequenceStart As Object
    Public Property OrderSequenceByReference As Object
    Public Property OrderSequenceByStockCode As Object
    Public Property UseVersionControl As Object
    Public Property AllowEditOfActiveBoms As Object
    Public Property UseSpecificVersionForSubassemblies As Object
End Class
Public Class BomReasonForHold
Inherits Sage.ObjectStore.PersistentObject
    Public Property Code As String = ""
    Public Property Description As String = ""
End Class
Public Class BomReasonForHoldCollection
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomReasonForHold)
End Class
Public Class BomOperation
Inherits Sage.Manufacturing.BusinessObjects.Operations.Operation
End Class
End Namespace

Namespace Sage.Manufacturing.BusinessObjects.BillOfMaterials.Factories
Public Class BomComponentLineFactory
Inherits Sage.ObjectStore.FactoryBase(Of BomComponentLineFactory, Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomComponentLine)
End Class
Public Class BomOperationLineFactory
Inherits Sage.ObjectStore.FactoryBase(Of BomOperationLineFactory, Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomOperationLine)
End Class
Public Class BomOperationFactory
Inherits Sage.ObjectStore.FactoryBase(Of BomOperationFactory, Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomOperation)
End Class
Public Class BomRecordFactory
Inherits Sage.ObjectStore.FactoryBase(Of BomRecordFactory, Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomRecord)
End Class
Public Class BomRecordCollectionFactory
Inherits Sage.ObjectStore.FactoryBase(Of BomRecordCollectionFactory, Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomRecordCollection)
End Class
Public Class BomSettingFactory
Inherits Sage.ObjectStore.FactoryBase(Of BomSettingFactory, Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomSetting)
End Class
Public Class BomReasonForHoldCollectionFactory
Inherits Sage.ObjectStore.FactoryBase(Of BomReasonForHoldCollectionFactory, Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomReasonForHoldCollection)
End Class
End Namespace

Namespace Sage.Manufacturing.BusinessObjects.Drawings
Public Class DrawingRecord
Inherits Sage.ObjectStore.PersistentObject
    Public Property Reference As Object
    Public Property Description As String = ""
    Public Property EffectiveToDate As Object
    Public Property EffectiveFromDate As Object
    Public ReadOnly Property DrawingRecordID As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
End Class
End Namespace

Namespace Sage.Manufacturing.BusinessObjects.Drawings.Factories
Public Class DrawingRecordFactory
Inherits Sage.ObjectStore.FactoryBase(Of DrawingRecordFactory, Sage.Manufacturing.BusinessObjects.Drawings.DrawingRecord)
End Class
End Namespace

Namespace Sage.Manufacturing.BusinessObjects.Labour
Public Class LabourResource
Inherits Sage.ObjectStore.PersistentObject
    Public Property LabourResourceGroup As Sage.Manufacturing.BusinessObjects.Labour.LabourResourceGroup
    Public Property CostHeading As Sage.Manufacturing.BusinessObjects.SystemManager.CostHeading
    Public Property NominalAccount As Sage.Manufacturing.AccountsBusinessObjects.NominalAccount
    Public Property OverheadNominalAccount As Object = New Sage.ObjectStore.DetailObject
    Public Property Description As String = ""
    Public Property Reference As String = ""
End Class
Public Class LabourResourceGroup
Inherits Sage.ObjectStore.PersistentObject
    Public Property Description As String = ""
    Public Property GroupReference As Object
    Public ReadOnly Property LabLabourResourceGroupID As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property NominalAccount As Sage.Manufacturing.AccountsBusinessObjects.NominalAccount = New Sage.Manufacturing.AccountsBusinessObjects.NominalAccount
    Public Property OverheadNominalAccount As Object = New Sage.ObjectStore.DetailObject
    Public Property CostHeading As Sage.Manufacturing.BusinessObjects.SystemManager.CostHeading = New Sage.Manufacturing.BusinessObjects.SystemManager.CostHeading
End Class
Public Class LabourResourceGroupCollection
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Manufacturing.BusinessObjects.Labour.LabourResourceGroup)
End Class
Public Class LabourResourceCollection
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Manufacturing.BusinessObjects.Labour.LabourResource)
End Class
End Namespace

Namespace Sage.Manufacturing.BusinessObjects.Labour.Factories
Public Class LabourResourceGroupFactory
Inherits Sage.ObjectStore.FactoryBase(Of LabourResourceGroupFactory, Sage.Manufacturing.BusinessObjects.Labour.LabourResourceGroup)
    Public Function FetchForReference(ParamArray a() As Object) As Sage.Manufacturing.BusinessObjects.Labour.LabourResourceGroup
    Return Fetch(CStr(a(0)))
    End Function
End Class
Public Class LabourResourceFactory
Inherits Sage.ObjectStore.FactoryBase(Of LabourResourceFactory, Sage.Manufacturing.BusinessObjects.Labour.LabourResource)
End Class
Public Class LabourResourceGroupCollectionFactory
Inherits Sage.ObjectStore.FactoryBase(Of LabourResourceGroupCollectionFactory, Sage.Manufacturing.BusinessObjects.Labour.LabourResourceGroupCollection)
End Class
Public Class LabourResourceCollectionFactory
Inherits Sage.ObjectStore.FactoryBase(Of LabourResourceCollectionFactory, Sage.Manufacturing.BusinessObjects.Labour.LabourResourceCollection)
    Public Function FetchByLabourResourceGroup(ParamArray a() As Object) As Sage.Manufacturing.BusinessObjects.Labour.LabourResourceCollection
    Return FetchWhere("LabourResourceGroup", a(0))
    End Function
End Class
End Namespace

Namespace Sage.Manufacturing.BusinessObjects.Machines
Public Class MachineResource
Inherits Sage.ObjectStore.PersistentObject
    Public Property MachineResourceGroup As Sage.Manufacturing.BusinessObjects.Machines.MachineResourceGroup
    Public Property CostHeading As Sage.Manufacturing.BusinessObjects.SystemManager.CostHeading
    Public Property ServiceIntervalFrequency As Object
    Public Property CalibrationIntervalFrequency As Object
    Public Property NominalAccount As Sage.Manufacturing.AccountsBusinessObjects.NominalAccount
    Public Property OverheadNominalAccount As Object = New Sage.ObjectStore.DetailObject
    Public Property Description As String = ""
    Public Property Reference As String = ""
End Class
Public Class MachineResourceGroup
Inherits Sage.ObjectStore.PersistentObject
    Public Property Description As String = ""
    Public Property GroupReference As Object
    Public ReadOnly Property MachMachineResourceGroupID As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property NominalAccount As Sage.Manufacturing.AccountsBusinessObjects.NominalAccount = New Sage.Manufacturing.AccountsBusinessObjects.NominalAccount
    Public Property OverheadNominalAccount As Object = New Sage.ObjectStore.DetailObject
    Public Property CostHeading As Sage.Manufacturing.BusinessObjects.SystemManager.CostHeading = New Sage.Manufacturing.BusinessObjects.SystemManager.CostHeading
End Class
Public Class MachineResourceGroupCollection
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Manufacturing.BusinessObjects.Machines.MachineResourceGroup)
End Class
Public Class MachineResourceCollection
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Manufacturing.BusinessObjects.Machines.MachineResource)
End Class
End Namespace

Namespace Sage.Manufacturing.BusinessObjects.Machines.Factories
Public Class MachineResourceFactory
Inherits Sage.ObjectStore.FactoryBase(Of MachineResourceFactory, Sage.Manufacturing.BusinessObjects.Machines.MachineResource)
End Class
Public Class MachineResourceGroupFactory
Inherits Sage.ObjectStore.FactoryBase(Of MachineResourceGroupFactory, Sage.Manufacturing.BusinessObjects.Machines.MachineResourceGroup)
    Public Function FetchForReference(ParamArray a() As Object) As Sage.Manufacturing.BusinessObjects.Machines.MachineResourceGroup
    Return Fetch(CStr(a(0)))
    End Function
End Class
Public Class MachineResourceGroupCollectionFactory
Inherits Sage.ObjectStore.FactoryBase(Of MachineResourceGroupCollectionFactory, Sage.Manufacturing.BusinessObjects.Machines.MachineResourceGroupCollection)
End Class
Public Class MachineResourceCollectionFactory
Inherits Sage.ObjectStore.FactoryBase(Of MachineResourceCollectionFactory, Sage.Manufacturing.BusinessObjects.Machines.MachineResourceCollection)
    Public Function FetchByMachineResourceGroup(ParamArray a() As Object) As Sage.Manufacturing.BusinessObjects.Machines.MachineResourceCollection
    Return FetchWhere("MachineResourceGroup", a(0))
    End Function
End Class
End Namespace

Namespace Sage.Manufacturing.BusinessObjects.Operations
Public Class Operation
Inherits Sage.ObjectStore.PersistentObject
    Public Property Reference As Object
    Public Property QuantityPerRun As Object
    Public Property Notes As String = ""
    Public Property Subcontract As Object
    Public Property Nonprinting As Object
    Public Property OverlapQuantity As Object
    Public Property Shrinkage As Object
    Public Property OverlapPercentage As Object
    Public Property DefaultRunTimeHours As Object
    Public Property DefaultRunTimeMinutes As Object
    Public Property DefaultRunTimeSeconds As Object
    Public Property DelayHours As Object
    Public Property DelayMinutes As Object
    Public Property DelaySeconds As Object
    Public Property Description As String = ""
    Public Property OperationResources As Object
    Public ReadOnly Property OpOperationID As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
End Class
Public Class OperationResource
Inherits Sage.ObjectStore.PersistentObject
    Public Property Operation As Sage.Manufacturing.BusinessObjects.Operations.Operation
    Public Property OperationPhase As Object
    Public Property ResourceType As Object
    Public Property Reference As Object
    Public Property Description As String = ""
    Public ReadOnly Property OperationResourceID As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
End Class
Public Class OperationCollection
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Manufacturing.BusinessObjects.Operations.Operation)
End Class
Public Class OperationResourceCollection
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Manufacturing.BusinessObjects.Operations.OperationResource)
End Class
End Namespace

Namespace Sage.Manufacturing.BusinessObjects.Operations.Factories
Public Class OperationFactory
Inherits Sage.ObjectStore.FactoryBase(Of OperationFactory, Sage.Manufacturing.BusinessObjects.Operations.Operation)
End Class
Public Class OperationResourceFactory
Inherits Sage.ObjectStore.FactoryBase(Of OperationResourceFactory, Sage.Manufacturing.BusinessObjects.Operations.OperationResource)
End Class
Public Class OperationCollectionFactory
Inherits Sage.ObjectStore.FactoryBase(Of OperationCollectionFactory, Sage.Manufacturing.BusinessObjects.Operations.OperationCollection)
End Class
Public Class OperationResourceCollectionFactory
Inherits Sage.ObjectStore.FactoryBase(Of OperationResourceCollectionFactory, Sage.Manufacturing.BusinessObjects.Operations.OperationResourceCollection)
End Class
End Namespace

Namespace Sage.Manufacturing.BusinessObjects.Sage200.Stock
Public Class MseWarehouseItem
Inherits Sage.ObjectStore.PersistentObject
    Public Property WarehouseItemDbKey As Object
    Public Property IsDefaultWorksOrderWarehouse As Object
End Class
Public Class MseStockItem
Inherits Sage.Accounting.Stock.StockItem
End Class
End Namespace

Namespace Sage.Manufacturing.BusinessObjects.Stock
Public Class MseWarehouseItemCollection
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Manufacturing.BusinessObjects.Stock.MseWarehouseItem)
End Class
Public Class MseWarehouseItem
Inherits Sage.Manufacturing.BusinessObjects.Sage200.Stock.MseWarehouseItem
End Class
End Namespace

Namespace Sage.Manufacturing.BusinessObjects.Stock.Factories
Public Class MseStockItemFactory
Inherits Sage.ObjectStore.FactoryBase(Of MseStockItemFactory, Sage.Manufacturing.BusinessObjects.Sage200.Stock.MseStockItem)
End Class
Public Class MseWarehouseItemCollectionFactory
Inherits Sage.ObjectStore.FactoryBase(Of MseWarehouseItemCollectionFactory, Sage.Manufacturing.BusinessObjects.Stock.MseWarehouseItemCollection)
End Class
Public Class MseWarehouseItemFactory
Inherits Sage.ObjectStore.FactoryBase(Of MseWarehouseItemFactory, Sage.Manufacturing.BusinessObjects.Stock.MseWarehouseItem)
End Class
End Namespace

Namespace Sage.Manufacturing.BusinessObjects.SystemManager
Public Class CostHeading
Inherits Sage.ObjectStore.PersistentObject
    Public Property Name As String = ""
End Class
Public Class CostHeadingCollection
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Manufacturing.BusinessObjects.SystemManager.CostHeading)
End Class
End Namespace

Namespace Sage.Manufacturing.BusinessObjects.SystemManager.Factories
Public Class CostHeadingCollectionFactory
Inherits Sage.ObjectStore.FactoryBase(Of CostHeadingCollectionFactory, Sage.Manufacturing.BusinessObjects.SystemManager.CostHeadingCollection)
End Class
End Namespace

Namespace Sage.Manufacturing.BusinessObjects.Tools
Public Class ToolResource
Inherits Sage.ObjectStore.PersistentObject
    Public Property Description As String = ""
    Public Property ToolResourceGroup As Sage.Manufacturing.BusinessObjects.Tools.ToolResourceGroup
    Public Property CostHeading As Sage.Manufacturing.BusinessObjects.SystemManager.CostHeading
    Public Property NominalAccount As Sage.Manufacturing.AccountsBusinessObjects.NominalAccount
    Public Property OverheadNominalAccount As Object = New Sage.ObjectStore.DetailObject
    Public Property Reference As String = ""
End Class
Public Class ToolResourceGroup
Inherits Sage.ObjectStore.PersistentObject
    Public Property Description As String = ""
    Public Property GroupReference As Object
    Public ReadOnly Property ToolToolingResourceGroupID As Sage.Common.Data.DbKey
    Get
    Return New Sage.Common.Data.DbKey(Id)
    End Get
    End Property
    Public Property NominalAccount As Sage.Manufacturing.AccountsBusinessObjects.NominalAccount = New Sage.Manufacturing.AccountsBusinessObjects.NominalAccount
    Public Property OverheadNominalAccount As Object = New Sage.ObjectStore.DetailObject
    Public Property CostHeading As Sage.Manufacturing.BusinessObjects.SystemManager.CostHeading = New Sage.Manufacturing.BusinessObjects.SystemManager.CostHeading
End Class
Public Class ToolResourceGroupCollection
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Manufacturing.BusinessObjects.Tools.ToolResourceGroup)
End Class
Public Class ToolResourceCollection
Inherits Sage.ObjectStore.PersistentObjectCollection(Of Sage.Manufacturing.BusinessObjects.Tools.ToolResource)
End Class
End Namespace

Namespace Sage.Manufacturing.BusinessObjects.Tools.Factories
Public Class ToolResourceGroupFactory
Inherits Sage.ObjectStore.FactoryBase(Of ToolResourceGroupFactory, Sage.Manufacturing.BusinessObjects.Tools.ToolResourceGroup)
    Public Function FetchForReference(ParamArray a() As Object) As Sage.Manufacturing.BusinessObjects.Tools.ToolResourceGroup
    Return Fetch(CStr(a(0)))
    End Function
End Class
Public Class ToolResourceFactory
Inherits Sage.ObjectStore.FactoryBase(Of ToolResourceFactory, Sage.Manufacturing.BusinessObjects.Tools.ToolResource)
End Class
Public Class ToolResourceGroupCollectionFactory
Inherits Sage.ObjectStore.FactoryBase(Of ToolResourceGroupCollectionFactory, Sage.Manufacturing.BusinessObjects.Tools.ToolResourceGroupCollection)
End Class
Public Class ToolResourceCollectionFactory
Inherits Sage.ObjectStore.FactoryBase(Of ToolResourceCollectionFactory, Sage.Manufacturing.BusinessObjects.Tools.ToolResourceCollection)
    Public Function FetchByToolResourceGroup(ParamArray a() As Object) As Sage.Manufacturing.BusinessObjects.Tools.ToolResourceCollection
    Return FetchWhere("ToolResourceGroup", a(0))
    End Function
End Class
End Namespace

Namespace Sage.ObjectStore
Public Class ObjectStoreException
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
Public Class ObjectNotFoundException
Inherits Sage.Accounting.Exceptions.SageAccountingException
Public Sub New()
End Sub
Public Sub New(m As String)
MyBase.New(m)
End Sub
End Class
End Namespace

