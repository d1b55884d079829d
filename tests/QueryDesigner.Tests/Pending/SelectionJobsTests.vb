Imports com.sap.bi.et.Communication.RZX0
Imports com.sap.bi.et.QueryDesigner
Imports Xunit

' Jobs 21 (constant selection on a filter line) and 35 (new variable) run as the program runs them:
' through the main command manager, on an InfoProvider of the back-end stand-in.
Public Class SelectionJobsTests

  Private Shared Function Start() As QDbApplicationData
    Dim lApplication As QDbApplicationData = Designer.Start()
    ' A second load on the shared designer waits (as in SelectorTests), so SALES01 is loaded once.
    If lApplication.Query.InfoProvider Is Nothing OrElse lApplication.Query.InfoProvider.Name.Value <> "SALES01" Then
      lApplication.SyncLoadInfoProvider("SALES01")
    End If
    Return lApplication
  End Function

  Private Shared Function FirstCharacteristic(ByVal iApplication As QDbApplicationData) As QDbCharacteristic
    For Each lObject As Object In iApplication.Query.InfoProvider.InfoObjects(QDeInfoObjectFilter.All)
      If TypeOf lObject Is QDbCharacteristic AndAlso Not TypeOf lObject Is QDbKeyFigure Then Return CType(lObject, QDbCharacteristic)
    Next
    Return Nothing
  End Function

  <Fact>
  Public Sub ConstantSelectionMakesTheFilterLineConstant()
    Dim lApplication As QDbApplicationData = Start()
    Dim lCharacteristic As QDbCharacteristic = FirstCharacteristic(lApplication)
    Assert.NotNull(lCharacteristic)
    Dim lDrilldown As New QDbDrilldown(lCharacteristic, QDeAreaType.FilterSpace)
    Dim lLine As QDbSelectionLine = lDrilldown.CreateSelectionLine(QDeAreaType.FilterSpace, lCharacteristic)
    Dim lViews As New QDcView("SelectionJobsTests")
    lViews.Add(lLine.ToDisplayViewGet(New QDbDisplayContext(QDeAreaType.FilterSpace)), False)

    Dim lCommand As QDbCommandBase = lApplication.MainCommandManager.CommandGet("ConstantSelection", New QDbCommandContext(QDeAreaType.FilterSpace, lViews))
    lApplication.MainCommandManager.DoExecuteCommand(lCommand)
    Dim lRow As New RSZ_X_SELECT
    lLine.ToTable(lRow, Nothing)

    Assert.True(lLine.LocalConstantSelection)
    Assert.Equal("X", lRow.CONSTSEL)
  End Sub

  <Fact>
  Public Sub NewVariableIsPutFirstAmongTheCharacteristicsVariables()
    Dim lApplication As QDbApplicationData = Start()
    Dim lCharacteristic As QDbCharacteristic = FirstCharacteristic(lApplication)
    Assert.NotNull(lCharacteristic)
    Dim lViews As New QDcView("SelectionJobsTests")
    lViews.Add(lCharacteristic.Variables.ToDisplayViewGet(New QDbDisplayContext(QDeAreaType.InfoProvider)), False)

    Dim lCommand As QDbCommandNewVariable = CType(lApplication.MainCommandManager.CommandGet("NewVariable", New QDbCommandContext(QDeAreaType.InfoProvider, lViews)), QDbCommandNewVariable)
    lApplication.MainCommandManager.DoExecuteCommand(lCommand)

    Assert.NotNull(lCommand.VariableCreated)
    Assert.Same(lCommand.VariableCreated, lCharacteristic.Variables(0))
    Assert.Equal("1", lCommand.VariableCreated.VariableType.Value)
  End Sub

End Class
