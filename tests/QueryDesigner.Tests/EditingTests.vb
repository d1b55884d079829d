Imports System.Windows.Forms
Imports Syncfusion.Windows.Forms.Tools
Imports com.sap.bi.et.QueryDesigner
Imports Xunit

' Jobs 28-37 as the user runs them in the main window: a node is selected in a pane, the command
' is clicked in the context menu, a modal edit dialog is played by a timer.
Public Class EditingTests

  Private Shared Function LoadSample() As QDbApplicationData
    Return Designer.Start()
  End Function

  ''' <summary>The node of the tree that shows iModel (depth first), or Nothing.</summary>
  Private Shared Function FindNode(ByVal iNodes As TreeNodeAdvCollection, ByVal iModel As Object) As QDbViewNode
    ' Matches by reference (Is), not by text, visiting each node before its children; Nothing when
    ' no node shows iModel.
    For Each lNode As TreeNodeAdv In iNodes
      Dim lView As QDbViewNode = TryCast(lNode, QDbViewNode)
      If lView IsNot Nothing AndAlso lView.ModelObject Is iModel Then Return lView
      Dim lFound As QDbViewNode = FindNode(lNode.Nodes, iModel)
      If lFound IsNot Nothing Then Return lFound
    Next
    Return Nothing
  End Function

  ''' <summary>Selects iModel's node in iTree as a click does, then clicks iName in the context menu.</summary>
  Private Shared Sub RunOn(ByVal iData As QDbApplicationData, ByVal iTree As QDuHeaderTree, ByVal iModel As Object, ByVal iName As String)
    ' The root is compared on its own first; any other node is searched among the tree's nodes. A
    ' missing node fails here instead of as a null reference later.
    Dim lNode As QDbViewNode = If(iTree.Root.ModelObject Is iModel, iTree.Root, FindNode(iTree.Nodes, iModel))
    Assert.NotNull(lNode)
    iTree.SelectedNode = lNode
    Click(iData.MainWindow.PopupMenu.ParentBarItem, iName)
  End Sub

  ''' <summary>Clicks the enabled, visible item iName of a menu.</summary>
  Private Shared Sub Click(ByVal iMenu As XPMenus.ParentBarItem, ByVal iName As String)
    ' Only the first item with ID iName that is also enabled and visible is clicked. A disabled or
    ' hidden item counts as absent and fails the test, so each call also checks that the command
    ' is offered.
    For Each lItem As XPMenus.BarItem In iMenu.Items
      If lItem.ID = iName AndAlso lItem.Enabled AndAlso lItem.Visible Then
        lItem.PerformClick()
        Return
      End If
    Next
    Assert.Fail(iName & " is not in the menu")
  End Sub

  <Fact>
  Public Sub NewRestrictedAddsAKeyfigureToTheInfoProviderTree()
    Dim lData As QDbApplicationData = LoadSample()
    ' The new key figure is found in this folder afterwards as its only changed restricted key
    ' figure.
    Dim lRKFs As QDcElementMetaHierarchy = lData.InfoProvider.RestrictedKeyfigures

    RunOn(lData, lData.MainWindow.oInfoProvider, lRKFs, "NewRestricted")

    Dim lNew As QDbRestrictedKeyfigure = NewElement(Of QDbRestrictedKeyfigure)(lRKFs)
    Assert.Same(lData.InfoProvider, lNew.InfoProvider)
    Assert.NotNull(FindNode(lData.MainWindow.oInfoProvider.Nodes, lNew))
  End Sub

  <Fact>
  Public Sub NewCalculatedAddsAKeyfigureToTheInfoProviderTree()
    Dim lData As QDbApplicationData = LoadSample()
    Dim lNew As QDbCalculatedKeyfigure = NewCalculated(lData)
    Assert.Same(lData.InfoProvider, lNew.InfoProvider)
    Assert.NotNull(FindNode(lData.MainWindow.oInfoProvider.Nodes, lNew))
  End Sub

  ' A calculated key figure followed by a restricted key figure on the Properties page keeps the
  ' input mode on the Planning page read-only.
  <Fact>
  Public Sub InputModeStaysReadOnlyWhenACalculatedKeyfigureComesFirst()
    Dim lData As QDbApplicationData = LoadSample()
    Dim lTree As QDuHeaderTree = lData.MainWindow.oInfoProvider
    ' The calculated key figure is created first, so it is the first of the two views below.
    Dim lCKF As QDbViewNode = FindNode(lTree.Nodes, NewCalculated(lData))
    RunOn(lData, lTree, lData.InfoProvider.RestrictedKeyfigures, "NewRestricted")
    Dim lViews As New QDcView("EditingTests")
    lViews.Add(lCKF, False)
    ' NewElement also asserts that exactly one restricted key figure is changed, i.e. the one just
    ' created.
    lViews.Add(FindNode(lTree.Nodes, NewElement(Of QDbRestrictedKeyfigure)(lData.InfoProvider.RestrictedKeyfigures)), False)
    lTree.SelectedNode = lCKF
    Dim lPage As QDuPropPageStructureMember = lData.MainWindow.oProperties.oPropStructureMember
    ' Setting the context with both views, the calculated one first, is what fills the page whose
    ' input mode is checked.
    lPage.CommandContext = New QDbCommandContext(QDeAreaType.InfoProvider, lViews)
    Assert.True(lPage.oInputMode.ReadOnly)
  End Sub

  <Fact>
  Public Sub EditElementShowsTheKeyfigureInTheDetailTreeAndCancelUndoesTheEdit()
    Dim lData As QDbApplicationData = LoadSample()
    Dim lRKFs As QDcElementMetaHierarchy = lData.InfoProvider.RestrictedKeyfigures
    RunOn(lData, lData.MainWindow.oInfoProvider, lRKFs, "NewRestricted")
    Dim lRKF As QDbRestrictedKeyfigure = NewElement(Of QDbRestrictedKeyfigure)(lRKFs)
    ' Kept so that the text after Cancel can be compared with the text before the dialog.
    Dim lText As String = lRKF.Text.Value
    Dim lDetail As Object = Nothing

    ' The second action opens the dialog through the context menu; the first plays it while it is
    ' open.
    WithDialog(Of QDfEditElement)(
      Sub(iDialog)
        ' Taken while the dialog is open; after it closes, this must be the edited key figure
        ' itself.
        lDetail = CType(iDialog.DetailEditor, QDuDoubleTree).RightTree.Root.ModelObject
        ' While the dialog is open its own command manager is current; after Cancel the main one
        ' must be current again.
        Assert.Same(iDialog.CommandManager, lData.CurrentCommandManager)
        ' A change made inside the dialog, which Cancel must take back.
        lRKF.Text.Value = "Changed in the dialog"
        iDialog.oCancel1.PerformClick()
      End Sub,
      Sub() RunOn(lData, lData.MainWindow.oInfoProvider, lRKF, "EditElement"))

    Assert.Same(lRKF, lDetail)
    Assert.Equal(lText, lRKF.Text.Value)
    Assert.Same(lData.MainCommandManager, lData.CurrentCommandManager)
  End Sub

  <Fact>
  Public Sub NewConditionOpensInItsEditDialogWhereNewStartsALine()
    Dim lData As QDbApplicationData = LoadSample()
    ' The Conditions pane is opened first so that its tree and root exist to be clicked.
    lData.MainCommandManager.DoViewCommand("ViewConditions", QDeViewOpenMode.Open)
    Dim lTree As QDuHeaderTree = lData.MainWindow.oConditions
    ' The new condition is appended, so it sits at the old count as index: e.g. 2 conditions
    ' before, the new one at index 2.
    Dim lCount As Integer = lData.Query.Conditions.Using.Count
    RunOn(lData, lTree, lTree.Root.ModelObject, "NewCondition")
    Assert.Equal(lCount + 1, lData.Query.Conditions.Using.Count)
    Dim lCondition As QDbCondition = CType(lData.Query.Conditions.Using(lCount), QDbCondition)
    ' Remembered to show that New in the editor makes another line the edited one.
    Dim lLine As QDbConditionLine = lCondition.EditedConditionLine
    Dim lNewLine As QDbConditionLine = Nothing

    WithDialog(Of QDfEditCondition)(
      Sub(iDialog)
        Dim lEditor As QDuCondition = CType(iDialog.DetailEditor, QDuCondition)
        lEditor.oNew.PerformClick()
        lNewLine = lCondition.EditedConditionLine
        iDialog.oCancel.PerformClick()
      End Sub,
      Sub() RunOn(lData, lTree, lCondition, "EditElement"))

    Assert.NotNull(lNewLine)
    Assert.NotSame(lLine, lNewLine)
    ' After Cancel the new condition keeps no lines, not even the one New started.
    Assert.Equal(0, lCondition.ConditionLines.Count)
  End Sub

  ' Job 33: a condition's value is checked as a number; one that is no number is refused
  <Fact>
  Public Sub ConditionValueTakesANumberAndRefusesOneThatIsNone()
    Dim lData As QDbApplicationData = LoadSample()
    lData.MainCommandManager.DoViewCommand("ViewConditions", QDeViewOpenMode.Open)
    Dim lTree As QDuHeaderTree = lData.MainWindow.oConditions
    RunOn(lData, lTree, lTree.Root.ModelObject, "NewCondition")
    ' The condition just created is the last one in the list.
    Dim lCondition As QDbCondition = CType(lData.Query.Conditions.Using(lData.Query.Conditions.Using.Count - 1), QDbCondition)
    Dim lMessages As New List(Of Integer)

    WithDialog(Of QDfEditCondition)(
      Sub(iDialog)
        Dim lValue As QDuPropItemTextBoxNamedObject = CType(iDialog.DetailEditor, QDuCondition).oValueFrom
        ' A line is started first, so that the value field has a line to edit.
        CType(iDialog.DetailEditor, QDuCondition).oNew.PerformClick()
        For Each lText As String In {"250", "!"}
          lValue.EditText = lText
          ' ForceChange applies the typed text at once, so the messages are counted per text:
          ' "250" must give none, "!" exactly one.
          lValue.ForceChange()
          lMessages.Add(lValue.Property.Messages.Count)
        Next
        iDialog.oCancel.PerformClick()
      End Sub,
      Sub() RunOn(lData, lTree, lCondition, "EditElement"))

    Assert.Equal(0, lMessages(0))
    Assert.Equal(1, lMessages(1))
  End Sub

  ' Job 33: the number field takes no Shift+1 ("!") and at its 31 digits still takes Backspace
  <Fact>
  Public Sub ConditionValueKeysRefuseShiftedSymbolsAndTakeBackspaceWhenFull()
    Dim lData As QDbApplicationData = LoadSample()
    lData.MainCommandManager.DoViewCommand("ViewConditions", QDeViewOpenMode.Open)
    Dim lTree As QDuHeaderTree = lData.MainWindow.oConditions
    RunOn(lData, lTree, lTree.Root.ModelObject, "NewCondition")
    Dim lCondition As QDbCondition = CType(lData.Query.Conditions.Using(lData.Query.Conditions.Using.Count - 1), QDbCondition)
    Dim lHandled As New List(Of Boolean)

    WithDialog(Of QDfEditCondition)(
      Sub(iDialog)
        Dim lValue As QDuPropItemTextBoxNamedObject = CType(iDialog.DetailEditor, QDuCondition).oValueFrom
        CType(iDialog.DetailEditor, QDuCondition).oNew.PerformClick()
        ' The field's text box is reached through its non-public oEdit property, read by
        ' reflection.
        Dim lEdit As TextBox = CType(lValue.GetType().GetProperty("oEdit", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(lValue), TextBox)
        ' Two cases: "1" and Shift+1 delivering "!", which must be refused; and 31 ones with
        ' Backspace, which must still be taken.
        For Each lKey As Tuple(Of String, Keys, Char) In {Tuple.Create("1", Keys.D1 Or Keys.Shift, "!"c), Tuple.Create(New String("1"c, 31), Keys.Back, ControlChars.Back)}
          lValue.EditText = lKey.Item1
          ' KeyDown is raised before KeyPress, in the order the keyboard delivers them, both
          ' through the protected handlers.
          GetType(TextBox).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lEdit, {New KeyEventArgs(lKey.Item2)})
          Dim lPress As New KeyPressEventArgs(lKey.Item3)
          GetType(TextBox).GetMethod("OnKeyPress", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lEdit, {lPress})
          lHandled.Add(lPress.Handled)
        Next
        iDialog.oCancel.PerformClick()
      End Sub,
      Sub() RunOn(lData, lTree, lCondition, "EditElement"))

    ' Handled True means the key was refused: the first case refused, the second taken.
    Assert.Equal({True, False}, lHandled)
  End Sub

  <Fact>
  Public Sub NewExceptionOpensInItsEditDialogWhereNewStartsAValue()
    Dim lData As QDbApplicationData = LoadSample()
    lData.MainCommandManager.DoViewCommand("ViewExceptions", QDeViewOpenMode.Open)
    Dim lTree As QDuHeaderTree = lData.MainWindow.oExceptions
    Dim lCount As Integer = lData.Query.Exceptions.Using.Count
    RunOn(lData, lTree, lTree.Root.ModelObject, "NewException")
    Assert.Equal(lCount + 1, lData.Query.Exceptions.Using.Count)
    ' As with conditions, the new exception is appended at the old count as index.
    Dim lException As QDbException = CType(lData.Query.Exceptions.Using(lCount), QDbException)
    Dim lValue As QDbExceptionValue = lException.EditedExceptionValue
    Dim lNewValue As QDbExceptionValue = Nothing

    WithDialog(Of QDfEditException)(
      Sub(iDialog)
        CType(iDialog.DetailEditor, QDuExceptionValue).oNew.PerformClick()
        lNewValue = lException.EditedExceptionValue
        iDialog.oCancel.PerformClick()
      End Sub,
      Sub() RunOn(lData, lTree, lException, "EditElement"))

    Assert.NotNull(lNewValue)
    Assert.NotSame(lValue, lNewValue)
    ' After Cancel the new exception keeps no values.
    Assert.Equal(0, lException.ExceptionValues.Count)
  End Sub

  <Fact>
  Public Sub NewVariableAddsAVariableToTheCharacteristicsVariablesFolder()
    Dim lData As QDbApplicationData = LoadSample()
    ' The variables folder appears only after its parents are expanded, so it is reached as the
    ' user reaches it.
    Dim lFolder As QDbViewNode = ExpandTo(Of QDcVariable)(lData.MainWindow.oInfoProvider.Nodes)
    Assert.NotNull(lFolder)
    Dim lVariables As QDcVariable = CType(lFolder.ModelObject, QDcVariable)
    Dim lCount As Integer = lVariables.Count

    RunOn(lData, lData.MainWindow.oInfoProvider, lVariables, "NewVariable")

    Assert.Equal(lCount + 1, lVariables.Count)
    ' The new variable is expected at index 0 of the folder, and its characteristic is the
    ' folder's collection parent.
    Dim lNew As QDbVariable = CType(lVariables(0), QDbVariable)
    Assert.Same(lVariables.CollectionParent, lNew.Characteristic)
  End Sub

  ''' <summary>Expands the tree as the user does until a node of a T shows.</summary>
  Private Shared Function ExpandTo(Of T)(ByVal iNodes As TreeNodeAdvCollection) As QDbViewNode
    ' All nodes of a level are checked before any of them is expanded; then each node is expanded
    ' in turn and searched the same way. Nodes expanded along the way stay expanded, even those
    ' that led to no match. Returns Nothing when no node shows a T.
    For Each lNode As TreeNodeAdv In iNodes
      Dim lView As QDbViewNode = TryCast(lNode, QDbViewNode)
      If lView IsNot Nothing AndAlso TypeOf lView.ModelObject Is T Then Return lView
    Next
    For Each lNode As TreeNodeAdv In iNodes
      lNode.Expanded = True
      Dim lFound As QDbViewNode = ExpandTo(Of T)(lNode.Nodes)
      If lFound IsNot Nothing Then Return lFound
    Next
    Return Nothing
  End Function

  <Fact>
  Public Sub InsertTokenPutsTheSelectedOperandIntoTheFormulaAndDeleteTokenTakesItOut()
    Dim lData As QDbApplicationData = LoadSample()
    Dim lCKF As QDbCalculatedKeyfigure = NewCalculated(lData)
    Dim lInserted As Boolean
    Dim lDeleted As Boolean

    WithDialog(Of QDfEditElement)(
      Sub(iDialog)
        Dim lEditor As QDuFormula = CType(iDialog.DetailEditor, QDuFormula)
        Dim lQuantity As QDbViewNode = ExpandToText(lEditor.LeftTree.Nodes, "Quantity")
        Assert.NotNull(lQuantity)
        lEditor.LeftTree.SelectedNode = lQuantity
        Click(iDialog.PopupMenu.ParentBarItem, "InsertToken")
        ' Checked inside the dialog, before Cancel closes it.
        lInserted = HasOperand(lCKF, lQuantity.ModelObject)
        ' Backspace in the formula's edit line, as the keyboard delivers it
        GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lEditor.EditControl, {New KeyEventArgs(Keys.Back)})
        ' After Backspace the Quantity operand must no longer be a token of the formula.
        lDeleted = Not HasOperand(lCKF, lQuantity.ModelObject)
        iDialog.oCancel1.PerformClick()
      End Sub,
      Sub() RunOn(lData, lData.MainWindow.oInfoProvider, lCKF, "EditElement"))

    Assert.True(lInserted)
    Assert.True(lDeleted)
  End Sub

  ' A drag in the formula's edit line from the middle operand to the right, then back over the same
  ' number of tokens to the left, selects the tokens on the left.
  <Fact>
  Public Sub DraggingBackToTheLeftInTheFormulaLineSelectsTheTokensThere()
    Dim lData As QDbApplicationData = LoadSample()
    Dim lCKF As QDbCalculatedKeyfigure = NewCalculated(lData)
    Dim lSelected As Boolean

    WithDialog(Of QDfEditElement)(
      Sub(iDialog)
        Dim lEditor As QDuFormula = CType(iDialog.DetailEditor, QDuFormula)
        Dim lQuantity As QDbViewNode = ExpandToText(lEditor.LeftTree.Nodes, "Quantity")
        ' Three Quantity operands are inserted, with the oKeyAdd button pressed before the second
        ' and the third.
        For i As Integer = 1 To 3
          If i > 1 Then CType(lEditor.Controls.Find("oKeyAdd", True)(0), Button).PerformClick()
          lEditor.LeftTree.SelectedNode = lQuantity
          Click(iDialog.PopupMenu.ParentBarItem, "InsertToken")
        Next
        ' The Quantity tokens are collected in the formula's token order, so index 0 is the
        ' leftmost and 2 the rightmost.
        Dim lOperands As New List(Of QDbFormulaToken)
        For Each lToken As QDbFormulaToken In lCKF.Tokens
          If lToken.ModelObject Is lQuantity.ModelObject Then lOperands.Add(lToken)
        Next
        Dim lX(2) As Integer
        For i As Integer = 0 To 2
          ' For each operand, the smallest x (at y 5) whose virtual position reaches the middle of
          ' the token is found by stepping one pixel at a time: e.g. StartPos 10 and EndPos 17
          ' give middle 13, and x grows from 0 until the mapped X is at least 13.
          Dim lMiddle As Integer = (lOperands(i).StartPos + lOperands(i).EndPos) \ 2
          While lEditor.EditControl.PointToVirtualPosition(New Drawing.Point(lX(i), 5)).X < lMiddle
            lX(i) += 1
          End While
        Next
        Dim lMouse As Action(Of String, Integer) = Sub(iName, iX) GetType(Control).GetMethod(iName, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lEditor.EditControl, {New MouseEventArgs(MouseButtons.Left, 1, iX, 5, 0)})
        ' Press on the middle operand, move right to the third, then back left to the first; the
        ' first must end selected and the third not.
        lMouse("OnMouseDown", lX(1))
        lMouse("OnMouseMove", lX(2))
        lMouse("OnMouseMove", lX(0))
        lSelected = lCKF.SelectedTokens.Contains(lOperands(0)) AndAlso Not lCKF.SelectedTokens.Contains(lOperands(2))
        iDialog.oCancel1.PerformClick()
      End Sub,
      Sub() RunOn(lData, lData.MainWindow.oInfoProvider, lCKF, "EditElement"))

    Assert.True(lSelected)
  End Sub

  ' Job 29: in the formula editor, the formula variables' folder ▸ New variable..., then the new variable ▸ Edit...
  ' opens the variable's page with its characteristic 1FORMULA (the InfoProvider's meta characteristic).
  <Fact>
  Public Sub EditOnANewFormulaVariableShowsItsPageWithItsCharacteristic()
    Dim lData As QDbApplicationData = LoadSample()
    Dim lCKF As QDbCalculatedKeyfigure = NewCalculated(lData)
    Dim lCharacteristic As String = Nothing

    WithDialog(Of QDfEditElement)(
      Sub(iDialog)
        Dim lEditor As QDuFormula = CType(iDialog.DetailEditor, QDuFormula)
        ' The formula editor's own tree is expanded to its variables folder, which the NewVariable
        ' command then acts on.
        lEditor.LeftTree.SelectedNode = ExpandTo(Of QDcVariable)(lEditor.LeftTree.Nodes)
        Click(iDialog.PopupMenu.ParentBarItem, "NewVariable")
        ' The new formula variable is taken as the first variable of the formula meta object and
        ' selected before Edit is clicked.
        lEditor.LeftTree.SelectedNode = FindNode(lEditor.LeftTree.Nodes, QDmMetaBase.MetaFormula.Variables(0))
        ' A second dialog played while the first is still open, opened by Edit in the formula
        ' dialog's menu.
        WithDialog(Of QDfEditVariable)(
          Sub(iVariableDialog)
            lCharacteristic = CType(iVariableDialog.Controls.Find("oProp", True)(0), QDuPropPageVariable).oComboVariableCharacteristic.Value
            iVariableDialog.oCancel.PerformClick()
          End Sub,
          Sub() Click(iDialog.PopupMenu.ParentBarItem, "EditElement"))
        iDialog.oCancel1.PerformClick()
      End Sub,
      Sub() RunOn(lData, lData.MainWindow.oInfoProvider, lCKF, "EditElement"))

    Assert.Equal("1FORMULA", lCharacteristic)
  End Sub

  ' A field with variables that shows several elements' differing values keeps its variable button
  ' undetermined, so neither values nor variables are offered.
  <Fact>
  Public Sub AFieldWithDifferingValuesKeepsItsVariableButtonUndetermined()
    Dim lField As New QDuPropItemComboBoxVariable()
    ' The field is added to the Properties pane so that it has a parent window; the Finally block
    ' disposes of it.
    LoadSample().MainWindow.oProperties.Controls.Add(lField)
    Try
      lField.WithVariables = True
      lField.WithMultipleValue = True
      Assert.Equal(CheckState.Indeterminate, lField.oButtonVariable.CheckState)
    Finally
      lField.Dispose()
    End Try
  End Sub

  ' Jobs 35, 37: Query Properties, the Description's variable button ▸ Change to variable entry, Cancel in the
  ' selector, then ▸ New variable... and OK puts the new text variable into the Description; the query stays shown.
  <Fact>
  Public Sub NewTextVariableAfterACancelledSelectorGoesIntoTheQuerysDescription()
    Dim lData As QDbApplicationData = LoadSample()
    lData.MainCommandManager.DoExecuteCommand(lData.MainCommandManager.CommandGet("PropertiesQuery"))
    Dim lMenu As XPMenus.ParentBarItem = lData.MainWindow.oProperties.oPropQuery.oTextBoxDescription.oButtonVariable.oParentBarContext
    ' The selector that ChangeToChecked opens is answered with Cancel before New is tried.
    Answering(Sub(iSelector) Press(iSelector, DialogResult.Cancel), Sub() Click(lMenu, "ChangeToChecked"))

    ' The check that New variable started is ended first: a user gets to OK after it has run.
    WithDialog(Of QDfEditVariable)(
      Sub(iDialog)
        QDbMessageManager.CheckAbort()
        iDialog.oOK.PerformClick()
      End Sub,
      Sub() Click(lMenu, "New"))

    ' The new text variable is taken as the first variable of the text meta object; the
    ' description must begin with its name between two ampersands.
    Dim lVariable As QDbVariable = CType(QDmMetaBase.MetaText.Variables(0), QDbVariable)
    Assert.StartsWith("&" & lVariable.Name.Value & "&", lData.Query.Text.Value)
    Assert.True(lData.MainWindow.oProperties.oPropQuery.Visible)
  End Sub

  ''' <summary>True when a token of iFormula stands for iOperand.</summary>
  Private Shared Function HasOperand(ByVal iFormula As QDbFormula, ByVal iOperand As Object) As Boolean
    ' Compares by reference; a formula with no tokens gives False.
    For Each lToken As QDbFormulaToken In iFormula.Tokens
      If lToken.ModelObject Is iOperand Then Return True
    Next
    Return False
  End Function

  ''' <summary>Expands the tree as the user does until a node with text iText shows.</summary>
  Private Shared Function ExpandToText(ByVal iNodes As TreeNodeAdvCollection, ByVal iText As String) As QDbViewNode
    For Each lNode As TreeNodeAdv In iNodes
      ' A match that is no QDbViewNode yields Nothing and ends the search without looking any
      ' further.
      If lNode.Text = iText Then Return TryCast(lNode, QDbViewNode)
    Next
    For Each lNode As TreeNodeAdv In iNodes
      lNode.Expanded = True
      Dim lFound As QDbViewNode = ExpandToText(lNode.Nodes, iText)
      If lFound IsNot Nothing Then Return lFound
    Next
    Return Nothing
  End Function

  ''' <summary>Runs New calculated key figure on the InfoProvider tree's key figures and returns the new one.</summary>
  Private Shared Function NewCalculated(ByVal iData As QDbApplicationData) As QDbCalculatedKeyfigure
    ' The key figures node is the parent of the node that shows the restricted key figures folder,
    ' and NewCalculated is run on its model.
    Dim lKeyfigures As QDbViewNode = CType(FindNode(iData.MainWindow.oInfoProvider.Nodes, iData.InfoProvider.RestrictedKeyfigures).Parent, QDbViewNode)
    RunOn(iData, iData.MainWindow.oInfoProvider, lKeyfigures.ModelObject, "NewCalculated")
    Return NewElement(Of QDbCalculatedKeyfigure)(iData.InfoProvider.CalculatedKeyfigures)
  End Function

  ''' <summary>The one element of iElements that is changed (the new one).</summary>
  Private Shared Function NewElement(Of T As QDbElement)(ByVal iElements As IEnumerable) As T
    ' Exactly one element of type T must be changed: a second one fails Assert.Null, none fails
    ' Assert.NotNull. Changed elements of any other type are passed over.
    Dim lNew As T = Nothing
    For Each lElement As Object In iElements
      If TypeOf lElement Is T AndAlso CType(lElement, QDbElement).Changed(False) Then
        Assert.Null(lNew)
        lNew = CType(lElement, T)
      End If
    Next
    Assert.NotNull(lNew)
    Return lNew
  End Function

End Class
