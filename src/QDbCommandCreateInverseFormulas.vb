''' <summary>
''' Offers a command that creates the inverse of a selected formula. It acts only when exactly one
''' view is selected and that view's model object is a formula. The parameterless Init supplies the
''' name, icon and text, and the four-argument Init marks the command as context dependent so its
''' enabled state is recomputed from the selection. Visibility follows the inverse-formula
''' capability, while enabling is decided per selection context.
''' </summary>
Class QDbCommandCreateInverseFormulas
    Inherits QDbCommandBase

    '-------------------------------------------------------------------------------
    'Command name and selection data.
    Protected Overloads Overrides Sub Init()
        Init("CreateInverseFormulas", QDgConstants.IconId.StructureMemberKeyfigFormulaInverse, "ZTN", "Create inverse formulas")
    End Sub

    Protected Overloads Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)

        ' These flags are set after MyBase.Init, so they replace any values the base
        ' initialisation assigns.
        pIsContextDependent = True
        pContextChangedForce = True

    End Sub

    '-------------------------------------------------------------------------------
    'Constructor.
    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    '-------------------------------------------------------------------------------
    'Copy constructor.
    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

    '------------------------------------------------------------------------------
    'This function contains the actual operations performed by the command.
    Protected Overloads Overrides Function ExecuteCommand() As Boolean

        ' With any other view count, the function reaches its end without a Return and so yields
        ' False, the Boolean default.
        If CurrentCommandContext.ViewsCount = 1 Then
            CType(CurrentCommandContext.FirstView.ModelObject, QDbFormula).CreateInverseFormula(CurrentCommandContext.AreaType)
            Return True
        End If

    End Function

    ''' <exclude/>	
    Public Overloads Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        ' Visibility follows the capability alone, enabling is passed as True, and iForce is not
        ' forwarded; the context overload below narrows the enabled state.
        SetVisibility(QDgCapabilities.IsInverseFormula, True, False)
    End Sub

    ''' <exclude/>	
    Public Overloads Overrides Sub UpdateVisibleState(ByVal iCommandContext As QDbCommandContext)
        Dim lFormula As IQDFormulaInverse
        Dim lEnabled As Boolean

        If Visible AndAlso iCommandContext.ViewsCount = 1 _
        AndAlso TypeOf iCommandContext.FirstView.ModelObject Is IQDFormulaInverse Then
            lFormula = CType(iCommandContext.FirstView.ModelObject, IQDFormulaInverse)
            ' The command is enabled only for an invertable formula that does not report automatic
            ' inversion. Example: an invertable formula with AutoInversionPossible True gives
            ' False.
            lEnabled = lFormula.IsInvertable AndAlso Not lFormula.AutoInversionPossible
        End If
        ' lEnabled starts False, so the command stays disabled when it is hidden, when the
        ' selection is empty or has several views, or when the model object is not an inverse
        ' formula.
        Enabled = lEnabled
    End Sub
End Class
