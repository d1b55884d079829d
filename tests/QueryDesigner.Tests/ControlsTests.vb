Imports com.sap.bi.et.QueryDesigner
Imports Syncfusion.Windows.Forms.Tools.XPMenus
Imports Xunit

' The main window's menu bar (Query / Edit / View / Tools / Help) gets its access keys from
' BExMenuSupport.CreateMnemonic, on the menus of the bar manager.
Public Class ControlsTests

  ''' <summary>
  ''' Creates a top-level menu and registers it in the manager's item collection; the caller must
  ''' still place it on a bar or inside another menu.
  ''' </summary>
  Private Shared Function Menu(ByVal iManager As BarManager, ByVal iText As String) As ParentBarItem
    Dim lItem As New ParentBarItem()
    lItem.Text = iText
    iManager.Items.Add(lItem)
    Return lItem
  End Function

  <Fact>
  Public Sub MainMenuItemsGetDistinctAccessKeysShownInTheMenuBar()
    Using lForm As New System.Windows.Forms.Form()
      Dim lManager As New MainFrameBarManager(lForm)
      Dim lMain As New Bar(lManager, "MainMenu")
      lMain.BarStyle = CType(58, BarStyle)
      lManager.BeginInit()
      lManager.Bars.Add(lMain)
      ' Hidden and already marked; the test expects CreateMnemonic to leave its text as it is.
      Dim lHidden As ParentBarItem = Menu(lManager, "&Context")
      lHidden.Visible = False
      lMain.Items.AddRange(New BarItem() {Menu(lManager, "Query"), Menu(lManager, "&Edit"), Menu(lManager, "Extras"), Menu(lManager, "View"), Menu(lManager, "Help"), lHidden})
      lManager.EndInit()

      BExMenuSupport.CreateMnemonic(lManager)

      Dim lKeys As New List(Of Char)
      For Each lItem As BarItem In lMain.Items
        ' Hidden menus take no part in the check that keys are distinct.
        If Not lItem.Visible Then Continue For
        Dim lAt As Integer = lItem.Text.IndexOf("&"c)
        Assert.True(lAt >= 0 AndAlso lItem.Text.IndexOf("&"c, lAt + 1) < 0, lItem.Text)
        ' Lower-cased, so that "E" and "e" count as the same key.
        lKeys.Add(Char.ToLower(lItem.Text(lAt + 1)))
      Next
      Assert.Equal(lKeys.Count, lKeys.Distinct().Count())
      ' "Extras" cannot take "E", which "&Edit" already holds, so the next letter, "x", is marked.
      Assert.Equal("E&xtras", CType(lMain.Items(2), BarItem).Text)
      Assert.Equal("&Context", lHidden.Text)

      ' The bar's rendered ToolStrip must be the form's main menu strip and show the same texts in
      ' the same order, hidden menu included.
      Dim lStrip As System.Windows.Forms.ToolStrip = lManager.GetBarControl(lMain)
      Assert.Same(lStrip, lForm.MainMenuStrip)
      Assert.Equal(New String() {"&Query", "&Edit", "E&xtras", "&View", "&Help", "&Context"}, _
                   lStrip.Items.Cast(Of System.Windows.Forms.ToolStripItem)().Select(Function(i) i.Text).ToArray())
    End Using
  End Sub

  <Fact>
  Public Sub SubmenuKeysRepeatOnlyAcrossLevelsAndMarkedCaptionsKeepTheirFirstPart()
    Using lForm As New System.Windows.Forms.Form()
      Dim lManager As New MainFrameBarManager(lForm)
      Dim lView As ParentBarItem = Menu(lManager, "View")
      Dim lNames As ParentBarItem = Menu(lManager, "Names")
      Dim lKey As New BarItem()
      ' A caption with the "%/%" marker; the test expects only the part before it to remain,
      ' marked.
      lKey.Text = "ab%/%cd"
      Dim lText As New BarItem()
      lText.Text = "Another"
      lNames.Items.AddRange(New BarItem() {lKey, lText})
      Dim lValues As New BarItem()
      lValues.Text = "Values"
      lView.Items.AddRange(New BarItem() {lNames, lValues})

      ' Started on one menu rather than on the manager: its two entries get keys at one level, and
      ' the Names submenu's entries get keys at the next.
      BExMenuSupport.CreateMnemonic(lView)

      Assert.Equal("&Names", lNames.Text)
      Assert.Equal("&Values", lValues.Text)
      ' the nested list starts over: "a" goes to the first item, the second takes its "n"
      Assert.Equal("&ab", lKey.Text)
      Assert.Equal("A&nother", lText.Text)
    End Using
  End Sub
End Class
