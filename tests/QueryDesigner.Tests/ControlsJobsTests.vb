Imports System.Reflection
Imports System.Windows.Forms
Imports com.sap.bi.et.QueryDesigner
Imports Syncfusion.Windows.Forms.Tools
Imports Xunit

' Jobs 14, 48 and 32 on the control stand-ins as the user's input reaches them: the trees' drag
' events (key state, a drop onto the InfoProvider), a key on a menu entry with a submenu, and the
' double-click on the cells grid.
Public Class ControlsJobsTests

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

  ' Job 14 on a new query: the drag carries the node pressed, though Mono names the node under the pointer.
  <Fact>
  Public Sub OnANewQueryADragCarriesTheCharacteristicPressedEvenWhenThePointerLeavesItFast()
    Dim lApplication As QDbApplicationData = Designer.Start()
    BuildingTests.Discard(lApplication)
    lApplication.SyncLoadInfoProvider("SALES01")
    Dim lTree As Control = lApplication.MainWindow.oInfoProvider.trvTree
    Dim lRegion As QDbViewNode = BuildingTests.Find(lApplication.MainWindow.oInfoProvider.Root, "Region", GetType(QDbCharacteristic))
    lRegion.Parent.Expanded = True
    Dim lBounds As Drawing.Rectangle = CType(lRegion, TreeNodeAdv).TextBounds
    Dim lWndProc As MethodInfo = GetType(Control).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance)
    ' press on the characteristic, then the first move reported is already a row further down
    lWndProc.Invoke(lTree, New Object() {Message.Create(lTree.Handle, &H201, New IntPtr(1), New IntPtr((lBounds.Y + 4) << 16 Or (lBounds.X + 4)))})
    ' Esc waits in the queue: a drag that starts ends there
    Dim lForms As Reflection.Assembly = GetType(Control).Assembly
    Dim lMsg As Type = lForms.GetType("System.Windows.Forms.Msg")
    lForms.GetType("System.Windows.Forms.XplatUI").GetMethod("PostMessage", BindingFlags.NonPublic Or BindingFlags.Static, Nothing,
      New Type() {GetType(IntPtr), lMsg, GetType(IntPtr), GetType(IntPtr)}, Nothing).Invoke(Nothing,
      New Object() {lTree.Handle, [Enum].ToObject(lMsg, &H100), New IntPtr(27), IntPtr.Zero})
    lWndProc.Invoke(lTree, New Object() {Message.Create(lTree.Handle, &H200, New IntPtr(1), New IntPtr((lBounds.Bottom + 6) << 16 Or (lBounds.X + 4)))})
    lWndProc.Invoke(lTree, New Object() {Message.Create(lTree.Handle, &H202, IntPtr.Zero, New IntPtr((lBounds.Bottom + 6) << 16 Or (lBounds.X + 4)))})
    Assert.Same(lRegion, lApplication.MainCommandManager.Dragboard.FirstView)
  End Sub

  ' Job 14: text dragged from another program over the rows is refused there, without an error.
  <Fact>
  Public Sub TextFromAnotherProgramDraggedOverTheRowsIsRefused()
    Dim lApplication As QDbApplicationData = Designer.Start()
    Dim lRows As QDuHeaderTree = lApplication.MainWindow.oQueryView.oRows
    Dim lBounds As Drawing.Rectangle = CType(BuildingTests.Find(lRows.Root, "Region"), TreeNodeAdv).TextBounds
    Dim lPoint As Drawing.Point = lRows.trvTree.PointToScreen(New Drawing.Point(lBounds.X + 5, lBounds.Y + lBounds.Height \ 2))
    Dim lOver As New DragEventArgs(New DataObject(DataFormats.Text, "Region"), 0, lPoint.X, lPoint.Y, DragDropEffects.Copy, DragDropEffects.None)
    GetType(Control).GetMethod("OnDragOver", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(lRows.trvTree, New Object() {lOver})
    Assert.Equal(DragDropEffects.None, lOver.Effect)
  End Sub

  <Fact>
  Public Sub CtrlDragInTheColumnsCopiesTheMember()
    Dim lApplication As QDbApplicationData = Designer.Start()
    Dim lColumns As QDuHeaderTree = lApplication.MainWindow.oQueryView.oColumns
    Dim lPrice As QDbViewNode = BuildingTests.Find(lColumns.Root, "Average Price")
    Try
      HoldCtrl(True)
      Drag(lColumns, BuildingTests.Find(lColumns.Root, "Quantity"), lColumns, lPrice)
    Finally
      HoldCtrl(False)
    End Try
    Try
      Assert.NotNull(BuildingTests.Find(lPrice, "Quantity"))
      Assert.Contains("Quantity", BuildingTests.Find(lColumns.Root, "Key Figures").Nodes.Cast(Of QDbViewNode)().Select(Function(n) n.Text))
    Finally
      BuildingTests.Discard(lApplication)
    End Try
  End Sub

  <Fact>
  Public Sub DropOnTheInfoProviderRemovesTheElement()
    Dim lApplication As QDbApplicationData = Designer.Start()
    Dim lMain As QDfMain = lApplication.MainWindow
    Dim lRows As QDuHeaderTree = lMain.oQueryView.oRows
    Try
      Drag(lRows, BuildingTests.Find(lRows.Root, "Region"), lMain.oInfoProvider, BuildingTests.Find(lMain.oInfoProvider.Root, "Quantity"))
      Assert.Null(BuildingTests.Find(lRows.Root, "Region"))
    Finally
      BuildingTests.Discard(lApplication)
    End Try
  End Sub

  <Fact>
  Public Sub F12InTheMainWindowTogglesTheTechnicalNames()
    Dim lApplication As QDbApplicationData = Designer.Start()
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

  ''' <summary>Runs the command on one view as its context menu does.</summary>
  Private Shared Sub Run(ByVal iApplication As QDbApplicationData, ByVal iName As String, ByVal iControl As IQDViewControl, ByVal iView As IQDView)
    Dim lViews As New QDcView("ControlsJobsTests")
    lViews.Add(iView, False)
    iApplication.MainCommandManager.DoExecuteCommand(iApplication.MainCommandManager.CommandGet(iName, New QDbCommandContext(iControl.DisplayContext.AreaType, lViews)))
  End Sub

  ''' <summary>A mouse message to the grid inside a cell, as the window system brings it.</summary>
  Private Shared Sub Mouse(ByVal iGrid As QDiGrid, ByVal iMessage As Integer, ByVal iRow As Integer, ByVal iCol As Integer)
    Dim lRow, lCol As Integer
    For lY As Integer = 1 To iGrid.ClientSize.Height Step 3
      For lX As Integer = 1 To iGrid.ClientSize.Width Step 3
        If iGrid.PointToRowCol(New Drawing.Point(lX, lY), lRow, lCol) AndAlso lRow = iRow AndAlso lCol = iCol Then
          Dim lMessage As Message = Message.Create(iGrid.Handle, iMessage, New IntPtr(If(iMessage = &H202, 0, 1)), New IntPtr((lY + 4) << 16 Or (lX + 4)))
          GetType(Control).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(iGrid, New Object() {lMessage})
          Return
        End If
      Next
    Next
    Throw New ArgumentException("no cell " & iRow & "," & iCol)
  End Sub

  <Fact>
  Public Sub AfterADoubleClickOnAFormulaCellASingleClickOpensNoEditor()
    Dim lApplication As QDbApplicationData = Designer.Start()
    Dim lMain As QDfMain = lApplication.MainWindow
    Dim lRows As QDuHeaderTree = lMain.oQueryView.oRows
    Dim lGrid As QDiGrid = lMain.oCell
    Dim lEditors As Integer = 0
    Dim lCancel As Action(Of QDfEditElement) = Sub(iDialog)
                                                  lEditors += 1
                                                  iDialog.oCancel1.PerformClick()
                                                End Sub
    Try
      Run(lApplication, "NewStructure", lRows, lRows.Root)
      Run(lApplication, "NewFormula", lRows, BuildingTests.Find(lRows.Root, "Structure"))
      lMain.barViewCells.PerformClick()
      Mouse(lGrid, &H201, 2, 2)
      Mouse(lGrid, &H202, 2, 2)
      Run(lApplication, "NewFormula", lGrid, CType(lGrid.SelectedViewNodes(False)(0), IQDView))

      ' the double-click: press, release, second press, release (in the editor when it is already open)
      Mouse(lGrid, &H201, 2, 2)
      Mouse(lGrid, &H202, 2, 2)
      WithDialog(lCancel, Sub() Mouse(lGrid, &H203, 2, 2))
      If lEditors = 0 Then WithDialog(lCancel, Sub() Mouse(lGrid, &H202, 2, 2))
      Assert.Equal(1, lEditors)

      WithDialog(lCancel, Sub()
                            Mouse(lGrid, &H201, 2, 3)
                            Mouse(lGrid, &H202, 2, 3)
                          End Sub)
      Assert.Equal(1, lEditors)
    Finally
      BuildingTests.Discard(lApplication)
    End Try
  End Sub
End Class
