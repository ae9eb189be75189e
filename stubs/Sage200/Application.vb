' Stand-in for the Sage 200 SDK session: Application, companies over data files, warnings, locks, reporting, exceptions.
Option Strict Off
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Xml

Namespace Sage.Accounting

    ''' <summary>The session with Sage 200: Connect lists the companies (one data file each), ActiveCompany opens one.</summary>
    Public Class Application
        Implements IDisposable

        Private _companies As Companies
        Private _active As Company

        ''' <summary>Folder holding the company data files (created from the seed beside this assembly on first use).</summary>
        Public Shared ReadOnly Property DataFolder As String
            Get
                Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Sage200StandIn")
            End Get
        End Property

        Public Shared ReadOnly Property RootPath As String
            Get
                ' CodeBase: the assembly's own folder also when a test runner shadow-copies it.
                Return Path.GetDirectoryName(New Uri(GetType(Application).Assembly.CodeBase).LocalPath)
            End Get
        End Property
        Public Shared ReadOnly Property VersionString As String
            Get
                Return GetType(Application).Assembly.GetName().Version.ToString()
            End Get
        End Property
        Public Shared ReadOnly Property ActiveUserNumber As Integer
            Get
                ' This is fixed at 1, whoever is signed in.
                Return 1
            End Get
        End Property
        Public Shared ReadOnly Property AllowableWarnings As New AllowedWarningList
        Public Shared ReadOnly Property ReportingService As New Sage.Accounting.Reporting.ReportingService

        Public Shared Function Lock(ParamArray objects() As Object) As Sage.ObjectStore.ActiveLock
            ' This returns a lock object without locking any of the objects given.
            Return New Sage.ObjectStore.ActiveLock
        End Function

        ''' <summary>
        ''' The arguments are ignored and no server is contacted. Companies come from the XML files
        ''' in DataFolder, with the seed copied in as Company1.xml when there are none. Each company
        ''' is named by its root's name attribute, or else by its file name.
        ''' </summary>
        Public Sub Connect(ParamArray args() As Object)
            Directory.CreateDirectory(DataFolder)
            If Directory.GetFiles(DataFolder, "*.xml").Length = 0 Then
                Dim seed = Path.Combine(RootPath, "Sage200Seed.xml")
                If File.Exists(seed) Then File.Copy(seed, Path.Combine(DataFolder, "Company1.xml"))
            End If
            _companies = New Companies
            For Each f In Directory.GetFiles(DataFolder, "*.xml").OrderBy(Function(x) x)
                Dim name = Path.GetFileNameWithoutExtension(f)
                Try
                    Using r = XmlReader.Create(f)
                        r.MoveToContent()
                        If r.GetAttribute("name") IsNot Nothing Then name = r.GetAttribute("name")
                    End Using
                Catch ex As XmlException
                End Try
                _companies.Add(New Company(name, f))
            Next
        End Sub

        Public ReadOnly Property Companies As Companies
            Get
                If _companies Is Nothing Then Throw New Sage.Accounting.Exceptions.SageAccountingException("Not connected to Sage 200.")
                Return _companies
            End Get
        End Property

        Public Property ActiveCompany As Company
            Get
                Return _active
            End Get
            Set(value As Company)
                _active = value
                Sage.ObjectStore.Store.Current = If(value Is Nothing, New Sage.ObjectStore.Store(Nothing), New Sage.ObjectStore.Store(value.DataFile))
            End Set
        End Property

        Public Sub Disconnect()
            ActiveCompany = Nothing
            _companies = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Disconnect()
        End Sub
    End Class

    Public Class Company
        Public ReadOnly Property Name As String
        Public ReadOnly Property DataFile As String
        Public Sub New(name As String, dataFile As String)
            Me.Name = name
            Me.DataFile = dataFile
        End Sub
        Public ReadOnly Property AttachmentPath As String
            Get
                Return Path.Combine(Path.GetDirectoryName(DataFile), Path.GetFileNameWithoutExtension(DataFile) & "_Attachments")
            End Get
        End Property
        Public ReadOnly Property ConnectString As String
            Get
                ' This names the XML data file, not a database connection string as in Sage 200.
                Return "Data Source=" & DataFile
            End Get
        End Property
    End Class

    Public Class Companies
        Inherits List(Of Company)
        Public Overloads ReadOnly Property Item(index As Integer) As Company
            Get
                Return MyBase.Item(index)
            End Get
        End Property
    End Class

    ''' <summary>Warnings (exception types) the caller allows for one object; a posting raises only those not allowed.</summary>
    Public Class AllowedWarningList
        Private ReadOnly allowed As New List(Of KeyValuePair(Of Object, Type))
        Public Sub Add(obj As Object, warning As Type)
            If Not IsAllowed(obj, warning) Then allowed.Add(New KeyValuePair(Of Object, Type)(obj, warning))
        End Sub
        Public Sub Delete(obj As Object, warning As Type)
            allowed.RemoveAll(Function(kv) kv.Key Is obj AndAlso kv.Value Is warning)
        End Sub
        Public Function IsAllowed(obj As Object, warning As Type) As Boolean
            Return allowed.Any(Function(kv) kv.Key Is obj AndAlso kv.Value Is warning)
        End Function
    End Class

