Imports com.sap.bi.et.QueryDesigner
Imports Xunit

' Job 3, the check and its messages; a part of LifeCycleTests, whose helpers (Open, Execute,
' Checked) it uses.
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

End Class
