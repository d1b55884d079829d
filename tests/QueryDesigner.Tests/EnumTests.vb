Imports com.sap.bi.et.QueryDesigner
Imports Xunit

' The back end's codes for the program's enums, as QDgEnum converts them when a query is loaded and saved.
Public Class EnumTests

  <Fact>
  Public Sub AreaCodesOfTheFilterAndTheWhereUsedListGoBothWays()
    Assert.Equal(QDeAreaType.FilterSpace, QDgEnum.ToAreaType("FIX"))
    Assert.Equal(QDeAreaType.FilterState, QDgEnum.ToAreaType("DYN"))
    Assert.Equal("ROW", QDgEnum.ToAbap(QDeAreaType.Row))
    Assert.Equal(QDeAreaType.WhereUsedInfo, QDgEnum.ToAreaType(QDgEnum.ToAbap(QDeAreaType.WhereUsedInfo)))
    Assert.Equal(QDeAreaType.Flat, QDgEnum.ToAreaType(QDgEnum.ToAbap(QDeAreaType.Flat)))
    ' A blank LAYTP is no area at all, not Nil.
    Assert.Equal(-1, CInt(QDgEnum.ToAreaType("")))
  End Sub

  <Fact>
  Public Sub ServerAccessNumbersAreOrderedLevels()
    ' QDbSelectionLine compares the access with 2 and 8 where QDBRANGE names Display and Change.
    Assert.Equal(QDeAccess.Display, QDgEnum.ToAccess("2"))
    Assert.Equal(QDeAccess.Change, QDgEnum.ToAccess("8"))
    Assert.Equal(QDeAccess.Nil, QDgEnum.ToAccess(""))
    Dim lFull As QDeAccess = QDeAccess.Display Or QDeAccess.Use Or QDeAccess.Edit Or QDeAccess.Delete
    Assert.True(lFull >= QDeAccess.Delete)
    Assert.Equal(QDeAccess.Use, lFull And QDeAccess.Use)
    Assert.True(QDeAccess.None > QDeAccess.Nil AndAlso QDeAccess.None < QDeAccess.Display)
  End Sub

  <Fact>
  Public Sub ElementAndMessageCodesMapInTheTablesOrder()
    Assert.Equal("VAR", QDgEnum.ToAbap(QDeElementType.Variable))
    Assert.Equal(QDeElementType.Drilldown, QDgEnum.ToElementType("CHA"))
    Assert.Equal(QDeElementType.Selection, QDgEnum.ToElementType("SEL"))
    Assert.Equal(QDeMessageType.Error, QDgEnum.ToErrorType("E"))
    Assert.Equal(QDeMessageType.Abort, QDgEnum.ToErrorType("A"))
    ' A blank type is None, which QDbCommandMessageBase hides.
    Assert.Equal(QDeMessageType.None, QDgEnum.ToErrorType(""))
    Assert.Equal("AL", QDgEnum.ToAbap(QDeOpt.All))
    Assert.Equal(QDeOpt.Equal, QDgEnum.ToOpt(""))
  End Sub

  ' NOZERO holds the zero suppression mode and the axes it affects: what either ToAbap writes reads back as the same pair.
  <Fact>
  Public Sub ZeroSuppressionCodesReadBackAsTheModeAndAxesTheyWereWrittenFor()
    Dim lQuery As QDbQuery = Designer.Start().Query
    Dim lMode As New QDpZeroSuppression(lQuery)
    Dim lUsage As New QDpZeroSuppressionUsage(lQuery)
    For Each lModeValue As String In {QDpZeroSuppression.Active, QDpZeroSuppression.ActiveAllValues}
      For Each lUsageValue As String In {QDpZeroSuppressionUsage.Rows, QDpZeroSuppressionUsage.Cols, QDpZeroSuppressionUsage.RowsAndCols}
        lMode.Value = lModeValue
        lUsage.Value = lUsageValue
        For Each lCode As String In {lMode.ToAbap(lUsage), lUsage.ToAbap(lMode)}
          lMode.AbapValue = lCode
          lUsage.AbapValue = lCode
          Assert.Equal(lModeValue & "/" & lUsageValue, CStr(lMode.Value) & "/" & CStr(lUsage.Value))
        Next
      Next
    Next
  End Sub

End Class
