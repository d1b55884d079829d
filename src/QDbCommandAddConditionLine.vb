''' <summary>
''' Command registered as "AddConditionLine" with text key "464" and default text "Transfer", whose
''' Init also sets pContextChangedForce. On execution it needs a view list in the current command
''' context; without one it reports a debug failure and returns False. Otherwise every view's model
''' object is cast to QDbCondition, gets a condition line added and is marked changed, and the
''' command returns True.
''' </summary>
Friend Class QDbCommandAddConditionLine

    Inherits QDbCommandBase


    '*****************************************************
    '* Name: Init
    '*****************************************************

    Protected Overrides Sub Init()
        Init("AddConditionLine", -1, "464", "Transfer")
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

    '*****************************************************
    '* Name: Execute
    '*****************************************************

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

            lCondition.AddConditionLine()
            ' Set after AddConditionLine, so the flag ends True for each condition.
            lCondition.Changed = True
        Next

        Return lSuccess

    End Function

End Class
