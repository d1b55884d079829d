Imports System.IO
Imports System.Windows.Forms
Imports com.sap.bi.et.BExOpenSaveServices
Imports com.sap.bi.et.common.BExObjects
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.QueryDesigner
Imports Xunit

' The query's life cycle (new, check, save, save as, save all, delete, preview, publish,
' properties, exit, quit), where-used, documents, options, help, about and tables to HTML,
' each run as its menu item runs it; a timer plays the user in the dialogs.
Partial Public Class LifeCycleTests

  Private Const cQuery As String = "SALES01_Q001"
  ''' <summary>Where the stand-in's System.xml puts this machine's pages.</summary>
  Private Const cDocs As String = "http://localhost:8000/docs/"

  ''' <summary>Runs the registered command on the current selection, as a click on its menu item does.</summary>
  Private Shared Sub Execute(ByVal iData As QDbApplicationData, ByVal iCommand As String)
    iData.MainCommandManager.DoExecuteCommand(QDbApplicationData.Commands()(iCommand))
  End Sub

  ''' <summary>Changes the query's description, as its property page does.</summary>
  Private Shared Sub Describe(ByVal iData As QDbApplicationData, ByVal iText As String)
    iData.Query.Text.Value = iText
    iData.Query.Changed = True
  End Sub

  ''' <summary>The started designer (the sample query loaded) with the query selected.</summary>
  Private Shared Function Open() As QDbApplicationData
    Dim lData As QDbApplicationData = Designer.Start()
    lData.MainCommandManager.CalculateContext(lData.Query)
    Return lData
  End Function

  ''' <summary>The messages once the background check has replaced the list iBefore and the Messages pane shows them (at most 10 s).</summary>
  Private Shared Function Checked(ByVal iData As QDbApplicationData, ByVal iBefore As QDcMessage) As List(Of QDbMessage)
    Dim lUntil As DateTime = DateTime.Now.AddSeconds(10)
    While (QDbMessageManager.MessageList Is iBefore OrElse CType(iData.MainWindow.oMessageList.Root, QDbViewNode).ModelObject IsNot QDbMessageManager.MessageList) AndAlso DateTime.Now < lUntil
      System.Windows.Forms.Application.DoEvents()
      Threading.Thread.Sleep(50)
    End While
    Assert.NotSame(iBefore, QDbMessageManager.MessageList)
    Return QDbMessageManager.MessageList.Cast(Of QDbMessage).ToList()
  End Function

  Private Shared Function StoreFile(ByVal iName As String) As String
    Return Path.Combine(Path.Combine(CType(CommunicationFactory.RZX0, RZX0file).DefaultPath, "Components"), iName & ".xml")
  End Function

  ' Job 1
  <Fact>
  Public Sub NewQueryReplacesTheOpenQueryByANewOneOnTheChosenInfoProvider()
    Dim lData As QDbApplicationData = Open()
    Answering(
      Sub(iForm)
        Dim lDialog As OSOpenDialog = TryCast(iForm, OSOpenDialog)
        If lDialog Is Nothing Then Press(iForm, DialogResult.No) : Return
        lDialog.lvObjects.Items.Cast(Of ListViewItem).First(Function(iItem) iItem.Text = "SALES01").Selected = True
        lDialog.btnOk.PerformClick()
      End Sub,
      Sub() Execute(lData, "NewQuery"))

    Assert.True(lData.Query.IsNew)
    Assert.Equal("SALES01", lData.Query.InfoProvider.Name.Value)
  End Sub

  ' Job 4
  <Fact>
  Public Sub SaveQueryWritesTheChangedQueryToTheServer()
    Dim lData As QDbApplicationData = Open()
    Describe(lData, "Sales by region, saved")
    Answering(Sub(iForm) Press(iForm, DialogResult.Yes), Sub() Execute(lData, "SaveQuery"))

    Assert.Contains("Sales by region, saved", File.ReadAllText(StoreFile(cQuery)))
    Assert.False(lData.Query.Changed)
  End Sub

  ' Job 5, and the rule that names starting with 2C are refused and asked for again
  <Fact>
  Public Sub SaveAsCopiesTheQueryUnderTheNewNameAndRefusesNamesStartingWith2C()
    Dim lData As QDbApplicationData = Open()
    Dim lNames As New Queue(Of String)({"2CSALES", "SALES01_Q002"})
    Answering(
      Sub(iForm)
        Dim lDialog As OSSaveAsDialog = TryCast(iForm, OSSaveAsDialog)
        If lDialog Is Nothing Then Press(iForm, DialogResult.OK) : Press(iForm, DialogResult.Yes) : Return
        lDialog.txtTechName.Text = lNames.Dequeue()
        lDialog.btnOk.PerformClick()
      End Sub,
      Sub() Execute(lData, "SaveAsQuery"))

    Assert.Empty(lNames)
    Assert.Equal("SALES01_Q002", lData.Query.Name.Value)
    Assert.True(File.Exists(StoreFile("SALES01_Q002")))
    Assert.True(File.Exists(StoreFile(cQuery)))
    Assert.False(File.Exists(StoreFile("2CSALES")))
  End Sub

  ' Job 5: after a name the server refuses, Save As asks for a name again
  <Fact>
  Public Sub SaveAsAsksAgainAfterTheServerRefusedTheName()
    Dim lData As QDbApplicationData = Open()
    Dim lNames As New Queue(Of String)({"LC COPY!", "LC_COPY3"})
    Dim lUser As Action(Of Form) =
      Sub(iForm)
        Dim lDialog As OSSaveAsDialog = TryCast(iForm, OSSaveAsDialog)
        If lDialog Is Nothing Then Press(iForm, DialogResult.No) : Press(iForm, DialogResult.OK) : Return
        lDialog.txtTechName.Text = lNames.Dequeue()
        lDialog.btnOk.PerformClick()
      End Sub
    Answering(lUser, Sub() Execute(lData, "SaveAsQuery"))
    Assert.Equal(cQuery, lData.Query.Name.Value)
    Assert.Same(lData.Query, lData.MainCommandManager.CurrentCommandContext.FirstView.ModelObject)
    Answering(lUser, Sub() Execute(lData, "SaveAsQuery"))

    Assert.Empty(lNames)
    Assert.Equal("LC_COPY3", lData.Query.Name.Value)
  End Sub

  ' Job 5: the Save As dialog refuses the name of a stored query and stays open for another name
  <Fact>
  Public Sub SaveAsRefusesTheNameOfAStoredQueryAndTakesAnother()
    Dim lData As QDbApplicationData = Open()
    Dim lStored As Byte() = File.ReadAllBytes(StoreFile(cQuery))
    Dim lDialog As OSSaveAsDialog = Nothing
    Dim lRefusal As Form = Nothing
    ' The refusal's message box runs inside the click, so the click is posted and the next name waits on a
    ' timer of its own until the refusal is closed.
    Dim lRetype As New Timer With {.Interval = 50}
    AddHandler lRetype.Tick,
      Sub()
        If lRefusal.Visible Then Return
        lRetype.Stop()
        lDialog.txtTechName.Text = "SALES01_Q003"
        lDialog.btnOk.PerformClick()
      End Sub
    Answering(
      Sub(iForm)
        If iForm.Text = "Duplicate technical name" Then
          lRefusal = iForm
          iForm.DialogResult = DialogResult.OK
          lRetype.Start()
        ElseIf TypeOf iForm Is OSSaveAsDialog Then
          lDialog = CType(iForm, OSSaveAsDialog)
          lDialog.txtTechName.Text = cQuery
          lDialog.BeginInvoke(New MethodInvoker(AddressOf lDialog.btnOk.PerformClick))
        Else
          Press(iForm, DialogResult.No) : Press(iForm, DialogResult.OK)
        End If
      End Sub,
      Sub() Execute(lData, "SaveAsQuery"))
    lRetype.Dispose()

    Assert.NotNull(lRefusal)
    Assert.Equal("SALES01_Q003", lData.Query.Name.Value)
    Assert.Equal(lStored, File.ReadAllBytes(StoreFile(cQuery)))
  End Sub

  ' Job 6
  <Fact>
  Public Sub SaveAllSavesTheChangedQuery()
    Dim lData As QDbApplicationData = Open()
    Describe(lData, "Sales by region, all saved")
    Answering(Sub(iForm) Press(iForm, DialogResult.Yes), Sub() Execute(lData, "SaveAll"))

    Assert.Contains("Sales by region, all saved", File.ReadAllText(StoreFile(cQuery)))
  End Sub

  ' Job 7, and No in the confirmation keeps the query
  <Fact>
  Public Sub DeleteQueryRemovesTheQueryFromTheServerOnlyWhenConfirmed()
    Dim lData As QDbApplicationData = Open()
    Answering(Sub(iForm) Press(iForm, DialogResult.No), Sub() Execute(lData, "DeleteQuery"))
    Assert.True(File.Exists(StoreFile(cQuery)))
    Assert.Equal(cQuery, lData.Query.Name.Value)

    Answering(Sub(iForm) Press(iForm, DialogResult.Yes), Sub() Execute(lData, "DeleteQuery"))
    Assert.False(File.Exists(StoreFile(cQuery)))
    Assert.True(lData.Query.IsEmptyQuery())
  End Sub

  ' Job 8: a changed query is saved first on Yes, then its start URL goes to the desktop's URL handler
  <Fact>
  Public Sub PreviewSavesTheChangedQueryFirstOnYesAndHandsItsUrlOver()
    Dim lData As QDbApplicationData = Open()
    Describe(lData, "Sales by region, previewed")
    Dim lHanded As String = Designer.Handed(Sub() Answering(Sub(iForm) Press(iForm, DialogResult.Yes), Sub() Execute(lData, "Preview")))

    Assert.Contains("Sales by region, previewed", File.ReadAllText(StoreFile(cQuery)))
    Assert.Contains("/run?type=Query&name=SALES01_Q001&VARIABLE_SCREEN=X&DUMMY=", lHanded)
  End Sub

  ' Job 10
  <Fact>
  Public Sub PropertiesQuerySelectsTheQueryAndShowsTheProperties()
    Dim lData As QDbApplicationData = Open()
    lData.MainCommandManager.CalculateContext(New QDcView(""), QDeAreaType.Nil)
    lData.MainCommandManager.DoViewCommand("ViewProperties", QDeViewOpenMode.Close)
    Execute(lData, "PropertiesQuery")

    Assert.Same(lData.Query, lData.MainCommandManager.CurrentCommandContext.View.ModelObject)
    Assert.True(lData.MainWindow.ViewControlClosable(lData.MainWindow.oHostProperties))
  End Sub

  ' Jobs 13 and 12 (in this order: Quit does nothing once Exit went through)
  <Fact>
  Public Sub QuitDiscardsTheChangesAndExitSavesThemOnYes()
    Dim lData As QDbApplicationData = Open()
    Describe(lData, "Sales by region, quit")
    Answering(Sub(iForm) Press(iForm, DialogResult.No), Sub() Execute(lData, "Quit"))
    Assert.False(lData.MainWindow.Visible)
    Assert.DoesNotContain("Sales by region, quit", File.ReadAllText(StoreFile(cQuery)))

    lData = Open()
    Describe(lData, "Sales by region, exit")
    Answering(Sub(iForm) Press(iForm, DialogResult.Yes), Sub() Execute(lData, "Exit"))
    Assert.False(lData.MainWindow.Visible)
    Assert.Contains("Sales by region, exit", File.ReadAllText(StoreFile(cQuery)))
    Assert.Equal(cQuery, lData.LoadInfo.QueryName)
  End Sub

  ' Job 49
  <Fact>
  Public Sub WhereUsedQueryListsTheElementsTheQueryUses()
    Dim lData As QDbApplicationData = Open()
    Execute(lData, "WhereUsedQuery")

    Assert.True(lData.MainWindow.ViewControlClosable(lData.MainWindow.oWhereUsed))
    Assert.NotEqual(0, QDbWhereUsedManager.InternalReferences.Children().Count)
    ' With the pane open, the command shows the list again and leaves the pane open.
    Execute(lData, "WhereUsedQuery")
    Assert.True(lData.MainWindow.ViewControlClosable(lData.MainWindow.oWhereUsed))
  End Sub

  ' Job 51
  <Fact>
  Public Sub DocumentQueryShowsTheQuerysPageFromThisMachine()
    Dim lData As QDbApplicationData = Open()
    Execute(lData, "DocumentQuery")

    Assert.Equal(cDocs & cQuery & ".html", lData.MainWindow.DocumentUrl)
    Assert.True(lData.MainWindow.ViewControlClosable(lData.MainWindow.oDocuments))
  End Sub

  ' Job 53
  <Fact>
  Public Sub HelpShowsTheHelpPageInTheDocuments()
    Dim lData As QDbApplicationData = Designer.Start()
    Execute(lData, "Help")

    Assert.Equal(cDocs & "QueryDesigner.html", lData.MainWindow.DocumentUrl)
  End Sub

  ' Job 52: OK applies the technical-name display the user picked
  <Fact>
  Public Sub OptionsAppliesTheChosenTechnicalNameDisplay()
    Dim lData As QDbApplicationData = Designer.Start()
    Dim lBefore As QDeTechnicalNamePresentation = lData.TechnicalNamePresentation
    Dim lIndex As Integer
    Try
      Answering(
        Sub(iForm)
          Dim lOptions As QDfOptions = CType(iForm, QDfOptions)
          lIndex = lOptions.oCmbTechnicalNamePresentation.SelectedIndex
          lOptions.oCmbTechnicalNamePresentation.SelectedIndex = (lIndex + 1) Mod 4
          lOptions.oOK.PerformClick()
        End Sub,
        Sub() Execute(lData, "Options"))
      Assert.NotEqual(lBefore, lData.TechnicalNamePresentation)
    Finally
      Answering(
        Sub(iForm)
          CType(iForm, QDfOptions).oCmbTechnicalNamePresentation.SelectedIndex = lIndex
          CType(iForm, QDfOptions).oOK.PerformClick()
        End Sub,
        Sub() Execute(lData, "Options"))
    End Try
    Assert.Equal(lBefore, lData.TechnicalNamePresentation)
  End Sub

  ' Job 54
  <Fact>
  Public Sub AboutShowsTheVersion()
    Dim lData As QDbApplicationData = Designer.Start()
    Dim lText As String = ""
    Answering(
      Sub(iForm)
        lText = String.Join(" ", iForm.Controls.Cast(Of Control).Select(Function(iControl) iControl.Text))
        iForm.Close()
      End Sub,
      Sub() Execute(lData, "About"))

    Assert.Contains("Version", lText)
  End Sub

  ' Job 55 (the tables of the first query the program holds: after a Save As that may be another)
  <Fact>
  Public Sub Table2HtmlWritesAQuerysTables()
    Dim lData As QDbApplicationData = Open()
    Dim lStart As DateTime = DateTime.Now.AddSeconds(-1)
    Execute(lData, "Table2HTML")

    Dim lWritten As FileInfo = New DirectoryInfo(Path.GetTempPath()).GetFiles("Tables_*.html").Where(Function(iFile) iFile.LastWriteTime >= lStart).Single()
    Assert.Contains("<h2>RSZ_X_ELTDIR</h2>", File.ReadAllText(lWritten.FullName))
  End Sub

End Class
