''' <summary>
''' A checked list box that holds source and target folders, a default description, and per-item
''' descriptions keyed by item name, which derived classes fill. InitializeComponent resets the
''' items and both name-keyed tables. On mouse moves, the description of the item under the pointer,
''' or the default, goes to the owning dialog's tooltip.
''' </summary>
Public Class ConvertersCheckListBox
    Inherits CheckedListBox

    ' --------------------------------------------------------------------------------
    ' Constructor variables
    ' --------------------------------------------------------------------------------
    Protected m_sSrcDir As String
    Protected m_sTargetDir As String
    Protected m_sDefDescription As String
    Protected m_sLastToolTip As String
    Protected m_hashDescriptions As New Hashtable
    Protected m_hashOriginallyInstalled As New Hashtable
    Protected m_ptLastMove As Point

    ' --------------------------------------------------------------------------------
    ' Constructor
    ' --------------------------------------------------------------------------------
    Public Sub InitializeComponent(ByVal sSrcDir As String, ByVal sTargetDir As String, _
                                   ByVal sDefDescription As String)
        m_sSrcDir = sSrcDir
        m_sTargetDir = sTargetDir
        m_sDefDescription = sDefDescription
        Items.Clear()
        m_hashOriginallyInstalled.Clear()
        m_hashDescriptions.Clear()
    End Sub

    ' --------------------------------------------------------------------------------
    ' Takes an array of items that are being listed in the order of their place in the
    ' array, and puts them in this order into a check list box with an initial state
    ' set by bStartCheckedState
    ' --------------------------------------------------------------------------------
    Protected Sub InitializeCheckBoxList(ByVal arItems As ArrayList, _
                                         ByVal bStartCheckedState As CheckState)
        Dim sItemToAdd As String
        For Each sItemToAdd In arItems
            Items.Add(sItemToAdd, bStartCheckedState)
        Next sItemToAdd
    End Sub

    Public Function LastPointClicked() As Integer
        LastPointClicked = IndexFromPoint(m_ptLastMove)
    End Function

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' The point is saved before LastPointClicked reads it. IndexFromPoint yields -1 when no
        ' item is under it, which leaves the default tip.
        m_ptLastMove = New Point(e.X, e.Y)
        Dim nSelItem As Integer = LastPointClicked()
        Dim sTip As String = m_sDefDescription
        If nSelItem >= 0 Then
            Dim sSelItem As String = Items.Item(nSelItem)
            If m_hashDescriptions.ContainsKey(sSelItem) Then
                sTip = m_hashDescriptions.Item(sSelItem)
            End If
        End If
        ' DirectCast throws unless the form hosting this list is an InstallOptionsDlg.
        Dim iod As InstallOptionsDlg = DirectCast(TopLevelControl, InstallOptionsDlg)
        ' Only changes are sent, so moving within one item does not reset the tooltip on every
        ' event.
        If sTip <> m_sLastToolTip Then
            m_sLastToolTip = sTip
            iod.UpdateToolTip(Me, sTip)
        End If

    End Sub

End Class
