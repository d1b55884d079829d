''' <summary>
''' A key of the formula keypad. It stands for one operand: a digit (a constant value), a bracket,
''' the decimal separator, the comma or an operator. A click, or Execute, inserts that operand at
''' the edit position of the formula through the command InsertToken.
''' </summary>
Friend Class QDiButtonOperator
    Inherits Syncfusion.Windows.Forms.ButtonAdv

    Private mOperand As IQDDisplayable
    Private mEditControl As QDiEditControl
    Private mOffset As Integer

    ''' <summary>Designer setting of the keypad keys (always 0 there).</summary>
    <System.ComponentModel.DefaultValue(0)> _
    Public Property Offset() As Integer
        Get
            Return mOffset
        End Get
        Set(ByVal Value As Integer)
            mOffset = Value
        End Set
    End Property

    ''' <summary>
    ''' A digit key: its operand is the constant value of the digit, as the formula holds digits.
    ''' </summary>
    Public Sub Init(ByVal iDigit As String, ByVal iTokens As QDcFormulaToken, ByVal iEditControl As QDiEditControl)
        Init(CType(QDgGlobal.CreateValue(QDeLowHighFlag.Constant, iDigit, QDmMetaBase.MetaFormula), IQDDisplayable), iTokens, iEditControl)
    End Sub

    ''' <summary>
    ''' iTokens is the token list of the formula that the keypad edits; the command finds it
    ''' through the dialog.
    ''' </summary>
    Public Sub Init(ByVal iOperand As IQDDisplayable, ByVal iTokens As QDcFormulaToken, ByVal iEditControl As QDiEditControl)
        mOperand = iOperand
        mEditControl = iEditControl
    End Sub

    ''' <summary>
    ''' Inserts the operand in the formula edit context; the edit control keeps the focus.
    ''' </summary>
    Public Sub Execute()
        Dim lViews As New QDcView(QDgGlobal.DisplayClassAndMethod())
        lViews.Add(mOperand.ToDisplayViewGet(mEditControl.DisplayContext), False)
        Dim lCommandManager As QDbCommandManager = QDgGlobal.CommandManager(CType(Me, Control))
        lCommandManager.DoExecuteCommand(lCommandManager.CommandGet("InsertToken", New QDbCommandContext(QDeAreaType.FormulaEdit, lViews)))
        mEditControl.Focus()
    End Sub

    Protected Overrides Sub OnClick(ByVal e As EventArgs)
        MyBase.OnClick(e)
        Execute()
    End Sub

End Class
