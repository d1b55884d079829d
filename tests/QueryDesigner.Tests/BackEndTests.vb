Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports com.sap.bi.et.BExOpenSaveServices
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.QueryDesigner
Imports Xunit

' What the back-end stand-in answers from its data folder, as the jobs that rest on it meet it:
' the typed key date, unchanged components on save, message long texts, inverse formulas, the role
' entry, the Table2HTML header and the hierarchies of a characteristic.
Public Class BackEndTests

  Private Const cQuery As String = "SALES01_Q001"

  Private Shared Sub Execute(ByVal iData As QDbApplicationData, ByVal iCommand As String)
    iData.MainCommandManager.DoExecuteCommand(QDbApplicationData.Commands()(iCommand))
  End Sub

  ''' <summary>The started designer with its sample query selected.</summary>
  Private Shared Function Open() As QDbApplicationData
    Dim lData As QDbApplicationData = Designer.Start()
    lData.MainCommandManager.CalculateContext(lData.Query)
    Return lData
  End Function

  Private Shared Function StoreFile(ByVal iName As String) As String
    Return Path.Combine(Path.Combine(CType(CommunicationFactory.RZX0, RZX0file).DefaultPath, "Components"), iName & ".xml")
  End Function

  Private Shared Function ViewOf(ByVal iNode As QDbViewNode, ByVal iModel As Object) As QDbViewNode
    If iNode.ModelObject Is iModel Then Return iNode
    For Each lChild As QDbViewNode In iNode.Nodes
      Dim lFound As QDbViewNode = ViewOf(lChild, iModel)
      If lFound IsNot Nothing Then Return lFound
    Next
    Return Nothing
  End Function

  ''' <summary>Types iText into a Key date field of the Query page and leaves it, as a user does.</summary>
  Private Shared Function TypeKeyDate(ByVal iData As QDbApplicationData, ByVal iText As String) As QDuPropItemTextBoxNamedObject
    ' The field as the Query page sets it up (QDuPropPageQuery.ToDialog).
    Dim lField As New QDuPropItemTextBoxNamedObject()
    lField.Characteristic = QDmMetaBase.MetaDate
    lField.FromPropertyMulti(New QDpPropertyMulti(iData.Query.KeyDate))
    lField.EditText = iText
    lField.GetType().GetMethod("TextValidating", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(lField, Nothing)
    Return lField
  End Function

  ' Job 10: a typed key date is taken in the back end's form; a date that does not exist stays refused.
  <Fact>
  Public Sub TypedKeyDateIsTakenAsTheInternalDate()
    Dim lData As QDbApplicationData = Open()
    Try
      Dim lField As QDuPropItemTextBoxNamedObject = TypeKeyDate(lData, "15.03.2024")
      Assert.Equal("20240315", QDgGlobal.GetValue(lField.Value))
      Assert.Empty(lField.Property.Messages)
      Assert.NotEmpty(TypeKeyDate(lData, "31.02.2024").Property.Messages)
    Finally
      BuildingTests.Discard(lData)
    End Try
  End Sub

  ' Job 4: the untouched variable and restricted key figure stay as stored when the query is saved.
  <Fact>
  Public Sub SavingTheQueryLeavesUnchangedComponentsAsStored()
    Dim lData As QDbApplicationData = Open()
    Dim lVariable As String = File.ReadAllText(StoreFile("CALMONTH_INT"))
    Dim lRestricted As String = File.ReadAllText(StoreFile("SALES01_AMOUNT_EU"))
    lData.Query.Text.Value = "Sales by region, saved"
    lData.Query.Changed = True
    Answering(Sub(iForm) Press(iForm, DialogResult.Yes), Sub() Execute(lData, "SaveQuery"))

    Assert.Contains("Sales by region, saved", File.ReadAllText(StoreFile(cQuery)))
    Assert.Equal(lVariable, File.ReadAllText(StoreFile("CALMONTH_INT")))
    Assert.Equal(lRestricted, File.ReadAllText(StoreFile("SALES01_AMOUNT_EU")))
  End Sub

  ' Job 50: Explain shows the message's long text from the back end in the Documents pane.
  <Fact>
  Public Sub ExplainShowsTheLongTextOfTheMessage()
    Dim lData As QDbApplicationData = Open()
    Execute(lData, "Check")
    ' The check puts its messages into the list, then the Messages pane shows them.
    Dim lUntil As DateTime = DateTime.Now.AddSeconds(10)
    Dim lNode As QDbViewNode = Nothing
    While lNode Is Nothing AndAlso DateTime.Now < lUntil
      System.Windows.Forms.Application.DoEvents()
      Threading.Thread.Sleep(50)
      Dim lMessage As QDbMessage = QDbMessageManager.MessageList.Cast(Of QDbMessage).FirstOrDefault(Function(iMessage) iMessage.Number = 54)
      If lMessage IsNot Nothing Then lNode = ViewOf(CType(lData.MainWindow.oMessageList.Root, QDbViewNode), lMessage)
    End While
    Assert.NotNull(lNode)
    Dim lViews As New QDcView("BackEndTests")
    lViews.Add(lNode, False)
    lData.MainCommandManager.CalculateContext(lViews, QDeAreaType.Message)
    Execute(lData, "MessageExplain")

    Assert.Contains("Back up the component", lData.MainWindow.DocumentHTML)
  End Sub

  ' Job 9: Portal is offered, and the role entry is kept by the back end and listed in the open dialog's role folder.
  <Fact>
  Public Sub PublishInRoleIsListedInTheOpenDialogsRoleFolder()
    Dim lData As QDbApplicationData = Open()
    Assert.True(QDbApplicationData.Commands()("PublishInPortal").Visible)
    Execute(lData, "PublishInRole")

    Dim lRole As List(Of String) = Nothing
    Answering(
      Sub(iForm)
        Dim lDialog As OSOpenDialog = TryCast(iForm, OSOpenDialog)
        If lDialog IsNot Nothing Then
          lRole = lDialog.lvObjects.Groups("Role").Items.Cast(Of ListViewItem).Select(Function(iItem) iItem.Text).ToList()
        End If
        Press(iForm, DialogResult.Cancel)
      End Sub,
      Sub() Execute(lData, "OpenQuery"))

    Assert.Equal({cQuery}, lRole)
  End Sub

  ' Job 55: the program's header is HTML (its <br> stays a line break); the values are escaped.
  <Fact>
  Public Sub Table2HtmlWritesTheHeaderAsHtml()
    Dim lData As QDbApplicationData = Open()
    Dim lStart As DateTime = DateTime.Now.AddSeconds(-1)
    Execute(lData, "Table2HTML")

    Dim lWritten As String = File.ReadAllText(New DirectoryInfo(Path.GetTempPath()).GetFiles("Tables_*.html").Where(Function(iFile) iFile.LastWriteTime >= lStart).Single().FullName)
    Assert.Contains("<br>QueryDesigner Version", lWritten)
    Assert.DoesNotContain("&lt;br&gt;", lWritten)
  End Sub

  ' Job 22: the hierarchy selector lists the characteristic's hierarchies; the user picks the second.
  <Fact>
  Public Sub HierarchyPickedFromTheListIsSetOnTheDrilldown()
    Dim lData As QDbApplicationData = Open()
    Dim lRows As QDuHeaderTree = lData.MainWindow.oQueryView.oRows
    Dim lNode As QDbViewNode = Nothing
    For Each lChild As QDbViewNode In lRows.Root.Nodes
      If lChild.Text = "Region" Then lNode = lChild
    Next
    Dim lDrilldown As QDbDrilldown = CType(lNode.ModelObject, QDbDrilldown)
    Dim lListed As String() = Nothing
    Try
      Answering(
        Sub(iForm)
          Dim lList As ComboBox = CType(iForm.Controls.Find("txtHierarchy", True)(0), ComboBox)
          lListed = lList.Items.Cast(Of String).ToArray()
          lList.SelectedIndex = 1
          Press(iForm, DialogResult.OK)
        End Sub,
        Sub()
          Dim lViews As New QDcView("BackEndTests")
          lViews.Add(lNode, False)
          lData.MainCommandManager.DoExecuteCommand(lData.MainCommandManager.CommandGet("SelectHierarchy", New QDbCommandContext(lRows.DisplayContext.AreaType, lViews)))
        End Sub)

      Assert.Equal({"REGIONS", "SALESAREAS"}, lListed)
      Assert.Equal("SALESAREAS", QDgGlobal.GetValue(lDrilldown.PresentationHierarchy.Name))
    Finally
      BuildingTests.Discard(lData)
    End Try
  End Sub

  ' Job 5: a Save As that the server refuses ("LC COPY!") leaves the next copy its own characteristics.
  <Fact>
  Public Sub SaveAsAfterARefusedSaveAsCopiesTheQuerysOwnElements()
    Dim lData As QDbApplicationData = Open()
    Dim lNames As New Queue(Of String)({"LC COPY!", "LC_COPY1"})
    Dim lSaveAs As Action(Of Form) =
      Sub(iForm)
        Dim lDialog As OSSaveAsDialog = TryCast(iForm, OSSaveAsDialog)
        If lDialog Is Nothing Then Press(iForm, DialogResult.OK) : Press(iForm, DialogResult.Yes) : Return
        lDialog.txtTechName.Text = lNames.Dequeue()
        lDialog.btnOk.PerformClick()
      End Sub
    Answering(lSaveAs, Sub() Execute(lData, "SaveAsQuery"))
    Assert.False(File.Exists(StoreFile("LC COPY!")))
    lData.MainCommandManager.CalculateContext(lData.Query)
    Answering(lSaveAs, Sub() Execute(lData, "SaveAsQuery"))
    Assert.Equal("LC_COPY1", lData.Query.Name.Value)

    BuildingTests.Discard(lData)
    lData.SyncLoadQuery(cQuery)
    Answering(Sub(iForm) Press(iForm, DialogResult.Yes), Sub() Execute(lData, "DeleteQuery"))
    Answering(Sub(iForm) Press(iForm, DialogResult.No), Sub() lData.SyncLoadQuery("LC_COPY1"))
    Assert.Equal({"Region"}, lData.MainWindow.oQueryView.oRows.Root.Nodes.Cast(Of QDbViewNode).Select(Function(iNode) iNode.Text))
  End Sub

  ' Job 18: the sample offers Create inverse formulas: the InfoProvider takes input (the Data change
  ' setting is open) and the system has inverse formulas; "Average Price" with "Sales Amount" input-ready gets it.
  <Fact>
  Public Sub CreateInverseFormulasIsOfferedForTheInputReadyFormula()
    Dim lData As QDbApplicationData = Open()
    Dim lColumns As QDuHeaderTree = lData.MainWindow.oQueryView.oColumns
    Dim lMembers As List(Of QDbViewNode) = CType(lColumns.Root.Nodes(0), QDbViewNode).Nodes.Cast(Of QDbViewNode).ToList()
    Dim lPrice As QDbViewNode = lMembers.First(Function(iNode) iNode.Text = "Average Price")
    Try
      Assert.True(lData.InfoProvider.InputAllowed)
      CType(lMembers.First(Function(iNode) iNode.Text = "Sales Amount").ModelObject, QDbElement).InputMode.Value = "U"
      CType(lPrice.ModelObject, QDbElement).InputMode.Value = "U"
      Dim lViews As New QDcView("BackEndTests")
      lViews.Add(lPrice, False)
      lData.MainCommandManager.CalculateContext(lViews, lColumns.DisplayContext.AreaType)
      Dim lCommand As QDbCommandBase = QDbApplicationData.Commands()("CreateInverseFormulas")
      Assert.True(lCommand.Visible AndAlso lCommand.Enabled)
    Finally
      BuildingTests.Discard(lData)
    End Try
  End Sub

  ' Job 5: in a fresh session the copy keeps the Key Figures structure as it was, with no extra column.
  <Fact>
  Public Sub SaveAsCopyKeepsTheStructuresMembersInOrder()
    Dim lData As QDbApplicationData = Open()
    Answering(
      Sub(iForm)
        Dim lDialog As OSSaveAsDialog = TryCast(iForm, OSSaveAsDialog)
        If lDialog Is Nothing Then Press(iForm, DialogResult.OK) : Press(iForm, DialogResult.Yes) : Return
        lDialog.txtTechName.Text = "LC_COPY2"
        lDialog.btnOk.PerformClick()
      End Sub,
      Sub() Execute(lData, "SaveAsQuery"))
    Try
      BuildingTests.Discard(lData)
      lData.SyncLoadQuery("LC_COPY2")
      Dim lColumns As QDbViewNode() = lData.MainWindow.oQueryView.oColumns.Root.Nodes.Cast(Of QDbViewNode).ToArray()
      Assert.Equal({"Key Figures"}, lColumns.Select(Function(iNode) iNode.Text))
      Assert.Equal({"Sales Amount", "Quantity", "Sales Amount Europe", "Average Price"}, lColumns(0).Nodes.Cast(Of QDbViewNode).Select(Function(iNode) iNode.Text))
    Finally
      BuildingTests.Discard(lData)
    End Try
  End Sub

  ' The characteristic page's access item for the query design, shown for a characteristic without
  ' a value and then for one with a value, marks the option of that value.
  <Fact>
  Public Sub AccessModeMarksTheValueShownAfterOneWithoutValue()
    Dim lItem As New QDuPropItemRadioButtonKeyed()
    Designer.Start().MainWindow.oProperties.Controls.Add(lItem)
    Try
      lItem.DataProvider = QDmMetaBase.MetaMemberAccessMode
      lItem.Value = ""
      Dim lKey As String = CType(lItem.Items(2), IQDNamedObject).Key
      lItem.Value = lKey
      Assert.Equal(lKey, lItem.Value)
    Finally
      lItem.Dispose()
    End Try
  End Sub

  ' Job 18: the Planning page's Data change item, shown for a formula (two options) and then for a
  ' key figure (three), draws the third option ("by user entry") in its options panel.
  <Fact>
  Public Sub DataChangeOffersUserEntryAfterAFormulaWasShown()
    Designer.Start()
    Dim lItem As New QDuPropItemRadioButtonKeyed()
    Using lForm As New Form()
      lForm.Controls.Add(lItem)
      lItem.DataProvider = QDmMetaBase.MetaInputModeFormula
      lForm.Show()
      System.Windows.Forms.Application.DoEvents()
      lItem.DataProvider = QDmMetaBase.MetaInputMode
      System.Windows.Forms.Application.DoEvents()

      Dim lPanel As Control = lItem.Controls.Find("oClientPanel", True)(0)
      Dim lUserEntry As Control = lPanel.Controls(2)
      Assert.True(lUserEntry.Visible)
      Assert.StartsWith("Allow data change by user entry", lUserEntry.Text)
      Dim lGetParent As MethodInfo = GetType(Control).Assembly.GetType("System.Windows.Forms.XplatUI").GetMethod("GetParent", BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public, Nothing, {GetType(IntPtr), GetType(Boolean)}, Nothing)
      Assert.Equal(lPanel.Handle, CType(lGetParent.Invoke(Nothing, {lUserEntry.Handle, False}), IntPtr))
    End Using
  End Sub

End Class
