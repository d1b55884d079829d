Imports System.IO
Imports System.Windows.Forms
Imports Syncfusion.Windows.Forms.Tools
Imports com.sap.bi.et.QueryDesigner
Imports Xunit

' Jobs 9 and 56 hand a URL or a file to the desktop's URL handler (xdg-open, here a script on PATH
' that records what it gets); job 50 navigates from a message; job 49 shows the where-used list.
Public Class HandoverTests

  ''' <summary>The started designer with its sample query selected.</summary>
  Private Shared Function Open() As QDbApplicationData
    Dim lData As QDbApplicationData = Designer.Start()
    lData.MainCommandManager.CalculateContext(lData.Query)
    Return lData
  End Function

  ''' <summary>Runs the registered command, as a click on its menu item does.</summary>
  Private Shared Sub Execute(ByVal iData As QDbApplicationData, ByVal iCommand As String)
    iData.MainCommandManager.DoExecuteCommand(QDbApplicationData.Commands()(iCommand))
  End Sub

  ''' <summary>The node of the tree whose model object fits iFits (depth first), or Nothing.</summary>
  Private Shared Function FindNode(ByVal iNodes As TreeNodeAdvCollection, ByVal iFits As Func(Of Object, Boolean)) As QDbViewNode
    For Each lNode As TreeNodeAdv In iNodes
      Dim lView As QDbViewNode = TryCast(lNode, QDbViewNode)
      If lView IsNot Nothing AndAlso iFits(lView.ModelObject) Then Return lView
      Dim lFound As QDbViewNode = FindNode(lNode.Nodes, iFits)
      If lFound IsNot Nothing Then Return lFound
    Next
    Return Nothing
  End Function

  ' Job 9
  <Fact>
  Public Sub PublishInBroadcasterHandsTheBroadcasterUrlToTheUrlHandler()
    Dim lData As QDbApplicationData = Open()

    Assert.Contains("/broadcast?type=RELERUNDocument&name=SALES01_Q001", Designer.Handed(Sub() Execute(lData, "PublishInBroadcaster")))
  End Sub

  ' Job 56: the bw folder under the temp path need not exist
  <Fact>
  Public Sub IpOutputWritesTheDebugOutputAndOpensIt()
    Dim lData As QDbApplicationData = Open()
    Dim lFolder As String = Path.Combine(Path.GetTempPath(), "bw")
    If Directory.Exists(lFolder) Then Directory.Delete(lFolder, True)

    Dim lHanded As String = Designer.Handed(Sub() Execute(lData, "IpOutput"))

    Dim lFile As String = Path.Combine(lFolder, "DebugOutput.txt")
    Assert.Contains("InfoProvider: SALES01", File.ReadAllText(lFile))
    Assert.Equal(lFile, lHanded.Trim())
  End Sub

  ' Job 50: Navigate in the context menu of a message selects the message's element
  <Fact>
  Public Sub MessageNavigateSelectsTheMessagesElement()
    Dim lData As QDbApplicationData = Open()
    Dim lMessageList As QDuHeaderTree = lData.MainWindow.oMessageList
    ' The check puts its messages into the list, then the window shows them.
    Execute(lData, "Check")
    Dim lUntil As DateTime = DateTime.Now.AddSeconds(10)
    While Not QDbMessageManager.MessageList.Cast(Of QDbMessage).Any(Function(iMessage) iMessage.ModelObject Is lData.Query) AndAlso DateTime.Now < lUntil
      Application.DoEvents()
      Threading.Thread.Sleep(50)
    End While
    lUntil = DateTime.Now.AddSeconds(1)
    While DateTime.Now < lUntil
      Application.DoEvents()
      Threading.Thread.Sleep(50)
    End While
    Dim lNode As QDbViewNode = FindNode(lMessageList.Nodes, Function(iModel) TypeOf iModel Is QDbMessage AndAlso CType(iModel, QDbMessage).ModelObject Is lData.Query)
    Assert.NotNull(lNode)

    lMessageList.SelectedNode = lNode
    Dim lNavigate As XPMenus.BarItem = CType(lData.MainWindow.PopupMenu.ParentBarItem.Items, ArrayList).Cast(Of XPMenus.BarItem).Single(Function(iItem) iItem.ID = "MessageNavigate")
    Assert.True(lNavigate.Enabled AndAlso lNavigate.Visible)
    lNavigate.PerformClick()

    Assert.Same(lData.Query, lData.MainCommandManager.CurrentCommandContext.View.ModelObject)
  End Sub

  ' Job 49: the "... is used in" node of the other queries is shown collapsed until it has loaded
  <Fact>
  Public Sub WhereUsedShowsTheUnloadedExternalNodeCollapsed()
    Dim lData As QDbApplicationData = Open()
    Execute(lData, "WhereUsedQuery")

    Dim lUsedIn As QDbViewNode = FindNode(lData.MainWindow.oWhereUsed.Nodes, Function(iModel) TypeOf iModel Is QDbWhereUsedInfo AndAlso CType(iModel, QDbWhereUsedInfo).Type = QDeWhereUsedType.UsedNodeExternal)
    Assert.False(CType(lUsedIn.ModelObject, QDbWhereUsedInfo).Loaded)
    Assert.False(lUsedIn.Expanded)
  End Sub

End Class
