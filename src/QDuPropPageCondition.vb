' Shows and edits one or more condition model objects selected in the command context. ToDialog
' gathers each selected condition's text, active flag, characteristic assignment and switch into
' multi-value properties, loads them into the controls, fills the characteristics check list from
' the first condition and sets the read-only state. While that load runs, mIsChecking is True so
' that the ItemCheck handler ignores it. A user's check change builds an AssignCharacteristic
' command and runs it later through BeginInvoke. An optional detail editor can be put into a group
' box, and OnLayout sizes it from the height of the parent form.
Imports com.sap.bi.et.common

Friend Class QDuPropPageCondition
    Inherits QDuPropPageBase
    Implements IQDEventDispatcher
    'publics
    Public Sub New()
        InitializeComponent()
        OnNew()
    End Sub

    'protecteds
    Protected Overridable Sub OnNew()
        ' OnNew runs after InitializeComponent, so oButtonEdit already exists when it is bound to
        ' the shared EditElement command.
        oButtonEdit.Command = QDbApplicationData.Commands().Item("EditElement")
    End Sub
    Protected Overrides Sub InitTexts()
        oPageGeneral.Text = QDgGlobal.TextPool("300", "General")
        oActive.Text = QDgGlobal.TextPool("491", "Condition is active")
        oDescription.Text = QDgGlobal.TextPool("270", "Description")
        oPageCharacteristicAssignment.Text = QDgGlobal.TextPool("429", "Characteristic Assignment")
        oDefaultCharacteristicAssignment.Text = QDgGlobal.TextPool("430", "Define Characteristic Assignment")
        ' The caption is left empty on purpose; the shown values come from the data provider that
        ' ToDialog sets.
        oCharacteristicAssignment.Text = ""
        oDetailEditorGroup.Text = QDgGlobal.TextPool("506", "Define condition parameters")

        oPageContent.Text = QDgGlobal.TextPool("ZTJ", "Content")
        oSwitch.Text = QDgGlobal.TextPool("ZTK", "Switch")
        oLabelSwitch.Text = QDgGlobal.TextPool("ZTI", "Entering a switch here makes the switch element dependent on this switch. It will only be available in the executed report if the switch is activated in the switch framework. Enter the name of the switch here.")
        MyBase.InitTexts()
    End Sub
    Protected Overrides Sub InitUI()
        ' The group is visible only while a detail editor is attached; the DetailEditor setter
        ' keeps it in step afterwards.
        oDetailEditorGroup.Visible = Not mDetailEditor Is Nothing
        ' A width of -1 makes a ListView column size to its widest item; ToDialog later stretches
        ' it to the full list width.
        oCharacteristics.Columns(0).Width = -1
        oCharacteristicAssignment.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        MyBase.InitUI()
    End Sub
    Public Property DetailEditor() As IQDControl
        Get
            Return mDetailEditor
        End Get
        Set(ByVal IsNewDetailEditor As IQDControl)
            ' Both are typed Control so they can go into the group's Controls collection, so any
            ' editor assigned here must also be a Control.
            Dim lvOldDetailEditor, lvNewDetailEditor As Control
            lvOldDetailEditor = mDetailEditor
            lvNewDetailEditor = IsNewDetailEditor

            ' Assigning Nothing detaches the old editor and hides the group.
            If IsNewDetailEditor Is Nothing Then
                If Not mDetailEditor Is Nothing Then
                    oDetailEditorGroup.Controls.Remove(lvOldDetailEditor)
                End If
                oDetailEditorGroup.Visible = False

            ElseIf Not (IsNewDetailEditor Is mDetailEditor) Then
                oDetailEditorGroup.Controls.Remove(lvOldDetailEditor)
                oDetailEditorGroup.Visible = True
                oDetailEditorGroup.Controls.Add(lvNewDetailEditor)
                lvNewDetailEditor.Visible = True
            End If

            mDetailEditor = lvNewDetailEditor
        End Set
    End Property
    Protected Overrides Sub OnLayout(ByVal e As System.Windows.Forms.LayoutEventArgs)
        MyBase.OnLayout(e)

        If oDetailEditorGroup.Visible Then
            Dim lvParentHeight As Integer
            Dim lvParent As System.Windows.Forms.Form

            lvParent = Me.ParentForm
            If Not lvParent Is Nothing Then
                lvParentHeight = lvParent.ClientRectangle.Height
            Else
                lvParentHeight = Me.ClientRectangle.Height
            End If

            ' The editor fills what remains below the general group, minus a fixed 110. For
            ' example, a client height of 600 and a group height of 200 give 600 - 200 - 110 =
            ' 290.
            If Not mDetailEditor Is Nothing Then mDetailEditor.Height = (lvParentHeight - oGroupGeneral.Height - 110)
        End If
    End Sub
    Protected Overrides Sub ToDialog()
        Dim lvModelObject As QDbCondition = Nothing
        Dim lvFirstModelObject As QDbCondition = Nothing
        Dim lvChar As QDbCharacteristic = Nothing
        Dim lvText As QDpPropertyMulti = New QDpPropertyMulti
        Dim lvActive As QDpPropertyMulti = New QDpPropertyMulti
        Dim lvCharacteristicAssignment As QDpPropertyMulti = New QDpPropertyMulti
        Dim lvSwitch As QDpPropertyMulti = New QDpPropertyMulti
        Dim lvItem As ListViewItem = Nothing
        Dim lvReadOnly As Boolean

        oCharacteristics.Items.Clear()

        ' This suppresses the ItemCheck handler while the list is refilled; it is reset at the end
        ' of this method.
        mIsChecking = True

        If Not CommandContext Is Nothing AndAlso CommandContext.ViewsCount > 0 Then
            lvFirstModelObject = CommandContext.FirstView.ModelObject
            For Each lvView As IQDView In CommandContext.Views
                lvModelObject = lvView.ModelObject
                ' The page becomes read-only if any selected condition lacks change permission.
                lvReadOnly = lvReadOnly OrElse Not lvModelObject.IsChangeGranted
                lvText.Add(CType(lvModelObject, QDbSelection).Text)
                lvActive.Add(lvModelObject.Active)
                lvCharacteristicAssignment.Add(lvModelObject.CharacteristicAssignment)

                lvSwitch.Add(lvModelObject.Switch)
            Next
            BeginInit()
            oDescription.FromPropertyMulti(lvText)
            oActive.FromPropertyMulti(lvActive)
            oCharacteristicAssignment.DataProvider = QDmMetaBase.MetaCharacteristicAssignment
            oCharacteristicAssignment.FromPropertyMulti(lvCharacteristicAssignment)
            ' The assignment can be edited only when exactly one view is selected.
            oCharacteristicAssignment.ReadOnly = CommandContext.Views.Count > 1
            oSwitch.FromPropertyMulti(lvSwitch)

            ' The Contains checks keep the Content tab from being added twice or removed when it
            ' is absent.
            If QDgCapabilities.IsSwitchVisible Then
                If Not oTabControl.TabPages.Contains(oPageContent) Then
                    oTabControl.TabPages.Add(oPageContent)
                End If
            Else
                If oTabControl.TabPages.Contains(oPageContent) Then
                    oTabControl.TabPages.Remove(oPageContent)
                End If
            End If

            ' Items are added only once a window handle exists; if forcing one fails, the list
            ' stays empty.
            If Not oCharacteristics.IsHandleCreated Then
                oCharacteristics.ForceCreateHandle()
            End If

            If oCharacteristics.IsHandleCreated Then
                ' Only the first selected condition supplies the list, even when several are
                ' selected. An item is checked when that condition's Characteristics contains it.
                For Each lvChar In lvFirstModelObject.CharacteristicsAll
                    lvItem = New System.Windows.Forms.ListViewItem
                    lvItem.Text = QDgGlobal.GetDisplayText( _
                             lvChar.Name.Value, _
                             lvChar.Text.ValueResolvedPlain, _
                             QDeTechnicalNamePresentation.Nil)

                    lvItem.Tag = lvChar

                    If (lvFirstModelObject.Characteristics.Contains(lvChar)) Then
                        lvItem.Checked = True
                    End If
                    oCharacteristics.Items.Add(lvItem)
                Next

                oCharacteristics.Columns(0).Width = oCharacteristics.Width
            End If

            If Not pPropPageInitialized Then PropPageInitializedSet()

            '#413922 - Hide detail editor button on the query plan properties for change and transfer global dialogs
            oPanelEditButton.Visible = (TypeOf Me.ParentForm Is QDfMain)
            EndInit()
        End If

        ' With no views, lvReadOnly keeps its False default, so the page becomes editable.
        Me.ReadOnly = lvReadOnly
        MyBase.ToDialog()
        mIsChecking = False
    End Sub
    ''' <summary>
    ''' If the base refuses, the function ends without a Return and yields False; otherwise only
    ''' QDbCondition objects are accepted.
    ''' </summary>
    Public Overrides Function CanDisplay(ByVal iModelObject As IQDDisplayable) As Boolean
        If MyBase.CanDisplay(iModelObject) Then
            Return TypeOf iModelObject Is QDbCondition
        End If
    End Function
    Public Overrides ReadOnly Property TabControl() As System.Windows.Forms.TabControl
        Get
            Return oTabControl
        End Get
    End Property
    Public ReadOnly Property EventDispatcher() As QDdEventDispatcher Implements IQDEventDispatcher.EventDispatcher
        Get
            Return oEventDispatcher
        End Get
    End Property

    'privates
    Private Sub oCharacteristicAssignmentValueChangedHandler(ByVal iSender As Object, ByVal iE As QDaEventArgs)
        ' The characteristic list is enabled only for the "CHARACTERISTIC_COMBINATION" assignment;
        ' the ItemCheck handler ignores changes while it is disabled.
        oCharacteristics.Enabled = oCharacteristicAssignment.Value = "CHARACTERISTIC_COMBINATION"
    End Sub
    Private Sub oCharacteristicsItemCheckEventHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles oCharacteristics.ItemCheck
        Dim lvItem As ListViewItem
        Dim lvChar As QDbCharacteristic
        Dim lvCommand As QDbCommandAssignCharacteristic
        Dim lvManager As QDbCommandManager

        ' Checks that ToDialog sets programmatically must not become commands.
        If mIsChecking Then Exit Sub
        If Not oCharacteristics.Enabled Then Exit Sub
        lvItem = oCharacteristics.Items(e.Index)
        If lvItem Is Nothing Then Exit Sub
        com.sap.bi.et.common.appl.Log.Debug.Assert( _
                       lvItem IsNot Nothing, _
                       String.Format("{0} can not find item in list, {1} ", _
                                      QDgGlobal.DisplayClassAndMethod, _
                                      oCharacteristics.Items.Count), _
                       "")
        lvChar = lvItem.Tag
        lvManager = QDgGlobal.CommandManager(Me)
        lvCommand = lvManager.CommandGet("AssignCharacteristic", CommandContext)

        lvCommand.Characteristic = lvChar
        ' The CheckState converts to Boolean: Checked (1) gives True and Unchecked (0) gives
        ' False.
        lvCommand.Checked = e.NewValue

        ' Runs after the event: the command refills the list, and Mono still sets the checked
        ' item when ItemCheck returns.
        BeginInvoke(New MethodInvoker(Sub() lvManager.DoExecuteCommand(lvCommand)))
    End Sub

    'members
    Private mDetailEditor As Control
    ''' <summary>
    ''' It is public, so code outside this class can also silence the ItemCheck handler.
    ''' </summary>
    Public mIsChecking As Boolean = False
End Class
