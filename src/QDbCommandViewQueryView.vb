''' <summary>
''' View command for the query view pane, always visible and enabled.
''' </summary>
Friend Class QDbCommandViewQueryView
    Inherits QDbCommandViewBase

    Protected Overrides Sub Init()
        Init("ViewQueryView", QDgConstants.IconId.QueryView, "029", "Query view")
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

    ''' <summary>
    ''' Init receives no area type, so this override makes the sheet, column, row and aggregated
    ''' areas all count as this view.
    ''' </summary>
    Default Public Overrides ReadOnly Property IsAreaType(ByVal iAreaType As QDeAreaType) As Boolean
        Get
            Return iAreaType = QDeAreaType.Sheet OrElse iAreaType = QDeAreaType.Column OrElse iAreaType = QDeAreaType.Row OrElse iAreaType = QDeAreaType.Aggregated
        End Get
    End Property


    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        SetVisibility(True, True, iForce)
    End Sub

End Class
