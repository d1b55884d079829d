''' <summary>
''' Command registered as "SelectExceptionRestriction" (text key "508") that forwards a
''' caller-supplied key to the exception behind each selected view. Both constructors start Key as
''' Nothing, so it has to be assigned before the command runs. With no view list in the current
''' command context it logs a debug failure and returns False. Each view's model object is cast to
''' QDbException and given SelectCellRestriction(Key); Key is then reset to Nothing, so only the
''' first view gets the real key, and Changed is set to False before returning True.
''' </summary>
Friend Class QDbCommandSelectExceptionRestriction

    Inherits QDbCommandBase


    Private mKey As String

    Public Property Key() As String
        Get
            Return mKey
        End Get
        Set(ByVal Value As String)
            mKey = Value
        End Set
    End Property

    '*****************************************************
    '* Name: Init
    '*****************************************************

    Protected Overrides Sub Init()
        Init("SelectExceptionRestriction", -1, "508", "Select characteristic restriction")
    End Sub

    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        pContextChangedForce = True
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
        mKey = Nothing
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
        mKey = Nothing
    End Sub

    '*****************************************************
    '* Name: Execute
    '*****************************************************

    Protected Overrides Function ExecuteCommand() As Boolean
        Dim lSuccess As Boolean = True
        Dim lException As QDbException
        Dim lView As QDbViewNode

        If CurrentCommandContext.Views Is Nothing Then
            com.sap.bi.et.common.appl.Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod() & " no views in commandcontext")
            Return False
        End If

        For Each lView In CurrentCommandContext.Views
            lException = CType(lView.ModelObject, QDbException)

            lException.SelectCellRestriction(Key)
            Key = Nothing
            lException.Changed = False
        Next

        Return lSuccess
    End Function

End Class
