' Looks up addresses and postcode area data from a remote XML web service and exposes each answer
' as public string fields on the instance. Each public lookup builds a query URL from a data key
' and a postcode or record id, and fetches it through Globals.Tools.Internet.GetURL. It then hands
' the raw text to ReadXMLToRecords, which sets the General_ status fields and copies every
' recognised tag into the Address_ and PostZon_ fields. Parsing is plain substring search through
' GetBetweenTags, not an XML parser. For a multi-address search, GetFullAddressToList fills a
' ListBox and keeps each row's record id in ListOfLineIDs, so GetFullAddressRecord must be called
' afterwards with the same ListBox to fetch the selected row in full.
Imports Microsoft.Win32
Imports System.Runtime.InteropServices

Public Class zSimplyPostcode
Const MainURL = "http://www.simplylookupadmin.co.uk/"
''' <summary>
''' Sent as the id parameter by OpenAnAccountAndLinkToResellerForInternalUse, written out in
''' decimal.
''' </summary>
Public ResellerID As Long

''' <summary>
''' General_ fields describe the last call. General_confirm is True only when the reply held found
''' set to 1. Each lookup clears confirm, the credits text and the error message before its request.
''' </summary>
Public General_confirm As Boolean
Public General_credits_display_text As String
Public General_accountadminpage As String
Public General_errormessage As String
Public General_credits_display_showbutton As Boolean

Public PostZon_postcode As String

''' <summary>
''' Address_ and PostZon_ fields keep their values from the last reply that contained a found tag. A
''' reply without one leaves them untouched, and a reply lacking a given tag sets that field to an
''' empty string.
''' </summary>
Public Address_Id As String
Public Address_Organisation As String
Public Address_Line1 As String
Public Address_Line2 As String
Public Address_Line3 As String
Public Address_Town As String
Public Address_County As String
Public Address_Postcode As String
Public Address_Country As String
Public Address_Deliverypointsuffix As String
Public Address_NoHouseHolds As String
Public Address_Smallorg As String
Public Address_PoBox As String
Public Address_Rawpostcode As String
Public Address_Mailsort As String
Public Address_spare As String

Public PostZon_IntroductionDate As String
Public PostZon_Gridrefeast As String
Public PostZon_Gridrefnorth As String
Public PostZon_County As String
Public PostZon_District As String
Public PostZon_Ward As String
Public PostZon_Usertype As String
Public PostZon_Gridstatus As String
Public PostZon_Country As String
Public PostZon_Wardstatus As String
Public PostZon_NHS_code As String
Public PostZon_NHS_region As String
Public PostZon_Latitude_wgs84 As String
Public PostZon_Longitude_wgs84 As String
Public PostZon_OSreference As String
Public PostZon_DistanceToHomePostcode As String

''' <summary>
''' Record ids parallel to the rows GetFullAddressToList put into the ListBox: slot n holds the id
''' of item n. It is shared by the whole instance, so a second list search overwrites the first.
''' </summary>
Dim ListOfLineIDs(100) As String

Public ShowHTTPcallsInDetailFlg As Integer
Public ExtraParms As String

Const HKEY_CLASSES_ROOT = &H80000000
Const HKEY_CURRENT_USER = &H80000001
Const HKEY_LOCAL_MACHINE = &H80000002
Const HKEY_USERS = &H80000003
Const HKEY_PERFORMANCE_DATA = &H80000004
Const REG_SZ = 1                         'Unicode nul terminated string
Const REG_EXPAND_SZ = 2                  'Unicode nul terminated string
Const REG_DWORD = 4                      '32-bit number
Const READ_CONTROL = &H20000
Const KEY_QUERY_VALUE = &H1
Const KEY_SET_VALUE = &H2
Const KEY_CREATE_SUB_KEY = &H4
Const KEY_ENUMERATE_SUB_KEYS = &H8
Const KEY_NOTIFY = &H10
Const KEY_CREATE_LINK = &H20
Const KEY_READ = (READ_CONTROL Or KEY_QUERY_VALUE Or KEY_ENUMERATE_SUB_KEYS Or KEY_NOTIFY)
Const ERROR_SUCCESS = 0
Private Declare Function RegOpenKeyEx Lib "advapi32" Alias "RegOpenKeyExA" (ByVal hKey As Long, ByVal lpSubKey As String, ByVal ulOptions As Long, ByVal samDesired As Long, ByRef phkResult As Long) As Long
Private Declare Function RegQueryValueEx Lib "advapi32" Alias "RegQueryValueExA" (ByVal hKey As Long, ByVal lpValueName As String, ByVal lpReserved As Long, ByRef lpType As Long, ByVal lpData As String, ByRef lpcbData As Long) As Long
Private Declare Function RegCloseKey Lib "advapi32" (ByVal hKey As Long) As Long
Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Long, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Long) As Long
Private Declare Function GetComputerNameKern Lib "kernel32" Alias "GetComputerNameA" (ByVal lpBuffer As String, ByVal nSize As Long) As Long

''' <summary>
''' Requires a postcode of 5 to 8 characters, or ZZ99 in any case. And binds tighter than Or, so
''' ZZ99 skips the length test. A postcode such as AB1 sets General_errormessage and returns False
''' without a request. Returns True only when the service reports found.
''' </summary>
Public Function GetThoroughfareAddressRecord(DataKey As String, postcode As String) As Boolean
    On Error GoTo L1
    GetThoroughfareAddressRecord = False

    General_credits_display_text = ""
    General_errormessage = ""

    General_confirm = False
    If Len(postcode) > 4 And Len(postcode) < 9 Or UCase(postcode) = "ZZ99" Then
        Dim UrlToCall As String = MainURL & "xmlservice/XMLSearchForThoroughfareAddress.aspx"
        UrlToCall = UrlToCall & "?datakey=" & DataKey & "&postcode=" & postcode & "&version=1"
        If UCase(Left(DataKey, 1)) = "I" Then
            UrlToCall = UrlToCall & "&username=" & My.Computer.Name
        End If
        Dim xmlTest As String = Globals.Tools.Internet.GetURL(UrlToCall)
        ReadXMLToRecords(xmlTest)
        ' Otherwise control drops to L0 and the False set at the top stands.
        If General_confirm = True Then
            Return True
        End If
    Else
        General_errormessage = "Please specify Postcode"
    End If
