''' <summary>
''' Command registered as "RemoveConditionLine" with text key "011" and default text "Delete",
''' setting pContextChangedForce in Init. Without a view list in the current command context it logs
''' a debug failure and returns False. Otherwise it removes a condition line from each view's
''' QDbCondition model object, sets Changed to True on that condition, and returns True.
''' </summary>
Friend Class QDbCommandRemoveConditionLine

    Inherits QDbCommandBase


    '*****************************************************
    '* Name: Init
    '*****************************************************

    Protected Overrides Sub Init()
        Init("RemoveConditionLine", -1, "011", "Delete")
    End Sub

    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)

        pContextChangedForce = True
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

    Protected Overrides Function ExecuteCommand() As Boolean
        Dim lSuccess As Boolean = True
        Dim lCondition As QDbCondition
        Dim lView As QDbViewNode

        If CurrentCommandContext.Views Is Nothing Then
            com.sap.bi.et.common.appl.Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod() & " no views in commandcontext")
            Return False
        End If

        For Each lView In CurrentCommandContext.Views
            lCondition = CType(lView.ModelObject, QDbCondition)

            lCondition.RemoveConditionLine()
            lCondition.Changed = True
        Next

        Return lSuccess
    End Function

End Class
