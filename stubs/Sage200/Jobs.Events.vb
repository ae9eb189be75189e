' Stand-in for the Sage 200 SDK: what the event jobs read besides records (the project status view of the company's projects).
Option Strict Off
Imports Sage.ObjectStore

Namespace Sage.Accounting.ProjectCosting.Views
    Partial Public Class PCProjectStatusViews
        ''' <summary>The view lists the company's projects as live projects (type Project, archive status Active), taking costs and revenue as their status allows (no status: both).</summary>
        Shared Sub New()
            If Store.Derived.Count = 0 Then Posting.RegisterViews()
            Store.Derived(GetType(PCProjectStatusView)) =
                Function()
                    Dim l As New List(Of PersistentObject)
                    For Each p As PCProject In Store.Current.Rows(GetType(PCProject))
                        Dim v As New PCProjectStatusView With {.Id = p.Id, .Code = p.Code, .Title = p.Title, .PCProjectItemID = p.Id, .PCProjectItemTypeID = CLng(PCProjectItemTypeEnum.Project)}
                        Dim status = Store.Current.Rows(GetType(PCProjectStatus)).FirstOrDefault(Function(s) s.Id = Store.KeyOf(p.GetField("PCProjectStatusID")))
                        v.SetField("PCProjectArchiveStatusID", CLng(PCProjectArchiveStatusEnum.Active))
                        v.SetField("AllowCosts", If(status Is Nothing OrElse status.GetField("AllowCosts") Is Nothing, True, CBool(status.GetField("AllowCosts"))))
                        v.SetField("AllowRevenue", If(status Is Nothing OrElse status.GetField("AllowRevenue") Is Nothing, True, CBool(status.GetField("AllowRevenue"))))
                        l.Add(v)
                    Next
                    Return l
                End Function
        End Sub
    End Class
End Namespace

Namespace Sage.Accounting.SOP
    Partial Public Class CustDeliveryAddress
        ''' <summary>A delivery address's contact is text, empty until given.</summary>
        Public Sub New()
            Contact = ""
        End Sub
    End Class
End Namespace
