Imports System.Windows.Forms
Imports com.sap.bi.et.QueryDesigner
Imports Xunit

' Commands run as the main window runs them: through its command manager, on a new query on the
' stand-in's InfoProvider SALES01 (a fresh copy of stubs/Communication/data for each test).
Public Class CommandsTests

  Private Shared Function StartOnInfoProvider() As QDbApplicationData
    Dim lData As QDbApplicationData = Designer.Start()
    ' The window's handle exists as it does once the window shows: commands post to it.
    Assert.NotEqual(IntPtr.Zero, lData.MainWindow.Handle)
    ' A query of an earlier test is new and so unsaved: the program asks to save it first; No.
    WithDialog(Of QDfMessageBox)(Sub(iBox) iBox.DialogResult = DialogResult.No,
                                 Sub() lData.SyncLoadInfoProvider("SALES01"))
    Return lData
  End Function

  ''' <summary>A context on one view of the element, in the given area.</summary>
  Private Shared Function ContextOn(ByVal iElement As QDbElement, ByVal iAreaType As QDeAreaType) As QDbCommandContext
    Dim lContext As New QDbCommandContext()
    lContext.AreaType = iAreaType
    lContext.View = iElement.ToDisplay(iAreaType)
    Return lContext
  End Function

  <Fact>
  Public Sub RenameInPlaceChangesTheTextAndIsListedForUndo()
    Dim lData As QDbApplicationData = StartOnInfoProvider()
    Dim lQuery As QDbQuery = lData.Query
    Dim lContext As QDbCommandContext = ContextOn(lQuery, QDeAreaType.Report)
    lContext.View.Text = "Sales by region"
    Dim lUndoCount As Integer = lData.MainWindow.barUndoList.ChildCaptions.Count

    lData.MainCommandManager.DoExecuteCommand(lData.MainCommandManager.CommandGet("EditText", lContext))

    Assert.Equal("Sales by region", lQuery.Text.Value)
    Assert.Equal(lUndoCount + 1, lData.MainWindow.barUndoList.ChildCaptions.Count)
    Assert.Contains("Edit text", lData.MainWindow.barUndoList.ChildCaptions(0))
    Assert.Equal("'Edit text' of 'Sales by region'", lData.MainWindow.barUndoList.ChildCaptions(0))
  End Sub

  <Fact>
  Public Sub OptionsSwitchTheTechnicalNameDisplayAndCancelRestoresIt()
    Dim lData As QDbApplicationData = StartOnInfoProvider()
    Dim lBefore As QDeTechnicalNamePresentation = lData.TechnicalNamePresentation
    Dim lChoices As New List(Of String)
    Dim lChosen As QDeTechnicalNamePresentation = QDeTechnicalNamePresentation.Nil

    WithDialog(Of QDfOptions)(
      Sub(iOptions)
        For Each lItem As Object In iOptions.oCmbTechnicalNamePresentation.Items
          lChoices.Add(lItem.ToString())
        Next
        iOptions.oCmbTechnicalNamePresentation.SelectedIndex = 3
        lChosen = lData.TechnicalNamePresentation
        iOptions.oCancel.PerformClick()
      End Sub,
      Sub() lData.MainCommandManager.DoExecuteCommand(lData.MainCommandManager.CommandGet("Options")))

    ' The four fixed modes, each under its command's button text.
    Assert.Equal(4, lChoices.Count)
    Assert.Equal(lData.MainCommandManager.CommandGet("TechnicalNameKey").Description(QDeDescriptionType.ButtonText), lChoices(3))
    Assert.Equal(QDeTechnicalNamePresentation.Key, lChosen)
    Assert.Equal(lBefore, lData.TechnicalNamePresentation)
  End Sub

End Class
