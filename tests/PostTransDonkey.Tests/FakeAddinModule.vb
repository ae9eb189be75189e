Imports System.Runtime.InteropServices

''' <summary>
''' The add-in class the tests hand to the registrator: the test assembly is copied beside
''' PostTransDonkey as PostTrans200.dll and carries the add-in's ProgId.
''' </summary>
<Guid("2646731A-6977-460E-ADD7-FE4521F68FB6"), ProgId("PostTrans200.AddinModule")>
Public Class FakeAddinModule
End Class
