Imports com.sap.bi.et.QueryDesigner
Imports Xunit

' Job 3, the check and its messages (also after a refused name); a part of
' LifeCycleTests, whose helpers (Open, Execute, Checked) it uses.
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

  ' The check after a change lists a refused technical name's message anew; its
  ' pooled node moves into the new list's tree (it stayed under the disposed one, and Mono's paint failed).
  <Fact>
  Public Sub TheCheckAfterARefusedNameShowsItsMessageInTheMessagesPane()
    Dim lData As QDbApplicationData = Open()
    BuildingTests.Discard(lData)
    lData.SyncLoadInfoProvider("SALES01")
    Execute(lData, "PropertiesQuery")
    ' The user types the name into the Query page and leaves the field with Tab.
    Dim lName As QDuPropItemTextBoxEdit = lData.MainWindow.oProperties.oPropQuery.oTextBoxTechnicalName
    lName.EditText = "LC BAD!"
    lName.GetType().GetMethod("_OnLeave", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lName, {EventArgs.Empty})
    ' The check after the page's change merges the refusal into the list.
    Dim lUntil As DateTime = DateTime.Now.AddSeconds(10)
    While QDbMessageManager.ServerErrorsFetched AndAlso DateTime.Now < lUntil
      System.Windows.Forms.Application.DoEvents()
    End While
    Dim lBefore As QDcMessage = QDbMessageManager.MessageList
    ' The check that follows a changing command, such as a drop into Columns.
    QDbMessageManager.CheckQuery(lData.Query, lData.MainWindow, False, False)
    Checked(lData, lBefore)

    Dim lNode As QDbViewNode = BuildingTests.Find(lData.MainWindow.oMessageList.Root, "Error: Technical name LC BAD! is not valid", GetType(QDbMessage))
    Assert.NotNull(lNode)
    Assert.Same(lData.MainWindow.oMessageList.trvTree, lNode.TreeView)
  End Sub

  ' The check thread reads the sheet's structures while the window reads them too.
  <Fact>
  Public Sub TheSheetsStructuresReadOnTheCheckThreadAndInTheWindowAtOnceRaiseNoError()
    Dim lSheet As QDbSheet = Open().Query.Sheet
    Dim lStructures As QDcElement
    Dim lError As Exception = Nothing
    Dim lCheck As New Threading.Thread(Sub()
                                         Try
                                           For i As Integer = 1 To 20000
                                             lStructures = lSheet.Structures
                                           Next
                                         Catch lException As Exception
                                           lError = lException
                                         End Try
                                       End Sub)
    lCheck.Start()
    While lCheck.IsAlive
      lStructures = lSheet.Structures
    End While
    Assert.Null(lError)
  End Sub

End Class