End Namespace

Namespace Sage.Accounting.Exceptions
    Public Class SageAccountingException
        Inherits Exception
        Public Property Number As Integer
        Public Sub New()
        End Sub
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class
End Namespace

Namespace Sage.Accounting.Contracts.TimesheetsAndExpenses
    Public Interface ITimesheet
        Property ChargeRateId As Long?
        Property CostRateId As Long?
        Property [Date] As Date
        Property Hours As Decimal
        Property IsPosted As Boolean
        Property Narrative As String
        Property OpLock As Byte()
        Property PayRateId As Long?
        Property ProjectItemId As Long?
        Property RejectReason As String
        Property ResourceChargeRateId As Long?
        Property ResourceCostRateId As Long?
        Property ResourcePayRateId As Long?
        Property Status As TimeRecordStatusEnum
        Property TimeRecordId As Long?
        Property NominalAccountReference As String
        Property ChargeRateValue As Decimal?
        Property CostRateValue As Decimal?
        Property HumanResourceId As Long?
    End Interface
End Namespace

Namespace Sage.Common
    Public Class Clock
        Public Shared ReadOnly Property Today As Date
            Get
                Return Date.Today
            End Get
        End Property
    End Class
    Public Class Expressions
        Public Enum InOperator
            [In] = 0
            NotIn = 1
        End Enum
    End Class
End Namespace

Namespace Sage.Common.Utilities
    ''' <summary>Resolves Sage assemblies from the client install folder (HKCU\Software\Sage\MMS\ClientInstallLocation).</summary>
    Public Class AssemblyResolver
        Private Shared resolver As AssemblyResolver
        Public ReadOnly Property Folder As String
        Private Sub New(folder As String)
            Me.Folder = folder
            AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf Resolve
        End Sub
        Public Shared Function GetResolver() As AssemblyResolver
            ' This uses the folder of this assembly; the HKCU client install location is never
            ' read.
            If resolver Is Nothing Then resolver = New AssemblyResolver(Path.GetDirectoryName(GetType(AssemblyResolver).Assembly.Location))
            Return resolver
        End Function
        Private Function Resolve(sender As Object, e As ResolveEventArgs) As Assembly
            Dim f = Path.Combine(Folder, New AssemblyName(e.Name).Name & ".dll")
            Return If(File.Exists(f), Assembly.LoadFrom(f), Nothing)
        End Function
    End Class
End Namespace

Namespace Sage.MMS
    Public Class ExceptionMessageBox
        Public Shared Sub Show(ex As Exception)
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Sage 200")
        End Sub
    End Class
End Namespace

Namespace Sage.Common.Exceptions
    Public Class ExceptionManager
        Public Shared Sub HandleUnexpectedException(ex As Exception)
            Sage.MMS.ExceptionMessageBox.Show(ex)
        End Sub
    End Class
    Public Class ReportingException
        Inherits Sage.Accounting.Exceptions.SageAccountingException
        Public Sub New()
        End Sub
        Public Sub New(m As String)
            MyBase.New(m)
        End Sub
    End Class
End Namespace

Namespace Sage.MMS.SAA.Client
    Public Class User
        Public Property LogonName As String
        Public Property UserNumber As Integer
    End Class
    Public Class SAAClientAPI
        ''' <summary>The users of the stand-in: the signed-in operating-system user.</summary>
        Public Shared Function GetUsers() As List(Of User)
            Return New List(Of User) From {New User With {.LogonName = Environment.UserName, .UserNumber = 1}}
        End Function
    End Class
