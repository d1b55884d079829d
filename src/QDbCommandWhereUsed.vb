''' <summary>
''' WhereUsed excetuion command
''' </summary>
''' <remarks></remarks>
Friend Class QDbCommandWhereUsed
    Inherits QDbCommandBase

    Protected Overrides Sub Init()
        Init("WhereUsed", QDgConstants.IconId.WhereUsed, "043", "Where used list")
    End Sub

    ''' <summary>
    ''' Init for derived classes
    ''' </summary>
    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        pIsUndoable = False
        pIsContextDependent = True
    End Sub


    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

    ''' <summary>
    ''' Opens the where-used view only when WhereUsed succeeded, so an empty selection opens nothing
    ''' and the command returns False.
    ''' </summary>
    Protected Overrides Function ExecuteCommand() As Boolean
        Dim lResult As Boolean

        lResult = WhereUsed(Views)
        If lResult Then
            CurrentCommandManager.DoViewCommand(QDeAreaType.WhereUsedInfo, QDeViewOpenMode.Open)
        End If
        Return lResult
    End Function


    ''' <summary>
    ''' With no views, returns False and leaves the where-used manager untouched.
    ''' </summary>
    Public Function WhereUsed(ByVal iViews As QDcView) As Boolean
        Dim lView As IQDView
        Dim lResult As Boolean
        Dim lIsReusable As Boolean

        ' The first pass sets the reusable flag as soon as any selected element is reusable or a
        ' structure member, and stops there. For example, with a non-reusable element followed by
        ' a reusable one, the flag ends up True.
        If iViews.Count > 0 Then        'Do Where Used for selected object
            For Each lView In iViews
                If TypeOf lView.ModelObject Is QDbElement Then
                    lIsReusable = CType(lView.ModelObject, QDbElement).Reusable OrElse TypeOf lView.ModelObject Is IQDStructureMember
                    If lIsReusable Then Exit For
                End If
            Next

            ' The manager is set up once with that flag, before any element is added to it.
            QDbWhereUsedManager.InitWhereUsed(lIsReusable)
            For Each lView In iViews
                If TypeOf lView.ModelObject Is QDbElement Then
                    With CType(lView.ModelObject, QDbElement)
                        ' Each element is added twice: to the internal references with False and
                        ' to the external references with True.
                        QDbWhereUsedManager.InternalReferences.AddElementInfo(lView.ModelObject, False)
                        QDbWhereUsedManager.ExternalReferences.AddElementInfo(lView.ModelObject, True)
                    End With
                End If
            Next
            ' Shows the collected results in the main window; lResult becomes True even if no view
            ' held an element.
            QDbWhereUsedManager.Display(MainWindow)
            lResult = True
        End If
        Return lResult
    End Function
End Class
