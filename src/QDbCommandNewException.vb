''' <summary>
''' QDbCommandNewException: Create a new exception and return it as the new context model
''' </summary>
Friend Class QDbCommandNewException
    Inherits QDbCommandNewBase

    Protected Overrides Sub Init()
        Init("NewException", -1, "472", "New exception")
    End Sub

    Protected Overrides Overloads Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        ' Creation is not recorded for undo, and the flags are assigned after MyBase.Init so they
        ' override it.
        pIsUndoable = False
        pIsContextDependent = True
        pIsThreaded = False
        pContextChangedForce = True
    End Sub

    ''' <summary>
    ''' Set the Return Value of ExecuteCommand to TRUE only if the QDbException is created.
    ''' </summary>
    ''' <returns>True if the exception is created.</returns>
    ''' <remarks></remarks>
    Protected Overrides Function ExecuteCommand() As Boolean

        ' The context must have a first view holding a QDbElement; otherwise this line throws.
        Dim lLastElement As QDbElement = CType(CurrentCommandContext.FirstView.ModelObject, QDbElement)
        Dim lParentArea As QDbArea
        Dim lException As QDbException
        Dim lExecuted As Boolean = False

        Dim lAreaType As QDeAreaType = CurrentCommandContext.AreaType
        lParentArea = lLastElement.ParentArea(lAreaType)
        ' Without a parent area for the current area type, nothing is created and False is
        ' returned.
        If Not lParentArea Is Nothing Then
            Dim lPosition As Integer = lParentArea.UsingIndexOf(lLastElement) + 1
            ' The exception is created on the current query. A Nothing result leaves lExecuted
            ' False.
            lException = CurrentQuery.ExceptionCreate()
            If Not (lException Is Nothing) Then
                ' The new exception opens for editing in the current area on the next refresh and
                ' becomes the new context model.
                lException.EditOnNextRefresh = lAreaType
                pNewContextModel = lException
                lExecuted = True
            End If
        End If

        Return lExecuted

    End Function

    Sub New(ByVal iApplicationData As QDbApplicationData)

        MyBase.New(iApplicationData)

    End Sub

    Sub New(ByVal iCommand As QDbCommandBase)

        MyBase.New(iCommand)

    End Sub

End Class
