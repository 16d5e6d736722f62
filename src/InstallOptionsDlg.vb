''' <summary>
''' The dialog the check-list boxes sit in; it shows their descriptions as tooltips.
''' </summary>
Public Class InstallOptionsDlg
    Inherits Form

    Friend WithEvents ToolTip1 As New ToolTip

    Public Sub UpdateToolTip(ByVal ctrl As Control, ByVal sTip As String)
        ToolTip1.SetToolTip(ctrl, sTip)
    End Sub
End Class
