''' <summary>
''' View command for the filter pane, always visible and enabled.
''' </summary>
Friend Class QDbCommandViewFilter
    Inherits QDbCommandViewBase


    Protected Overrides Sub Init()
        Init("ViewFilter", QDgConstants.IconId.Filter, "017", "Filter")
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

    ''' <summary>
    ''' Init receives no area type, so matching relies on this override, which accepts all three
    ''' filter areas.
    ''' </summary>
    Default Public Overrides ReadOnly Property IsAreaType(ByVal iAreaType As QDeAreaType) As Boolean
        Get
            Return iAreaType = QDeAreaType.Filter OrElse iAreaType = QDeAreaType.FilterSpace OrElse iAreaType = QDeAreaType.FilterState
        End Get
    End Property

    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        SetVisibility(True, True, iForce)
    End Sub

End Class
