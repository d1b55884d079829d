Imports System.IO
Imports System.Windows.Forms
Imports com.sap.bi.et.BExOpenSaveServices
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.QueryDesigner
Imports Xunit

' Job 2, Open query: the open dialog lists the stand-in's queries; the one the user picks is loaded.
Public Class OpenSaveServicesTests

  Private Const cSampleQuery As String = "SALES01_Q001"

  ''' <summary>
  ''' Runs iUser on the first open dialog that shows up while iAction runs (the dialog is modal, so
  ''' a timer on the dialog's message loop plays the user).
  ''' </summary>
  Private Shared Sub WithOpenDialog(ByVal iUser As Action(Of OSOpenDialog), ByVal iAction As Action)
    Dim lTimer As New Timer()
    lTimer.Interval = 50
    AddHandler lTimer.Tick,
      Sub()
        For Each lForm As Form In System.Windows.Forms.Application.OpenForms
          Dim lDialog As OSOpenDialog = TryCast(lForm, OSOpenDialog)
          If lDialog IsNot Nothing AndAlso lDialog.Visible Then
            lTimer.Stop()
            iUser(lDialog)
            Return
          End If
        Next
      End Sub
    lTimer.Start()
    Try
      iAction()
    Finally
      lTimer.Dispose()
    End Try
  End Sub

  <Fact>
  Public Sub OpenQueryLoadsTheQueryChosenInTheOpenDialog()
    Dim lApplicationData As QDbApplicationData = Designer.Start()
    Dim lListed As New List(Of String)
    WithOpenDialog(
      Sub(iDialog)
        For Each lItem As ListViewItem In iDialog.lvObjects.Items
          lListed.Add(lItem.Text)
        Next
        iDialog.lvObjects.Items(lListed.IndexOf(cSampleQuery)).Selected = True
        iDialog.btnOk.PerformClick()
      End Sub,
      Sub() lApplicationData.MainCommandManager.DoExecuteCommand(lApplicationData.MainCommandManager.CommandGet("OpenQuery")))

    Assert.Contains(cSampleQuery, lListed)
    Assert.Equal(cSampleQuery, lApplicationData.Query.Name.Value)
  End Sub

  <Fact>
  Public Sub CancelInTheOpenDialogLoadsNothing()
    Dim lApplicationData As QDbApplicationData = Designer.Start()
    Dim lQuery As QDbQuery = lApplicationData.Query
    WithOpenDialog(Sub(iDialog) iDialog.btnCancel.PerformClick(),
      Sub() lApplicationData.MainCommandManager.DoExecuteCommand(lApplicationData.MainCommandManager.CommandGet("OpenQuery")))

    Assert.Same(lQuery, lApplicationData.Query)
  End Sub

End Class