L0:
    Exit Function
' Any runtime error, including a failed download, shows a message box and returns False through
' L0.
L1:
    GetThoroughfareAddressRecord = False
    MsgBox("Error:GetThoroughfareAddressRecord:" & Err.Description, MsgBoxStyle.Critical, "Simply Postcode Lookup")
    Resume L0
End Function
''' <summary>
''' Fetches all addresses for the postcode, with no local length check, and fills the list. The
''' whole reply goes through ReadXMLToRecords first to set General_confirm and the messages. Only
''' the addressdata section then feeds the list, which is cleared and rebuilt even when found is not
''' 1.
''' </summary>
Public Function GetFullAddressToList(DataKey As String, postcode As String, list As ListBox) As Boolean
    On Error GoTo L1
    GetFullAddressToList = False

    General_credits_display_text = ""
    General_errormessage = ""

    General_confirm = False
    Dim UrlToCall As String = MainURL & "xmlservice/XMLSearchForAddress.aspx"
    UrlToCall = UrlToCall & "?datakey=" & DataKey & "&postcode=" & postcode & "&version=1"
    If UCase(Left(DataKey, 1)) = "I" Then
        UrlToCall = UrlToCall & "&username=" & My.Computer.Name
    End If
    Dim xmlTest As String = Globals.Tools.Internet.GetURL(UrlToCall)
    ReadXMLToRecords(xmlTest)
    Dim addressdata As String = GetBetweenTags("<addressdata>", xmlTest, "</addressdata>")
    ReadXMLToRecordsToList(addressdata, list)
    If General_confirm = True Then
        Return True
    End If
L0:
    Exit Function
L1:
    GetFullAddressToList = False
    MsgBox("Error:GetFullAddressToList:" & Err.Description, MsgBoxStyle.Critical, "Simply Postcode Lookup")
    Resume L0
