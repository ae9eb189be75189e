' Partial setup form that holds a component container and a constant, comma-separated list of BOM
' line type codes.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmSageSetupWindow
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' After the leading header entry, the values alternate between a two-letter code and its name,
    ''' such as CO then Component, or OD then OpDoc.
    ''' </summary>
    Private Const BOMtypes As String = "1BOM Line Type,CO,Component,SB,Subassembly,CC,CompComment," + _
                                       "CS,CompCommentShow,CD,CompDoc,OP,Operation,OC,OpComment," + _
                                       "OS,OpCommentShow,OD,OpDoc"

End Class
