Imports com.sap.bi.et.QueryDesigner
Imports Xunit

' Jobs 3 and 50, the check and its messages; a part of LifeCycleTests, whose helpers (Open, Execute,
' Checked, ViewOf) they use.
Partial Public Class LifeCycleTests

  ' Job 3
  <Fact>
  Public Sub CheckOpensTheMessagesAndFindsNoErrorInTheSampleQuery()
    Dim lData As QDbApplicationData = Open()
    Dim lBefore As QDcMessage = QDbMessageManager.MessageList
    lData.MainCommandManager.DoViewCommand(QDeAreaType.Message, QDeViewOpenMode.Close)
    Execute(lData, "Check")
    Dim lMessages As List(Of QDbMessage) = Checked(lData, lBefore)

    Assert.True(lData.MainWindow.ViewControlClosable(lData.MainWindow.oMessageList))
    Assert.DoesNotContain(lMessages, Function(iMessage) iMessage.MessageType = QDeMessageType.Error)
  End Sub

  ' Job 50: a message selected in the Messages pane leads to its element
  <Fact>
  Public Sub MessageNavigateSelectsTheMessagesElement()
    Dim lData As QDbApplicationData = Open()
    Dim lBefore As QDcMessage = QDbMessageManager.MessageList
    Execute(lData, "Check")
    Dim lMessage As QDbMessage = Checked(lData, lBefore).First(Function(iMessage) iMessage.Number = 54)
    Dim lViews As New QDcView("")
    lViews.Add(ViewOf(CType(lData.MainWindow.oMessageList.Root, QDbViewNode), lMessage))
    lData.MainCommandManager.CalculateContext(lViews, QDeAreaType.Message)
    Execute(lData, "MessageNavigate")

    Assert.Same(lData.Query, lData.MainCommandManager.CurrentCommandContext.View.ModelObject)
  End Sub

End Class
