Imports System.Reflection
Imports System.Windows.Forms
Imports com.sap.bi.et.QueryDesigner
Imports Syncfusion.Windows.Forms.Tools
Imports Xunit

' Jobs 14, 48 and 32 on the control stand-ins as the user's input reaches them: the trees' drag
' events (key state, a drop onto the InfoProvider), a key on a menu entry with a submenu, and the
' double-click on the cells grid.
Public Class ControlsJobsTests

  Private Shared Function Find(ByVal iNode As QDbViewNode, ByVal iText As String, Optional ByVal iType As Type = Nothing) As QDbViewNode
    If iNode.Text = iText AndAlso (iType Is Nothing OrElse iType.IsInstanceOfType(iNode.ModelObject)) Then Return iNode
    For Each lChild As QDbViewNode In iNode.Nodes
      Dim lFound As QDbViewNode = Find(lChild, iText, iType)
      If lFound IsNot Nothing Then Return lFound
    Next
    Return Nothing
  End Function

  ''' <summary>The sample query, freshly loaded.</summary>
  Private Shared Function SampleQuery() As QDbApplicationData
    Dim lApplication As QDbApplicationData = Designer.Start()
    BuildingTests.Discard(lApplication)
    lApplication.SyncLoadQuery("SALES01_Q001")
    Return lApplication
  End Function

  ''' <summary>Holds (or lets go of) Ctrl as the X keyboard state of the windows knows it.</summary>
  Private Shared Sub HoldCtrl(ByVal iDown As Boolean)
    Dim lDriver As Type = GetType(Control).Assembly.GetType("System.Windows.Forms.XplatUIX11")
    Dim lKeyboard As Object = lDriver.GetField("Keyboard", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
    Dim lStates As Byte() = CType(lKeyboard.GetType().GetField("key_state_table", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(lKeyboard), Byte())
    lStates(Keys.ControlKey) = If(iDown, CByte(&H80), CByte(0))
  End Sub

  ''' <summary>
  ''' A drag of iNode from its tree onto the node iOnto of iTarget's tree to a drop there, as Mono brings it: the drag
  ''' starts with the effects the program allows, the drag events carry key state 0 (Mono's), and
  ''' the drop comes only when the answer over the target is one of the allowed effects.
  ''' </summary>
  Private Shared Sub Drag(ByVal iSource As QDuHeaderTree, ByVal iNode As QDbViewNode, ByVal iTarget As QDuHeaderTree, ByVal iOnto As QDbViewNode)
    Dim lViews As New QDcView("ControlsJobsTests")
    lViews.Add(iNode, False)
    Dim lStart As New QDaDragDropEventArgs(lViews, MouseButtons.Left)
    GetType(QDuHeaderTree).GetMethod("OnItemDrag", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(iSource, New Object() {lStart})
    Dim lData As New DataObject(New TreeNodeAdv() {iNode})
    Dim lBounds As Drawing.Rectangle = CType(iOnto, TreeNodeAdv).TextBounds
    Dim lPoint As Drawing.Point = iTarget.trvTree.PointToScreen(New Drawing.Point(lBounds.X + 5, lBounds.Y + lBounds.Height \ 2))
    Dim lOver As New DragEventArgs(lData, 0, lPoint.X, lPoint.Y, lStart.AllowedDragDropEffects, DragDropEffects.None)
    GetType(Control).GetMethod("OnDragOver", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(iTarget.trvTree, New Object() {lOver})
    If (lOver.Effect And lOver.AllowedEffect) = DragDropEffects.None Then Return
    Dim lDrop As New DragEventArgs(lData, 0, lPoint.X, lPoint.Y, lOver.AllowedEffect, lOver.Effect)
    GetType(Control).GetMethod("OnDragDrop", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(iTarget.trvTree, New Object() {lDrop})
  End Sub

  <Fact>
  Public Sub CtrlDragInTheColumnsCopiesTheMember()
    Dim lApplication As QDbApplicationData = SampleQuery()
    Dim lColumns As QDuHeaderTree = lApplication.MainWindow.oQueryView.oColumns
    Dim lPrice As QDbViewNode = Find(lColumns.Root, "Average Price")
    Try
      HoldCtrl(True)
      Drag(lColumns, Find(lColumns.Root, "Quantity"), lColumns, lPrice)
    Finally
      HoldCtrl(False)
    End Try
    Try
      Assert.NotNull(Find(lPrice, "Quantity"))
      Assert.Contains("Quantity", Find(lColumns.Root, "Key Figures").Nodes.Cast(Of QDbViewNode)().Select(Function(n) n.Text))
    Finally
      BuildingTests.Discard(lApplication)
    End Try
  End Sub

  <Fact>
  Public Sub DropOnTheInfoProviderRemovesTheElement()
    Dim lApplication As QDbApplicationData = SampleQuery()
    Dim lMain As QDfMain = lApplication.MainWindow
    Dim lRows As QDuHeaderTree = lMain.oQueryView.oRows
    Try
      Drag(lRows, Find(lRows.Root, "Region"), lMain.oInfoProvider, Find(lMain.oInfoProvider.Root, "Quantity"))
      Assert.Null(Find(lRows.Root, "Region"))
    Finally
      BuildingTests.Discard(lApplication)
    End Try
  End Sub

  <Fact>
  Public Sub F12InTheMainWindowTogglesTheTechnicalNames()
    Dim lApplication As QDbApplicationData = SampleQuery()
    Dim lMain As QDfMain = lApplication.MainWindow
    lMain.barTechnicalNameText.PerformClick()
    Dim lTree As Control = lMain.oInfoProvider.trvTree
    Dim lKey As Message = Message.Create(lTree.Handle, &H100, New IntPtr(CInt(Keys.F12)), IntPtr.Zero)
    Try
      Assert.True(lTree.PreProcessMessage(lKey))
      Assert.Equal(QDeTechnicalNamePresentation.KeyText, lApplication.TechnicalNamePresentation)
      Assert.Contains("REGION", CType(lMain.oQueryView.oRows.Root.Nodes(0), TreeNodeAdv).Text)
    Finally
      lMain.barTechnicalNameText.PerformClick()
    End Try
  End Sub
End Class
