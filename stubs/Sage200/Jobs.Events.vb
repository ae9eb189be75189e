' Stand-in for the Sage 200 SDK: what the event jobs read besides records (a delivery address's contact).
Option Strict Off
Imports Sage.ObjectStore

Namespace Sage.Accounting.SOP
    Partial Public Class CustDeliveryAddress
        ''' <summary>A delivery address's contact is text, empty until given.</summary>
        Public Sub New()
            Contact = ""
        End Sub
    End Class
End Namespace
