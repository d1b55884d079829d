''' -------------------------------------------------------------------------
''' <summary>
''' Class implements print commands. It's now not implemented ! 
''' </summary>
''' -------------------------------------------------------------------------
Friend Class QDbCommandPrint
    Inherits QDbCommandBase

    ''' <summary>
    ''' Plain command with no icon and text-pool key "025".
    ''' </summary>
    Protected Overrides Sub Init()
        Init("Print", QDgConstants.IconId.Nil, "025", "Print...")
    End Sub

    Protected Overloads Overrides Sub init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        pIsUndoable = False
        pIsChanging = False
        ' Not undoable, not changing, and context dependent.
        pIsContextDependent = True
    End Sub

#Region "Constructors"
    Public Sub New(ByVal iApplicationData As QDbApplicationData) 'Constructor for application-level-Command
        MyBase.New(iApplicationData)
    End Sub
    Public Sub New(ByVal iCommand As QDbCommandBase) 'Constructor for workspace-level-Command
        MyBase.New(iCommand)
    End Sub
#End Region 'Constructors - region

    ''' <summary>
    ''' Always hidden but enabled. iForce is ignored and False is passed.
    ''' </summary>
    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        SetVisibility(False, True, False)
    End Sub

End Class
