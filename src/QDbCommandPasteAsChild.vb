''' <summary>
''' Paste as child sub command
''' </summary>
''' <remarks></remarks>
Friend Class QDbCommandPasteAsChild
    Inherits QDbCommandPaste

    Protected Overrides Sub Init()
        Init("PasteAsChild", -1, "ZXW", "Paste As Child")
    End Sub

    ''' <summary>
    ''' Init for derived classes
    ''' </summary>
    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        ' Sets the paste position to OnItem, which the inherited paste logic uses to place pasted
        ' content on the selected item.
        pRelativePosition = QDeRelativePositions.OnItem
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

    ''' <summary>
    ''' Decides visibility from the first selected view: visible only for a structure member or a
    ''' structure.
    ''' </summary>
    Public Overrides Sub UpdateVisibleState(ByVal iCommandContext As QDbCommandContext)

        Dim lView As IQDView

        ' With no context or no views, Visible keeps its previous value. The base update below
        ' runs in every case and may change the state further.
        If Not iCommandContext Is Nothing AndAlso iCommandContext.ViewsCount > 0 Then
            lView = iCommandContext.FirstView
            Visible = TypeOf (lView.ModelObject) Is IQDStructureMember OrElse
            TypeOf (lView.ModelObject) Is QDbStructure
        End If
        MyBase.UpdateVisibleState(iCommandContext)
    End Sub
End Class
