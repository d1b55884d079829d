''' <summary>
''' Command registered as "SelectConditionLine" (text key "465") that passes a caller-supplied key
''' to the condition behind each view. Key starts as Nothing in both constructors, so it must be
''' assigned before execution. Without a view list the command logs a debug failure and returns
''' False. Inside the loop Key is reset to Nothing after each SelectConditionLine call, so with
''' several views only the first receives the key; each condition's Changed flag is then cleared,
''' and the command returns True.
''' </summary>
Friend Class QDbCommandSelectConditionLine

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
        Init("SelectConditionLine", -1, "465", "Select Condition Line")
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

            lCondition.SelectConditionLine(Key)
            Key = Nothing
            lCondition.Changed = False
        Next

        Return lSuccess
    End Function

End Class
