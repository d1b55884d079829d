''' <summary>
''' Command to create a new cell reference
''' </summary>
''' <remarks></remarks>
Friend Class QDbCommandNewReference
    Inherits QDbCommandNewBase

    ''' <summary>
    ''' Gives the command its name, text key and default text; the overload below then sets its
    ''' context flags.
    ''' </summary>
    Protected Overrides Sub Init()
        Init("NewReference", -1, "241", "New reference")
    End Sub

    ''' <summary>
    ''' Init for derived classes
    ''' </summary>
    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        ' Sets the base flags that make the command follow the current context and force a context
        ' change after it runs.
        pContextChangedForce = True
        pIsContextDependent = True
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

    ''' <summary>
    ''' Works only when the first selected view shows an area cell. Returning Nothing from a Boolean
    ''' function yields False, so any other selection leaves the model unchanged.
    ''' </summary>
    Protected Overrides Function ExecuteCommand() As Boolean

        Dim lView As IQDView
        Dim lViewCellRoot As QDbViewCellRoot
        Dim lDisplayObject As QDbElement
        Dim lCR As QDbCellReference
        Const LC_PROCNAME As String = "ExecuteCommand"

        lView = CurrentCommandContext.FirstView
        lDisplayObject = lView.ModelObject

        If TypeOf lDisplayObject Is QDbAreaCell Then

            ' The reference takes both coordinates from the cell view before it is registered with
            ' the cell through UsingAdd.
            lCR = New QDbCellReference()
            lViewCellRoot = lView
            lCR.Coordinate1 = lViewCellRoot.RowSource     'Set ColumnCharacteristic
            lCR.Coordinate2 = lViewCellRoot.ColumnSource  'Set RowCharacteristic
            lDisplayObject.UsingAdd(lCR)
            lCR.FocusOnNextRefresh = CurrentCommandContext.AreaType
            ' Makes the new reference the context model, so it becomes the focus after the
            ' command.
            pNewContextModel = lCR
            lCR.SwitchValueUpdate()
            Return True

        Else
            Return Nothing
        End If
    End Function
End Class
