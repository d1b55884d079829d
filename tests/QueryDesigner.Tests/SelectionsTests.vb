Imports com.sap.bi.et.Communication.RZX0
Imports com.sap.bi.et.QueryDesigner
Imports Xunit

' Filter lines, their ranges and exception values as they go to and come from the range and select
' rows of the back end (jobs 20 "Restrict values", 21 "Constant selection", 34 "Exceptions").
Public Class SelectionsTests

  <Fact>
  Public Sub AConstantLineIsSavedAndReadBackAsConstant()
    Dim lLine As New QDbSelectionLine(Nothing, QDmMetaBase.MetaDate)
    lLine.LocalConstantSelection = True
    Dim lRow As New RSZ_X_SELECT

    ' ToTable writes the line into a select row and FromTable reads that row into a fresh line, so
    ' the flag makes a full round trip.
    lLine.ToTable(lRow, Nothing)
    Dim lBack As New QDbSelectionLine(Nothing, QDmMetaBase.MetaDate)
    lBack.FromTable(lRow, New QDcElement("SelectionsTests"))

    ' The constant selection flag travels as "X" in the CONSTSEL column.
    Assert.Equal("X", lRow.CONSTSEL)
    Assert.True(lBack.LocalConstantSelection)
  End Sub

  <Fact>
  Public Sub ASpacePositionCountsOnlyForALineWithRanges()
    Dim lLine As New QDbSelectionLine(Nothing, QDmMetaBase.MetaDate)
    ' SortSpace and SortState are set before any range exists, so the first row shows how they are
    ' written for a line without ranges.
    lLine.SortSpace = 1
    lLine.SortState = 2
    Dim lEmpty As New RSZ_X_SELECT
    Dim lFilled As New RSZ_X_SELECT

    lLine.ToTable(lEmpty, Nothing)
    ' The range is made on the line's own Ranges, so the second ToTable sees a line with one
    ' range.
    Dim lRange As New QDbRange(lLine.Ranges)
    lRange.Low = New QDbValue("20240101")
    lLine.ToTable(lFilled, Nothing)

    ' Without a range the filter type is State, and with one it is Both; the sort positions are
    ' written as digit strings, so SortSpace 1 gives SORT "1" and SortState 2 gives SORT_SELSTATE
    ' "2".
    Assert.Equal(QDgEnum.ToAbap(QDeFilterType.State), lEmpty.SOTP)
    Assert.Equal(QDgEnum.ToAbap(QDeFilterType.Both), lFilled.SOTP)
    Assert.Equal("1", lFilled.SORT)
    Assert.Equal("2", lFilled.SORT_SELSTATE)
  End Sub

  <Fact>
  Public Sub ARangeKeyTellsOperatorsAndShiftsApart()
    Dim lLow As IQDNamedObject = New QDbValue("A")
    Dim lHigh As IQDNamedObject = New QDbValue("B")
    Dim lBetween As New QDbRange
    lBetween.Operator = QDeOpt.Between
    lBetween.ShiftLow = 2
    lBetween.Low = lLow
    lBetween.High = lHigh
    Dim lEqual As New QDbRange
    lEqual.Operator = QDeOpt.Equal
    lEqual.Low = lLow

    ' A Between key is the operator code, "#", the low key with its shift in parentheses, "#", the
    ' high key with its shift, then "00"; ShiftLow 2 gives "(2)" and the unset high shift gives
    ' "(0)".
    Assert.Equal(QDgEnum.ToAbap(QDeOpt.Between) & "#" & lLow.Key & "(2)#" & lHigh.Key & "(0)00", lBetween.Key)
    ' An Equal key has no operator code and no high part: only the low key, "(0)" and "00".
    Assert.Equal(lLow.Key & "(0)00", lEqual.Key)
  End Sub

  <Fact>
  Public Sub AnExceptionValueRowIsKeyedByItsTerm()
    Dim lValue As New QDbExceptionValue("0003", Nothing)
    Dim lIn As New RSZ_X_RANGE
    lIn.FACIOBJNM = "1VALUE"
    lIn.TERM = "0003"
    lIn.OPT = "BT"
    lIn.LOWFLAG = QDgEnum.ToAbap(QDeLowHighFlag.Value)
    lIn.LOW = "10"
    lIn.HIGHFLAG = QDgEnum.ToAbap(QDeLowHighFlag.Value)
    lIn.HIGH = "20"
    Dim lOut As New RSZ_X_RANGE

    lValue.FromTable(lIn, New QDcElement("SelectionsTests"))
    ' The position passed to ToTable comes out in ENUM padded to four digits: 2 becomes "0002".
    lValue.ToTable(lOut, 2, Nothing)

    ' The other columns come through unchanged from the row read in.
    Assert.Equal("1VALUE", lOut.FACIOBJNM)
    Assert.Equal("0003", lOut.TERM)
    Assert.Equal("0002", lOut.ENUM)
    Assert.Equal("BT", lOut.OPT)
    Assert.Equal("10", lOut.LOW)
    Assert.Equal("20", lOut.HIGH)
  End Sub

End Class
