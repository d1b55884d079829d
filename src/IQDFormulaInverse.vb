''' <summary>
''' A formula that can be inverted (for planning): inverse formulas form a group under the formula
''' they were created from.
''' </summary>
Friend Interface IQDFormulaInverse

    Function AutoInversionPossible() As Boolean
    Function CreateInverse() As IQDFormulaInverse
    Function GetInvertableTokens() As QDcElement
    Function Group() As QDcElement
    Sub GroupAdd(ByVal iFormulaInverse As IQDFormulaInverse)
    Sub GroupRemove(ByVal iFormulaInverse As IQDFormulaInverse)
    Property GroupIndexOf(ByVal iFormulaInverse As IQDFormulaInverse) As Integer
    Property GroupParent() As IQDFormulaInverse
    Property GroupParentCalculationHint() As Integer
    ReadOnly Property IsInverse() As Boolean
    Property InversionReference() As QDbElement
    Function IsInvertable() As Boolean
    ReadOnly Property IsParentPositionIndicator() As Boolean

End Interface