End Function
''' <summary>
''' Splits addressdata into record blocks and adds each trimmed line to the list, saving its id in
''' ListOfLineIDs at the same index. Passing -1 as ConsumeHTMLBefore makes GetBetweenTags cut each
''' record off the local copy, so the next pass finds the next record. The loop ends when no record
''' is left or after 99 rows. Returns the number of rows added, e.g. 3 for three records.
''' </summary>
Private Function ReadXMLToRecordsToList(addressdata As String, list As ListBox) As Long
    list.Items.Clear()
    Dim endoflistflag As Integer
    Dim onerecord As String
    Dim thisline As String
    Dim TotalLines As Long

    While endoflistflag = 0
        ' Decoding &amp; makes list text and ids show a plain ampersand.
        addressdata = addressdata.Replace("&amp;", "&")
        onerecord = GetBetweenTags("<record>", addressdata, "</record>", -1)
        ListOfLineIDs(TotalLines) = GetBetweenTags("<id>", onerecord, "</id>")
        thisline = GetBetweenTags("<line>", onerecord, "</line>")
        If onerecord <> "" And TotalLines < 99 Then
            list.Items.Add(Trim(thisline))
            TotalLines = TotalLines + 1
        Else
            endoflistflag = -1
        End If
    End While
    ReadXMLToRecordsToList = TotalLines
End Function
Public Function GetFullAddressRecord(DataKey As String, list As ListBox) As Boolean
    On Error GoTo L1

    ' An empty list returns False without a request.
    If list.Items.Count > 0 Then
        Dim recordid As String
        ' Relies on list row order matching ListOfLineIDs. With nothing selected SelectedIndex is
        ' -1, so the array access raises an error; the handler reports it and returns False.
        recordid = ListOfLineIDs(list.SelectedIndex)
        GetFullAddressRecord = False

        General_credits_display_text = ""
        General_errormessage = ""

        General_confirm = False
        Dim UrlToCall As String = MainURL & "xmlservice/XMLGetAddressRecord.aspx"
        ' Asks for version 2 of the record format, while the searches send version 1.
        UrlToCall = UrlToCall & "?datakey=" & DataKey & "&id=" & recordid & "&version=2"
        If UCase(Left(DataKey, 1)) = "I" Then
            UrlToCall = UrlToCall & "&username=" & My.Computer.Name
        End If
        Dim xmlTest As String = Globals.Tools.Internet.GetURL(UrlToCall)
        ReadXMLToRecords(xmlTest)
        If General_confirm = True Then
            Return True
        End If
    End If
L0:
    Exit Function
L1:
    GetFullAddressRecord = False
    MsgBox("Error:GetFullAddressRecord:" & Err.Description, MsgBoxStyle.Critical, "Simply Postcode Lookup")
    Resume L0
End Function
''' <summary>
''' Needs more than 4 characters with no upper limit, or ZZ99. When HomePostCode is given it is sent
''' too, and the reply's distance lands in PostZon_DistanceToHomePostcode.
''' </summary>
Public Function GetPostZonAddressRecord(DataKey As String, postcode As String, Optional HomePostCode As String = "") As Boolean
    On Error GoTo L1
    GetPostZonAddressRecord = False

    General_credits_display_text = ""
    General_errormessage = ""

    General_confirm = False
    If Len(postcode) > 4 Or UCase(postcode) = "ZZ99" Then
        Dim UrlToCall As String = MainURL & "xmlservice/XMLSearchForPostZonData.aspx"
        UrlToCall = UrlToCall & "?datakey=" & DataKey & "&postcode=" & postcode & "&version=1"
        If UCase(Left(DataKey, 1)) = "I" Then
            UrlToCall = UrlToCall & "&username=" & My.Computer.Name
        End If
        If HomePostCode <> "" Then
            UrlToCall = UrlToCall & "&homepostcode=" & HomePostCode
        End If
        Dim xmlTest As String = Globals.Tools.Internet.GetURL(UrlToCall)
        ReadXMLToRecords(xmlTest)
        If General_confirm = True Then
            Return True
        End If
    Else
        General_errormessage = "Please specify Postcode"
    End If
L0:
    Exit Function
