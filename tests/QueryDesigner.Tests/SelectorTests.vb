Imports System.Windows.Forms
Imports com.sap.bi.et.QueryDesigner
Imports Xunit

' Job 20, restrict values: the Restrict command opens the value selector stand-in, which lists the
' characteristic's values through the program's own metadata provider; the user marks two values,
' adds them and confirms, and the command writes them into the filter restriction.
Public Class SelectorTests

  ''' <summary>
  ''' Searches the whole control tree and takes the first match; if no control has that name,
  ''' indexing the empty array throws.
  ''' </summary>
  Private Shared Function Find(Of T As Control)(ByVal iForm As Form, ByVal iName As String) As T
    Return CType(iForm.Controls.Find(iName, True)(0), T)
  End Function

  <Fact>
  Public Sub TwoValuesPickedInTheSelectorBecomeTheFilterRestriction()
    Dim lApplication As QDbApplicationData = Designer.Start()
    ' Loads the info provider so that its info objects can be scanned for a characteristic.
    lApplication.SyncLoadInfoProvider("SALES01")

    Dim lCharacteristic As QDbCharacteristic = Nothing
    ' Takes the first characteristic that has at least two values after GetValues(False), because
    ' the dialog step marks two.
    For Each lObject As Object In lApplication.Query.InfoProvider.InfoObjects(QDeInfoObjectFilter.All)
      If TypeOf lObject Is QDbCharacteristic Then
        CType(lObject, QDbCharacteristic).GetValues(False)
        If CType(lObject, QDbCharacteristic).Values.Count >= 2 Then
          lCharacteristic = CType(lObject, QDbCharacteristic)
          Exit For
        End If
      End If
    Next
    Assert.NotNull(lCharacteristic)
    ' The values are read before the dialog opens, so they can be compared in order with the
    ' ranges it creates.
    Dim lFirst As String = QDgGlobal.GetValue(lCharacteristic.Values(0))
    Dim lSecond As String = QDgGlobal.GetValue(lCharacteristic.Values(1))

    ' The drilldown sits in the filter area, and its display view goes into the command context so
    ' that SelectValues acts on it.
    Dim lDrilldown As New QDbDrilldown(lCharacteristic, QDeAreaType.FilterSpace)
    Dim lViews As New QDcView("SelectorTests")
    lViews.Add(lDrilldown.ToDisplay(QDeAreaType.FilterSpace), False)
    Dim lCommand As QDbCommandBase = lApplication.MainCommandManager.CommandGet("SelectValues", New QDbCommandContext(QDeAreaType.FilterSpace, lViews))

    ' The user: mark the first two values, Add, OK.
    Dim lShown As Boolean
    Dim lFailure As Exception = Nothing
    ' The timer ticks through the message loop while DoExecuteCommand is still running, so it can
    ' drive the dialog from inside the command.
    Dim lTimer As New Timer With {.Interval = 100}
    AddHandler lTimer.Tick,
      Sub()
        For Each lForm As Form In Application.OpenForms
          If lForm.Name = "SelUIDialog" AndAlso lForm.Visible Then
            ' Stopping first keeps a later tick from acting on the same dialog again.
            lTimer.Stop()
            lShown = True
            Try
              Dim lValues As ListBox = Find(Of ListBox)(lForm, "lstValues")
              lValues.SetSelected(0, True)
              lValues.SetSelected(1, True)
              Find(Of Button)(lForm, "btnAdd").PerformClick()
              Find(Of Button)(lForm, "btnOK").PerformClick()
            Catch ex As Exception
              lFailure = ex
              lForm.Close()
            End Try
            Exit For
          End If
        Next
      End Sub
    lTimer.Start()
    lApplication.MainCommandManager.DoExecuteCommand(lCommand)
    ' Stops the timer after the command returns, also when the dialog never appeared.
    lTimer.Stop()

    ' If lShown is false, the dialog was never found visible.
    Assert.True(lShown)
    Assert.Null(lFailure)
    Assert.True(lCommand.ExecutionResult)
    ' The new restriction is the last selection line of the drilldown.
    Dim lLine As QDbSelectionLine = lDrilldown.SelectionLinesSpace.Item(lDrilldown.SelectionLinesSpace.Count - 1)
    ' Each picked value gives one range, with Include sign, Equal operator and no High.
    Assert.Equal(2, lLine.Ranges.Count)
    Assert.Equal(lFirst, QDgGlobal.GetValue(lLine.Ranges(0).Low))
    Assert.Equal(lSecond, QDgGlobal.GetValue(lLine.Ranges(1).Low))
    Assert.Equal(QDeSign.Include, lLine.Ranges(0).Sign)
    Assert.Equal(QDeOpt.Equal, lLine.Ranges(1).Operator)
    Assert.Null(lLine.Ranges(0).High)
    BuildingTests.Discard(lApplication)
  End Sub
End Class
