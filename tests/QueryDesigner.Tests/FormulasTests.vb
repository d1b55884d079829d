Imports com.sap.bi.et.QueryDesigner
Imports Xunit

' Formulas and cells: the sample query's formula member is read from the back-end stand-in into its
' structure and formula lines (jobs "Open query", "New formula"), its tokens parse back into the same
' line (job "Formula tokens"), it gets inverse formulas (job "Inverse formulas"), and a cell's type
' and defaults follow its coordinates (job "Cells").
Public Class FormulasTests

  ''' <summary>The sample query, loaded as the program loads it (the query open before is removed).</summary>
  Private Shared Function LoadSampleQuery() As QDbQuery
    Return Designer.Start().Query
  End Function

  <Fact>
  Public Sub TheSampleFormulaDividesAmountByQuantityInItsStructure()
    ' The first element Columns uses is the structure; its members 0 and 1 are the formula's
    ' operands, and member 3 is the formula.
    Dim lStructure As QDbStructure = CType(LoadSampleQuery().Sheet.Columns.Using(0), QDbStructure)
    Dim lFormula As QDbStructureMemberFormula = Assert.IsType(Of QDbStructureMemberFormula)(lStructure.Using(3))

    Assert.Same(lStructure, lFormula.ParentStructure)
    Assert.Equal(1, lFormula.FormulaLines.Count)
    Dim lLine As QDbFormulaLine = lFormula.FormulaLines(0)
    ' Each line reaches its formula through its line collection.
    Assert.Same(lFormula, lLine.FormulaLines.Formula)
    Assert.Equal("/", lLine.Operator.Name)
    Assert.Same(lStructure.Using(0), lLine.Operand1)
    Assert.Same(lStructure.Using(1), lLine.Operand2)
  End Sub

  <Fact>
  Public Sub TheFormulaTokensParseBackIntoTheSameLine()
    Dim lStructure As QDbStructure = CType(LoadSampleQuery().Sheet.Columns.Using(0), QDbStructure)
    Dim lFormula As QDbStructureMemberFormula = CType(lStructure.Using(3), QDbStructureMemberFormula)
    Dim lTokens As QDcFormulaToken = lFormula.Tokens

    Assert.True(lFormula.TokensToFormulaLines())

    ' The last line is read, so the check holds however many lines the rebuilt list has.
    Dim lLine As QDbFormulaLine = lFormula.FormulaLines(lFormula.FormulaLines.Count - 1)
    Assert.Equal("/", lLine.Operator.Name)
    Assert.Same(lStructure.Using(0), lLine.Operand1)
    Assert.Same(lStructure.Using(1), lLine.Operand2)
  End Sub

  <Fact>
  Public Sub AnInputReadyFormulaGetsOneInverseForItsInputReadyOperand()
    Dim lStructure As QDbStructure = CType(LoadSampleQuery().Sheet.Columns.Using(0), QDbStructure)
    Dim lFormula As QDbStructureMemberFormula = CType(lStructure.Using(3), QDbStructureMemberFormula)
    Dim lAmount As QDbElement = CType(lStructure.Using(0), QDbElement)
    Assert.False(lFormula.IsInvertable())
    ' Both the formula and its operand must be input ready ("U") before an inverse can be made.
    lFormula.InputMode.Value = "U"
    lAmount.InputMode.Value = "U"

    lFormula.CreateInverseFormula(QDeAreaType.Column)
    ' The second call adds nothing: the group still holds one inverse afterwards.
    lFormula.CreateInverseFormula(QDeAreaType.Column)

    Assert.Equal(1, lFormula.Group.Count)
    Dim lInverse As IQDFormulaInverse = CType(lFormula.Group(0), IQDFormulaInverse)
    Assert.True(lInverse.IsInverse)
    Assert.Same(lAmount, lInverse.InversionReference)
    ' The inverse is also listed as the formula's first child member.
    Assert.Same(lInverse, lFormula.ChildMembers(0))
  End Sub

  <Fact>
  Public Sub ACellIsExternalUntilBothCoordinatesAreSetAndDeletedWhenHidden()
    Dim lCell As New QDbCellSelection()
    ' A new cell without coordinates is External, and one coordinate is not enough.
    Assert.Equal(QDeCellType.External, lCell.CellType)

    lCell.Coordinate1 = New QDbStructureMemberSelection()
    Assert.Equal(QDeCellType.External, lCell.CellType)

    lCell.Coordinate2 = New QDbStructureMemberSelection()
    Assert.Equal(QDeCellType.Redefine, lCell.CellType)
    ' Setting a coordinate links the cell and the coordinate as UsingAdd does, so the cell's
    ' WhereUsed lists the coordinate.
    Assert.True(lCell.WhereUsed.Contains(CType(lCell.Coordinate1, QDbElement)))

    ' Hiding overrides Redefine and marks the cell Deleted.
    lCell.Hidden.Value = "X"
    Assert.Equal(QDeCellType.Deleted, lCell.CellType)
  End Sub

  <Fact>
  Public Sub ACellTakesAPropertyDefaultFromThatPropertyOfItsLaterChangedCoordinate()
    Dim lQuery As QDbQuery = LoadSampleQuery()
    Dim lAmount As QDbElement = CType(CType(lQuery.Sheet.Columns.Using(0), QDbStructure).Using(0), QDbElement)
    Dim lRow As New QDbStructureMemberSelection()
    Dim lCell As New QDbCellReference()
    lCell.Coordinate1 = lRow
    lCell.Coordinate2 = CType(lAmount, IQDStructureMember)
    ' The cell is added to the sheet's cells so that the query's priority handling can reach it.
    lQuery.Sheet.Cells.UsingAdd(lCell)

    lAmount.Disaggregation.Value = QDpDisaggregation.Absolute
    ' The row is reported first and the amount last, so the amount is the later-changed
    ' coordinate, and the cell's default takes Absolute from it.
    lQuery.PrioChanged(lRow.Disaggregation)
    lQuery.PrioChanged(lAmount.Disaggregation)
    Assert.Equal(QDpDisaggregation.Absolute, lCell.DisaggregationDefault)
  End Sub

End Class