L1:
    GetPostZonAddressRecord = False
    MsgBox("Error:GetPostZonAddressRecord:" & Err.Description, MsgBoxStyle.Critical, "Simply Postcode Lookup")
    Resume L0
End Function
''' <summary>
''' Opens the account page named in the last reply only when it parses as an absolute http or https
''' URI. Anything else, including an empty value, does nothing.
''' </summary>
Public Sub ShowAccountAdminPage()
    Dim pageUri As Uri = Nothing
    If Uri.TryCreate(General_accountadminpage, UriKind.Absolute, pageUri) AndAlso (pageUri.Scheme = Uri.UriSchemeHttp OrElse pageUri.Scheme = Uri.UriSchemeHttps) Then
        Globals.Tools.Internet.OpenURLInBrowser(pageUri.AbsoluteUri)
    End If
End Sub
Public Sub OpenAnAccountAndLinkToResellerForInternalUse()
    On Error GoTo L1

    Dim AccountUrl As String = MainURL & "A2CustomerAccount/WebAccountCreateFromReseller.aspx"
    AccountUrl = AccountUrl & "?r=I&id=" & ResellerID

    Globals.Tools.Internet.OpenURLInBrowser(AccountUrl)
L0:
    Exit Sub
L1:
    MsgBox("Error:OpenAnAccountAndLinkToResellerForInternalUse:" & Err.Description, MsgBoxStyle.Critical, "Simply Postcode Lookup")
    Resume L0
End Sub
Private Sub ReadXMLToRecords(XML As String)
    ' A failing step is skipped and parsing continues with the next field.
    On Error Resume Next
    ' A reply with no found tag is treated as error text: the whole reply becomes
    ' General_errormessage and every other field keeps its old value.
    If InStr(XML, "<found>") = 0 Then
        General_errormessage = XML
        Exit Sub
    End If

    Dim _text As String = GetBetweenTags("<found>", XML, "</found>")
    ' Only the exact text 1 counts as found; 0, an empty tag or any other text sets False.
    If UCase(_text) = "1" Then
        General_confirm = True
    Else
        General_confirm = False
    End If
    _text = GetBetweenTags("<credits_display_showbutton>", XML, "</credits_display_showbutton>")
    If _text = "1" Then
        General_credits_display_showbutton = True
    Else
        General_credits_display_showbutton = False
    End If

    ' These three are read before &amp; is decoded, so they keep the raw entity.
    General_credits_display_text = GetBetweenTags("<credits_display_text>", XML, "</credits_display_text>")
    General_accountadminpage = GetBetweenTags("<accountadminpage>", XML, "</accountadminpage>")
    General_errormessage = GetBetweenTags("<errormessage>", XML, "</errormessage>")
    ' Decoding here means the address and PostZon values below hold plain ampersands.
    XML = XML.Replace("&amp;", "&")

    ' Each field takes the first matching tag anywhere in the reply.
    Address_Id = GetBetweenTags("<id>", XML, "</id>")
    Address_Organisation = GetBetweenTags("<organisation>", XML, "</organisation>")
    Address_Line1 = GetBetweenTags("<line1>", XML, "</line1>")
    Address_Line2 = GetBetweenTags("<line2>", XML, "</line2>")
    Address_Line3 = GetBetweenTags("<line3>", XML, "</line3>")
    Address_Town = GetBetweenTags("<town>", XML, "</town>")
    Address_County = GetBetweenTags("<county>", XML, "</county>")
    Address_Postcode = GetBetweenTags("<postcode>", XML, "</postcode>")
    Address_Country = GetBetweenTags("<country>", XML, "</country>")
    Address_Deliverypointsuffix = GetBetweenTags("<deliverypointsuffix>", XML, "</deliverypointsuffix>")
    Address_NoHouseHolds = GetBetweenTags("<nohouseholds>", XML, "</nohouseholds>")
    Address_Smallorg = GetBetweenTags("<smallorg>", XML, "</smallorg>")
    Address_PoBox = GetBetweenTags("<pobox>", XML, "</pobox>")
    Address_Rawpostcode = GetBetweenTags("<rawpostcode>", XML, "</rawpostcode>")
    ' Address_Mailsort is read from the pz_mailsort tag.
    Address_Mailsort = GetBetweenTags("<pz_mailsort>", XML, "</pz_mailsort>")
    Address_spare = GetBetweenTags("<spare>", XML, "</spare>")

    PostZon_IntroductionDate = GetBetweenTags("<pz_introductiondate>", XML, "</pz_introductiondate>")
    PostZon_Gridrefeast = GetBetweenTags("<pz_gridrefeast>", XML, "</pz_gridrefeast>")
    PostZon_Gridrefnorth = GetBetweenTags("<pz_gridrefnorth>", XML, "</pz_gridrefnorth>")
    PostZon_County = GetBetweenTags("<pz_county>", XML, "</pz_county>")
    PostZon_District = GetBetweenTags("<pz_district>", XML, "</pz_district>")
    PostZon_Ward = GetBetweenTags("<pz_ward>", XML, "</pz_ward>")
    PostZon_Usertype = GetBetweenTags("<pz_usertype>", XML, "</pz_usertype>")
    PostZon_Gridstatus = GetBetweenTags("<pz_gridstatus>", XML, "</pz_gridstatus>")
    PostZon_Country = GetBetweenTags("<pz_country>", XML, "</pz_country>")
    PostZon_Wardstatus = GetBetweenTags("<pz_wardstatus>", XML, "</pz_wardstatus>")
    PostZon_NHS_code = GetBetweenTags("<pz_nhs_code>", XML, "</pz_nhs_code>")
    PostZon_NHS_region = GetBetweenTags("<pz_nhs_region>", XML, "</pz_nhs_region>")
    PostZon_Latitude_wgs84 = GetBetweenTags("<pz_latitude_wgs84>", XML, "</pz_latitude_wgs84>")
    PostZon_Longitude_wgs84 = GetBetweenTags("<pz_longitude_wgs84>", XML, "</pz_longitude_wgs84>")
    PostZon_OSreference = GetBetweenTags("<pz_osreference>", XML, "</pz_osreference>")
    PostZon_DistanceToHomePostcode = GetBetweenTags("<pz_geodistancetohomepostcode>", XML, "</pz_geodistancetohomepostcode>")

    PostZon_postcode = GetBetweenTags("<pz_postcode>", XML, "</pz_postcode>")
