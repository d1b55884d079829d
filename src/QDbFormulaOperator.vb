''' <summary>
''' Describes one formula operator or function by its symbol name, display text, parameter count,
''' function flag, priority, associativity, hidden flag and group, all filled in by the constructor.
''' The symbol name also becomes the object's key. The operator reports no dependent objects. For
''' display it pushes its name and text into the header view. Its context menu and command checks
''' permit Copy anywhere, but they limit editing commands to the formula edit area, and the base
''' class runs last on every command check.
''' </summary>
Friend Class QDbFormulaOperator
    Inherits QDbModelBase

    ''' <summary>
    ''' The symbol name is stored twice: as Name, and as the base key pKey, so a keyed lookup by
    ''' symbol finds this operator. QDbFormulaToken.CreateValue relies on this when it resolves
    ''' stored operators through QDbFormula.Operators(iValue).
    ''' </summary>
    Public Sub New(ByVal iName As String, ByVal iText As String, ByVal iParamCount As Integer, ByVal iIsFunction As Boolean, ByVal iPriority As Integer, ByVal iAssociative As Boolean, ByVal iHidden As Boolean, ByVal iOperatorGroup As QDbValue)
        MyBase.New
        mName = iName
        mText.Value = iText
        Me.ParamCount = iParamCount
        Me.IsFunction = iIsFunction
        Me.Priority = iPriority
        Me.Associative = iAssociative
        Me.Hidden = iHidden
        Me.OperatorGroup = iOperatorGroup

        Me._Instance = QDgGlobal.NewInstanceId

        pKey = iName
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return mName
        End Get
    End Property
    Private mName As String

    Public ReadOnly Property Text() As String
        Get
            Return mText.Value
        End Get
    End Property
    Private mText As New QDpText("Text")

    'overwrite of QDbModelBase
    Protected Overrides ReadOnly Property Deps() As QDcCollectionBase

        Get

            ' Nothing means the operator has no dependent objects.
            Return Nothing

        End Get

    End Property

    ''' <summary>
    ''' A value of 1 makes QDbFormulaToken.TokenType classify the operator as unary before its
    ''' priority is ever consulted.
    ''' </summary>
    Public Property ParamCount() As Integer
        Get
            Return mParamCount
        End Get
        Set(ByVal Value As Integer)
            mParamCount = Value
        End Set
    End Property
    Private mParamCount As Integer

    Public Property IsFunction() As Boolean
        Get
            Return mIsFunction
        End Get
        Set(ByVal Value As Boolean)
            mIsFunction = Value
        End Set
    End Property
    Private mIsFunction As Boolean


    ''' <summary>
    ''' QDbFormulaToken.TokenType maps priorities 1 to 4 onto the OPERATOR_PRIO_1 to OPERATOR_PRIO_4
    ''' token types. A binary operator with any other priority stays EMPTY there.
    ''' </summary>
    Public Property Priority() As Integer
        Get
            Return mPriority
        End Get
        Set(ByVal Value As Integer)
            mPriority = Value
        End Set
    End Property
    Private mPriority As Integer


    Public Property Associative() As Boolean
        Get
            Return mAssociative
        End Get
        Set(ByVal Value As Boolean)
            mAssociative = Value
        End Set
    End Property
    Private mAssociative As Boolean

    Public Property OperatorGroup() As QDbValue
        Get
            Return mOperatorGroup
        End Get
        Set(ByVal Value As QDbValue)
            mOperatorGroup = Value
        End Set
    End Property
    Private mOperatorGroup As QDbValue

    Public Property Hidden() As Boolean
        Get
            Return mHidden
        End Get
        Set(ByVal Value As Boolean)
            mHidden = Value
        End Set
    End Property
    Private mHidden As Boolean

    Public Overrides Function ToDisplayHeader(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult

        ' The base result is returned unchanged, and name and text are written into the view only
        ' after the base has filled it.
        ToDisplayHeader = MyBase.ToDisplayHeader(cView, iDisplayContext)

        cView.Name = Name
        cView.Text = Text

    End Function

    Public Overrides Sub ContextMenu(ByVal iCommandContext As QDbCommandContext, ByRef cPopupMenu As QDePopupMenu)

        ' Clipboard is added to the flags passed in. In the formula edit area the whole value is
        ' then replaced by DeleteToken alone. In the operator list InsertToken is added on top.
        cPopupMenu = cPopupMenu Or QDePopupMenu.Clipboard

        Select Case iCommandContext.AreaType

            Case QDeAreaType.FormulaEdit

                cPopupMenu = QDePopupMenu.DeleteToken

            Case QDeAreaType.FormulaOperators

                cPopupMenu = cPopupMenu Or QDePopupMenu.InsertToken

        End Select

    End Sub

    Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext, ByRef cResult As QDeCommandAllowed)

        ' Copy is allowed in every area. Cut, Paste, Delete and DeleteToken are allowed only
        ' inside the formula edit area, and any other command name is left to the base class.
        Select Case iCommand.Name

            Case "Cut"

                ToCommandAllowed(iCommandContext.AreaType = QDeAreaType.FormulaEdit, cResult)

            Case "Copy"

                ToCommandAllowed(True, cResult)

            Case "Paste"

                ToCommandAllowed(iCommandContext.AreaType = QDeAreaType.FormulaEdit, cResult)

            Case "Delete"

                ToCommandAllowed(iCommandContext.AreaType = QDeAreaType.FormulaEdit, cResult)

            Case "DeleteToken"

                ToCommandAllowed(iCommandContext.AreaType = QDeAreaType.FormulaEdit, cResult)

        End Select

        ' The base check runs after the switch and can still adjust cResult.
        MyBase.CommandAllowed(iCommand, iCommandContext, cResult)

    End Sub

End Class
