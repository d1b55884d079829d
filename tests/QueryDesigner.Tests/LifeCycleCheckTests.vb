Imports com.sap.bi.et.QueryDesigner
Imports Xunit

' Pending: in the whole suite these wait in vain for the background check (a check still running
' from an earlier test is aborted by the next and the new one is not started); alone they pass.
' Jobs 3 and 50; a part of LifeCycleTests, whose helpers (Open, Execute, Settle, Checked, ViewOf) they use.
Partial Public Class LifeCycleTests

  ' Job 3
  <Fact>
  Public Sub CheckOpensTheMessagesAndFindsNoErrorInTheSampleQuery()
    Settle()
    Dim lData As QDbApplicationData = Open()
    Dim lBefore As QDcMessage = QDbMessageManager.MessageList
    Checked(lBefore)
    lBefore = QDbMessageManager.MessageList
    lData.MainCommandManager.DoViewCommand(QDeAreaType.Message, QDeViewOpenMode.Close)
    Execute(lData, "Check")
    Dim lMessages As List(Of QDbMessage) = Checked(lBefore)

    Assert.True(lData.MainWindow.ViewControlClosable(lData.MainWindow.oMessageList))
    Assert.DoesNotContain(lMessages, Function(iMessage) iMessage.MessageType = QDeMessageType.Error)
  End Sub

  ' Job 50: a message selected in the Messages pane leads to its element
  <Fact>
  Public Sub MessageNavigateSelectsTheMessagesElement()
    Settle()
    Dim lData As QDbApplicationData = Open()
    Dim lMessage As QDbMessage = Checked(QDbMessageManager.MessageList).First(Function(iMessage) iMessage.Number = 54)
    Dim lViews As New QDcView("")
    lViews.Add(ViewOf(CType(lData.MainWindow.oMessageList.Root, QDbViewNode), lMessage))
    lData.MainCommandManager.CalculateContext(lViews, QDeAreaType.Message)
    Execute(lData, "MessageNavigate")

    Assert.Same(lData.Query, lData.MainCommandManager.CurrentCommandContext.View.ModelObject)
  End Sub

End Class
