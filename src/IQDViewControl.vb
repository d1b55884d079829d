''' <summary>
''' A control that shows views (a tree or a grid) and reports what the user does with its items.
''' </summary>
Friend Interface IQDViewControl

    Event ItemDoubleClick(ByVal iSender As Object, ByVal iE As EventArgs)
    Event ItemSelectionChanged(ByVal iSender As Object, ByVal iE As EventArgs)
    Event ItemDrag(ByVal iSender As Object, ByVal iE As QDaDragDropEventArgs)
    Event ItemDragOver(ByVal iSender As Object, ByVal iE As QDaDragDropEventArgs)
    Event ItemDragDrop(ByVal iSender As Object, ByVal iE As QDaDragDropEventArgs)
    Event ItemBeforeEdit(ByVal iSender As Object, ByVal iE As QDaItemEditEventArgs)
    Event ItemTextChanged(ByVal iSender As Object, ByVal iE As QDaItemEditEventArgs)
    Event ItemTextValidate(ByVal iSender As Object, ByVal iE As QDaItemEditEventArgs)
    Event ItemAfterEdit(ByVal iSender As Object, ByVal iE As QDaItemEditEventArgs)

    ReadOnly Property Root() As IQDView
    Property SelectedViews() As ArrayList
    Function SelectedViewNodes(ByVal iIsDragDrop As Boolean) As QDcView
    Function EnsureVisible(ByVal iViews As QDcView) As Boolean
    Function Focused() As Boolean
    ReadOnly Property DisplayContext() As QDbDisplayContext

End Interface
