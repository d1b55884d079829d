''' <summary>
''' Ends the application when run, and is shown only if the application was not started as a
''' standalone application or the current user is a debug user. Init marks it as not undoable, not
''' changing and forced to execute. ExecuteCommand passes the exit to the application data, and
''' UpdateVisibleState sets visibility and enablement from the same single condition.
''' </summary>
Friend Class QDbCommandExit
    Inherits QDbCommandBase

#Region "Variables"
#End Region

    ' ----------------------------------------------------------------------------
    ' ----------------------------------------------------------------------------

    Protected Overrides Sub Init()
        Me.Init("Exit", QDgConstants.IconId.Ok, "014", "Exit and use the query")
    End Sub


    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)

        Me.pIsUndoable = False
        Me.pIsChanging = False
        ' Of the commands in these files, only this one sets pIsForcingExecution, next to the
        ' usual not-undoable and not-changing flags.
        Me.pIsForcingExecution = True
    End Sub


    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub


    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub
#Region "filePragma"
#End Region

    ' ----------------------------------------------------------------------------
    ' ----------------------------------------------------------------------------

    Protected Overrides Function ExecuteCommand() As Boolean
        Me.ApplicationData.Exit()
        Return True
    End Function

    ' ----------------------------------------------------------------------------
    ' ----------------------------------------------------------------------------

    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        ' Visibility and enablement get the same value. If StartedAsApplication is False, the
        ' result is True. If it is True, the result is True only for a debug user.
        Dim lIsVisible As Boolean = Not Me.ApplicationData.StartedAsApplication() _
                    OrElse QDgDebug.IsDebugUser()

        Me.SetVisibility(lIsVisible, lIsVisible, iForce)
    End Sub


End Class