End Sub
''' <summary>
''' Returns the text after the first AttributeName, up to the next ToEndChr, which defaults to a
''' double quote. Example: for &lt;found&gt;1&lt;/found&gt; the tag is 7 characters long, so
''' startpos is 1+7-1=7. The remainder is 1&lt;/found&gt;, its end tag starts at 2, and the result
''' is 1.
''' </summary>
Private Function GetBetweenTags(AttributeName As String, ByRef html As String, Optional ToEndChr As String = Chr(34), Optional ConsumeHTMLBefore As Integer = 0, Optional DefaultValue As String = "") As String
    Dim resultstring As String = ""
    Dim startpos As Long
    Dim endpos As Long

    If html = "" Then
        Return resultstring
    End If

    startpos = InStr(html, AttributeName) + Len(AttributeName) - 1
    ' When the tag is absent InStr gives 0, so startpos is one less than the tag length. The test
    ' then fails and the result stays empty or takes DefaultValue.
    If startpos >= Len(AttributeName) Then
        resultstring = Right(html, Len(html) - startpos)
        endpos = InStr(resultstring, ToEndChr)
        ' With no closing text the whole rest of the input after the tag is returned.
        If endpos > 0 Then
            resultstring = Left(resultstring, endpos - 1)
        End If
        ' A non-zero ConsumeHTMLBefore strips the caller's string up to and including the closing
        ' text. For the example above 16-(7+1+8)=0 characters remain.
        If ConsumeHTMLBefore Then
            html = Right(html, Len(html) - (startpos + (endpos - 1) + Len(ToEndChr)))
        End If
    End If
    ' DefaultValue applies only when nothing was found or the tag was empty.
    If DefaultValue <> "" And resultstring = "" Then
        resultstring = DefaultValue
    End If
    Return resultstring
End Function
End Class
