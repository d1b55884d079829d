Imports System.IO
Imports System.Windows.Forms
Imports com.sap.bi.et.BExOpenSaveServices
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.QueryDesigner
Imports Xunit

' Job 2, Open query: the open dialog lists the stand-in's queries; the one the user picks is loaded.
Public Class OpenSaveServicesTests

  ''' <summary>
  ''' The query name that both tests expect to see listed in the dialog and then as the loaded
  ''' query's name.
  ''' </summary>
  Private Const cSampleQuery As String = "SALES01_Q001"

  <Fact>
  Public Sub OpenQueryLoadsTheQueryChosenInTheOpenDialog()
    Dim lApplicationData As QDbApplicationData = Designer.Start()
    Dim lListed As New List(Of String)
    ' WithDialog takes the dialog handler first and the action that opens the dialog second; the
    ' handler records every listed name before it picks one.
    WithDialog(Of OSOpenDialog)(
      Sub(iDialog)
        For Each lItem As ListViewItem In iDialog.lvObjects.Items
          lListed.Add(lItem.Text)
        Next
        ' If the name is not listed, IndexOf gives -1 and the Items lookup throws before OK is
        ' clicked.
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
    WithDialog(Of OSOpenDialog)(Sub(iDialog) iDialog.btnCancel.PerformClick(),
      Sub() lApplicationData.MainCommandManager.DoExecuteCommand(lApplicationData.MainCommandManager.CommandGet("OpenQuery")))

    ' Cancel must leave the very same query object in place, so a reference check proves that
    ' nothing was loaded.
    Assert.Same(lQuery, lApplicationData.Query)
  End Sub

End Class
