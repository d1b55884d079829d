''' <summary>
''' Command registered as "NewConditionLine" with text key "463" and default text "New"; its Init
''' sets pContextChangedForce. Execution needs a view list in the current command context, otherwise
''' it logs a debug failure and returns False. Each view's model object is cast to QDbCondition and
''' asked to create a new condition line; unlike the add and remove commands it leaves the Changed
''' flag untouched, and it returns True after the loop.
''' </summary>
Friend Class QDbCommandNewConditionLine

    Inherits QDbCommandBase


    '*****************************************************
    '* Name: Init
    '*****************************************************

    Protected Overrides Sub Init()
        Init("NewConditionLine", -1, "463", "New")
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

            lCondition.NewConditionLine()
        Next

        Return lSuccess

    End Function

End Class
