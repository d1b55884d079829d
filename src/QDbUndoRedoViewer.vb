' Mirrors an undo history and a redo history onto two toolbar drop-down buttons, each taking its
' first child item as a list of captions, and turns clicks on them into UndoClicked and
' RedoClicked events. A plain button click is forwarded as a list click at index 0, so listeners
' handle both through one event. The Add, Remove and Clear methods do nothing unless the
' constructor found both buttons and both lists.
Imports System.Windows.Forms

Class QDbUndoRedoViewer

    ''' <summary>
    ''' Built with the private constructor, so mInitialized stays False and every Add, Remove and
    ''' Clear call on this instance returns at once.
    ''' </summary>
    Public Shared Empty As New QDbUndoRedoViewer

    Private WithEvents mUndoButton As QDiParentBarItem
    Private WithEvents mUndoList As Syncfusion.Windows.Forms.Tools.XPMenus.ListBarItem

    Private WithEvents mRedoButton As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
    Private WithEvents mRedoList As Syncfusion.Windows.Forms.Tools.XPMenus.ListBarItem

    Private mInitialized As Boolean

    Public Event UndoClicked(ByVal iSender As Object, ByVal iE As Syncfusion.Windows.Forms.Tools.XPMenus.ListBarItemClickedEventArgs)
    Public Event RedoClicked(ByVal iSender As Object, ByVal iE As Syncfusion.Windows.Forms.Tools.XPMenus.ListBarItemClickedEventArgs)

    Private Sub UndoButtonHandler(ByVal sender As Object, ByVal e As System.EventArgs) Handles mUndoButton.Click
        ' Treats a bare button click as choosing the newest entry, index 0, because captions are
        ' always inserted at the front.
        UndoListHandler(sender, New Syncfusion.Windows.Forms.Tools.XPMenus.ListBarItemClickedEventArgs(0))
    End Sub

    Private Sub UndoListHandler(ByVal sender As Object, ByVal e As System.EventArgs) Handles mUndoList.Click
        ' The cast expects the list to pass ListBarItemClickedEventArgs, which is why the button
        ' handler builds one.
        RaiseEvent UndoClicked(sender, CType(e, Syncfusion.Windows.Forms.Tools.XPMenus.ListBarItemClickedEventArgs))
    End Sub

    Private Sub RedoButtonHandler(ByVal sender As Object, ByVal e As System.EventArgs) Handles mRedoButton.Click
        RedoListHandler(sender, New Syncfusion.Windows.Forms.Tools.XPMenus.ListBarItemClickedEventArgs(0))
    End Sub

    Private Sub RedoListHandler(ByVal sender As Object, ByVal e As System.EventArgs) Handles mRedoList.Click
        RaiseEvent RedoClicked(sender, CType(e, Syncfusion.Windows.Forms.Tools.XPMenus.ListBarItemClickedEventArgs))
    End Sub

    Private Sub New()
        mInitialized = False
    End Sub

    Public Sub New(ByVal iUndoButton As QDiParentBarItem, ByVal iRedoButton As QDiParentBarItem)

        mUndoButton = iUndoButton
        ' The button's first child item is taken as its history list.
        If Not iUndoButton Is Nothing Then mUndoList = CType(iUndoButton.Items(0), Syncfusion.Windows.Forms.Tools.XPMenus.ListBarItem)
        mRedoButton = iRedoButton
        If Not iRedoButton Is Nothing Then mRedoList = CType(iRedoButton.Items(0), Syncfusion.Windows.Forms.Tools.XPMenus.ListBarItem)

        ' If any button or list is missing, the viewer stays inert.
        mInitialized = Not (mUndoButton Is Nothing OrElse mUndoList Is Nothing OrElse mRedoButton Is Nothing OrElse mRedoList Is Nothing)
        ' Only debug users get visible, enabled buttons here, although UndoAdd and RedoAdd later
        ' set Enabled to True without checking this flag.
        Dim lIsDebugUser As Boolean = QDgDebug.IsDebugUser()
        If Not mUndoButton Is Nothing Then
            mUndoButton.Visible = lIsDebugUser
            mUndoButton.Enabled = lIsDebugUser
        End If
        If Not mRedoButton Is Nothing Then
            mRedoButton.Visible = lIsDebugUser
            mRedoButton.Enabled = lIsDebugUser
        End If
    End Sub

    Public Sub UndoAdd(ByVal iText As String)
        If Not mInitialized Then Return
        With mUndoList.ChildCaptions
            .Insert(0, iText)
            mUndoButton.Enabled = True

            ' Caps the undo history at 20 captions by dropping the oldest, last one: the 21st
            ' insert removes the caption at index 20.
            If .Count > 20 Then
                .RemoveAt(.Count - 1)
            End If
        End With
    End Sub

    Public Sub UndoRemove()
        If Not mInitialized Then Return
        With mUndoList.ChildCaptions
            ' Precondition: the list holds at least one caption; the newest one is removed.
            .RemoveAt(0)
            mUndoButton.Enabled = .Count > 0
        End With
    End Sub

    Public Sub UndoClear()
        If Not mInitialized Then Return
        With mUndoList.ChildCaptions
            .Clear()
            mUndoButton.Enabled = False
        End With
    End Sub

    Public Sub RedoAdd(ByVal iText As String)
        If Not mInitialized Then Return
        With mRedoList.ChildCaptions
            ' Unlike the undo list, the redo list has no length cap.
            .Insert(0, iText)
            mRedoButton.Enabled = True
        End With
    End Sub

    Public Sub RedoRemove()
        If Not mInitialized Then Return
        With mRedoList.ChildCaptions
            .RemoveAt(0)
            mRedoButton.Enabled = .Count > 0
        End With
    End Sub

    Public Sub RedoClear()
        If Not mInitialized Then Return
        With mRedoList.ChildCaptions
            .Clear()
            mRedoButton.Enabled = False
        End With
    End Sub

End Class