End Namespace

Namespace Sage.Accounting.Reporting

    Public Enum OutputModeEnum
        Preview = 0
        Printer = 1
        OutputFile = 2
        Screen = 3
    End Enum

    Public Class ReportingService
        Public Function CreateReport() As Report
            Return New Report
        End Function
    End Class

    Public Class Criterion
        Public Property Name As String
        Public Property Low As Object
        Public Property High As Object
        Public Property Values As Object
    End Class

    Public Class Criteria
        Inherits List(Of Criterion)
        Public Overloads Function Add() As Criterion
            Dim c As New Criterion
            MyBase.Add(c)
            Return c
        End Function
    End Class

    ''' <summary>A report run: no renderer here, so it writes a plain text file with the criteria and the records they select.</summary>
    Public Class Report
        Public Property Criteria As New Criteria
        Public Property FileName As String
        Public Property OutputFileName As String
        Public Property OutputMode As OutputModeEnum
        Public Property Title As String
        ''' <summary>
        ''' This is stored only; Run never reads it.
        ''' </summary>
        Public Property CatalogSourceName As String
        Public Property CatalogDataSource As Object

        ''' <summary>Where the output went (the file written).</summary>
        Public Property WrittenTo As String

        Public Sub Run()
            Dim target As String
            If OutputMode = OutputModeEnum.OutputFile AndAlso Not String.IsNullOrEmpty(OutputFileName) Then
                target = OutputFileName
            Else
                ' Printer, and any mode other than OutputFile with a file name, sends nothing to a
                ' printer or screen. Instead a text file named by the current time goes into the
                ' Printer or Preview folder under DataFolder.
                Dim folder = Path.Combine(Sage.Accounting.Application.DataFolder, If(OutputMode = OutputModeEnum.Printer, "Printer", "Preview"))
                Directory.CreateDirectory(folder)
                target = Path.Combine(folder, Date.Now.ToString("yyyyMMdd_HHmmss_fff", CultureInfo.InvariantCulture) & ".txt")
            End If
            Dim sb As New Text.StringBuilder
            sb.AppendLine("Report: " & Title)
            sb.AppendLine("Layout: " & FileName)
            sb.AppendLine("Output: " & OutputMode.ToString())
            For Each c In Criteria
                sb.AppendLine("Criterion " & c.Name & ": " & Show(c.Low) & " .. " & Show(c.High) & If(c.Values Is Nothing, "", " in " & Show(c.Values)))
            Next
            For Each o In SelectedRecords()
                WriteRecord(sb, o, "")
            Next
            If Path.GetDirectoryName(target) <> "" Then Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.WriteAllText(target, sb.ToString())
            WrittenTo = target
        End Sub

        Private Shared Function Show(v As Object) As String
            If v Is Nothing Then Return ""
            If TypeOf v Is IEnumerable AndAlso Not TypeOf v Is String Then Return String.Join(",", CType(v, IEnumerable).Cast(Of Object)().Select(Function(x) Convert.ToString(x, CultureInfo.InvariantCulture)))
            Return Convert.ToString(v, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The data source given, or the documents whose number (OrderNo/InvoiceNo) or key (Key_..._XID) the criteria name.</summary>
        Private Function SelectedRecords() As List(Of Object)
            Dim l As New List(Of Object)
            ' A CatalogDataSource that can be enumerated is written out whole, and the criteria
            ' then filter nothing.
            If CatalogDataSource IsNot Nothing AndAlso TypeOf CatalogDataSource Is IEnumerable Then
                l.AddRange(CType(CatalogDataSource, IEnumerable).Cast(Of Object)())
                Return l
            End If
            For Each c In Criteria
                Dim isNo = c.Name = "OrderNo" OrElse c.Name = "InvoiceNo" OrElse c.Name = "DocumentNo"
                Dim isKey = c.Name IsNot Nothing AndAlso c.Name.StartsWith("Key_")
                ' Only criteria named OrderNo, InvoiceNo or DocumentNo, or starting with Key_,
                ' select records. Any other criterion is printed in the header but filters
                ' nothing.
                If Not isNo AndAlso Not isKey Then Continue For
                For Each t In GetType(Report).Assembly.GetTypes()
                    If Not GetType(Sage.ObjectStore.PersistentObject).IsAssignableFrom(t) OrElse Sage.ObjectStore.Store.Prop(t, "DocumentNo") Is Nothing Then Continue For
                    If isKey AndAlso Not c.Name.EndsWith("_" & t.Name & "ID") AndAlso Not c.Name.EndsWith("_" & Sage.ObjectStore.Store.OwnKeyName(t) & "ID") Then Continue For
                    For Each o In Sage.ObjectStore.Store.Current.Table(t)
                        If InRange(c, If(isKey, CObj(o.Id), o.GetField("DocumentNo"))) AndAlso Not l.Contains(o) Then l.Add(o)
                    Next
                Next
            Next
            Return l
        End Function

        Private Shared Function InRange(c As Criterion, v As Object) As Boolean
            If c.Values IsNot Nothing AndAlso TypeOf c.Values Is IEnumerable AndAlso Not TypeOf c.Values Is String Then
                Return CType(c.Values, IEnumerable).Cast(Of Object)().Any(Function(x) Sage.ObjectStore.Store.CompareValues(x, v) = 0)
            End If
            If c.Low IsNot Nothing AndAlso Sage.ObjectStore.Store.CompareValues(v, c.Low) < 0 Then Return False
            If c.High IsNot Nothing AndAlso Sage.ObjectStore.Store.CompareValues(v, c.High) > 0 Then Return False
            Return c.Low IsNot Nothing OrElse c.High IsNot Nothing
        End Function

        Private Shared Sub WriteRecord(sb As Text.StringBuilder, o As Object, indent As String)
            sb.AppendLine(indent & "[" & o.GetType().Name & "]")
            Dim po = TryCast(o, Sage.ObjectStore.PersistentObject)
            If po Is Nothing Then
                sb.AppendLine(indent & "  " & Convert.ToString(o, CultureInfo.InvariantCulture))
                Return
            End If
            For Each p In Sage.ObjectStore.Store.Props(o.GetType())
                Dim v = p.GetValue(o, Nothing)
                If v Is Nothing Then Continue For
                If TypeOf v Is Sage.ObjectStore.PersistentObject Then
                    Dim code = Sage.ObjectStore.Store.CodeFieldOf(v.GetType())
                    If code IsNot Nothing Then sb.AppendLine(indent & "  " & p.Name & " = " & Show(CType(v, Sage.ObjectStore.PersistentObject).GetField(code)))
                ElseIf TypeOf v Is IEnumerable AndAlso Not TypeOf v Is String Then
                    For Each c In CType(v, IEnumerable)
                        If TypeOf c Is Sage.ObjectStore.PersistentObject Then WriteRecord(sb, c, indent & "  ")
                    Next
                ElseIf Not TypeOf v Is Sage.ObjectStore.DetailObject Then
                    Dim s = Show(v)
                    If s <> "" Then sb.AppendLine(indent & "  " & p.Name & " = " & s)
                End If
            Next
        End Sub
    End Class
End Namespace

Namespace Interop.SAAUtilitiesInterop36
    ''' <summary>The SAA utilities COM interop that a file imports; nothing of it is called.</summary>
    Public Module SAAUtilities
    End Module
End Namespace
