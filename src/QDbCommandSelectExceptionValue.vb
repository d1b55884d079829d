Imports com.sap.bi.et.common.appl

''' <summary>
''' QDbCommandSelectExceptionValue: Select the value for the exception definition
''' </summary>
Friend Class QDbCommandSelectExceptionValue
    Inherits QDbCommandBase

    Protected Overrides Sub Init()
        Init("SelectExceptionValue", -1, "505", "Select exception alert")
    End Sub

    Protected Overrides Overloads Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        ' Assigned after MyBase.Init, so it overrides the base setting.
        pContextChangedForce = True
    End Sub

    ''' <summary>
    ''' Holds the origin of the selection command: a click on the cell or a ply selection
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Key() As String
        Get
            Return mKey
        End Get
        Set(ByVal Value As String)
            mKey = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing by default. ExecuteCommand clears it again, so each execution needs a fresh Key.
    ''' </summary>
    Private mKey As String = Nothing

    ''' <summary>
    ''' Loops over all cells of the exception and calls cell.SelectExceptionValue.
    ''' </summary>
    ''' <returns>Command is executed if the context holds views.</returns>
    ''' <remarks>
    ''' </remarks>
    Protected Overrides Function ExecuteCommand() As Boolean

        Dim lExecuted As Boolean = True

        ' Only a missing collection logs a debug failure and returns False. An empty collection
        ' returns True and changes nothing.
        If CurrentCommandContext.Views Is Nothing Then
            Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod() & " no views in commandcontext", "")
            lExecuted = False
        Else
            For Each lView As QDbViewNode In CurrentCommandContext.Views
                Dim lException As QDbException = CType(lView.ModelObject, QDbException)
                ' Only the first view receives the caller's Key. Every later view is called with
                ' Nothing.
                lException.SelectExceptionValue(Key)
                Key = Nothing ' Do not repeat this command for other cells
                lException.Changed(False) = True
            Next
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
