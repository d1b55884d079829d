''' <summary>
''' View command for the cell editor. IsAreaType accepts any area that AreaIsCell recognises, not
''' only CellNormal.
''' </summary>
Friend Class QDbCommandViewCells
    Inherits QDbCommandViewBase

    Protected Overrides Sub Init()
        Init("ViewCells", QDgConstants.IconId.Cells, "004", "Cells", QDeAreaType.CellNormal)
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

    Default Public Overrides ReadOnly Property IsAreaType(ByVal iAreaType As QDeAreaType) As Boolean
        Get
            Return QDgGlobal.AreaChecks.AreaIsCell(iAreaType)
        End Get
    End Property


    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        If CurrentQuery Is Nothing Then
            MyBase.UpdateVisibleState(iForce)
        Else
            Dim lEnabled As Boolean = Not CurrentQuery.IsInitial
            ' The command is enabled only when the query is not initial and its sheet has exactly
            ' two structures. Without a query, the base rule applies.
            If lEnabled Then lEnabled = CurrentQuery.Sheet.StructureCount = 2
            SetVisibility(True, lEnabled, iForce)
        End If
    End Sub

End Class
