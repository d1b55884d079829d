Imports com.sap.bi.et.QueryDesigner
Imports Xunit

' The main window's menus reach their commands: a click on View > Messages goes through the
' menu manager, the window's event dispatcher and the command manager to the view command,
' which shows or hides the Messages pane.
Public Class MainWindowTests

  <Fact>
  Public Sub ViewMessagesClickTogglesTheMessagesPaneThroughTheDispatcher()
    Dim lData As QDbApplicationData = Designer.Start()
    Dim lWindow As QDfMain = lData.MainWindow
    Assert.Same(lWindow.oEventDispatcher, lWindow.EventDispatcher)
    Dim lShown As Boolean = lWindow.ViewControlClosable(lWindow.oMessageList)

    lWindow.barViewMessages.PerformClick()
    Assert.Equal(Not lShown, lWindow.ViewControlClosable(lWindow.oMessageList))
    Assert.Equal(Not lShown, lWindow.barViewMessages.Checked)

    lWindow.barViewMessages.PerformClick()
    Assert.Equal(lShown, lWindow.ViewControlClosable(lWindow.oMessageList))
  End Sub
End Class
