' Stands in for the maker's open dialog (com.sap.bi.et.BExOpenSaveServices): a plain WinForms list of
' the server objects of one type, those in the user's role in a group of their own.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Namespace com.sap.bi.et.BExOpenSaveServices

    ''' <summary>
    ''' Lists objects by technical name and description. OK (or a double-click) closes it with the
    ''' selected object in SelectedObject; OK is enabled only while an object is selected.
    ''' </summary>
    Public Class OSOpenDialog
        Inherits Form

        Public ReadOnly lvObjects As New ListView
        Public ReadOnly btnOk As New Button
        Public ReadOnly btnCancel As New Button

        Public Sub New(ByVal iTitle As String, ByVal iObjects As List(Of OSObjectInfo), Optional ByVal iRoleObjects As List(Of OSObjectInfo) = Nothing)
            Text = iTitle
            FormBorderStyle = FormBorderStyle.Sizable
            MinimizeBox = False
            ShowInTaskbar = False
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(480, 360)

            lvObjects.Name = "lvObjects"
            lvObjects.View = View.Details
            lvObjects.FullRowSelect = True
            lvObjects.MultiSelect = False
            lvObjects.HideSelection = False
            lvObjects.Columns.Add("Technical Name", 160)
            lvObjects.Columns.Add("Description", 230)
            lvObjects.Columns.Add("Folder", 60)
            lvObjects.SetBounds(12, 12, 456, 301)
            lvObjects.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
            ' The role folder first, then every object.
            Dim lRole As New ListViewGroup("Role", "Role")
            Dim lAll As New ListViewGroup("All", "All")
            lvObjects.Groups.Add(lRole)
            lvObjects.Groups.Add(lAll)
            For Each lObject As OSObjectInfo In If(iRoleObjects, New List(Of OSObjectInfo))
                lvObjects.Items.Add(New ListViewItem(New String() {lObject.ObjTechName, lObject.ObjText, lRole.Header}, lRole) With {.Tag = lObject})
            Next
            For Each lObject As OSObjectInfo In iObjects
                lvObjects.Items.Add(New ListViewItem(New String() {lObject.ObjTechName, lObject.ObjText}, lAll) With {.Tag = lObject})
            Next

            btnOk.Name = "btnOk"
            btnOk.Text = "OK"
            btnOk.Enabled = False
            btnOk.SetBounds(312, 325, 75, 23)
            btnOk.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
            btnCancel.Name = "btnCancel"
            btnCancel.Text = "Cancel"
            btnCancel.DialogResult = DialogResult.Cancel
            btnCancel.SetBounds(393, 325, 75, 23)
            btnCancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right

            Controls.Add(lvObjects)
            Controls.Add(btnOk)
            Controls.Add(btnCancel)
            AcceptButton = btnOk
            CancelButton = btnCancel

            AddHandler lvObjects.SelectedIndexChanged, AddressOf ObjectsSelectedIndexChanged
            AddHandler lvObjects.ItemActivate, AddressOf OkClick
            AddHandler btnOk.Click, AddressOf OkClick
        End Sub

        ''' <summary>The selected object, Nothing when none is selected.</summary>
        Public ReadOnly Property SelectedObject() As OSObjectInfo
            Get
                If lvObjects.SelectedItems.Count = 0 Then Return Nothing
                Return DirectCast(lvObjects.SelectedItems(0).Tag, OSObjectInfo)
            End Get
        End Property

        Private Sub ObjectsSelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
            btnOk.Enabled = lvObjects.SelectedItems.Count > 0
        End Sub

        Private Sub OkClick(ByVal sender As Object, ByVal e As EventArgs)
            If SelectedObject Is Nothing Then Return
            DialogResult = DialogResult.OK
        End Sub

    End Class

End Namespace
