''' <summary>
''' Common base for commands that act on the message of a single selected view; such commands are
''' neither undoable nor marked as changing. The context-based UpdateVisibleState takes the message
''' from the view's model object when that object is a QDbMessage, otherwise from the view's Message
''' property, and stores it in pMessage for derived commands. It makes the command visible only for
''' a message whose type ranks above None. Without a context the command is always hidden.
''' </summary>
Friend Class QDbCommandMessageBase
    Inherits QDbCommandBase

    ''' <summary>
    ''' The message of the single view in the context, set by UpdateVisibleState.
    ''' </summary>
    Protected pMessage As QDbMessage

    '***************************************************************************
    'Description: Init
    '***************************************************************************
    Protected Overrides Sub Init()
        Init("MessageBase", -1, "", "MessageBase")
    End Sub

    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        pIsUndoable = False
        pIsChanging = False
    End Sub

    '***************************************************************************
    'Description: Initializes the object
    '***************************************************************************
    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    '***************************************************************************
    'Description: Initializes the object by copying another one
    '***************************************************************************
    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

    '***************************************************************************
    'Description: UpdateVisibleState without a context
    '***************************************************************************
    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        SetVisibility(False, False, iForce)
    End Sub

    '***************************************************************************
    'Description: UpdateVisibleState
    '***************************************************************************
    Public Overrides Sub UpdateVisibleState(ByVal iCommandContext As QDbCommandContext)
        Dim lVisible As Boolean
        lVisible = False
        ' With zero or several views the command stays hidden and pMessage keeps whatever value an
        ' earlier call left in it.
        If iCommandContext.ViewsCount = 1 Then
            If TypeOf iCommandContext.FirstView.ModelObject Is QDbMessage Then
                pMessage = CType(iCommandContext.FirstView.ModelObject, QDbMessage)
            Else
                pMessage = iCommandContext.FirstView.Message
            End If
            If Not pMessage Is Nothing Then
                ' The comparison relies on the ordering of QDeMessageType: any type greater than
                ' None makes the command visible, and a missing message leaves it hidden.
                lVisible = pMessage.MessageType > QDeMessageType.None
            End If
            ' This check overrides a positive result from the message check above.
            If iCommandContext.AreaType = QDeAreaType.SelectionDetail AndAlso TypeOf iCommandContext.FirstView.ModelObject Is QDbStructureMemberSelection Then
                'remove this command because it is only required in further selections
                lVisible = False    '387973
            End If
        End If
        SetVisibility(lVisible, True, False)
    End Sub

End Class
