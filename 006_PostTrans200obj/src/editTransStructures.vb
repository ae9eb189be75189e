Option Strict Off
Option Explicit On

''' <summary>
''' Holds one document being edited: a header and its lines keyed by a Long. Neither transHeader nor
''' transLines is created here, so both start as Nothing until a caller assigns them.
''' </summary>
Public Class editTransStructures

    'THEADER EDIT OBJECT
    Public transHeader As Sage200ImportTransHeaderEdit

    'TRANS LINE EDIT OBJECT
    Public transLines As Dictionary(Of Long, transLinesObjEdit)

#Region "transLineObjectEdit Class"

    ''' <summary>
    ''' Edit copy of a document header. Each editable field has three parts: a private value, a
    ''' public _Bool flag and a HasChanged_ function. The setter stores the value and sets both the
    ''' field flag and HeaderHasChanged, even when the new value equals the old one. Only
    ''' assignments through the properties are tracked. Writing THAnal, THSpareText, THSpareBit,
    ''' THSpareNumber or THSpareDate elements directly, or any of the plain public fields further
    ''' down, leaves every flag untouched. No flag is ever cleared inside this class; callers reset
    ''' the public _Bool fields and HeaderHasChanged themselves.
    ''' </summary>
    Public Class Sage200ImportTransHeaderEdit
        'NOTES
        '
        'HEADER EDIT OBJECT
        ' - Transactions and Docs created from VBA macro go into POSTTRANS
        ' - Documents posted from Sage that have ALREADY been hit (eg writing to history)
        '   cannot be changed as there are analIsations etc that the program needs to know
        ' - Thus Edit Transactions is used for EDITING transactinos where we can change the lines
        '   ( doesn't need to understand things like bank balance changes and multi currency etc)
        'THEADER EDIT OBJECT


        Public THEdDocNo As String = "" 'used for editing and export to excel
        ''' <summary>
        ''' THEdStatus is plain text outside the change tracking, so assigning it never raises
        ''' HeaderHasChanged or any _Bool flag. GetHeaderStatus produces words such as "Draft" or
        ''' "OnHold", but nothing in this class stores its result here. A caller that wants the
        ''' status kept must assign it, and must reset it when the object is reused.
        ''' </summary>
        Public THEdStatus As String = ""

        ''' <summary>
        ''' ErrorCount and RowNumber are plain Long fields that no method in this class reads or
        ''' changes. They start at 0 and no loader resets them. If one header object is reused for
        ''' several sheet rows or documents, the previous values carry over until a caller clears
        ''' them.
        ''' </summary>
        Public ErrorCount As Long = 0
        Public RowNumber As Long = 0

        ''' <summary>
        ''' Set by every header property setter and never reset in this class. It becomes True once
        ''' any tracked field has been assigned, whether or not the value differed.
        ''' </summary>
        Public HeaderHasChanged As Boolean = False
        ''' <summary>
        ''' HasALineToDoCommand starts False and nothing here changes it. As a plain field it is
        ''' independent of HeaderHasChanged: a header can report a change while this is False, or
        ''' hold True with no tracked field changed.
        ''' </summary>
        Public HasALineToDoCommand As Boolean = False


        ''' <summary>
        ''' 1 Jan 1900 is the value before any set. The flag, not the date, tells whether a value
        ''' was supplied.
        ''' </summary>
        Private THTransDate_ As Date = DateSerial(1900, 1, 1)
        ''' <summary>
        ''' Public so a caller can clear it after writing the date back. HasChanged_THTransDate only
        ''' returns this field, so clearing it resets this one date. HeaderHasChanged stays True
        ''' until it is cleared as well, and the other fields' flags are not affected.
        ''' </summary>
        Public THTransDate_Bool As Boolean = False
        ''' <summary>
        ''' Before any assignment the getter returns the 1900 placeholder. A caller that copies this
        ''' value into a document without first checking THTransDate_Bool would write the
        ''' placeholder as though it were a real transaction date.
        ''' </summary>
        Public Property THTransDate() As Date
            Get
                Return THTransDate_
            End Get
            Set(ByVal value As Date)
                ' No range check is made, so any Date is stored, including 1 Jan 1900 itself.
                ' After that assignment the value equals the placeholder yet the flag is True.
                ' This is the one case where comparing the date against 1900 gives the wrong
                ' answer.
                THTransDate_ = value
                HeaderHasChanged = True
                THTransDate_Bool = True
            End Set
        End Property
        ''' <summary>
        ''' The result is the stored flag, not a comparison of old and new values. Setting a date
        ''' and then setting it back to its first value still returns True. A caller writing False
        ''' to THTransDate_Bool makes this return False even though the date was assigned.
        ''' </summary>
        Public Function HasChanged_THTransDate() As Boolean
            Return THTransDate_Bool
        End Function

        ''' <summary>
        ''' The due delivery date follows the same placeholder and flag rules as THTransDate. Each
        ''' of the three header dates has its own flag, so setting one leaves the other two flags
        ''' False. The shared HeaderHasChanged turns True whichever one is set.
        ''' </summary>
        Private THDueDelDate_ As Date = DateSerial(1900, 1, 1)
        Public THDueDelDate_Bool As Boolean = False
        Public Property THDueDelDate() As Date
            Get
                Return THDueDelDate_
            End Get
            Set(ByVal value As Date)
                THDueDelDate_ = value
                HeaderHasChanged = True
                THDueDelDate_Bool = True
            End Set
        End Property
        Public Function HasChanged_THDueDelDate() As Boolean
            Return THDueDelDate_Bool
        End Function

        ''' <summary>
        ''' None of the readers in this class assign THTransDate, THDueDelDate, THPromDelDate,
        ''' THCustRef, THCustRef2 or THOrderPriority. These keep their start values and False flags
        ''' after readAnalAndSpareTH, readDeliveryAddress and readCashAddress. They change only when
        ''' a caller assigns the property.
        ''' </summary>
        Private THPromDelDate_ As Date = DateSerial(1900, 1, 1)
        Public THPromDelDate_Bool As Boolean = False
        Public Property THPromDelDate() As Date
            Get
                Return THPromDelDate_
            End Get
            Set(ByVal value As Date)
                THPromDelDate_ = value
                HeaderHasChanged = True
                THPromDelDate_Bool = True
            End Set
        End Property
        Public Function HasChanged_THPromDelDate() As Boolean
            Return THPromDelDate_Bool
        End Function

        ''' <summary>
        ''' The scalar string properties start as "" rather than Nothing, so a getter on an
        ''' untouched field returns an empty string that can be compared or joined without a null
        ''' check. The analysis and spare text arrays further down differ: their elements start as
        ''' Nothing.
        ''' </summary>
        Private THCustRef_ As String = ""
        Public THCustRef_Bool As Boolean = False
        Public Property THCustRef() As String
            Get
                Return THCustRef_
            End Get
            Set(ByVal value As String)
                THCustRef_ = value
                HeaderHasChanged = True
                THCustRef_Bool = True
            End Set
        End Property
        Public Function HasChanged_THCustRef() As Boolean
            Return THCustRef_Bool
        End Function

        ''' <summary>
        ''' THCustRef2 is tracked apart from THCustRef. Assigning one leaves the other's flag False,
        ''' so a caller writing back changed fields copies only the reference that was actually
        ''' assigned.
        ''' </summary>
        Private THCustRef2_ As String = ""
        Public THCustRef2_Bool As Boolean = False
        Public Property THCustRef2() As String
            Get
                Return THCustRef2_
            End Get
            Set(ByVal value As String)
                THCustRef2_ = value
                HeaderHasChanged = True
                THCustRef2_Bool = True
            End Set
        End Property
        Public Function HasChanged_THCustRef2() As Boolean
            Return THCustRef2_Bool
        End Function

        ''' <summary>
        ''' The priority is free text with no check against a list of allowed values. Whatever
        ''' string is assigned, "" included, is stored and flagged as changed.
        ''' </summary>
        Private THOrderPriority_ As String = ""
        Public THOrderPriority_Bool As Boolean = False
        Public Property THOrderPriority() As String
            Get
                Return THOrderPriority_
            End Get
            Set(ByVal value As String)
                THOrderPriority_ = value
                HeaderHasChanged = True
                THOrderPriority_Bool = True
            End Set
        End Property
        Public Function HasChanged_THOrderPriority() As Boolean
            Return THOrderPriority_Bool
        End Function

        ''' <summary>
        ''' readCashAddress fills the invoice name, the four invoice address lines, city, county,
        ''' postcode and country in one pass. All their flags are True after it runs, even when the
        ''' source field is empty. A raised flag alone therefore does not show that the value
        ''' differs from the document.
        ''' </summary>
        Private THInvAdd1_ As String = ""
        Public THInvAdd1_Bool As Boolean = False
        Public Property THInvAdd1() As String
            Get
                Return THInvAdd1_
            End Get
            Set(ByVal value As String)
                THInvAdd1_ = value
                HeaderHasChanged = True
                THInvAdd1_Bool = True
            End Set
        End Property
        Public Function HasChanged_THInvAdd1() As Boolean
            Return THInvAdd1_Bool
        End Function

        Private THInvAdd2_ As String = ""
        Public THInvAdd2_Bool As Boolean = False
        Public Property THInvAdd2() As String
            Get
                Return THInvAdd2_
            End Get
            Set(ByVal value As String)
                THInvAdd2_ = value
                HeaderHasChanged = True
                THInvAdd2_Bool = True
            End Set
        End Property
        Public Function HasChanged_THInvAdd2() As Boolean
            Return THInvAdd2_Bool
        End Function

        Private THInvAdd3_ As String = ""
        Public THInvAdd3_Bool As Boolean = False
        Public Property THInvAdd3() As String
            Get
                Return THInvAdd3_
            End Get
            Set(ByVal value As String)
                THInvAdd3_ = value
                HeaderHasChanged = True
                THInvAdd3_Bool = True
            End Set
        End Property
        Public Function HasChanged_THInvAdd3() As Boolean
            Return THInvAdd3_Bool
        End Function

        Private THInvAdd4_ As String = ""
        Public THInvAdd4_Bool As Boolean = False
        Public Property THInvAdd4() As String
            Get
                Return THInvAdd4_
            End Get
            Set(ByVal value As String)
                THInvAdd4_ = value
                HeaderHasChanged = True
                THInvAdd4_Bool = True
            End Set
        End Property
        Public Function HasChanged_THInvAdd4() As Boolean
            Return THInvAdd4_Bool
        End Function

        ''' <summary>
        ''' The postcode is kept exactly as given, with no trimming, spacing or case change.
        ''' Comparisons against other copies of the address need to allow for that.
        ''' </summary>
        Private THInvPostcode_ As String = ""
        Public THInvPostcode_Bool As Boolean = False
        Public Property THInvPostcode() As String
            Get
                Return THInvPostcode_
            End Get
            Set(ByVal value As String)
                THInvPostcode_ = value
                HeaderHasChanged = True
                THInvPostcode_Bool = True
            End Set
        End Property
        Public Function HasChanged_THInvPostcode() As Boolean
            Return THInvPostcode_Bool
        End Function

        Private THInvCity_ As String = ""
        Public THInvCity_Bool As Boolean = False
        Public Property THInvCity() As String
            Get
                Return THInvCity_
            End Get
            Set(ByVal value As String)
                THInvCity_ = value
                HeaderHasChanged = True
                THInvCity_Bool = True
            End Set
        End Property
        Public Function HasChanged_THInvCity() As Boolean
            Return THInvCity_Bool
        End Function

        Private THInvCounty_ As String = ""
        Public THInvCounty_Bool As Boolean = False
        Public Property THInvCounty() As String
            Get
                Return THInvCounty_
            End Get
            Set(ByVal value As String)
                THInvCounty_ = value
                HeaderHasChanged = True
                THInvCounty_Bool = True
            End Set
        End Property
        Public Function HasChanged_THInvCounty() As Boolean
            Return THInvCounty_Bool
        End Function

        ''' <summary>
        ''' THInvCountry takes the source address's Country text. The account's country code read by
        ''' the lookups goes to AccCountryCode. Nothing here compares or copies the two, so they may
        ''' disagree.
        ''' </summary>
        Private THInvCountry_ As String = ""
        Public THInvCountry_Bool As Boolean = False
        Public Property THInvCountry() As String
            Get
                Return THInvCountry_
            End Get
            Set(ByVal value As String)
                THInvCountry_ = value
                HeaderHasChanged = True
                THInvCountry_Bool = True
            End Set
        End Property
        Public Function HasChanged_THInvCountry() As Boolean
            Return THInvCountry_Bool
        End Function

        ''' <summary>
        ''' THCurExch is tracked. THExchangeRate further down is a separate Decimal field with no
        ''' flag.
        ''' </summary>
        Private THCurExch_ As Double = 0
        Public THCurExch_Bool As Boolean = False
        ''' <summary>
        ''' THCurExch is a Double while THExchangeRate below is a Decimal. Under Option Strict Off,
        ''' assigning one to the other converts silently. A rate such as 1.1 held as a Double is a
        ''' binary approximation rather than the exact decimal value.
        ''' </summary>
        Public Property THCurExch() As Double
            Get
                Return THCurExch_
            End Get
            Set(ByVal value As Double)
                THCurExch_ = value
                HeaderHasChanged = True
                THCurExch_Bool = True
            End Set
        End Property
        Public Function HasChanged_THCurExch() As Boolean
            Return THCurExch_Bool
        End Function

        ''' <summary>
        ''' readDeliveryAddress assigns THDelContact twice from the same source value. The second
        ''' assignment stores the same text again, and since the flags are already True nothing
        ''' further changes.
        ''' </summary>
        Private THDelContact_ As String = ""
        Public THDelContact_Bool As Boolean = False
        Public Property THDelContact() As String
            Get
                Return THDelContact_
            End Get
            Set(ByVal value As String)
                THDelContact_ = value
                HeaderHasChanged = True
                THDelContact_Bool = True
            End Set
        End Property
        Public Function HasChanged_THDelContact() As Boolean
            Return THDelContact_Bool
        End Function

        ''' <summary>
        ''' THDelName holds a name only when a caller assigns one. readDeliveryAddress replaces any
        ''' such name with "", so a delivery name set before that load does not survive it.
        ''' </summary>
        Private THDelName_ As String = ""
        Public THDelName_Bool As Boolean = False
        Public Property THDelName() As String
            Get
                Return THDelName_
            End Get
            Set(ByVal value As String)
                THDelName_ = value
                HeaderHasChanged = True
                THDelName_Bool = True
            End Set
        End Property
        Public Function HasChanged_THDelName() As Boolean
            Return THDelName_Bool
        End Function

        Private THPostalName_ As String = ""
        Public THPostalName_Bool As Boolean = False
        Public Property THPostalName() As String
            Get
                Return THPostalName_
            End Get
            Set(ByVal value As String)
                THPostalName_ = value
                HeaderHasChanged = True
                THPostalName_Bool = True
            End Set
        End Property
        Public Function HasChanged_THPostalName() As Boolean
            Return THPostalName_Bool
        End Function

        ''' <summary>
        ''' readCashAddress fills THInvName from the source's AddressLine1, not its PostalName.
        ''' Right after that load, THInvName and THInvAdd1 hold the same text, and the postal name
        ''' sits in THPostalName instead.
        ''' </summary>
        Private THInvName_ As String = ""
        Public THInvName_Bool As Boolean = False
        Public Property THInvName() As String
            Get
                Return THInvName_
            End Get
            Set(ByVal value As String)
                THInvName_ = value
                HeaderHasChanged = True
                THInvName_Bool = True
            End Set
        End Property
        Public Function HasChanged_THInvName() As Boolean
            Return THInvName_Bool
        End Function

        ''' <summary>
        ''' The delivery lines mirror the invoice lines field for field but have their own flags.
        ''' readDeliveryAddress sets only these and readCashAddress only the invoice ones. Loading
        ''' one address therefore never flags fields of the other.
        ''' </summary>
        Private THDelAdd1_ As String = ""
        Public THDelAdd1_Bool As Boolean = False
        Public Property THDelAdd1() As String
            Get
                Return THDelAdd1_
            End Get
            Set(ByVal value As String)
                THDelAdd1_ = value
                HeaderHasChanged = True
                THDelAdd1_Bool = True
            End Set
        End Property
        Public Function HasChanged_THDelAdd1() As Boolean
            Return THDelAdd1_Bool
        End Function

        Private THDelAdd2_ As String = ""
        Public THDelAdd2_Bool As Boolean = False
        Public Property THDelAdd2() As String
            Get
                Return THDelAdd2_
            End Get
            Set(ByVal value As String)
                THDelAdd2_ = value
                HeaderHasChanged = True
                THDelAdd2_Bool = True
            End Set
        End Property
        Public Function HasChanged_THDelAdd2() As Boolean
            Return THDelAdd2_Bool
        End Function

        Private THDelAdd3_ As String = ""
        Public THDelAdd3_Bool As Boolean = False
        Public Property THDelAdd3() As String
            Get
                Return THDelAdd3_
            End Get
            Set(ByVal value As String)
                THDelAdd3_ = value
                HeaderHasChanged = True
                THDelAdd3_Bool = True
            End Set
        End Property
        Public Function HasChanged_THDelAdd3() As Boolean
            Return THDelAdd3_Bool
        End Function

        Private THDelAdd4_ As String = ""
        Public THDelAdd4_Bool As Boolean = False
        Public Property THDelAdd4() As String
            Get
                Return THDelAdd4_
            End Get
            Set(ByVal value As String)
                THDelAdd4_ = value
                HeaderHasChanged = True
                THDelAdd4_Bool = True
            End Set
        End Property
        Public Function HasChanged_THDelAdd4() As Boolean
            Return THDelAdd4_Bool
        End Function

        Private THDelPostcode_ As String = ""
        Public THDelPostcode_Bool As Boolean = False
        Public Property THDelPostcode() As String
            Get
                Return THDelPostcode_
            End Get
            Set(ByVal value As String)
                THDelPostcode_ = value
                HeaderHasChanged = True
                THDelPostcode_Bool = True
            End Set
        End Property
        Public Function HasChanged_THDelPostcode() As Boolean
            Return THDelPostcode_Bool
        End Function

        ''' <summary>
        ''' E-mail, telephone and fax numbers are stored as plain text with no format check. An
        ''' invalid address or number is kept and flagged like any other value.
        ''' </summary>
        Private THDelEmail_ As String = ""
        Public THDelEmail_Bool As Boolean = False
        Public Property THDelEmail() As String
            Get
                Return THDelEmail_
            End Get
            Set(ByVal value As String)
                THDelEmail_ = value
                HeaderHasChanged = True
                THDelEmail_Bool = True
            End Set
        End Property
        Public Function HasChanged_THDelEmail() As Boolean
            Return THDelEmail_Bool
        End Function

        Private THDelTelNo_ As String = ""
        Public THDelTelNo_Bool As Boolean = False
        Public Property THDelTelNo() As String
            Get
                Return THDelTelNo_
            End Get
            Set(ByVal value As String)
                THDelTelNo_ = value
                HeaderHasChanged = True
                THDelTelNo_Bool = True
            End Set
        End Property
        Public Function HasChanged_THDelTelNo() As Boolean
            Return THDelTelNo_Bool
        End Function

        Private THDelFaxNo_ As String = ""
        Public THDelFaxNo_Bool As Boolean = False
        Public Property THDelFaxNo() As String
            Get
                Return THDelFaxNo_
            End Get
            Set(ByVal value As String)
                THDelFaxNo_ = value
                HeaderHasChanged = True
                THDelFaxNo_Bool = True
            End Set
        End Property
        Public Function HasChanged_THDelFaxNo() As Boolean
            Return THDelFaxNo_Bool
        End Function

        Private THDelCity_ As String = ""
        Public THDelCity_Bool As Boolean = False
        Public Property THDelCity() As String
            Get
                Return THDelCity_
            End Get
            Set(ByVal value As String)
                THDelCity_ = value
                HeaderHasChanged = True
                THDelCity_Bool = True
            End Set
        End Property
        Public Function HasChanged_THDelCity() As Boolean
            Return THDelCity_Bool
        End Function

        Private THDelCounty_ As String = ""
        Public THDelCounty_Bool As Boolean = False
        Public Property THDelCounty() As String
            Get
                Return THDelCounty_
            End Get
            Set(ByVal value As String)
                THDelCounty_ = value
                HeaderHasChanged = True
                THDelCounty_Bool = True
            End Set
        End Property
        Public Function HasChanged_THDelCounty() As Boolean
            Return THDelCounty_Bool
        End Function

        ''' <summary>
        ''' THDelCountry, like THInvCountry, is text taken from the source address and is not
        ''' checked against AccCountryCode.
        ''' </summary>
        Private THDelCountry_ As String = ""
        Public THDelCountry_Bool As Boolean = False
        Public Property THDelCountry() As String
            Get
                Return THDelCountry_
            End Get
            Set(ByVal value As String)
                THDelCountry_ = value
                HeaderHasChanged = True
                THDelCountry_Bool = True
            End Set
        End Property
        Public Function HasChanged_THDelCountry() As Boolean
            Return THDelCountry_Bool
        End Function

        ''' <summary>
        ''' Declared with upper bound 20, so indices 0 to 20 exist. Only 1 to 20 are used through
        ''' THAnal1 to THAnal20; index 0 stays Nothing.
        ''' </summary>
        Public THAnal(20) As String
        Public THAnal1_Bool As Boolean = False
        ''' <summary>
        ''' Unlike the scalar string properties, the array elements start as Nothing. THAnal1
        ''' returns Nothing until it is assigned or readAnalAndSpareTH fills it. Callers that
        ''' concatenate or trim the result need to allow for Nothing.
        ''' </summary>
        Public Property THAnal1() As String
            Get
                Return THAnal(1)
            End Get
            Set(ByVal value As String)
                ' The setter writes the same element that readAnalAndSpareTH fills directly. If
                ' that reader runs after an assignment, it overwrites the value without touching
                ' THAnal1_Bool. The flag then stays True but describes the loaded value rather
                ' than the one assigned.
                THAnal(1) = value
                HeaderHasChanged = True
                THAnal1_Bool = True
            End Set
        End Property
        Public Function HasChanged_THAnal1() As Boolean
            Return THAnal1_Bool
        End Function

        Public THAnal2_Bool As Boolean = False
        Public Property THAnal2() As String
            Get
                Return THAnal(2)
            End Get
            Set(ByVal value As String)
                THAnal(2) = value
                HeaderHasChanged = True
                THAnal2_Bool = True
            End Set
        End Property
        Public Function HasChanged_THAnal2() As Boolean
            Return THAnal2_Bool
        End Function

        Public THAnal3_Bool As Boolean = False
        Public Property THAnal3() As String
            Get
                Return THAnal(3)
            End Get
            Set(ByVal value As String)
                THAnal(3) = value
                HeaderHasChanged = True
                THAnal3_Bool = True
            End Set
        End Property
        Public Function HasChanged_THAnal3() As Boolean
            Return THAnal3_Bool
        End Function

        Public THAnal4_Bool As Boolean = False
        Public Property THAnal4() As String
            Get
                Return THAnal(4)
            End Get
            Set(ByVal value As String)
                THAnal(4) = value
                HeaderHasChanged = True
                THAnal4_Bool = True
            End Set
        End Property
        Public Function HasChanged_THAnal4() As Boolean
            Return THAnal4_Bool
        End Function

        Public THAnal5_Bool As Boolean = False
        Public Property THAnal5() As String
            Get
                Return THAnal(5)
            End Get
            Set(ByVal value As String)
                THAnal(5) = value
                HeaderHasChanged = True
                THAnal5_Bool = True
            End Set
        End Property
        Public Function HasChanged_THAnal5() As Boolean
            Return THAnal5_Bool
        End Function

        Public THAnal6_Bool As Boolean = False
        Public Property THAnal6() As String
            Get
                Return THAnal(6)
            End Get
            Set(ByVal value As String)
                THAnal(6) = value
                HeaderHasChanged = True
                THAnal6_Bool = True
            End Set
        End Property
        Public Function HasChanged_THAnal6() As Boolean
            Return THAnal6_Bool
        End Function

        Public THAnal7_Bool As Boolean = False
        Public Property THAnal7() As String
            Get
                Return THAnal(7)
            End Get
            Set(ByVal value As String)
                THAnal(7) = value
                HeaderHasChanged = True
                THAnal7_Bool = True
            End Set
        End Property
        Public Function HasChanged_THAnal7() As Boolean
            Return THAnal7_Bool
        End Function

        Public THAnal8_Bool As Boolean = False
        Public Property THAnal8() As String
            Get
                Return THAnal(8)
            End Get
            Set(ByVal value As String)
                THAnal(8) = value
                HeaderHasChanged = True
                THAnal8_Bool = True
            End Set
        End Property
        Public Function HasChanged_THAnal8() As Boolean
            Return THAnal8_Bool
        End Function

        Public THAnal9_Bool As Boolean = False
        Public Property THAnal9() As String
            Get
                Return THAnal(9)
            End Get
            Set(ByVal value As String)
                THAnal(9) = value
                HeaderHasChanged = True
                THAnal9_Bool = True
            End Set
        End Property
        Public Function HasChanged_THAnal9() As Boolean
            Return THAnal9_Bool
        End Function

        Public THAnal10_Bool As Boolean = False
        Public Property THAnal10() As String
            Get
                Return THAnal(10)
            End Get
            Set(ByVal value As String)
                THAnal(10) = value
                HeaderHasChanged = True
                THAnal10_Bool = True
            End Set
        End Property
        Public Function HasChanged_THAnal10() As Boolean
            Return THAnal10_Bool
        End Function

        Public THAnal11_Bool As Boolean = False
        Public Property THAnal11() As String
            Get
                Return THAnal(11)
            End Get
            Set(ByVal value As String)
                THAnal(11) = value
                HeaderHasChanged = True
                THAnal11_Bool = True
            End Set
        End Property
        Public Function HasChanged_THAnal11() As Boolean
            Return THAnal11_Bool
        End Function

        Public THAnal12_Bool As Boolean = False
        Public Property THAnal12() As String
            Get
                Return THAnal(12)
            End Get
            Set(ByVal value As String)
                THAnal(12) = value
                HeaderHasChanged = True
                THAnal12_Bool = True
            End Set
        End Property
        Public Function HasChanged_THAnal12() As Boolean
            Return THAnal12_Bool
        End Function

        Public THAnal13_Bool As Boolean = False
        Public Property THAnal13() As String
            Get
                Return THAnal(13)
            End Get
            Set(ByVal value As String)
                THAnal(13) = value
                HeaderHasChanged = True
                THAnal13_Bool = True
            End Set
        End Property
        Public Function HasChanged_THAnal13() As Boolean
            Return THAnal13_Bool
        End Function

        Public THAnal14_Bool As Boolean = False
        Public Property THAnal14() As String
            Get
                Return THAnal(14)
            End Get
            Set(ByVal value As String)
                THAnal(14) = value
                HeaderHasChanged = True
                THAnal14_Bool = True
            End Set
        End Property
        Public Function HasChanged_THAnal14() As Boolean
            Return THAnal14_Bool
        End Function

        Public THAnal15_Bool As Boolean = False
        Public Property THAnal15() As String
            Get
                Return THAnal(15)
            End Get
            Set(ByVal value As String)
                THAnal(15) = value
                HeaderHasChanged = True
                THAnal15_Bool = True
            End Set
        End Property
        Public Function HasChanged_THAnal15() As Boolean
            Return THAnal15_Bool
        End Function

        Public THAnal16_Bool As Boolean = False
        Public Property THAnal16() As String
            Get
                Return THAnal(16)
            End Get
            Set(ByVal value As String)
                THAnal(16) = value
                HeaderHasChanged = True
                THAnal16_Bool = True
            End Set
        End Property
        Public Function HasChanged_THAnal16() As Boolean
            Return THAnal16_Bool
        End Function

        Public THAnal17_Bool As Boolean = False
        Public Property THAnal17() As String
            Get
                Return THAnal(17)
            End Get
            Set(ByVal value As String)
                THAnal(17) = value
                HeaderHasChanged = True
                THAnal17_Bool = True
            End Set
        End Property
        Public Function HasChanged_THAnal17() As Boolean
            Return THAnal17_Bool
        End Function

        Public THAnal18_Bool As Boolean = False
        Public Property THAnal18() As String
            Get
                Return THAnal(18)
            End Get
            Set(ByVal value As String)
                THAnal(18) = value
                HeaderHasChanged = True
                THAnal18_Bool = True
            End Set
        End Property
        Public Function HasChanged_THAnal18() As Boolean
            Return THAnal18_Bool
        End Function

        Public THAnal19_Bool As Boolean = False
        Public Property THAnal19() As String
            Get
                Return THAnal(19)
            End Get
            Set(ByVal value As String)
                THAnal(19) = value
                HeaderHasChanged = True
                THAnal19_Bool = True
            End Set
        End Property
        Public Function HasChanged_THAnal19() As Boolean
            Return THAnal19_Bool
        End Function

        Public THAnal20_Bool As Boolean = False
        Public Property THAnal20() As String
            Get
                Return THAnal(20)
            End Get
            Set(ByVal value As String)
                THAnal(20) = value
                HeaderHasChanged = True
                THAnal20_Bool = True
            End Set
        End Property
        ''' <summary>
        ''' Each of the twenty analysis flags is separate, and there is no combined flag for the
        ''' analysis codes. To learn whether any code was assigned, a caller checks all twenty,
        ''' because HeaderHasChanged is raised by every other tracked field too.
        ''' </summary>
        Public Function HasChanged_THAnal20() As Boolean
            Return THAnal20_Bool
        End Function

        ''' <summary>
        ''' Indices 0 to 4 exist, but only 1 to 3 have properties and are loaded by
        ''' readAnalAndSpareTH.
        ''' </summary>
        Public THSpareText(4) As String
        'Bool for THSpareText
        Public THSpareTxt1_Bool As Boolean = False
        ''' <summary>
        ''' The getter returns element 1 as it stands. As with the analysis codes, that is Nothing
        ''' until the property is set or readAnalAndSpareTH loads it.
        ''' </summary>
        Public Property THSpareTxt1() As String
            Get
                Return THSpareText(1)
            End Get
            Set(ByVal value As String)
                THSpareText(1) = value
                HeaderHasChanged = True
                THSpareTxt1_Bool = True
            End Set
        End Property
        Public Function HasChanged_THSpareTxt1() As Boolean
            Return THSpareTxt1_Bool
        End Function

        Public THSpareTxt2_Bool As Boolean = False
        Public Property THSpareTxt2() As String
            Get
                Return THSpareText(2)
            End Get
            Set(ByVal value As String)
                THSpareText(2) = value
                HeaderHasChanged = True
                THSpareTxt2_Bool = True
            End Set
        End Property
        Public Function HasChanged_THSpareTxt2() As Boolean
            Return THSpareTxt2_Bool
        End Function

        Public THSpareTxt3_Bool As Boolean = False
        Public Property THSpareTxt3() As String
            Get
                Return THSpareText(3)
            End Get
            Set(ByVal value As String)
                THSpareText(3) = value
                HeaderHasChanged = True
                THSpareTxt3_Bool = True
            End Set
        End Property
        Public Function HasChanged_THSpareTxt3() As Boolean
            Return THSpareTxt3_Bool
        End Function

        ''' <summary>
        ''' Indices 0 to 4 exist, but only 1 to 3 are used. Unset elements are False.
        ''' </summary>
        Public THSpareBit(4) As Boolean
        'T/F
        Public THSpareBit1_Bool As Boolean = False
        ''' <summary>
        ''' On a fresh object this returns False, the array default. A stored False cannot be told
        ''' apart from that except through THSpareBit1_Bool.
        ''' </summary>
        Public Property THSpareBit1() As Boolean
            Get
                Return THSpareBit(1)
            End Get
            Set(ByVal value As Boolean)
                THSpareBit(1) = value
                HeaderHasChanged = True
                THSpareBit1_Bool = True
            End Set
        End Property
        Public Function HasChanged_THSpareBit1() As Boolean
            Return THSpareBit1_Bool
        End Function
        'T/F
        Public THSpareBit2_Bool As Boolean = False
        Public Property THSpareBit2() As Boolean
            Get
                Return THSpareBit(2)
            End Get
            Set(ByVal value As Boolean)
                THSpareBit(2) = value
                HeaderHasChanged = True
                THSpareBit2_Bool = True
            End Set
        End Property
        Public Function HasChanged_THSpareBit2() As Boolean
            Return THSpareBit2_Bool
        End Function
        'T/F
        Public THSpareBit3_Bool As Boolean = False
        Public Property THSpareBit3() As Boolean
            Get
                Return THSpareBit(3)
            End Get
            Set(ByVal value As Boolean)
                THSpareBit(3) = value
                HeaderHasChanged = True
                THSpareBit3_Bool = True
            End Set
        End Property
        Public Function HasChanged_THSpareBit3() As Boolean
            Return THSpareBit3_Bool
        End Function

        ''' <summary>
        ''' Indices 0 to 4 exist, but only 1 to 3 are used. Unset elements are 0.
        ''' </summary>
        Public THSpareNumber(4) As Long
        'NUMBER
        Public THSpareNo1_Bool As Boolean = False
        ''' <summary>
        ''' Reading an unset number gives 0. A stored 0 and an unset element are told apart only by
        ''' THSpareNo1_Bool.
        ''' </summary>
        Public Property THSpareNo1() As Long
            Get
                Return THSpareNumber(1)
            End Get
            Set(ByVal value As Long)
                THSpareNumber(1) = value
                HeaderHasChanged = True
                THSpareNo1_Bool = True
            End Set
        End Property
        Public Function HasChanged_THSpareNo1() As Boolean
            Return THSpareNo1_Bool
        End Function
        'NUMBER
        Public THSpareNo2_Bool As Boolean = False
        Public Property THSpareNo2() As Long
            Get
                Return THSpareNumber(2)
            End Get
            Set(ByVal value As Long)
                THSpareNumber(2) = value
                HeaderHasChanged = True
                THSpareNo2_Bool = True
            End Set
        End Property
        Public Function HasChanged_THSpareNo2() As Boolean
            Return THSpareNo2_Bool
        End Function
        'NUMBER
        Public THSpareNo3_Bool As Boolean = False
        Public Property THSpareNo3() As Long
            Get
                Return THSpareNumber(3)
            End Get
            Set(ByVal value As Long)
                THSpareNumber(3) = value
                HeaderHasChanged = True
                THSpareNo3_Bool = True
            End Set
        End Property
        Public Function HasChanged_THSpareNo3() As Boolean
            Return THSpareNo3_Bool
        End Function

        ''' <summary>
        ''' Unset elements hold the Date default of 1 Jan year 1, not the 1900 value the date
        ''' properties above start with.
        ''' </summary>
        Public THSpareDate(4) As Date
        'DATE
        Public THSpareDate1_Bool As Boolean = False
        ''' <summary>
        ''' Before any set or load this returns the year-1 default. A "no date" check must therefore
        ''' compare against Date.MinValue or use THSpareDate1_Bool; comparing against the 1900
        ''' placeholder used by the other dates finds nothing.
        ''' </summary>
        Public Property THSpareDate1() As Date
            Get
                Return THSpareDate(1)
            End Get
            Set(ByVal value As Date)
                THSpareDate(1) = value
                HeaderHasChanged = True
                THSpareDate1_Bool = True
            End Set
        End Property
        Public Function HasChanged_THSpareDate1() As Boolean
            Return THSpareDate1_Bool
        End Function
        'DATE
        Public THSpareDate2_Bool As Boolean = False
        Public Property THSpareDate2() As Date
            Get
                Return THSpareDate(2)
            End Get
            Set(ByVal value As Date)
                THSpareDate(2) = value
                HeaderHasChanged = True
                THSpareDate2_Bool = True
            End Set
        End Property
        Public Function HasChanged_THSpareDate2() As Boolean
            Return THSpareDate2_Bool
        End Function
        'DATE
        Public THSpareDate3_Bool As Boolean = False
        Public Property THSpareDate3() As Date
            Get
                Return THSpareDate(3)
            End Get
            Set(ByVal value As Date)
                THSpareDate(3) = value
                HeaderHasChanged = True
                THSpareDate3_Bool = True
            End Set
        End Property
        Public Function HasChanged_THSpareDate3() As Boolean
            Return THSpareDate3_Bool
        End Function


        '
        Public THTransactionType As String = ""
        '
        ' from transTypes worksheet
        Public TransactionHasStock As Boolean = False  'so we know wheter need to read warehouse and need serial no's if stock/batch

        'here get account defaults that the header needs
        Public AccDefaultTaxCode As String = ""
        ''' <summary>
        ''' Customers take UseTaxCodeAsDefault; suppliers are always True.
        ''' </summary>
        Public AccUse_DefaultTaxCode As Boolean = False
        ''' <summary>
        ''' After a successful lookup this holds the code, then ", ", then the ledger name. For an
        ''' account with no cost centre or department it is, for example, "4000, " followed by the
        ''' name. Only the text before ", " is the code itself, so the field is display text and not
        ''' a value to send back as a nominal code.
        ''' </summary>
        Public AccDefaultNominalCode As String = ""
        ''' <summary>
        ''' The cost centre and department codes are also kept apart from the composed code.
        ''' GetAccountAndTransTypeIfNeedBe clears both before each lookup, so a failed lookup there
        ''' leaves them empty. getAccountInfo does not clear them first, so after a failed lookup
        ''' there they keep the previous account's codes.
        ''' </summary>
        Public AccDefaultNominalCostCentreCode As String = ""
        Public AccDefaultNominalDepartmentCode As String = ""
        ''' <summary>
        ''' AccCurrencyCode is written only by the two lookups. After a failed lookup it still holds
        ''' the previous account's currency. It belongs to the current THAccCode only when the last
        ''' lookup succeeded.
        ''' </summary>
        Public AccCurrencyCode As String = ""
        Public AccCountryCode As String = ""
        ''' <summary>
        ''' Decimal zero until a lookup copies EarlySettlementDiscountPercent. No rounding or range
        ''' check is applied, so the value is exactly what the ledger record holds.
        ''' </summary>
        Public AccSettlementDiscPerc As Decimal = New Decimal
        ''' <summary>
        ''' Copied from EarlySettlementDiscountDays into a Long by implicit conversion. It stays 0
        ''' until the first successful lookup.
        ''' </summary>
        Public AccSettlementDueDays As Long = 0
        Public AccAccountAvCredit As Decimal = New Decimal
        Public AccBalance As Decimal = New Decimal
        Public AccCreditLimit As Decimal = New Decimal
        ''' <summary>
        ''' Copied from PaymentTermsDays. AccPaymentTermsBasis beside it keeps the record's basis as
        ''' a bare Integer; its meaning comes from the ledger's own values and is not interpreted
        ''' here.
        ''' </summary>
        Public AccPaymentDaysAdd As Long = 0
        Public AccPaymentTermsBasis As Integer = 0
        ''' <summary>
        ''' AccName is the account's ledger name. THInvName and THDelName come from document
        ''' addresses instead, so the three can differ for the same document.
        ''' </summary>
        Public AccName As String = ""

        ''' <summary>
        ''' Recomputed on each GetAccountAndTransTypeIfNeedBe call from the layout and setting 59.
        ''' </summary>
        Public IsOrderInvoiceModuleTransaction As Boolean = False
        ''' <summary>
        ''' Set only by GetAccountAndTransTypeIfNeedBe, from the header's IsCustomer after SetType.
        ''' getAccountInfo branches on it. If the type cell changes between calls, getAccountInfo
        ''' searches the ledger of the old type until GetAccountAndTransTypeIfNeedBe runs again.
        ''' </summary>
        Public isSalesSide As Boolean = False
        ''' <summary>
        ''' True only for the SO and PO types once the type is set; quotes, proformas, invoices and
        ''' credits leave it False. Setting 59 changes IsOrderInvoiceModuleTransaction but never
        ''' this flag.
        ''' </summary>
        Public IsOrder As Boolean = False

        '
        Public THAccCode As String = ""

        '
        Public THWarehouse As String = ""

        ''' <summary>
        ''' HasSerialBatch starts False and nothing in this class sets it. TransactionHasStock, set
        ''' by the standard line loaders, is a separate flag, and here one does not imply the other.
        ''' </summary>
        Public HasSerialBatch As Boolean = False

        ''' <summary>
        ''' -999 means no rate has been stored yet. Any other value means one was read and can be
        ''' written back.
        ''' </summary>
        Public THExchangeRate As Decimal = -999 'so know if changes and we can wright it back
        ''' <summary>
        ''' THCurCode is plain text. The account currency found by the lookups goes to
        ''' AccCurrencyCode, and nothing here copies one into the other.
        ''' </summary>
        Public THCurCode As String = ""
        Public THPayMethod As String = ""
        ''' <summary>
        ''' THPayAmt is Decimal zero until a caller sets it. Like THPayMethod and THPayRef, it sits
        ''' outside the change tracking.
        ''' </summary>
        Public THPayAmt As Decimal = New Decimal
        Public THPayRef As String = "" 'real time - plan to use, might not at moment though
        ''' <summary>
        ''' Declared with no initialiser, THPaymentNominal starts as Nothing, unlike its neighbours,
        ''' which start as "". Code that measures or compares it before assignment has to allow for
        ''' Nothing.
        ''' </summary>
        Public THPaymentNominal As String

        ''' <summary>
        ''' UsesInclusiveTax is plain and is not touched by the lookups. It is not derived from the
        ''' account's tax code or from AccUse_DefaultTaxCode.
        ''' </summary>
        Public UsesInclusiveTax As Boolean = False

        ''' <summary>
        ''' THNetDiscount starts at Decimal zero and THNetDiscDesc at "". Neither is flagged when
        ''' assigned.
        ''' </summary>
        Public THNetDiscount As Decimal = New Decimal
        Public THNetDiscDesc As String = ""

        ''' <summary>
        ''' GetAccountAndTransTypeIfNeedBe calls init on this and sets its type on every call.
        ''' </summary>
        Public SalePurchTrans As New Sage200postSalePurchTrans   ' SalePurchLines have formats such as THTransType etc

        ''' <summary>
        ''' Reloads the account defaults for THAccCode from the customer or supplier ledger, chosen
        ''' by isSalesSide. Set THAccCode and isSalesSide first. An account that is not found
        ''' changes nothing. For an account with neither a cost centre nor a department, both
        ''' codes are cleared.
        ''' </summary>
        Public Function getAccountInfo()

            ' getAccountInfo is declared with no return type and never assigns its result, so it
            ' returns Nothing whether or not the account is found; success shows only in the
            ' fields. It reads nothing from the sheet and never changes THAccCode. It reloads
            ' whatever account GetAccountAndTransTypeIfNeedBe or a caller last stored there.
            If isSalesSide Then

                ' THAccCode is passed as it stands, with no trimming or empty check. On a True
                ' result the With block reads the found customer through .rec.
                If acc.curDB.customer.GetRecord(THAccCode) Then
                    With acc.curDB.customer.rec
                        ' Each LastErrorPosition2 is set before the SDK read it names. If that
                        ' read throws, the value identifies the step under way.
                        LastErrorPosition2 = "getAccoutnsInfo sage 5a .DefaultTaxCode.Code THAccCode='" & THAccCode & "'"
                        AccDefaultTaxCode = .DefaultTaxCode.Code
                        AccUse_DefaultTaxCode = .UseTaxCodeAsDefault
                        '
                        LastErrorPosition2 = "getAccoutnsInfo sage 5b .DefaultNominalAccountNumber THAccCode='" & THAccCode & "'"
                        ' Or is used rather than OrElse, but both sides are simple string
                        ' comparisons, so only the result matters. A department alone still gives
                        ' all three parts: account "4000", cost centre "" and department "D2" give
                        ' "4000//D2".
                        If .DefaultNominalCostCentre <> "" Or .DefaultNominalDepartment <> "" Then
                            AccDefaultNominalCode = .DefaultNominalAccountNumber & "/" & .DefaultNominalCostCentre & "/" & .DefaultNominalDepartment
                            AccDefaultNominalCostCentreCode = .DefaultNominalCostCentre
                            AccDefaultNominalDepartmentCode = .DefaultNominalDepartment
                        Else
                            AccDefaultNominalCode = .DefaultNominalAccountNumber
                            AccDefaultNominalCostCentreCode = ""
                            AccDefaultNominalDepartmentCode = ""
                        End If

                        LastErrorPosition2 = "getAccoutnsInfo sage 5c AccDefaultNominalCode = THAccCode='" & THAccCode & "'"
                        ' The code is rebuilt from the record earlier in the same call, so
                        ' repeated calls never stack one name after another. GetName always
                        ' receives the composed code, such as "4000//D2", never the display text.
                        AccDefaultNominalCode = AccDefaultNominalCode & ", " & acc.curDB.gl.GetName(AccDefaultNominalCode, "", "")

                        '
                        LastErrorPosition2 = "getAccoutnsInfo sage 5e AccCurrencyCode = acc.curDB.currency.GetCodeByID(.SYSCurrencyID) THAccCode='" & THAccCode & "'"
                        ' GetCodeByID converts the record's currency id into a currency code. Only
                        ' the "#INVALID" result is treated specially below.
                        AccCurrencyCode = acc.curDB.currency.GetCodeByID(.SYSCurrencyID)
                        ' Same base-currency fallback as in GetAccountAndTransTypeIfNeedBe.
                        If AccCurrencyCode = "#INVALID" Then
                            AccCurrencyCode = acc.curDB.sysSettings.baseCurrencyCode
                        End If
                        ''
                        LastErrorPosition2 = "getAccoutnsInfo sage 5d .PaymentTermsDays THAccCode='" & THAccCode & "'"
                        ' Terms, name, settlement and country values are copied straight from the
                        ' record. Option Strict Off lets each assignment convert implicitly into
                        ' the field's type. A value that cannot convert throws here, with the
                        ' breadcrumb above naming the step.
                        AccPaymentDaysAdd = .PaymentTermsDays
                        AccPaymentTermsBasis = .PaymentTermsBasis
                        AccName = .Name
                        AccSettlementDiscPerc = .EarlySettlementDiscountPercent
                        AccSettlementDueDays = .EarlySettlementDiscountDays
                        AccCountryCode = .CountryCode.Code
                        LastErrorPosition2 = "getAccoutnsInfo sage 5e SageLine200CustomerCreditRec = acc.curDB.customer.credit.GetCustomerBalance(acc.curDB.customer.rec) THAccCode='" & THAccCode & "'"
                        ' The balance call receives the record GetRecord just loaded, so the
                        ' credit figures belong to the same account as the defaults above.
                        With acc.curDB.customer.credit.GetCustomerBalance(acc.curDB.customer.rec)
                            ' Limit minus balance, as in the row lookup; it can be negative.
                            AccAccountAvCredit = .CreditLimit - .Balance
                            AccBalance = .Balance
                            AccCreditLimit = .CreditLimit
                        End With
                    End With
                End If

            Else

                ' The supplier branch mirrors the customer one. The differences are that
                ' AccUse_DefaultTaxCode is forced True and the balance comes from the supplier
                ' credit object.
                If acc.curDB.supplier.GetRecord(THAccCode) Then
                    With acc.curDB.supplier.rec
                        LastErrorPosition2 = "getAccoutnsInfo sage 51a .DefaultTaxCode.Code THAccCode='" & THAccCode & "'"
                        AccDefaultTaxCode = .DefaultTaxCode.Code
                        ' Suppliers always use their tax code as the default.
                        AccUse_DefaultTaxCode = True
                        LastErrorPosition2 = "getAccoutnsInfo sage 51b AccDefaultNominalCode = .DefaultNominalAccountNumber THAccCode='" & THAccCode & "'"

                        ' Same composition as for customers: account "5000", cost centre "B2" and
                        ' department "" give "5000/B2/".
                        If .DefaultNominalCostCentre <> "" Or .DefaultNominalDepartment <> "" Then
                            AccDefaultNominalCode = .DefaultNominalAccountNumber & "/" & .DefaultNominalCostCentre & "/" & .DefaultNominalDepartment
                            AccDefaultNominalCostCentreCode = .DefaultNominalCostCentre
                            AccDefaultNominalDepartmentCode = .DefaultNominalDepartment
                        Else
                            AccDefaultNominalCode = .DefaultNominalAccountNumber
                            AccDefaultNominalCostCentreCode = ""
                            AccDefaultNominalDepartmentCode = ""
                        End If

                        LastErrorPosition2 = "getAccoutnsInfo sage 51c AccDefaultNominalCode= THAccCode='" & THAccCode & "'"
                        AccDefaultNominalCode = AccDefaultNominalCode & ", " & acc.curDB.gl.GetName(AccDefaultNominalCode, "", "")

                        '
                        LastErrorPosition2 = "getAccoutnsInfo sage 51e AccCurrencyCode = acc.curDB.currency.GetCodeByID(.SYSCurrencyID) THAccCode='" & THAccCode & "'"
                        ' The currency falls back to the system base currency exactly as in the
                        ' customer branch.
                        AccCurrencyCode = acc.curDB.currency.GetCodeByID(.SYSCurrencyID)
                        If AccCurrencyCode = "#INVALID" Then
                            AccCurrencyCode = acc.curDB.sysSettings.baseCurrencyCode
                        End If
                        '
                        LastErrorPosition2 = "getAccoutnsInfo sage 51d .PaymentTermsDays THAccCode='" & THAccCode & "'"
                        AccPaymentDaysAdd = .PaymentTermsDays
                        AccPaymentTermsBasis = .PaymentTermsBasis
                        AccName = .Name
                        AccSettlementDiscPerc = .EarlySettlementDiscountPercent
                        AccSettlementDueDays = .EarlySettlementDiscountDays
                        AccCountryCode = .CountryCode.Code

                        LastErrorPosition2 = "getAccoutnsInfo sage 51f SageLine200SupplierCreditRec = acc.curDB.supplier.credit.GetSupplierBalance(acc.curDB.supplier.rec) THAccCode='" & THAccCode & "'"
                        ' Supplier available credit uses the same subtraction: a limit of 0 and a
                        ' balance of 250 give -250.
                        With acc.curDB.supplier.credit.GetSupplierBalance(acc.curDB.supplier.rec)
                            AccAccountAvCredit = .CreditLimit - .Balance
                            AccBalance = .Balance
                            AccCreditLimit = .CreditLimit
                        End With
                    End With
                End If

            End If

        End Function

        ''' <summary>
        ''' Reads the transaction type and account code for a sheet row, falling back to the mapped
        ''' header cells. It then loads the account defaults and the default location. A row of 0 or
        ''' less skips the row columns. With JustGetTransactionType it stops after the type flags
        ''' and returns True. isSalesSide and the type flags set here are what getAccountInfo
        ''' branches on, so this must run before it.
        ''' </summary>
        Public Function GetAccountAndTransTypeIfNeedBe(ByRef THTransTypeIsINVALID As Boolean, _
                                                       ByRef THTransTypeLastRef As String, ByRef THAccCodeLastRef As String, _
                                                       ByVal row As Long, Optional ByVal JustGetTransactionType As Boolean = False, _
                                                       Optional ByVal UseSameAccountAsBeforeIfNeedBe As String = "", _
                                                       Optional andScanUpColumnForValues As Boolean = True, _
                                                       Optional doNotMoanAboutNoAccountCode As Boolean = False) As Boolean

            ' The result is set first, so the Tip: exit, a JustGetTransactionType call and a
            ' failed lookup all report True. Only the two successful ledger lookups below set
            ' False.
            GetAccountAndTransTypeIfNeedBe = True 'returns True - didnt find it, FALSE - Found it

            ' put read transactin bit at the top here!!!
            templateStructControl.ReadTransHeaderStructureAboveTagLine()

            ' Breadcrumbs in this method start with its own name. They can therefore be told apart
            ' from the getAccountInfo ones when an error report shows the last value.
            LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 1"

            ' GET TRANS TYPE

            Dim gotTransType As Boolean = False
            ' The type text starts as "". If neither the row nor a header cell supplies one,
            ' SetType later receives an empty string.
            Dim TransactionTypeStr As String = ""
            If row > 0 Then
                ' Tag 3 is the transaction type column. An ExcelColumnNo of 0 or less means it is
                ' not mapped, and control falls through to the header-cell fallback below.
                With templateStructure.tagDefinitions.GetTagByID(3) '"THTransType")
                    If .ExcelColumnNo > 0 Then
                        ' Rows above the data area read the type from the first data row instead,
                        ' with no upward scan.
                        If row < templateStructure.PostTrans_DataStartRow Then
                            ' For example, with the data starting at row 10, a call for row 5
                            ' reads the type from row 10 in the type column.
                            TransactionTypeStr = UCase(excelHelper.ActiveSheetGetCellTextByRef(templateStructure.PostTrans_DataStartRow, .ExcelColumnNo))
                            Tools.Text.ExtractCodeIfNeedBe(TransactionTypeStr, ",")
                            ' Only non-empty text counts as found. A blank first data row leaves
                            ' gotTransType False, so the header cell is tried next.
                            If TransactionTypeStr <> "" Then
                                gotTransType = True
                            End If
                        Else
                            ' Only the type is upper-cased; the account code keeps its case.
                            TransactionTypeStr = UCase(excelHelper.ActiveSheetGetCellTextByRef(row, .ExcelColumnNo))
                            ' A blank cell on a data row takes the nearest value above it,
                            ' stopping at the first data row, so one type cell can cover the rows
                            ' under it.
                            If TransactionTypeStr = "" And andScanUpColumnForValues Then
                                ' A value found by the upward scan is not passed through UCase, so
                                ' it keeps the case it has in the sheet. Only a value read
                                ' directly from this row is upper-cased.
                                excelHelper.ActiveSheetGetValueFromColumnAndLookAbove(.ExcelColumnNo, TransactionTypeStr, row, templateStructure.PostTrans_DataStartRow, True)
                            End If
                            Tools.Text.ExtractCodeIfNeedBe(TransactionTypeStr, ",")
                            If TransactionTypeStr <> "" Then
                                gotTransType = True
                            End If
                        End If
                    End If
                End With
            End If
            ' The header cell is used only when no non-empty type came from the row. If neither
            ' gives one, the type stays "" and SetType decides its validity.
            If gotTransType = False Then
                'we did not read the trans type so 
                If transHeaderMappings.headerCells.ContainsKey(3) Then
                    ' THTransTypeLastRef is ByRef. A mapped header cell overwrites the caller's
                    ' value; otherwise the caller's earlier reference is read again.
                    THTransTypeLastRef = transHeaderMappings.headerCells(3).HeaderCellRef
                End If
                ' If the reference is empty here, TransactionTypeStr keeps the empty text from the
                ' row step.
                If THTransTypeLastRef <> "" Then
                    TransactionTypeStr = CStr(excelHelper.ActiveSheetGetCellTextByRange(THTransTypeLastRef))
                    Tools.Text.ExtractCodeIfNeedBe(TransactionTypeStr, ",")
                End If
            End If

            ' The type text is embedded in the breadcrumb, so a failure in the setup below shows
            ' which type was being handled.
            LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 2 TransactionTypeStr='" & TransactionTypeStr & "'"
            ' Every path above ends in the same extraction here, so the two-character prefix and
            ' SetType both see the same text. Left returns a shorter or empty string whole.
            Tools.Text.ExtractCodeIfNeedBe(TransactionTypeStr, ",")
            ' PostingTypeToUsage is set on every call, type-only calls included, from the first
            ' two characters of the final text. "SI" gives "SI", a single character gives itself,
            ' and "" gives "".
            PostingTypeToUsage = Left(TransactionTypeStr, 2)

            ' init runs before SetType. IsInvoiceLayout, transType and IsCustomer below all read
            ' the type just set.
            SalePurchTrans.init(False)
            ' SetType's result is inverted into the ByRef flag. The method carries on with
            ' whatever type the header now holds.
            THTransTypeIsINVALID = Not SalePurchTrans.header.SetType(TransactionTypeStr)
            ' Before setting 59 is consulted, a type whose header reports an invoice layout counts
            ' as outside the order/invoice module, and every other type as inside it.
            IsOrderInvoiceModuleTransaction = Not SalePurchTrans.header.IsInvoiceLayout

            Dim TransOptions_UseDirectOrderLayout As Boolean = False

            ' Setting 59 defaults to False. When it is True, sales invoices and credits are
            ' treated as order/invoice module transactions despite their invoice layout.
            TransOptions_UseDirectOrderLayout = a1SheetSettings.GetSettingA1(59, zA1SheetSettings.a1DataTypes.a1boolean, False)

            ' The setting changes only SC and SI. Every other type keeps the value just taken from
            ' the layout.
            If TransOptions_UseDirectOrderLayout = True Then
                Select Case SalePurchTrans.header.transType
                    Case Sage200postSalePurchTrans.Sage200SalePurchType.SC, Sage200postSalePurchTrans.Sage200SalePurchType.SI
                        IsOrderInvoiceModuleTransaction = True
                End Select
            End If

            ' IsOrder is cleared here and then set to True for order types only.
            IsOrder = False
            ' IsOrder follows transType alone and is not affected by setting 59.
            Select Case SalePurchTrans.header.transType
                Case Sage200postSalePurchTrans.Sage200SalePurchType.SO, Sage200postSalePurchTrans.Sage200SalePurchType.PO
                    IsOrder = True
            End Select

            ' isSalesSide is set before the type-only exit. Even a JustGetTransactionType call
            ' therefore changes which ledger getAccountInfo searches next.
            isSalesSide = SalePurchTrans.header.IsCustomer

            ' With JustGetTransactionType, the account code, its defaults, THAccCode and
            ' THWarehouse are all left as they were, and the True assigned at the start is
            ' returned.
            If JustGetTransactionType = True Then
                'return just the transaction type
            Else

                ' GET ACCOUNT CODE
                Dim accountCode As String = ""
                Dim gotAccountNum As Boolean = False
                ' As for the type, the row is read only when it is above 0. Unlike the type, a row
                ' above the data area is not redirected to the first data row; it is read
                ' directly.
                If row > 0 Then
                    LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 3 (get Account from row) TransactionTypeStr='" & TransactionTypeStr & "'"
                    With templateStructure.tagDefinitions.GetTagByID(4) '"THAccCode")
                        If .ExcelColumnNo > 0 Then
                            ' Unlike the type, the account counts as read whenever its column is
                            ' mapped, even if the cell and the cells above it are blank. The
                            ' header cell fallback below is then skipped.
                            accountCode = excelHelper.ActiveSheetGetCellTextByRef(row, .ExcelColumnNo)
                            If accountCode = "" And andScanUpColumnForValues Then
                                excelHelper.ActiveSheetGetValueFromColumnAndLookAbove(.ExcelColumnNo, accountCode, row, templateStructure.PostTrans_DataStartRow, True)
                            End If
                            ' THAccCodeLastRef records the cell on the current row, not the row
                            ' where the scan found the value. Column letters "C" and row 12 give
                            ' "C12" even when the code came from C10. The caller's variable is
                            ' overwritten because it is passed ByRef.
                            THAccCodeLastRef = excelHelper.FuncGetColumnLetterFromNumber(.ExcelColumnNo) & CStr(row)
                            Tools.Text.ExtractCodeIfNeedBe(accountCode, ",")
                            gotAccountNum = True
                        End If
                    End With
                End If
                ' The header fallback runs only when the account column is unmapped or the row is
                ' 0 or less. As for the type, a mapped header cell then overwrites the caller's
                ' THAccCodeLastRef.
                If gotAccountNum = False Then
                    LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 4 TransactionTypeStr='" & TransactionTypeStr & "'"
                    If transHeaderMappings.headerCells.ContainsKey(4) Then
                        THAccCodeLastRef = transHeaderMappings.headerCells(4).HeaderCellRef
                    End If
                    ' An empty reference leaves accountCode as "", which
                    ' UseSameAccountAsBeforeIfNeedBe may still replace below.
                    If THAccCodeLastRef <> "" Then
                        accountCode = CStr(excelHelper.ActiveSheetGetCellTextByRange(THAccCodeLastRef))
                        Tools.Text.ExtractCodeIfNeedBe(accountCode, ",")
                    End If
                End If

                'set same as before if needing be (used where the line with a template line of the account needs, but we dont have the address (so leave it so, but the account above had its address) 
                If UseSameAccountAsBeforeIfNeedBe <> "" Then
                    ' The fallback account applies only when both the row and the header gave an
                    ' empty code.
                    If accountCode = "" Then
                        ' For example, if the row and the header both give "" and the caller
                        ' passes "ABC01", the lookup runs for "ABC01". Any non-empty code found
                        ' earlier is kept instead.
                        accountCode = UseSameAccountAsBeforeIfNeedBe
                    End If
                End If

                ' GET THE ACCOUNT OBJECT (SET TIP AREA TEXT)
                If Not IsNothing(acc) Then

                    ' When acc is Nothing this whole block is skipped without a message. THAccCode
                    ' and the account fields then stay unchanged.
                    LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 5 TransactionTypeStr='" & TransactionTypeStr & "'"

                    ' Tip text in the account cell ends the call at once with True. This happens
                    ' before THAccCode or any default changes, so the previous account's values
                    ' remain.
                    If Left(accountCode, 4) = "Tip:" Then
                        Exit Function
                    End If
                    ' Cleared before the lookup because the branches below set these only when the
                    ' account has a cost centre or department. A failed lookup leaves them empty.
                    AccDefaultNominalCostCentreCode = "" 'partner
                    AccDefaultNominalDepartmentCode = "" 'partner
                    ' THAccCode takes the code before the lookup. After a failed lookup it names
                    ' the missing account, while the other Acc fields, apart from the two cleared
                    ' codes, still describe the previous one. The message box text uses this
                    ' value.
                    THAccCode = accountCode

                    ' This tests the header's IsCustomer directly. It is the same value copied
                    ' into isSalesSide above, so this method and getAccountInfo choose the same
                    ' ledger for a given type.
                    If SalePurchTrans.header.IsCustomer Then

                        ' The code passed here is the extracted row or header value, or the
                        ' caller's fallback. An empty code is passed on as it is.
                        If acc.curDB.customer.GetRecord(THAccCode) Then
                            With acc.curDB.customer.rec
                                LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 5a .DefaultTaxCode.Code THAccCode='" & THAccCode & "'"
                                AccDefaultTaxCode = .DefaultTaxCode.Code
                                AccUse_DefaultTaxCode = .UseTaxCodeAsDefault
                                '
                                LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 5b .DefaultNominalAccountNumber THAccCode='" & THAccCode & "'"
                                ' Either part being set gives the three-part form; for example,
                                ' account "4000", cost centre "A1" and department "" give
                                ' "4000/A1/". If both are empty, the bare account number is used.
                                If .DefaultNominalCostCentre <> "" Or .DefaultNominalDepartment <> "" Then
                                    AccDefaultNominalCode = .DefaultNominalAccountNumber & "/" & .DefaultNominalCostCentre & "/" & .DefaultNominalDepartment
                                    AccDefaultNominalCostCentreCode = .DefaultNominalCostCentre
                                    AccDefaultNominalDepartmentCode = .DefaultNominalDepartment
                                Else
                                    ' In this method the cost centre and department stay empty in
                                    ' this branch, because they were cleared before the lookup.
                                    AccDefaultNominalCode = .DefaultNominalAccountNumber
                                End If

                                LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 5c AccDefaultNominalCode = THAccCode='" & THAccCode & "'"
                                ' GetName receives the composed code before the name is appended.
                                ' Afterwards AccDefaultNominalCode is display text, "4000/A1/, "
                                ' followed by the name, not a bare code.
                                AccDefaultNominalCode = AccDefaultNominalCode & ", " & acc.curDB.gl.GetName(AccDefaultNominalCode, "", "")
                                '
                                LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 5e AccCurrencyCode = acc.curDB.currency.GetCodeByID(.SYSCurrencyID) THAccCode='" & THAccCode & "'"
                                ' A "#INVALID" result is replaced by the system base currency
                                ' code, so AccCurrencyCode never keeps that marker.
                                AccCurrencyCode = acc.curDB.currency.GetCodeByID(.SYSCurrencyID)
                                If AccCurrencyCode = "#INVALID" Then
                                    AccCurrencyCode = acc.curDB.sysSettings.baseCurrencyCode
                                End If
                                ''
                                LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 5d .PaymentTermsDays THAccCode='" & THAccCode & "'"
                                ' Payment terms and the remaining defaults come from the same
                                ' record as the tax and nominal codes above.
                                AccPaymentDaysAdd = .PaymentTermsDays
                                AccPaymentTermsBasis = .PaymentTermsBasis
                                AccName = .Name
                                AccSettlementDiscPerc = .EarlySettlementDiscountPercent
                                AccSettlementDueDays = .EarlySettlementDiscountDays
                                AccCountryCode = .CountryCode.Code
                                LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 5e SageLine200CustomerCreditRec = acc.curDB.customer.credit.GetCustomerBalance(acc.curDB.customer.rec) THAccCode='" & THAccCode & "'"
                                With acc.curDB.customer.credit.GetCustomerBalance(acc.curDB.customer.rec)
                                    ' Available credit is the limit minus the balance. For
                                    ' example, a limit of 5000 and a balance of 3200 give 1800. A
                                    ' balance above the limit gives a negative figure.
                                    AccAccountAvCredit = .CreditLimit - .Balance
                                    AccBalance = .Balance
                                    AccCreditLimit = .CreditLimit
                                End With
                            End With
                            ' False is set only after every field above has been copied from the
                            ' record and its balance.
                            GetAccountAndTransTypeIfNeedBe = False 'found it
                        Else
                            ' With doNotMoanAboutNoAccountCode the message is skipped silently.
                            ' The account fields then keep whatever they held before.
                            If Not doNotMoanAboutNoAccountCode Then
                                ' The critical message box is modal, so processing stops until it
                                ' is dismissed. When this method runs for many rows with the same
                                ' missing account, the box appears on each call unless
                                ' doNotMoanAboutNoAccountCode is True.
                                MsgBox("Cannot find account '" & THAccCode & "' thus cannot get account defaults which are needed to lookup price etc." & vbCrLf & vbCrLf & _
                                       "So either set the Account Code in the Transaction Header or the current row if mapped.", MsgBoxStyle.Critical, ApplicationName)
                            End If
                        End If

                    Else

                        ' The supplier lookup handles every type whose header does not report a
                        ' customer.
                        If acc.curDB.supplier.GetRecord(THAccCode) Then

                            With acc.curDB.supplier.rec
                                LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 51a .DefaultTaxCode.Code THAccCode='" & THAccCode & "'"
                                AccDefaultTaxCode = .DefaultTaxCode.Code
                                ' No use-as-default switch is read for suppliers, so the supplier
                                ' tax code is always treated as the default.
                                AccUse_DefaultTaxCode = True
                                LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 51b AccDefaultNominalCode = .DefaultNominalAccountNumber THAccCode='" & THAccCode & "'"

                                If .DefaultNominalCostCentre <> "" Or .DefaultNominalDepartment <> "" Then
                                    AccDefaultNominalCode = .DefaultNominalAccountNumber & "/" & .DefaultNominalCostCentre & "/" & .DefaultNominalDepartment
                                    AccDefaultNominalCostCentreCode = .DefaultNominalCostCentre
                                    AccDefaultNominalDepartmentCode = .DefaultNominalDepartment
                                Else
                                    ' As in the customer branch, the cost centre and department
                                    ' stay as they were cleared before the lookup.
                                    AccDefaultNominalCode = .DefaultNominalAccountNumber
                                End If

                                LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 51c AccDefaultNominalCode= THAccCode='" & THAccCode & "'"
                                AccDefaultNominalCode = AccDefaultNominalCode & ", " & acc.curDB.gl.GetName(AccDefaultNominalCode, "", "")
                                '
                                LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 51e AccCurrencyCode = acc.curDB.currency.GetCodeByID(.SYSCurrencyID) THAccCode='" & THAccCode & "'"
                                AccCurrencyCode = acc.curDB.currency.GetCodeByID(.SYSCurrencyID)
                                If AccCurrencyCode = "#INVALID" Then
                                    AccCurrencyCode = acc.curDB.sysSettings.baseCurrencyCode
                                End If
                                ''
                                LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 51d .PaymentTermsDays THAccCode='" & THAccCode & "'"
                                AccPaymentDaysAdd = .PaymentTermsDays
                                AccPaymentTermsBasis = .PaymentTermsBasis
                                AccName = .Name
                                AccSettlementDiscPerc = .EarlySettlementDiscountPercent
                                AccSettlementDueDays = .EarlySettlementDiscountDays
                                AccCountryCode = .CountryCode.Code

                                LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 51f SageLine200SupplierCreditRec = acc.curDB.supplier.credit.GetSupplierBalance(acc.curDB.supplier.rec) THAccCode='" & THAccCode & "'"
                                With acc.curDB.supplier.credit.GetSupplierBalance(acc.curDB.supplier.rec)
                                    AccAccountAvCredit = .CreditLimit - .Balance
                                    AccBalance = .Balance
                                    AccCreditLimit = .CreditLimit
                                End With
                            End With
                            ' A supplier success also gives False, so the result alone does not
                            ' show which ledger was searched. isSalesSide shows that.
                            GetAccountAndTransTypeIfNeedBe = False 'found it
                        Else
                            ' The supplier message is the same as the customer one, and the same
                            ' flag suppresses it.
                            If Not doNotMoanAboutNoAccountCode Then
                                MsgBox("Cannot find account '" & THAccCode & "' thus cannot get account defaults which are needed to lookup price etc." & vbCrLf & vbCrLf & _
                                       "So either set the Account Code in the Transaction Header or the current row if mapped.", MsgBoxStyle.Critical, ApplicationName)
                            End If
                        End If

                    End If
                End If

                '''' 
                Dim locationStr As String = ""

                LastErrorPosition2 = "GetAccountAndTransTypeIfNeedBe sage 5 THDefaultLoc='" & TransactionTypeStr & "'"

                ' 
                Dim lineStructure_THDefaultLoc As zTag = templateStructure.tagDefinitions.GetTagByID(116) '"THDefaultLoc"), 
                ' GetTagByID(116) is tested for Nothing here, unlike tags 3 and 4, which are used
                ' directly in With blocks.
                If Not IsNothing(lineStructure_THDefaultLoc) Then

                    ' A mapped location column is read from the same row. THWarehouse takes the
                    ' result even when it is empty.
                    If lineStructure_THDefaultLoc.ExcelColumnNo > 0 Then
                        ' No upward scan is done for the location. A blank location cell below a
                        ' filled one gives "" rather than the value above.
                        locationStr = excelHelper.ActiveSheetGetCellTextByRef(row, lineStructure_THDefaultLoc.ExcelColumnNo)
                        Tools.Text.ExtractCodeIfNeedBe(locationStr, ",")
                        ' THWarehouse is overwritten whenever the location column is mapped, even
                        ' with "". Because locationStr is then empty, the header cell is tried as
                        ' well.
                        THWarehouse = locationStr
                    End If

                End If
                ' The header location is tried only when the row gave nothing. If the column is
                ' unmapped and no header cell is mapped, THWarehouse keeps its earlier value.
                If locationStr = "" Then
                    ' Tag 116 also has a header-cell mapping. It is consulted only when the row
                    ' gave no location.
                    If transHeaderMappings.headerCells.ContainsKey(116) Then
                        Dim tranheadLoc As String = transHeaderMappings.headerCells(116).HeaderCellRef
                        If tranheadLoc <> "" Then
                            locationStr = CStr(excelHelper.ActiveSheetGetCellTextByRange(tranheadLoc))
                            Tools.Text.ExtractCodeIfNeedBe(locationStr, ",")
                            THWarehouse = locationStr
                        End If
                    End If
                End If

                ' This runs on every full call when acc is set, whether or not the account was
                ' found. It receives THWarehouse as it stands after the row and header steps.
                acc.curDB.stock.lookup.location.setHOMEifNoLocations(THWarehouse)

            End If

        End Function

        ''' <summary>
        ''' Invoices and credits skip both the analysis codes and the spare fields. Values go
        ''' straight into the arrays, bypassing the setters, so no field flag or HeaderHasChanged is
        ''' raised. l is late bound and must expose AnalysisCode1 to 20 and SpareText, SpareBit,
        ''' SpareNumber and SpareDate 1 to 3, or the call fails at run time.
        ''' </summary>
        Public Sub readAnalAndSpareTH(ByVal l As Object, ByVal transType As editTransStructures.transTypeEnum)
            ' Invoice and credit calls leave all four arrays as they were, so values from an
            ' earlier load of another document stay in place.
            If transType = editTransStructures.transTypeEnum.Invoice OrElse transType = editTransStructures.transTypeEnum.Credit Then
                'we dont read these at the moment as they can vary depending on the account class!!!!
            Else
                ' l is late bound, so each AnalysisCodeN is found by name at run time and
                ' converted to String on assignment. Index N receives AnalysisCodeN, matching
                ' THAnalN.
                THAnal(1) = l.AnalysisCode1
                THAnal(2) = l.AnalysisCode2
                THAnal(3) = l.AnalysisCode3
                THAnal(4) = l.AnalysisCode4
                THAnal(5) = l.AnalysisCode5
                THAnal(6) = l.AnalysisCode6
                THAnal(7) = l.AnalysisCode7
                THAnal(8) = l.AnalysisCode8
                THAnal(9) = l.AnalysisCode9
                THAnal(10) = l.AnalysisCode10
                THAnal(11) = l.AnalysisCode11
                THAnal(12) = l.AnalysisCode12
                THAnal(13) = l.AnalysisCode13
                THAnal(14) = l.AnalysisCode14
                THAnal(15) = l.AnalysisCode15
                THAnal(16) = l.AnalysisCode16
                THAnal(17) = l.AnalysisCode17
                THAnal(18) = l.AnalysisCode18
                THAnal(19) = l.AnalysisCode19
                THAnal(20) = l.AnalysisCode20

                ' Spare texts 1 to 3 are read. Elements 0 and 4 are left as they were.
                THSpareText(1) = l.SpareText1
                THSpareText(2) = l.SpareText2
                THSpareText(3) = l.SpareText3

                ' Spare bits convert to Boolean, numbers to Long and dates to Date as they are
                ' stored. A source value that cannot convert throws at its own assignment, leaving
                ' the elements above it already written.
                THSpareBit(1) = l.SpareBit1
                THSpareBit(2) = l.SpareBit2
                THSpareBit(3) = l.SpareBit3

                THSpareNumber(1) = l.SpareNumber1
                THSpareNumber(2) = l.SpareNumber2
                THSpareNumber(3) = l.SpareNumber3

                THSpareDate(1) = l.SpareDate1
                THSpareDate(2) = l.SpareDate2
                THSpareDate(3) = l.SpareDate3
            End If
        End Sub

        ''' <summary>
        ''' Assigns through the properties, so after loading every delivery field's flag and
        ''' HeaderHasChanged are set. This includes THDelName, which is set to "".
        ''' </summary>
        Public Sub readDeliveryAddress(ByVal l As Object)

            THDelName = ""
            ' THPostalName is also set by readCashAddress; whichever of the two runs last keeps
            ' its value.
            THPostalName = l.PostalName

            ' The address lines map one to one, from AddressLine1 to THDelAdd1 through
            ' AddressLine4 to THDelAdd4.
            THDelAdd1 = l.AddressLine1
            THDelAdd2 = l.AddressLine2
            THDelAdd3 = l.AddressLine3
            THDelAdd4 = l.AddressLine4
            THDelCity = l.City
            THDelCounty = l.County
            THDelPostcode = l.PostCode
            THDelCountry = l.Country
            THDelContact = l.Contact
            ' Contact, e-mail, fax and telephone are read only for the delivery address;
            ' readCashAddress reads none of them.
            THDelEmail = l.EmailAddress
            THDelFaxNo = l.FaxNo
            THDelTelNo = l.TelephoneNo
            THDelContact = l.Contact

        End Sub

        ''' <summary>
        ''' Assigns through the properties, so every invoice address field is flagged as changed
        ''' after loading.
        ''' </summary>
        Public Sub readCashAddress(ByVal l As Object)
            THInvName = l.AddressLine1
            THPostalName = l.PostalName
            THInvAdd1 = l.AddressLine1
            THInvAdd2 = l.AddressLine2
            THInvAdd3 = l.AddressLine3
            THInvAdd4 = l.AddressLine4
            THInvCity = l.City
            THInvCounty = l.County
            THInvPostcode = l.PostCode
            THInvCountry = l.Country
        End Sub

        ''' <summary>
        ''' none and SalesOrder both fall through to the Else branch and give "SO,Sales Order". Each
        ''' result has the two-letter type before the comma.
        ''' </summary>
        Public Function getTrasactionType(ByVal transType As editTransStructures.transTypeEnum) As String
            ' The text after the comma starts with a space for Credit and PurchaseOrder, and with
            ' no space for the other types. Callers that compare or split the whole string have to
            ' allow for both forms.
            Select Case transType
                Case editTransStructures.transTypeEnum.Invoice
                    Return "SI,Sales Invoice"
                Case editTransStructures.transTypeEnum.Credit
                    Return "SC, Sales Credit"
                Case editTransStructures.transTypeEnum.ProForma
                    Return "SP,Proforma"
                Case editTransStructures.transTypeEnum.PurchaseOrder
                    ' PurchaseOrder is the only purchase type mapped. Every other value gives a
                    ' sales code.
                    Return "PO, Purchase Order"
                Case editTransStructures.transTypeEnum.Quote
                    Return "SQ,Sales Quote"
                Case Else
                    Return "SO,Sales Order"
            End Select
        End Function

        ''' <summary>
        ''' csApproved and csEnteredButNotYetApproved both give "". Any status not listed gives
        ''' "N/A".
        ''' </summary>
        Public Function GetHeaderStatus(ByVal i As Sage.Accounting.OrderProcessing.DocumentStatusEnum) As String
            ' The words returned are fixed text, not the enum names. For example, csCancelled
            ' gives "Cancel" and csInDispute gives "Dispute".
            Select Case i
                Case Sage.Accounting.OrderProcessing.DocumentStatusEnum.cprnPrinted
                    Return "Printed"
                Case Sage.Accounting.OrderProcessing.DocumentStatusEnum.csDraft
                    Return "Draft"
                Case Sage.Accounting.OrderProcessing.DocumentStatusEnum.csOnHold
                    Return "OnHold"
                Case Sage.Accounting.OrderProcessing.DocumentStatusEnum.csEnteredButNotYetApproved
                    Return ""
                Case Sage.Accounting.OrderProcessing.DocumentStatusEnum.csInDispute
                    Return "Dispute"
                Case Sage.Accounting.OrderProcessing.DocumentStatusEnum.csApproved
                    Return ""
                Case Sage.Accounting.OrderProcessing.DocumentStatusEnum.csCancelled
                    Return "Cancel"
                Case Else
                    Return "N/A"
            End Select
        End Function

    End Class

    ''' <summary>
    ''' Edit copy of one document line, using the same tracking pattern as the header. Each property
    ''' setter stores the value and sets its _Bool flag and LineHasChanged; neither is cleared in
    ''' this class. The read loaders assign through these properties, so a freshly loaded line
    ''' already reports LineHasChanged, along with the flag of every field that loader sets. Plain
    ''' members are not tracked: TLWarehouse, TLTotNet, TLDueDate, TLPromDelDate, TLDisPerc and
    ''' TLEdLineID. Nor are the analysis and spare arrays filled by readAnalAndSpareTL.
    ''' </summary>
    Public Class transLinesObjEdit

        ''' <summary>
        ''' Each loader sets lineType to match the source line class: Standard, FreeText, Comment or
        ''' AddCharge. TLLineType holds the matching text code, such as "ST, Standard", through a
        ''' tracked property, while this enum field is untracked.
        ''' </summary>
        Public lineType As lineTypeEnum = lineTypeEnum.none

        ''' <summary>
        ''' TLEdStatus and ignoreThisLine are plain fields that no loader here sets. They start as
        ''' "" and False.
        ''' </summary>
        Public TLEdStatus As String = ""
        Public ignoreThisLine As Boolean = False 'if for instance column not mapped
        Public LineHasChanged As Boolean = False
        ''' <summary>
        ''' Holds the order or return line id of the source line. It is 0 until a loader sets it.
        ''' </summary>
        Public TLEdLineID As Long = 0
        'BUT NOT USED FOR INSERT NEW LINE THO
        Public TLEdCommand As String = ""
        '
        Public SOPOrderReturnLineIDToWriteBack As Long = 0

        ''' <summary>
        ''' No loader sets TLLoc; the standard loaders put the warehouse in TLWarehouse instead.
        ''' After a load TLLoc is "" with its flag False.
        ''' </summary>
        Private TLLoc_ As String = ""
        Public TLLoc_Bool As Boolean = False
        Public Property TLLoc() As String
            Get
                Return TLLoc_
            End Get
            Set(ByVal value As String)
                TLLoc_ = value
                LineHasChanged = True
                TLLoc_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLLoc() As Boolean
            Return TLLoc_Bool
        End Function

        ''' <summary>
        ''' TLStock is set from ItemCode by the standard and free text loaders. Additional charge
        ''' loaders put their code in TLAddChType, and comment loaders set neither.
        ''' </summary>
        Private TLStock_ As String = ""
        Public TLStock_Bool As Boolean = False
        Public Property TLStock() As String
            Get
                Return TLStock_
            End Get
            Set(ByVal value As String)
                TLStock_ = value
                LineHasChanged = True
                TLStock_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLStock() As Boolean
            Return TLStock_Bool
        End Function

        ''' <summary>
        ''' Every loader sets TLDesc, so its flag is True after any load.
        ''' </summary>
        Private TLDesc_ As String = ""
        Public TLDesc_Bool As Boolean = False
        Public Property TLDesc() As String
            Get
                Return TLDesc_
            End Get
            Set(ByVal value As String)
                TLDesc_ = value
                LineHasChanged = True
                TLDesc_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLDesc() As Boolean
            Return TLDesc_Bool
        End Function

        ''' <summary>
        ''' Quantity is a Double, and the source LineQuantity converts on assignment. Comment lines
        ''' never set it, so it stays 0 with its flag False.
        ''' </summary>
        Private TLQty_ As Double = 0
        Public TLQty_Bool As Boolean = False
        Public Property TLQty() As Double
            Get
                Return TLQty_
            End Get
            Set(ByVal value As Double)
                TLQty_ = value
                LineHasChanged = True
                TLQty_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLQty() As Boolean
            Return TLQty_Bool
        End Function

        ''' <summary>
        ''' Held as text. The loaders assign a numeric quantity, which Option Strict Off converts to
        ''' a string.
        ''' </summary>
        Private TLQtyAlloc_ As String = ""
        Public TLQtyAlloc_Bool As Boolean = False
        Public Property TLQtyAlloc() As String
            Get
                Return TLQtyAlloc_
            End Get
            Set(ByVal value As String)
                TLQtyAlloc_ = value
                LineHasChanged = True
                TLQtyAlloc_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLQtyAlloc() As Boolean
            Return TLQtyAlloc_Bool
        End Function

        ''' <summary>
        ''' SOP loaders fill this from UnitSellingPrice and POP loaders from UnitBuyingPrice. Its
        ''' meaning therefore depends on which side the line came from.
        ''' </summary>
        Private TLUnitPrice_ As Double = 0
        Public TLUnitPrice_Bool As Boolean = False
        Public Property TLUnitPrice() As Double
            Get
                Return TLUnitPrice_
            End Get
            Set(ByVal value As Double)
                TLUnitPrice_ = value
                LineHasChanged = True
                TLUnitPrice_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLUnitPrice() As Boolean
            Return TLUnitPrice_Bool
        End Function

        ''' <summary>
        ''' TLDiscPerc is a tracked Double that every loader sets from UnitDiscountPercent, comment
        ''' lines included. TLDisPerc further down holds the same figure as an untracked Decimal.
        ''' </summary>
        Private TLDiscPerc_ As Double = 0
        Public TLDiscPerc_Bool As Boolean = False
        Public Property TLDiscPerc() As Double
            Get
                Return TLDiscPerc_
            End Get
            Set(ByVal value As Double)
                TLDiscPerc_ = value
                LineHasChanged = True
                TLDiscPerc_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLDiscPerc() As Boolean
            Return TLDiscPerc_Bool
        End Function

        ''' <summary>
        ''' TLReqDelDate and TLPromDate are tracked. The loaders fill the untracked TLDueDate and
        ''' TLPromDelDate instead, so these keep 1900 with their flags False after a load.
        ''' </summary>
        Private TLReqDelDate_ As Date = DateSerial(1900, 1, 1)
        Public TLReqDelDate_Bool As Boolean = False
        Public Property TLReqDelDate() As Date
            Get
                Return TLReqDelDate_
            End Get
            Set(ByVal value As Date)
                TLReqDelDate_ = value
                LineHasChanged = True
                TLReqDelDate_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLReqDelDate() As Boolean
            Return TLReqDelDate_Bool
        End Function

        Private TLPromDate_ As Date = DateSerial(1900, 1, 1)
        Public TLPromDate_Bool As Boolean = False
        Public Property TLPromDate() As Date
            Get
                Return TLPromDate_
            End Get
            Set(ByVal value As Date)
                TLPromDate_ = value
                LineHasChanged = True
                TLPromDate_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLPromDate() As Boolean
            Return TLPromDate_Bool
        End Function

        ''' <summary>
        ''' Loaders store NominalAccountRef as the bare reference, with no name appended, unlike the
        ''' header's AccDefaultNominalCode. Comment lines leave it "".
        ''' </summary>
        Private TLNomCode_ As String = ""
        Public TLNomCode_Bool As Boolean = False
        Public Property TLNomCode() As String
            Get
                Return TLNomCode_
            End Get
            Set(ByVal value As String)
                TLNomCode_ = value
                LineHasChanged = True
                TLNomCode_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLNomCode() As Boolean
            Return TLNomCode_Bool
        End Function

        ''' <summary>
        ''' The cost centre and department are kept in their own fields, not composed into
        ''' TLNomCode. Every loader that sets the nominal also sets these two.
        ''' </summary>
        Private TLCC_ As String = ""
        Public TLCC_Bool As Boolean = False
        Public Property TLCC() As String
            Get
                Return TLCC_
            End Get
            Set(ByVal value As String)
                TLCC_ = value
                LineHasChanged = True
                TLCC_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLCC() As Boolean
            Return TLCC_Bool
        End Function

        Private TLDep_ As String = ""
        Public TLDep_Bool As Boolean = False
        Public Property TLDep() As String
            Get
                Return TLDep_
            End Get
            Set(ByVal value As String)
                TLDep_ = value
                LineHasChanged = True
                TLDep_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLDep() As Boolean
            Return TLDep_Bool
        End Function

        ''' <summary>
        ''' No loader sets TLQtyMul. It stays 0 with its flag False until a caller assigns it.
        ''' </summary>
        Private TLQtyMul_ As Double = 0
        Public TLQtyMul_Bool As Boolean = False
        Public Property TLQtyMul() As Double
            Get
                Return TLQtyMul_
            End Get
            Set(ByVal value As Double)
                TLQtyMul_ = value
                LineHasChanged = True
                TLQtyMul_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLQtyMul() As Boolean
            Return TLQtyMul_Bool
        End Function

        ''' <summary>
        ''' Only the SOP loaders set the cost price. After a POP load it is 0 with its flag False.
        ''' </summary>
        Private TLCostPrice_ As Double = 0
        Public TLCostPrice_Bool As Boolean = False
        Public Property TLCostPrice() As Double
            Get
                Return TLCostPrice_
            End Get
            Set(ByVal value As Double)
                TLCostPrice_ = value
                LineHasChanged = True
                TLCostPrice_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLCostPrice() As Boolean
            Return TLCostPrice_Bool
        End Function

        ''' <summary>
        ''' Only the additional charge loaders set TLAddChType, using the charge item code.
        ''' </summary>
        Private TLAddChType_ As String = ""
        Public TLAddChType_Bool As Boolean = False
        Public Property TLAddChType() As String
            Get
                Return TLAddChType_
            End Get
            Set(ByVal value As String)
                TLAddChType_ = value
                LineHasChanged = True
                TLAddChType_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLAddChType() As Boolean
            Return TLAddChType_Bool
        End Function

        ''' <summary>
        ''' Loaders set a fixed code and name such as "ST, Standard" or "AC, AdditionalChargeLine".
        ''' The two letters before the comma match lineType.
        ''' </summary>
        Private TLLineType_ As String = ""
        Public TLLineType_Bool As Boolean = False
        Public Property TLLineType() As String
            Get
                Return TLLineType_
            End Get
            Set(ByVal value As String)
                TLLineType_ = value
                LineHasChanged = True
                TLLineType_Bool = True
            End Set
        End Property

        Public Function HasChanged_TLLineType() As Boolean
            Return TLLineType_Bool
        End Function

        ''' <summary>
        ''' Picking list and despatch note comments are read only by SOP loaders. POP loaders leave
        ''' both "" with their flags False.
        ''' </summary>
        Private TLPickListComment_ As String = ""
        Public TLPickListComment_Bool As Boolean = False
        Public Property TLPickListComment() As String
            Get
                Return TLPickListComment_
            End Get
            Set(ByVal value As String)
                TLPickListComment_ = value
                LineHasChanged = True
                TLPickListComment_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLPickListComment() As Boolean
            Return TLPickListComment_Bool
        End Function

        Private TLDispatchListComment_ As String = ""
        Public TLDispatchListComment_Bool As Boolean = False
        Public Property TLDispatchListComment() As String
            Get
                Return TLDispatchListComment_
            End Get
            Set(ByVal value As String)
                TLDispatchListComment_ = value
                LineHasChanged = True
                TLDispatchListComment_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLDispatchListComment() As Boolean
            Return TLDispatchListComment_Bool
        End Function

        ''' <summary>
        ''' Loaders fill this from vat.GetCodeAndNameByID, so it holds code-and-name text rather
        ''' than the bare tax code.
        ''' </summary>
        Private TLTaxCode_ As String = ""
        Public TLTaxCode_Bool As Boolean = False
        Public Property TLTaxCode() As String
            Get
                Return TLTaxCode_
            End Get
            Set(ByVal value As String)
                TLTaxCode_ = value
                LineHasChanged = True
                TLTaxCode_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLTaxCode() As Boolean
            Return TLTaxCode_Bool
        End Function

        ''' <summary>
        ''' Every loader sets TLTaxAmount only after readAnalAndSpareTL returns. An error while
        ''' reading the analysis or spare fields leaves the tax amount at its earlier value.
        ''' </summary>
        Private TLTaxAmount_ As Double = 0
        Public TLTaxAmount_Bool As Boolean = False
        Public Property TLTaxAmount() As Double
            Get
                Return TLTaxAmount_
            End Get
            Set(ByVal value As Double)
                TLTaxAmount_ = value
                LineHasChanged = True
                TLTaxAmount_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLTaxAmount() As Boolean
            Return TLTaxAmount_Bool
        End Function

        ''' <summary>
        ''' Every loader, comment loaders included, sets the unit discount value from
        ''' UnitDiscountValue.
        ''' </summary>
        Private TLDiscValue_ As Double = 0
        Public TLDiscValue_Bool As Boolean = False
        Public Property TLDiscValue() As Double
            Get
                Return TLDiscValue_
            End Get
            Set(ByVal value As Double)
                TLDiscValue_ = value
                LineHasChanged = True
                TLDiscValue_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLDiscValue() As Boolean
            Return TLDiscValue_Bool
        End Function

        ''' <summary>
        ''' Elements start as Nothing. TLAnal1 to 20 therefore return Nothing on a new line, and
        ''' after invoice and credit loads, which skip the analysis codes.
        ''' </summary>
        Public TLAnal(20) As String
        Public TLAnal1_Bool As Boolean = False
        Public Property TLAnal1() As String
            Get
                Return TLAnal(1)
            End Get
            Set(ByVal value As String)
                ' If a value is assigned here and readAnalAndSpareTL runs afterwards, the loaded
                ' code replaces it without clearing TLAnal1_Bool. The flag then stays True for a
                ' loaded value.
                TLAnal(1) = value
                LineHasChanged = True
                TLAnal1_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLAnal1() As Boolean
            Return TLAnal1_Bool
        End Function
        Public TLAnal2_Bool As Boolean = False
        Public Property TLAnal2() As String
            Get
                Return TLAnal(2)
            End Get
            Set(ByVal value As String)
                TLAnal(2) = value
                LineHasChanged = True
                TLAnal2_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLAnal2() As Boolean
            Return TLAnal2_Bool
        End Function
        Public TLAnal3_Bool As Boolean = False
        Public Property TLAnal3() As String
            Get
                Return TLAnal(3)
            End Get
            Set(ByVal value As String)
                TLAnal(3) = value
                LineHasChanged = True
                TLAnal3_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLAnal3() As Boolean
            Return TLAnal3_Bool
        End Function
        Public TLAnal4_Bool As Boolean = False
        Public Property TLAnal4() As String
            Get
                Return TLAnal(4)
            End Get
            Set(ByVal value As String)
                TLAnal(4) = value
                LineHasChanged = True
                TLAnal4_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLAnal4() As Boolean
            Return TLAnal4_Bool
        End Function
        Public TLAnal5_Bool As Boolean = False
        Public Property TLAnal5() As String
            Get
                Return TLAnal(5)
            End Get
            Set(ByVal value As String)
                TLAnal(5) = value
                LineHasChanged = True
                TLAnal5_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLAnal5() As Boolean
            Return TLAnal5_Bool
        End Function
        Public TLAnal6_Bool As Boolean = False
        Public Property TLAnal6() As String
            Get
                Return TLAnal(6)
            End Get
            Set(ByVal value As String)
                TLAnal(6) = value
                LineHasChanged = True
                TLAnal6_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLAnal6() As Boolean
            Return TLAnal6_Bool
        End Function
        Public TLAnal7_Bool As Boolean = False
        Public Property TLAnal7() As String
            Get
                Return TLAnal(7)
            End Get
            Set(ByVal value As String)
                TLAnal(7) = value
                LineHasChanged = True
                TLAnal7_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLAnal7() As Boolean
            Return TLAnal7_Bool
        End Function
        Public TLAnal8_Bool As Boolean = False
        Public Property TLAnal8() As String
            Get
                Return TLAnal(8)
            End Get
            Set(ByVal value As String)
                TLAnal(8) = value
                LineHasChanged = True
                TLAnal8_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLAnal8() As Boolean
            Return TLAnal8_Bool
        End Function
        Public TLAnal9_Bool As Boolean = False
        Public Property TLAnal9() As String
            Get
                Return TLAnal(9)
            End Get
            Set(ByVal value As String)
                TLAnal(9) = value
                LineHasChanged = True
                TLAnal9_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLAnal9() As Boolean
            Return TLAnal9_Bool
        End Function
        Public TLAnal10_Bool As Boolean = False
        Public Property TLAnal10() As String
            Get
                Return TLAnal(10)
            End Get
            Set(ByVal value As String)
                TLAnal(10) = value
                LineHasChanged = True
                TLAnal10_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLAnal10() As Boolean
            Return TLAnal10_Bool
        End Function
        Public TLAnal11_Bool As Boolean = False
        Public Property TLAnal11() As String
            Get
                Return TLAnal(11)
            End Get
            Set(ByVal value As String)
                TLAnal(11) = value
                LineHasChanged = True
                TLAnal11_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLAnal11() As Boolean
            Return TLAnal11_Bool
        End Function
        Public TLAnal12_Bool As Boolean = False
        Public Property TLAnal12() As String
            Get
                Return TLAnal(12)
            End Get
            Set(ByVal value As String)
                TLAnal(12) = value
                LineHasChanged = True
                TLAnal12_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLAnal12() As Boolean
            Return TLAnal12_Bool
        End Function
        Public TLAnal13_Bool As Boolean = False
        Public Property TLAnal13() As String
            Get
                Return TLAnal(13)
            End Get
            Set(ByVal value As String)
                TLAnal(13) = value
                LineHasChanged = True
                TLAnal13_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLAnal13() As Boolean
            Return TLAnal13_Bool
        End Function
        Public TLAnal14_Bool As Boolean = False
        Public Property TLAnal14() As String
            Get
                Return TLAnal(14)
            End Get
            Set(ByVal value As String)
                TLAnal(14) = value
                LineHasChanged = True
                TLAnal14_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLAnal14() As Boolean
            Return TLAnal14_Bool
        End Function
        Public TLAnal15_Bool As Boolean = False
        Public Property TLAnal15() As String
            Get
                Return TLAnal(15)
            End Get
            Set(ByVal value As String)
                TLAnal(15) = value
                LineHasChanged = True
                TLAnal15_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLAnal15() As Boolean
            Return TLAnal15_Bool
        End Function
        Public TLAnal16_Bool As Boolean = False
        Public Property TLAnal16() As String
            Get
                Return TLAnal(16)
            End Get
            Set(ByVal value As String)
                TLAnal(16) = value
                LineHasChanged = True
                TLAnal16_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLAnal16() As Boolean
            Return TLAnal16_Bool
        End Function
        Public TLAnal17_Bool As Boolean = False
        Public Property TLAnal17() As String
            Get
                Return TLAnal(17)
            End Get
            Set(ByVal value As String)
                TLAnal(17) = value
                LineHasChanged = True
                TLAnal17_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLAnal17() As Boolean
            Return TLAnal17_Bool
        End Function
        Public TLAnal18_Bool As Boolean = False
        Public Property TLAnal18() As String
            Get
                Return TLAnal(18)
            End Get
            Set(ByVal value As String)
                TLAnal(18) = value
                LineHasChanged = True
                TLAnal18_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLAnal18() As Boolean
            Return TLAnal18_Bool
        End Function
        Public TLAnal19_Bool As Boolean = False
        Public Property TLAnal19() As String
            Get
                Return TLAnal(19)
            End Get
            Set(ByVal value As String)
                TLAnal(19) = value
                LineHasChanged = True
                TLAnal19_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLAnal19() As Boolean
            Return TLAnal19_Bool
        End Function
        Public TLAnal20_Bool As Boolean = False
        Public Property TLAnal20() As String
            Get
                Return TLAnal(20)
            End Get
            Set(ByVal value As String)
                TLAnal(20) = value
                LineHasChanged = True
                TLAnal20_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLAnal20() As Boolean
            Return TLAnal20_Bool
        End Function

        ''' <summary>
        ''' Text elements start as Nothing, so the TLSpareTxt getters return Nothing on a line that
        ''' was never loaded or assigned.
        ''' </summary>
        Public TLSpareText(4) As String
        'Bool for TLSpareText
        Public TLSpareTxt1_Bool As Boolean = False
        Public Property TLSpareTxt1() As String
            Get
                Return TLSpareText(1)
            End Get
            Set(ByVal value As String)
                TLSpareText(1) = value
                LineHasChanged = True
                TLSpareTxt1_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLSpareTxt1() As Boolean
            Return TLSpareTxt1_Bool
        End Function
        Public TLSpareTxt2_Bool As Boolean = False
        Public Property TLSpareTxt2() As String
            Get
                Return TLSpareText(2)
            End Get
            Set(ByVal value As String)
                TLSpareText(2) = value
                LineHasChanged = True
                TLSpareTxt2_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLSpareTxt2() As Boolean
            Return TLSpareTxt2_Bool
        End Function
        Public TLSpareTxt3_Bool As Boolean = False
        Public Property TLSpareTxt3() As String
            Get
                Return TLSpareText(3)
            End Get
            Set(ByVal value As String)
                TLSpareText(3) = value
                LineHasChanged = True
                TLSpareTxt3_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLSpareTxt3() As Boolean
            Return TLSpareTxt3_Bool
        End Function

        ''' <summary>
        ''' Stored as text. The setter writes CStr(value), giving "True" or "False". The getter
        ''' converts back with CBool, so the element must hold text that converts to Boolean before
        ''' it is read. An element never set or loaded holds no such text.
        ''' </summary>
        Public TLSpareBit(4) As String 'TRUE/FALSE
        Public TLSpareBit1_Bool As Boolean = False
        Public Property TLSpareBit1() As Boolean
            Get
                Return CBool(TLSpareBit(1))
            End Get
            Set(ByVal value As Boolean)
                ' CStr(True) gives "True". Option Strict Off turns a loaded source Boolean into
                ' the same text, so the getter reads either one back.
                TLSpareBit(1) = CStr(value)
                LineHasChanged = True
                TLSpareBit1_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLSpareBit1() As Boolean
            Return TLSpareBit1_Bool
        End Function
        Public TLSpareBit2_Bool As Boolean = False
        Public Property TLSpareBit2() As Boolean
            Get
                Return CBool(TLSpareBit(2))
            End Get
            Set(ByVal value As Boolean)
                TLSpareBit(2) = CStr(value)
                LineHasChanged = True
                TLSpareBit2_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLSpareBit2() As Boolean
            Return TLSpareBit2_Bool
        End Function
        Public TLSpareBit3_Bool As Boolean = False
        Public Property TLSpareBit3() As Boolean
            Get
                Return CBool(TLSpareBit(3))
            End Get
            Set(ByVal value As Boolean)
                TLSpareBit(3) = CStr(value)
                LineHasChanged = True
                TLSpareBit3_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLSpareBit3() As Boolean
            Return TLSpareBit3_Bool
        End Function

        ''' <summary>
        ''' Stored as text: setting 42 stores "42", and reading gives 42 back. Text that does not
        ''' convert makes CLng throw.
        ''' </summary>
        Public TLSpareNumber(4) As String 'Long
        Public TLSpareNo1_Bool As Boolean = False
        Public Property TLSpareNo1() As Long
            Get
                Return CLng(TLSpareNumber(1))
            End Get
            Set(ByVal value As Long)
                ' Any Long round-trips: -7 is stored as "-7" and read back as -7.
                TLSpareNumber(1) = CStr(value)
                LineHasChanged = True
                TLSpareNo1_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLSpareNo1() As Boolean
            Return TLSpareNo1_Bool
        End Function
        Public TLSpareNo2_Bool As Boolean = False
        Public Property TLSpareNo2() As Long
            Get
                Return CLng(TLSpareNumber(2))
            End Get
            Set(ByVal value As Long)
                TLSpareNumber(2) = CStr(value)
                LineHasChanged = True
                TLSpareNo2_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLSpareNo2() As Boolean
            Return TLSpareNo2_Bool
        End Function
        Public TLSpareNo3_Bool As Boolean = False
        Public Property TLSpareNo3() As Long
            Get
                Return CLng(TLSpareNumber(3))
            End Get
            Set(ByVal value As Long)
                TLSpareNumber(3) = CStr(value)
                LineHasChanged = True
                TLSpareNo3_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLSpareNo3() As Boolean
            Return TLSpareNo3_Bool
        End Function

        ''' <summary>
        ''' Stored as text. CStr and CDate both use the current culture, so text written under one
        ''' culture may not read back under another.
        ''' </summary>
        Public TLSpareDate(4) As String 'Date
        Public TLSpareDate1_Bool As Boolean = False
        Public Property TLSpareDate1() As Date
            Get
                Return CDate(TLSpareDate(1))
            End Get
            Set(ByVal value As Date)
                ' The getter calls CDate on the stored text. A value loaded by readAnalAndSpareTL
                ' reads back only if it became date text that the current culture can parse.
                TLSpareDate(1) = CStr(value)
                LineHasChanged = True
                TLSpareDate1_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLSpareDate1() As Boolean
            Return TLSpareDate1_Bool
        End Function
        Public TLSpareDate2_Bool As Boolean = False
        Public Property TLSpareDate2() As Date
            Get
                Return CDate(TLSpareDate(2))
            End Get
            Set(ByVal value As Date)
                TLSpareDate(2) = CStr(value)
                LineHasChanged = True
                TLSpareDate2_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLSpareDate2() As Boolean
            Return TLSpareDate2_Bool
        End Function

        Public TLSpareDate3_Bool As Boolean = False
        Public Property TLSpareDate3() As Date
            Get
                Return CDate(TLSpareDate(3))
            End Get
            Set(ByVal value As Date)
                TLSpareDate(3) = CStr(value)
                LineHasChanged = True
                TLSpareDate3_Bool = True
            End Set
        End Property
        Public Function HasChanged_TLSpareDate3() As Boolean
            Return TLSpareDate3_Bool
        End Function

        '
        '
        'stock stuff
        Public TLStockID As Long = -1
        Public TLStock_IsSerial As Boolean
        Public TLStock_IsBatch As Boolean
        '
        '
        Public TLWarehouse As String = ""

        ''' <summary>
        ''' Every loader, comment lines included, sets TLTotNet from LineTotalValue. It is
        ''' untracked, so changing it never raises LineHasChanged.
        ''' </summary>
        Public TLTotNet As Decimal = New Decimal

        ''' <summary>
        ''' TLDueDate takes RequestedDeliveryDate in the SOP loaders and in the POP standard and
        ''' free text loaders. The POP comment and additional charge loaders leave the 1900 value.
        ''' Only SOP loaders set TLPromDelDate.
        ''' </summary>
        Public TLDueDate As Date = DateSerial(1900, 1, 1)
        Public TLPromDelDate As Date = DateSerial(1900, 1, 1)

        ''' <summary>
        ''' TLNomCodeDbKey starts at 0 and TLNomCodeStockDefault at False. No loader here sets
        ''' either.
        ''' </summary>
        Public TLNomCodeDbKey As Long = 0
        Public TLNomCodeStockDefault As Boolean = False

        ''' <summary>
        ''' Filled only when the source line has DiscountPercentSpecified. TLDiscPerc is filled from
        ''' the same value unconditionally.
        ''' </summary>
        Public TLDisPerc As Decimal = New Decimal
        '
        '
        Public RowNumber As Integer = Nothing
        ''' <summary>
        ''' RowErrorText and RowHasError start empty and False. Nothing in this class sets them, so
        ''' they report only what a caller records.
        ''' </summary>
        Public RowErrorText As String = ""
        Public RowHasError As Boolean = False
        '

        Public Sub readAnalAndSpareTL(ByVal l As Object, ByVal transType As editTransStructures.transTypeEnum)
            ' Unlike the header reader, invoices and credits skip only the analysis codes; the
            ' spare fields below are always read. l is late bound. Spare bits, numbers and dates
            ' are converted to text as they are stored.
            If transType = editTransStructures.transTypeEnum.Invoice OrElse transType = editTransStructures.transTypeEnum.Credit Then
                'we dont read these at the moment as they can vary depending on the account class!!!!
            Else
                ' Index N receives AnalysisCodeN, matching the TLAnalN properties.
                TLAnal(1) = l.AnalysisCode1
                TLAnal(2) = l.AnalysisCode2
                TLAnal(3) = l.AnalysisCode3
                TLAnal(4) = l.AnalysisCode4
                TLAnal(5) = l.AnalysisCode5
                TLAnal(6) = l.AnalysisCode6
                TLAnal(7) = l.AnalysisCode7
                TLAnal(8) = l.AnalysisCode8
                TLAnal(9) = l.AnalysisCode9
                TLAnal(10) = l.AnalysisCode10
                TLAnal(11) = l.AnalysisCode11
                TLAnal(12) = l.AnalysisCode12
                TLAnal(13) = l.AnalysisCode13
                TLAnal(14) = l.AnalysisCode14
                TLAnal(15) = l.AnalysisCode15
                TLAnal(16) = l.AnalysisCode16
                TLAnal(17) = l.AnalysisCode17
                TLAnal(18) = l.AnalysisCode18
                TLAnal(19) = l.AnalysisCode19
                TLAnal(20) = l.AnalysisCode20
            End If
            '
            '
            TLSpareText(1) = l.SpareText1
            TLSpareText(2) = l.SpareText2
            TLSpareText(3) = l.SpareText3
            '
            TLSpareBit(1) = l.SpareBit1
            ' The source bits are converted to text as they are stored, giving "True" or "False".
            TLSpareBit(2) = l.SpareBit2
            TLSpareBit(3) = l.SpareBit3
            '
            TLSpareNumber(1) = l.SpareNumber1
            ' Numbers are stored in their text form, which TLSpareNo1 to 3 convert back with CLng.
            TLSpareNumber(2) = l.SpareNumber2
            TLSpareNumber(3) = l.SpareNumber3
            '
            TLSpareDate(1) = l.SpareDate1
            TLSpareDate(2) = l.SpareDate2
            TLSpareDate(3) = l.SpareDate3

        End Sub

        ''' <summary>
        ''' Copies a SOP standard item line. This is the only SOP loader that marks the header as
        ''' having stock. No loader ever sets that flag back to False.
        ''' </summary>
        Public Sub readStandardLine(ByVal l As Sage.Accounting.SOP.SOPStandardItemLine, _
                                    ByVal prefix As String, _
                                    ByVal transType As editTransStructures.transTypeEnum, _
                                    ByVal transHeader As editTransStructures.Sage200ImportTransHeaderEdit)

            ' The stock flag is set before any field is read. Even if a later read throws, the
            ' header already reports stock.
            transHeader.TransactionHasStock = True

            lineType = lineTypeEnum.Standard
            ' ItemCode is the stock code. Here it goes to TLStock, unlike in the additional charge
            ' loader.
            TLStock = l.ItemCode
            TLDesc = l.ItemDescription
            TLQty = l.LineQuantity
            TLUnitPrice = l.UnitSellingPrice
            TLPickListComment = l.PickingListComment
            TLDispatchListComment = l.DespatchNoteComment
            ' The allocated quantity is stored in the text property TLQtyAlloc.
            TLQtyAlloc = l.AllocatedQuantity
            TLLineType = "ST, Standard"

            ' TLWarehouse receives the code-and-name text for the line's warehouse key. TLLoc is
            ' not touched, so it stays "".
            TLWarehouse = acc.curDB.stock.lookup.location.GetCodeAndNameByID(l.WarehouseItem.WarehouseDbKey, True)

            ' Total and dates go to untracked fields; see TLReqDelDate.
            TLTotNet = l.LineTotalValue
            TLDueDate = l.RequestedDeliveryDate
            TLPromDelDate = l.PromisedDeliveryDate
            ' The nominal account, department and cost centre are copied as three separate values.
            TLNomCode = l.NominalAccountRef
            TLDep = l.NominalDepartment
            TLCC = l.NominalCostCentre
            TLCostPrice = l.CostPrice
            TLTaxCode = acc.curDB.vat.GetCodeAndNameByID(l.TaxCodeDbKey)
            TLDiscValue = l.UnitDiscountValue
            TLDiscPerc = l.UnitDiscountPercent

            ' The typed SOP line is passed as Object, so readAnalAndSpareTL reads its analysis and
            ' spare members late bound.
            readAnalAndSpareTL(l, transType)
            TLTaxAmount = l.LineTaxValue

            ' TLDisPerc is copied only when the source marks the percentage as specified.
            ' Otherwise it keeps its earlier value, which is Decimal zero on a new line.
            If l.DiscountPercentSpecified Then
                TLDisPerc = l.UnitDiscountPercent
            End If
            ' Taken from SOPOrderReturnLine here and from POPOrderReturnLine in the PO loaders.
            TLEdLineID = l.SOPOrderReturnLine
        End Sub

        ''' <summary>
        ''' Copies a SOP free text line. The header stock flag and TLWarehouse are not touched.
        ''' </summary>
        Public Sub readFreeTextLine(ByVal l As Sage.Accounting.SOP.SOPFreeTextLine, _
                                    ByVal prefix As String, _
                                    ByVal transType As editTransStructures.transTypeEnum, _
                                    ByVal transHeader As editTransStructures.Sage200ImportTransHeaderEdit)
            lineType = lineTypeEnum.FreeText
            ' ItemCode still goes to TLStock for free text lines, as it does for standard lines.
            TLStock = l.ItemCode
            TLDesc = l.ItemDescription
            TLQty = l.LineQuantity
            TLUnitPrice = l.UnitSellingPrice
            TLPickListComment = l.PickingListComment
            TLDispatchListComment = l.DespatchNoteComment
            TLQtyAlloc = l.AllocatedQuantity
            ' FG is the type code stored for free text lines.
            TLLineType = "FG, FreeTextWithGoods"
            TLTotNet = l.LineTotalValue
            TLDueDate = l.RequestedDeliveryDate
            TLPromDelDate = l.PromisedDeliveryDate
            TLNomCode = l.NominalAccountRef
            TLDep = l.NominalDepartment
            TLCC = l.NominalCostCentre
            TLCostPrice = l.CostPrice
            TLTaxCode = acc.curDB.vat.GetCodeAndNameByID(l.TaxCodeDbKey)
            TLDiscValue = l.UnitDiscountValue
            TLDiscPerc = l.UnitDiscountPercent

            readAnalAndSpareTL(l, transType)
            TLTaxAmount = l.LineTaxValue

            If l.DiscountPercentSpecified Then
                TLDisPerc = l.UnitDiscountPercent
            End If
            TLEdLineID = l.SOPOrderReturnLine
        End Sub

        ''' <summary>
        ''' Comment lines set no stock code, quantity, price, nominal or allocation. Those fields
        ''' keep their defaults with their flags False. TLDisPerc is never set here.
        ''' </summary>
        Public Sub readCommentLine(ByVal l As Sage.Accounting.SOP.SOPCommentLine, _
                                    ByVal prefix As String, _
                                    ByVal transType As editTransStructures.transTypeEnum, _
                                    ByVal transHeader As editTransStructures.Sage200ImportTransHeaderEdit)

            ' A comment line sets only the description, comments, total, dates, cost, tax,
            ' discount, analysis and spare values.
            lineType = lineTypeEnum.Comment

            TLDesc = l.ItemDescription
            TLPickListComment = l.PickingListComment
            TLDispatchListComment = l.DespatchNoteComment
            TLLineType = "CI, Comment INV/ORD"
            ' The total, cost price and discount are still read from the comment line and stored,
            ' even though it carries no quantity or price.
            TLTotNet = l.LineTotalValue
            TLDueDate = l.RequestedDeliveryDate
            TLPromDelDate = l.PromisedDeliveryDate
            TLCostPrice = l.CostPrice
            TLTaxCode = acc.curDB.vat.GetCodeAndNameByID(l.TaxCodeDbKey)
            TLDiscValue = l.UnitDiscountValue
            TLDiscPerc = l.UnitDiscountPercent

            readAnalAndSpareTL(l, transType)
            TLTaxAmount = l.LineTaxValue

            ' The line id comes from SOPOrderReturnLine, as for the other SOP line kinds.
            TLEdLineID = l.SOPOrderReturnLine

        End Sub

        ''' <summary>
        ''' Copies an SOP additional charge line. The charge code goes into TLAddChType, not
        ''' TLStock.
        ''' </summary>
        Public Sub readAdditionalChargeLine(ByVal l As Sage.Accounting.SOP.SOPAdditionalChargeLine, _
                                    ByVal prefix As String, _
                                    ByVal transType As editTransStructures.transTypeEnum, _
                                    ByVal transHeader As editTransStructures.Sage200ImportTransHeaderEdit)


            lineType = lineTypeEnum.AddCharge
            TLAddChType = l.ItemCode
            TLDesc = l.ItemDescription
            TLQty = l.LineQuantity
            TLUnitPrice = l.UnitSellingPrice
            TLPickListComment = l.PickingListComment
            TLDispatchListComment = l.DespatchNoteComment
            ' Charge lines read the allocated quantity too, like the SOP standard and free text
            ' lines.
            TLQtyAlloc = l.AllocatedQuantity
            TLLineType = "AC, AdditionalChargeLine"
            TLTotNet = l.LineTotalValue
            TLDueDate = l.RequestedDeliveryDate
            TLPromDelDate = l.PromisedDeliveryDate
            TLNomCode = l.NominalAccountRef
            TLDep = l.NominalDepartment
            TLCC = l.NominalCostCentre
            TLCostPrice = l.CostPrice
            TLTaxCode = acc.curDB.vat.GetCodeAndNameByID(l.TaxCodeDbKey)
            TLDiscValue = l.UnitDiscountValue
            TLDiscPerc = l.UnitDiscountPercent

            readAnalAndSpareTL(l, transType)
            TLTaxAmount = l.LineTaxValue

            If l.DiscountPercentSpecified Then
                TLDisPerc = l.UnitDiscountPercent
            End If
            TLEdLineID = l.SOPOrderReturnLine

        End Sub

        '
        Public Sub readStandardLinePO(ByVal l As Sage.Accounting.POP.POPStandardItemLine, _
                                      ByVal prefix As String, _
                                      ByVal transType As editTransStructures.transTypeEnum, _
                                      ByVal transHeader As editTransStructures.Sage200ImportTransHeaderEdit)

            ' PO standard lines also mark the header as having stock. The PO loaders read the
            ' buying price and never set TLDisPerc, picking or despatch comments, allocation or
            ' promised date.
            transHeader.TransactionHasStock = True

            ' PO standard lines use the same lineType and TLLineType text as SOP standard lines.
            ' Those two fields alone therefore do not show which side a line came from.
            lineType = lineTypeEnum.Standard
            TLStock = l.ItemCode
            TLDesc = l.ItemDescription
            TLQty = l.LineQuantity
            ' The buying price goes to TLUnitPrice, the field the SOP loaders fill with the
            ' selling price.
            TLUnitPrice = l.UnitBuyingPrice
            TLLineType = "ST, Standard"
            ' TLWarehouse receives code-and-name text, as on the SOP side.
            TLWarehouse = acc.curDB.stock.lookup.location.GetCodeAndNameByID(l.WarehouseItem.WarehouseDbKey, True)

            TLTotNet = l.LineTotalValue

            ' TLDueDate takes RequestedDeliveryDate, while TLPromDelDate stays at 1900 for PO
            ' lines.
            TLDueDate = l.RequestedDeliveryDate
            TLNomCode = l.NominalAccountRef
            TLDep = l.NominalDepartment
            TLCC = l.NominalCostCentre

            TLTaxCode = acc.curDB.vat.GetCodeAndNameByID(l.TaxCodeDbKey)

            TLDiscValue = l.UnitDiscountValue
            TLDiscPerc = l.UnitDiscountPercent

            readAnalAndSpareTL(l, transType)
            TLTaxAmount = l.LineTaxValue

            ' The line id comes from POPOrderReturnLine.
            TLEdLineID = l.POPOrderReturnLine

        End Sub

        ''' <summary>
        ''' No stock flag and no warehouse, as on the SOP side.
        ''' </summary>
        Public Sub readFreeTextLinePO(ByVal l As Sage.Accounting.POP.POPFreeTextLine, _
                                      ByVal prefix As String, _
                                      ByVal transType As editTransStructures.transTypeEnum _
                                      , ByVal transHeader As editTransStructures.Sage200ImportTransHeaderEdit)

            lineType = lineTypeEnum.FreeText

            TLStock = l.ItemCode
            TLDesc = l.ItemDescription
            TLQty = l.LineQuantity
            ' Free text PO lines also take the buying price, not a selling price.
            TLUnitPrice = l.UnitBuyingPrice
            TLLineType = "FG, FreeTextWithGoods"
            TLTotNet = l.LineTotalValue
            TLDueDate = l.RequestedDeliveryDate
            TLNomCode = l.NominalAccountRef
            TLDep = l.NominalDepartment
            TLCC = l.NominalCostCentre

            TLTaxCode = acc.curDB.vat.GetCodeAndNameByID(l.TaxCodeDbKey)
            TLDiscValue = l.UnitDiscountValue
            TLDiscPerc = l.UnitDiscountPercent

            readAnalAndSpareTL(l, transType)
            TLTaxAmount = l.LineTaxValue

            TLEdLineID = l.POPOrderReturnLine

        End Sub

        ''' <summary>
        ''' Only description, total, tax, discount, analysis and spare fields are set, with no dates
        ''' or quantities.
        ''' </summary>
        Public Sub readCommentLinePO(ByVal l As Sage.Accounting.POP.POPCommentLine, _
                                     ByVal prefix As String, _
                                     ByVal transType As editTransStructures.transTypeEnum, _
                                     ByVal transHeader As editTransStructures.Sage200ImportTransHeaderEdit)

            lineType = lineTypeEnum.Comment

            TLDesc = l.ItemDescription
            TLLineType = "CI, Comment INV/ORD"
            TLTotNet = l.LineTotalValue

            TLTaxCode = acc.curDB.vat.GetCodeAndNameByID(l.TaxCodeDbKey)

            TLDiscValue = l.UnitDiscountValue
            TLDiscPerc = l.UnitDiscountPercent

            readAnalAndSpareTL(l, transType)
            TLTaxAmount = l.LineTaxValue

            ' The line id comes from POPOrderReturnLine, as for the other PO line kinds.
            TLEdLineID = l.POPOrderReturnLine

        End Sub

        ''' <summary>
        ''' On the PO side, additional charge lines set the charge code, quantity, buying price,
        ''' nominal, tax and discount. They set no dates, comments, cost price or warehouse.
        ''' </summary>
        Public Sub readAdditionalChargeLinePO(ByVal l As Sage.Accounting.POP.POPAdditionalChargeLine, _
                                                ByVal prefix As String, _
                                                ByVal transType As editTransStructures.transTypeEnum, _
                                                ByVal transHeader As editTransStructures.Sage200ImportTransHeaderEdit)

            lineType = lineTypeEnum.AddCharge
            TLAddChType = l.ItemCode
            TLDesc = l.ItemDescription
            TLQty = l.LineQuantity
            TLUnitPrice = l.UnitBuyingPrice
            TLLineType = "AC, AdditionalChargeLine"
            TLTotNet = l.LineTotalValue
            TLNomCode = l.NominalAccountRef
            TLDep = l.NominalDepartment
            TLCC = l.NominalCostCentre

            TLTaxCode = acc.curDB.vat.GetCodeAndNameByID(l.TaxCodeDbKey)
            TLDiscValue = l.UnitDiscountValue
            TLDiscPerc = l.UnitDiscountPercent

            readAnalAndSpareTL(l, transType)
            TLTaxAmount = l.LineTaxValue

            ' As with every PO loader, TLEdLineID comes from POPOrderReturnLine.
            TLEdLineID = l.POPOrderReturnLine

        End Sub


    End Class
#End Region

#Region "Enums"
    ''' <summary>
    ''' A line's lineType stays none until a loader sets it.
    ''' </summary>
    Public Enum lineTypeEnum
        ''' <summary>
        ''' none is 0, the default for a new line's lineType.
        ''' </summary>
        none = 0
        Standard = 1
        Comment = 2
        FreeText = 3
        AddCharge = 4
    End Enum
    ''' <summary>
    ''' transTypeEnum drives two choices in this file: Invoice and Credit skip the analysis-code
    ''' reads, and getTrasactionType turns each value into a code and name.
    ''' </summary>
    Public Enum transTypeEnum
        ''' <summary>
        ''' none has no case of its own in getTrasactionType, so it gives the sales order text.
        ''' </summary>
        none = 0
        Quote = 1
        ProForma = 2
        Invoice = 3
        Credit = 4
        SalesOrder = 5
        PurchaseOrder = 6
    End Enum

#End Region


End Class
