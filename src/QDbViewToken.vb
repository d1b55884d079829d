''' <summary>
''' View of a formula in the formula edit control (QDiEditControl). The root view shows the
''' formula's token list and keeps the views of its tokens, in formula order, in TokenViews; each
''' of those shows one token. The edit control draws the formula line from the token views.
''' </summary>
Friend Class QDbViewToken
    Inherits QDbViewCell
    Implements IQDView

    Private mToken As QDbFormulaToken
    Private mEditControl As QDiEditControl

    Private Sub New(ByVal iKey As String)
        MyBase.New(iKey)
    End Sub

    ''' <summary>
    ''' Same pooling rules as QDbViewCell.Create.
    ''' </summary>
    Public Shared Function Create(ByVal iDisplayContext As QDbDisplayContext, ByVal iInstanceId As String) As QDbViewToken
        Dim lInstanceID As String

        If iDisplayContext.AreaType = QDeAreaType.DebugView Then
            lInstanceID = QDgGlobal.NewVirtualKey
        ElseIf iDisplayContext.ViewKeyExtension = "" Then
            lInstanceID = QDbViewManager.ViewPoolKey(iDisplayContext.AreaType, iInstanceId)
        Else
            lInstanceID = QDbViewManager.ViewPoolKey(iDisplayContext.AreaType, iInstanceId + "(" + iDisplayContext.ViewKeyExtension + ")")
        End If

        Dim lCreateToken As IQDView = QDbViewManager.ViewPool(lInstanceID)
        If lCreateToken Is Nothing Then
            lCreateToken = New QDbViewToken(lInstanceID)
            lCreateToken.DisplayContext = iDisplayContext
            QDbViewManager.ViewPool.Add(lCreateToken, False)
        End If
        Return lCreateToken
    End Function

    ''' <summary>The formula token that this view shows.</summary>
    Public Property Token() As QDbFormulaToken
        Get
            Return mToken
        End Get
        Set(ByVal Value As QDbFormulaToken)
            mToken = Value
        End Set
    End Property

    ''' <summary>The edit control that shows the root view.</summary>
    Public Property EditControl() As QDiEditControl
        Get
            Return mEditControl
        End Get
        Set(ByVal Value As QDiEditControl)
            mEditControl = Value
        End Set
    End Property

    ''' <summary>The views of the formula's tokens, in formula order (root view only).</summary>
    Public ReadOnly Property TokenViews() As QDcView
        Get
            Return Cells
        End Get
    End Property

    ''' <summary>
    ''' A new display of the token list starts the token views afresh.
    ''' </summary>
    Public Overrides Sub BeginInit()
        If Cells IsNot Nothing Then
            Cells.Clear()
        End If
    End Sub

    ''' <summary>
    ''' A token view is redrawn by the edit control of its root.
    ''' </summary>
    Public ReadOnly Property RedisplayControl() As IQDViewControl Implements IQDView.RedisplayControl
        Get
            Dim lParent As IQDView = CType(Me, IQDView).Parent
            If mEditControl Is Nothing AndAlso TypeOf lParent Is QDbViewToken Then
                Return CType(lParent, QDbViewToken).EditControl
            End If
            Return mEditControl
        End Get
    End Property

    Public Sub Redisplay() Implements IQDView.Redisplay
        ModelObject.ToDisplay(Me, DisplayContext)
    End Sub

End Class
