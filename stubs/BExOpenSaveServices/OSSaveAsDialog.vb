' Stands in for the maker's save-as dialog (com.sap.bi.et.BExOpenSaveServices): a plain WinForms
' dialog for the technical name and the description of a new object; a name that the back end already holds
' is refused there, through the Communication library.
Imports System.Drawing
Imports System.Windows.Forms
Imports com.sap.bi.et.Communication

Namespace com.sap.bi.et.BExOpenSaveServices

    ''' <summary>
    ''' Asks for technical name and description; OK is enabled only while the name is not empty, and refuses a
    ''' name that the back end already holds.
    ''' </summary>
    Public Class OSSaveAsDialog
        Inherits Form

        Public ReadOnly txtTechName As New TextBox
        Public ReadOnly txtDescription As New TextBox
        Public ReadOnly btnOk As New Button
        Public ReadOnly btnCancel As New Button

        Public Sub New(ByVal iTitle As String, ByVal iTechName As String, ByVal iText As String)
            Text = iTitle
            FormBorderStyle = FormBorderStyle.FixedDialog
            MinimizeBox = False
            MaximizeBox = False
            ShowInTaskbar = False
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(420, 120)

            Dim lDescriptionLabel As New Label
            lDescriptionLabel.Text = "Description"
            lDescriptionLabel.SetBounds(12, 15, 100, 20)
            txtDescription.Name = "txtDescription"
            txtDescription.Text = If(iText, "")
            txtDescription.SetBounds(118, 12, 290, 20)

            Dim lTechNameLabel As New Label
            lTechNameLabel.Text = "Technical Name"
            lTechNameLabel.SetBounds(12, 45, 100, 20)
            txtTechName.Name = "txtTechName"
            txtTechName.Text = If(iTechName, "")
            txtTechName.SetBounds(118, 42, 290, 20)

            btnOk.Name = "btnOk"
            btnOk.Text = "Save"
            btnOk.DialogResult = DialogResult.OK
            btnOk.SetBounds(252, 85, 75, 23)
            btnCancel.Name = "btnCancel"
            btnCancel.Text = "Cancel"
            btnCancel.DialogResult = DialogResult.Cancel
            btnCancel.SetBounds(333, 85, 75, 23)

            Controls.AddRange(New Control() {lDescriptionLabel, txtDescription, lTechNameLabel, txtTechName, btnOk, btnCancel})
            AcceptButton = btnOk
            CancelButton = btnCancel

            AddHandler txtTechName.TextChanged, AddressOf TechNameTextChanged
            TechNameTextChanged(Nothing, EventArgs.Empty)
        End Sub

        ''' <summary>The technical name entered, without surrounding blanks.</summary>
        Public ReadOnly Property TechName() As String
            Get
                Return txtTechName.Text.Trim()
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return txtDescription.Text
            End Get
        End Property

        Private Sub TechNameTextChanged(ByVal sender As Object, ByVal e As EventArgs)
            btnOk.Enabled = TechName <> ""
        End Sub

        ''' <summary>
        ''' A technical name that the back end already holds is refused, as the program's own name dialog
        ''' refuses it, and the dialog stays open for another name.
        ''' </summary>
        Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
            MyBase.OnFormClosing(e)
            If DialogResult <> DialogResult.OK Then Return
            Dim lCompUid As String = "", lGenUniId As String = "", lDeftp As String = "", lInfoCube As String = "", lReserved As String = ""
            Dim lIsNew As Boolean
            Dim lRc As Integer
            CommunicationFactory.RZX0.rszxComponentExist(TechName, "", True, False, False, lCompUid, lGenUniId, lIsNew, lDeftp, lInfoCube, lReserved, lRc)
            If lIsNew Then Return
            MessageBox.Show(Me, "Component '" & TechName & "' already exists on server, choose an other technical name", "Duplicate technical name")
            e.Cancel = True
        End Sub

    End Class

End Namespace
