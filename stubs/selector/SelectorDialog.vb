' Stands in for the dialogs of the maker's value selector library (namespace
' com.sap.bi.et.selector.BExSelectorDialog): the value selector (SelUIDialog) and the hierarchy
' selector (SelUIHierarchySelector), as plain WinForms dialogs. Written from the program's
' selector commands: they set Selections and SelectorContext, call ShowSelector and, when it
' returns True, read the chosen entries back from Selections.
Imports System.Windows.Forms
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.Communication.RZX0
Imports com.sap.bi.et.selector.api

Namespace com.sap.bi.et.selector.BExSelectorDialog

    ''' <summary>
    ''' The value selector. It lists the characteristic's values and variables from the
    ''' context's value source and lets the user choose single values, ranges and variables.
    ''' </summary>
    Public Class SelUIDialog
        Public Property Selections() As ISelFullSelectedValues
        Public Property SelectorContext() As SelContext

        ''' <summary>
        ''' Shows the dialog; True after OK, with Selections holding the chosen entries.
        ''' </summary>
        Public Function ShowSelector() As Boolean
            If Selections Is Nothing Then Selections = New SelFullSelectedValues
            Using lForm As New SelUIDialogForm(SelectorContext, Selections)
                If lForm.ShowDialog() <> DialogResult.OK Then Return False
                Selections.Clear()
                For Each lValue As ISelFullSelectedValue In lForm.Chosen
                    Selections.Add(lValue)
                Next
            End Using
            Return True
        End Function
    End Class

    ''' <summary>
    ''' The hierarchy selector: the user keeps, picks or clears the hierarchy among the
    ''' characteristic's hierarchies, which the back end reads from its InfoObject's data.
    ''' </summary>
    Public Class SelUIHierarchySelector
        Public Property Selections() As ISelFullSelectedValues
        Public Property SelectorContext() As SelContext

        Public Function ShowSelector() As Boolean
            If Selections Is Nothing Then Selections = New SelFullSelectedValues
            Dim lCurrent As ISelFullSelectedValue = Nothing
            If Selections.Count > 0 Then lCurrent = Selections(0)
            Dim lStore As RZX0file = CType(CommunicationFactory.RZX0, RZX0file)
            Using lForm As New SelUIHierarchyForm(If(lCurrent Is Nothing, "", lCurrent.HierName), lStore.Hierarchies(SelectorContext.SelectionObject.TechName))
                If lForm.ShowDialog() <> DialogResult.OK Then Return False
                Dim lName As String = lForm.HierarchyName
                Selections.Clear()
                If lName = "" Then
                    ' No hierarchy.
                ElseIf lCurrent IsNot Nothing AndAlso lCurrent.HierName = lName Then
                    Selections.Add(lCurrent)
                Else
                    Dim lValue As ISelFullSelectedValue = Selections.CreateSelectedValue
                    lValue.InfoObjectName = SelectorContext.SelectionObject.TechName
                    lValue.HierName = lName
                    lValue.HierText = lForm.HierarchyText
                    lValue.HierNameFlag = CInt(SELTLowHighFlag.SingleValue).ToString
                    Selections.Add(lValue)
                End If
            End Using
            Return True
        End Function
    End Class

    ''' <summary>
    ''' The value selector's window: the values and variables on the left, the chosen entries on
    ''' the right. Add takes the marked values as single values (or the marked variables), Range
    ''' takes two marked values as an interval, Exclude makes the new entries excluding ones.
    ''' </summary>
    Friend Class SelUIDialogForm
        Inherits Form

        ''' <summary>
        ''' A listed value or variable (Uid is set for variables only).
        ''' </summary>
        Private Class Entry
            Public Key As String
            Public Text As String
            Public Uid As String
            Public Display As String
            Public Overrides Function ToString() As String
                Return Display
            End Function
        End Class

        ''' <summary>
        ''' A chosen entry as the list on the right shows it.
        ''' </summary>
        Private Class ChosenEntry
            Public Value As ISelFullSelectedValue
            Public Display As String
            Public Overrides Function ToString() As String
                Return Display
            End Function
        End Class

        Private mContext As SelContext
        Private mInfoObject As SelInfoObject

        Private WithEvents lstValues As New ListBox
        Private WithEvents lstVariables As New ListBox
        Private WithEvents lstSelected As New ListBox
        Private WithEvents btnAdd As New Button
        Private WithEvents btnAddRange As New Button
        Private WithEvents btnRemove As New Button
        Private WithEvents chkExclude As New CheckBox
        Private WithEvents btnNewVariable As New Button
        Private WithEvents btnOK As New Button
        Private WithEvents btnCancel As New Button

        Public Sub New(ByVal iContext As SelContext, ByVal iSelections As ISelFullSelectedValues)
            mContext = iContext
            mInfoObject = iContext.SelectionObject
            Name = "SelUIDialog"
            Text = "Select Values: " & mInfoObject.TechName
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterParent
            MinimizeBox = False
            MaximizeBox = False
            ShowInTaskbar = False
            ClientSize = New System.Drawing.Size(630, 400)

            Dim lLabelValues As New Label With {.Text = "Values", .Location = New System.Drawing.Point(10, 8), .AutoSize = True}
            Dim lLabelVariables As New Label With {.Text = "Variables", .Location = New System.Drawing.Point(10, 238), .AutoSize = True}
            Dim lLabelSelected As New Label With {.Text = "Selection", .Location = New System.Drawing.Point(380, 8), .AutoSize = True}
            SetUp(lstValues, "lstValues", 10, 28, 250, 200)
            SetUp(lstVariables, "lstVariables", 10, 258, 250, 100)
            SetUp(lstSelected, "lstSelected", 380, 28, 240, 330)
            lstValues.SelectionMode = SelectionMode.MultiExtended
            lstVariables.SelectionMode = SelectionMode.MultiExtended
            lstSelected.SelectionMode = SelectionMode.MultiExtended
            SetUp(btnAdd, "btnAdd", 270, 60, 100, 26)
            btnAdd.Text = "Add >"
            SetUp(btnAddRange, "btnAddRange", 270, 92, 100, 26)
            btnAddRange.Text = "Range >"
            SetUp(btnRemove, "btnRemove", 270, 124, 100, 26)
            btnRemove.Text = "< Remove"
            SetUp(chkExclude, "chkExclude", 270, 160, 100, 24)
            chkExclude.Text = "Exclude"
            SetUp(btnNewVariable, "btnNewVariable", 10, 366, 120, 26)
            btnNewVariable.Text = "New Variable..."
            SetUp(btnOK, "btnOK", 440, 366, 85, 26)
            btnOK.Text = "OK"
            btnOK.DialogResult = DialogResult.OK
            SetUp(btnCancel, "btnCancel", 535, 366, 85, 26)
            btnCancel.Text = "Cancel"
            btnCancel.DialogResult = DialogResult.Cancel
            AcceptButton = btnOK
            CancelButton = btnCancel
            Controls.AddRange(New Control() {lLabelValues, lLabelSelected})

            Dim lValuesAllowed As Boolean = mInfoObject.AllowValues AndAlso mInfoObject.ValueMultiplicity <> SELTMultiplicity.NoValues
            btnAddRange.Enabled = mInfoObject.AllowValues AndAlso mInfoObject.RangeMultiplicity <> SELTMultiplicity.NoValues
            chkExclude.Visible = mInfoObject.AllowExcludeOption
            lstVariables.Visible = mInfoObject.AllowVariables
            btnNewVariable.Visible = mInfoObject.AllowVariables AndAlso mInfoObject.AllowVariableMaintenance AndAlso mInfoObject.VariableEditor IsNot Nothing
            If mInfoObject.AllowVariables Then Controls.Add(lLabelVariables)

            LoadEntries(lValuesAllowed OrElse btnAddRange.Enabled)
            For Each lValue As ISelFullSelectedValue In iSelections
                AddChosen(lValue)
            Next
        End Sub

        Private Sub SetUp(ByVal iControl As Control, ByVal iName As String, ByVal iX As Integer, ByVal iY As Integer, ByVal iWidth As Integer, ByVal iHeight As Integer)
            iControl.Name = iName
            iControl.Location = New System.Drawing.Point(iX, iY)
            iControl.Size = New System.Drawing.Size(iWidth, iHeight)
            Controls.Add(iControl)
        End Sub

        ''' <summary>
        ''' The entries the user confirmed, in the order shown.
        ''' </summary>
        Public ReadOnly Property Chosen() As List(Of ISelFullSelectedValue)
            Get
                Dim lChosen As New List(Of ISelFullSelectedValue)
                For Each lEntry As ChosenEntry In lstSelected.Items
                    lChosen.Add(lEntry.Value)
                Next
                Return lChosen
            End Get
        End Property

        ''' <summary>
        ''' Lists the values and variables that the value source loads for the characteristic.
        ''' </summary>
        Private Sub LoadEntries(ByVal iWithValues As Boolean)
            Dim lSource As ISelGetMetaData = mContext.ValueSource
            If lSource Is Nothing Then Exit Sub
            If iWithValues AndAlso lSource.SupportsValues <> SELTSupport.seSELT_SUP_NONE Then
                lSource.LoadValues(mInfoObject, mInfoObject.SelectionConditions, Nothing)
                Dim lValues As ISelSelectionValues = lSource.Values
                If lValues IsNot Nothing Then
                    For i As Integer = 0 To lValues.Count - 1
                        Dim lValue As ISelSelectionValue = lValues.Item(i)
                        lstValues.Items.Add(New Entry With {.Key = lValue.TechName, .Text = lValue.LongText, .Display = Format(lValue.TechName, lValue.LongText)})
                    Next
                End If
            End If
            If mInfoObject.AllowVariables AndAlso lSource.SupportsVariables <> SELTSupport.seSELT_SUP_NONE Then
                lSource.LoadVariables(mInfoObject)
                Dim lVariables As ISelVariables = lSource.Variables
                If lVariables IsNot Nothing Then
                    For i As Integer = 0 To lVariables.Count - 1
                        Dim lVariable As ISelVariable = lVariables.Item(i)
                        lstVariables.Items.Add(New Entry With {.Key = lVariable.TechName, .Text = lVariable.LongText, .Uid = lVariable.Uid, .Display = Format(lVariable.TechName, lVariable.LongText)})
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' Key and text as the context's display format asks.
        ''' </summary>
        Private Function Format(ByVal iKey As String, ByVal iText As String) As String
            If String.IsNullOrEmpty(iText) Then Return iKey
            Select Case mContext.DisplayFormat
                Case SELTPresentation.Key
                    Return iKey
                Case SELTPresentation.Text
                    Return iText
                Case SELTPresentation.KeyText
                    Return iKey & " " & iText
                Case Else
                    Return iText & " [" & iKey & "]"
            End Select
        End Function

        Private Sub AddChosen(ByVal iValue As ISelFullSelectedValue)
            Dim lDisplay As String
            If iValue.LowFlag = CInt(SELTLowHighFlag.VariableCharacteristic).ToString Then
                lDisplay = "&" & iValue.ValueLowExt & "& " & iValue.ValueLowText
            ElseIf iValue.ValueOperator = "BT" OrElse iValue.ValueOperator = "NB" Then
                lDisplay = Format(iValue.ValueLowExt, iValue.ValueLowText) & " - " & Format(iValue.ValueHighExt, iValue.ValueHighText)
            ElseIf iValue.ValueOperator = "EQ" Then
                lDisplay = Format(iValue.ValueLowExt, iValue.ValueLowText)
            Else
                lDisplay = iValue.ValueOperator & " " & Format(iValue.ValueLowExt, iValue.ValueLowText)
            End If
            If iValue.ValueSign = "E" Then lDisplay = "Exclude " & lDisplay
            lstSelected.Items.Add(New ChosenEntry With {.Value = iValue, .Display = lDisplay})
        End Sub

        ''' <summary>
        ''' With a multiplicity of one, a new entry of a kind replaces the one chosen before.
        ''' </summary>
        Private Sub RemoveChosen(ByVal iRanges As Boolean)
            For i As Integer = lstSelected.Items.Count - 1 To 0 Step -1
                Dim lValue As ISelFullSelectedValue = CType(lstSelected.Items(i), ChosenEntry).Value
                If (lValue.ValueOperator = "BT") = iRanges Then lstSelected.Items.RemoveAt(i)
            Next
        End Sub

        Private Function IsSingle(ByVal iMultiplicity As SELTMultiplicity) As Boolean
            Return iMultiplicity = SELTMultiplicity.SinleValue OrElse iMultiplicity = SELTMultiplicity.MULTIPLICITY_EXCLUSIVE
        End Function

        Private Function NewValue() As ISelFullSelectedValue
            Dim lValue As ISelFullSelectedValue = New SelFullSelectedValue
            lValue.InfoObjectName = mInfoObject.TechName
            lValue.ValueSign = If(chkExclude.Checked, "E", "I")
            lValue.ValueOperator = "EQ"
            Return lValue
        End Function

        Private Sub SetLow(ByVal cValue As ISelFullSelectedValue, ByVal iEntry As Entry)
            cValue.ValueLowExt = iEntry.Key
            cValue.ValueLowExtNC = iEntry.Key
            cValue.ValueLowText = iEntry.Text
            cValue.LowFlag = CInt(SELTLowHighFlag.SingleValue).ToString
        End Sub

        Private Sub btnAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAdd.Click
            Dim lEntries As New List(Of Entry)
            For Each lEntry As Entry In lstValues.SelectedItems
                lEntries.Add(lEntry)
            Next
            If lEntries.Count > 0 AndAlso (Not mInfoObject.AllowValues OrElse mInfoObject.ValueMultiplicity = SELTMultiplicity.NoValues) Then
                lEntries.Clear()
            End If
            If lEntries.Count > 0 AndAlso IsSingle(mInfoObject.ValueMultiplicity) Then
                RemoveChosen(False)
                lEntries.RemoveRange(0, lEntries.Count - 1)
            End If
            For Each lEntry As Entry In lEntries
                Dim lValue As ISelFullSelectedValue = NewValue()
                SetLow(lValue, lEntry)
                AddChosen(lValue)
            Next
            For Each lEntry As Entry In lstVariables.SelectedItems
                Dim lValue As ISelFullSelectedValue = NewValue()
                lValue.ValueLowInt = lEntry.Uid
                lValue.ValueLowExt = lEntry.Key
                lValue.ValueLowText = lEntry.Text
                lValue.LowFlag = CInt(SELTLowHighFlag.VariableCharacteristic).ToString
                AddChosen(lValue)
            Next
            lstValues.ClearSelected()
            lstVariables.ClearSelected()
        End Sub

        ''' <summary>
        ''' Two marked values make the interval from the first to the second.
        ''' </summary>
        Private Sub btnAddRange_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddRange.Click
            If lstValues.SelectedItems.Count <> 2 Then
                MessageBox.Show(Me, "Mark two values: the interval's low and high value.", Text)
                Exit Sub
            End If
            If IsSingle(mInfoObject.RangeMultiplicity) Then RemoveChosen(True)
            Dim lValue As ISelFullSelectedValue = NewValue()
            Dim lHigh As Entry = CType(lstValues.SelectedItems(1), Entry)
            lValue.ValueOperator = "BT"
            SetLow(lValue, CType(lstValues.SelectedItems(0), Entry))
            lValue.ValueHighExt = lHigh.Key
            lValue.ValueHighExtNC = lHigh.Key
            lValue.ValueHighText = lHigh.Text
            lValue.HighFlag = CInt(SELTLowHighFlag.SingleValue).ToString
            AddChosen(lValue)
            lstValues.ClearSelected()
        End Sub

        Private Sub btnRemove_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRemove.Click
            For i As Integer = lstSelected.Items.Count - 1 To 0 Step -1
                If lstSelected.GetSelected(i) Then lstSelected.Items.RemoveAt(i)
            Next
        End Sub

        ''' <summary>
        ''' Has the program's variable editor make a variable for the characteristic and lists it,
        ''' marked.
        ''' </summary>
        Private Sub btnNewVariable_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnNewVariable.Click
            Dim lType As SELTVariableType = mInfoObject.VariableType
            ' Single, multiple and exit variables are variables on characteristic values.
            If lType = SELTVariableType.SELT_REP_VARIABLE_TYPE_SINGLE OrElse lType = SELTVariableType.SELT_REP_VARIABLE_TYPE_MULTIPLE OrElse lType = SELTVariableType.SELT_REP_VARIABLE_TYPE_EXIT Then
                lType = SELTVariableType.Characteristic
            End If
            If Not mInfoObject.VariableEditor.newVariable(lType, mInfoObject.TechName, SELContextFactory.ContextQDIsFilterArea) Then Exit Sub
            Dim lUid As String = "", lName As String = "", lText As String = ""
            Dim lContextFree, lIsDate, lIsVersion As Boolean
            Dim lParameterSelection As SELTParameterSelection
            mInfoObject.VariableEditor.getEditorResult(lUid, lName, lType, lText, lContextFree, lParameterSelection, lIsDate, lIsVersion)
            If lUid = "" Then Exit Sub
            Dim lEntry As New Entry With {.Key = lName, .Text = lText, .Uid = lUid, .Display = Format(lName, lText)}
            lstVariables.Items.Add(lEntry)
            lstVariables.ClearSelected()
            lstVariables.SelectedItem = lEntry
        End Sub

        Private Sub lstValues_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles lstValues.DoubleClick, lstVariables.DoubleClick
            btnAdd.PerformClick()
        End Sub
    End Class

    ''' <summary>
    ''' The hierarchy selector's window: the characteristic's hierarchies to pick one from, or none.
    ''' </summary>
    Friend Class SelUIHierarchyForm
        Inherits Form

        Private WithEvents txtHierarchy As New ComboBox
        Private lblText As New Label
        Private mHierarchies As RSZ_X_HIER_INFOTable
        Private WithEvents btnNone As New Button
        Private btnOK As New Button
        Private btnCancel As New Button

        Public Sub New(ByVal iHierarchyName As String, ByVal iHierarchies As RSZ_X_HIER_INFOTable)
            Name = "SelUIHierarchySelector"
            Text = "Select Hierarchy"
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterParent
            MinimizeBox = False
            MaximizeBox = False
            ShowInTaskbar = False
            ClientSize = New System.Drawing.Size(360, 130)
            Controls.Add(New Label With {.Text = "Hierarchy", .Location = New System.Drawing.Point(10, 14), .AutoSize = True})
            txtHierarchy.Name = "txtHierarchy"
            txtHierarchy.Location = New System.Drawing.Point(90, 10)
            txtHierarchy.Size = New System.Drawing.Size(260, 22)
            txtHierarchy.DropDownStyle = ComboBoxStyle.DropDownList
            mHierarchies = iHierarchies
            For Each lHierarchy As RSZ_X_HIER_INFO In iHierarchies
                txtHierarchy.Items.Add(lHierarchy.HIENM)
            Next
            txtHierarchy.SelectedIndex = txtHierarchy.Items.IndexOf(iHierarchyName)
            lblText.Name = "lblText"
            lblText.Location = New System.Drawing.Point(90, 38)
            lblText.Size = New System.Drawing.Size(260, 20)
            lblText.Text = HierarchyText
            btnNone.Name = "btnNone"
            btnNone.Text = "No hierarchy"
            btnNone.Location = New System.Drawing.Point(90, 62)
            btnNone.Size = New System.Drawing.Size(120, 26)
            btnOK.Name = "btnOK"
            btnOK.Text = "OK"
            btnOK.DialogResult = DialogResult.OK
            btnOK.Location = New System.Drawing.Point(170, 96)
            btnOK.Size = New System.Drawing.Size(85, 26)
            btnCancel.Name = "btnCancel"
            btnCancel.Text = "Cancel"
            btnCancel.DialogResult = DialogResult.Cancel
            btnCancel.Location = New System.Drawing.Point(265, 96)
            btnCancel.Size = New System.Drawing.Size(85, 26)
            Controls.AddRange(New Control() {txtHierarchy, lblText, btnNone, btnOK, btnCancel})
            AcceptButton = btnOK
            CancelButton = btnCancel
        End Sub

        Public ReadOnly Property HierarchyName() As String
            Get
                Return If(txtHierarchy.SelectedIndex < 0, "", mHierarchies(txtHierarchy.SelectedIndex).HIENM)
            End Get
        End Property

        ''' <summary>The picked hierarchy's long text.</summary>
        Public ReadOnly Property HierarchyText() As String
            Get
                Return If(txtHierarchy.SelectedIndex < 0, "", mHierarchies(txtHierarchy.SelectedIndex).HIETXTLG)
            End Get
        End Property

        Private Sub txtHierarchy_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtHierarchy.SelectedIndexChanged
            lblText.Text = HierarchyText
        End Sub

        Private Sub btnNone_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnNone.Click
            txtHierarchy.SelectedIndex = -1
        End Sub
    End Class

End Namespace
