' A property page for exception objects that shows and edits the values of one or more selected
' exceptions at once and can host up to two editor controls supplied from outside. The constructor
' builds the controls and then calls OnNew, while InitTexts and InitUI set captions and display
' modes and DetailEditor and DetailEditor2 place external editors into their group boxes. ToDialog
' reads every selected exception into QDpPropertyMulti collectors, fills the controls between
' BeginInit and EndInit, and then calls TargetActiveValueChangedHandler so the read-only state of
' dependent fields matches the two activation check boxes. The page becomes read-only when any
' selected exception denies changes.
Partial Class QDuPropPageException

    ''' <summary>
    ''' Editor control hosted in oDetailEditorGroup, or Nothing when none is set; InitUI and the
    ''' DetailEditor setter both read it to decide whether the group is shown.
    ''' </summary>
    Private mDetailEditor As Control = Nothing
    ''' <summary>
    ''' Editor control hosted in oDefaultCharacteristicRestrictionsEditor, or Nothing when none is
    ''' set; it plays the same role for that box as mDetailEditor does for its group.
    ''' </summary>
    Private mDetailEditor2 As Control = Nothing

    '=======================================================================================
    Public Sub New()
        '-------------------------------------------------------------------------------
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        OnNew()
    End Sub

    ''' <summary>
    ''' Runs from the constructor after InitializeComponent, so oButtonEdit already exists;
    ''' overriding classes can add setup here and should keep this assignment by calling the base
    ''' method.
    ''' </summary>
    Protected Overridable Sub OnNew()
        ' Binds the edit button to the shared command registered under the key "EditElement"; a
        ' missing key fails here, while the page is being built.
        Me.oButtonEdit.Command = QDbApplicationData.Commands()("EditElement")
    End Sub

    Protected Overloads Overrides Sub InitTexts()
        ' The base captions are set first, so the assignments below take precedence for any
        ' control the base method also labels.
        MyBase.InitTexts()

        ' Each caption is taken from QDgGlobal.TextPool, which gets a key plus English text.
        Me.oPageGeneral.Text = QDgGlobal.TextPool("300", "General")
        Me.oActive.Text = QDgGlobal.TextPool("492", "Exception is active")
        Me.oDescription.Text = QDgGlobal.TextPool("270", "Description")

        Me.oPageDefinition.Text = QDgGlobal.TextPool("493", "Definition")
        Me.oDefaultDefinedOn.Text = QDgGlobal.TextPool("494", "Exception is defined on")
        Me.oDefaultCalculationTime.Text = QDgGlobal.TextPool("495", "Time of calculation")
        Me.oCalculationTime.Text = QDgGlobal.TextPool("496", "Before list calculation")

        Me.oPagePresentation.Text = QDgGlobal.TextPool("302", "Presentation")
        Me.oDefaultPresentationCells.Text = QDgGlobal.TextPool("497", "Data cells")
        Me.oPresentationCellsActive.Text = QDgGlobal.TextPool("498", "Presentation on data cells is active")
        Me.oDefaultPresentationTuples.Text = QDgGlobal.TextPool("499", "Characteristic cells")
        Me.oPresentationTuplesActive.Text = QDgGlobal.TextPool("500", "Presentation on characteristic cells is active")
        Me.oDetailEditorGroup.Text = QDgGlobal.TextPool("507", "Define exception values")
        Me.oDefaultCharacteristicRestrictionsEditor.Text = QDgGlobal.TextPool("510", "Define cell restrictions")
        Me.oPageCharacteristicRestrictions.Text = QDgGlobal.TextPool("511", "Cell restrictions")

        Me.oExceptionType.Text = QDgGlobal.TextPool("517", "Default operator (used for all unlisted characteristics)")
        ' These controls get no caption, which clears any text left on them from the designer.
        Me.oPresentationTuples.Text = ""
        Me.oPresentationCellsStructure1.Text = ""
        Me.oPresentationCellsStructure2.Text = ""
        Me.oPresentationCellsStructureMember1.Text = ""
        Me.oPresentationCellsStructureMember2.Text = ""

        'Switch
        Me.oPageContent.Text = QDgGlobal.TextPool("ZTJ", "Content")
        Me.oSwitch.Text = QDgGlobal.TextPool("ZTK", "Switch")
        Me.oLabelSwitch.Text = QDgGlobal.TextPool("ZTI", "Entering a switch here makes the switch element dependent on this switch. It will only be available in the executed report if the switch is activated in the switch framework. Enter the name of the switch here.")

    End Sub

    Protected Overloads Overrides Sub InitUI()
        ' Shows the group only when an editor was assigned before InitUI ran; the DetailEditor
        ' setter updates this visibility again for later assignments.
        oDetailEditorGroup.Visible = (mDetailEditor Is Nothing) = False
        Me.oDefaultCharacteristicRestrictionsEditor.Visible = (Me.mDetailEditor2 Is Nothing = False)

        ' The lookup controls are all set to the Text presentation mode before the base InitUI
        ' runs, which is called last.
        oDefinedOnStructure1.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oDefinedOnStructure2.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oExceptionType.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oPresentationCellsStructure1.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oPresentationCellsStructure2.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oPresentationCellsStructureMember1.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oPresentationCellsStructureMember2.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oPresentationTuples.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        MyBase.InitUI()
    End Sub

    Public Property DetailEditor() As IQDControl
        Get
            Return mDetailEditor
        End Get
        Set(ByVal Value As IQDControl)
            ' CType fails with an InvalidCastException when the value implements IQDControl but is
            ' not a WinForms Control, and then nothing is changed.
            Dim oOldEditor As Control = mDetailEditor
            Dim oNewEditor As Control = CType(Value, Control)
            ' Assigning Nothing removes the current editor, if there is one, and hides the group,
            ' so an empty box is never shown.
            If Value Is Nothing Then
                If Not mDetailEditor Is Nothing Then
                    oDetailEditorGroup.Controls.Remove(oOldEditor)
                End If
                oDetailEditorGroup.Visible = False
            ElseIf Value IsNot mDetailEditor Then
                oDetailEditorGroup.Controls.Remove(oOldEditor)
                oDetailEditorGroup.Visible = True
                oDetailEditorGroup.Controls.Add(oNewEditor)
                oNewEditor.Visible = True
            End If
            ' Stored in every branch; after a Nothing assignment the field is Nothing, which
            ' InitUI reads as "no editor".
            mDetailEditor = oNewEditor
        End Set
    End Property

    Public Property DetailEditor2() As IQDControl
        Get
            Return Me.mDetailEditor2
        End Get
        Set(ByVal Value As IQDControl)
            ' Same steps as the DetailEditor setter, but for the cell restrictions box and the
            ' mDetailEditor2 field.
            Dim oOldEditor As Control = mDetailEditor2
            Dim oNewEditor As Control = CType(Value, Control)
            If Value Is Nothing Then
                If Not mDetailEditor2 Is Nothing Then
                    oDefaultCharacteristicRestrictionsEditor.Controls.Remove(oOldEditor)
                End If
                oDefaultCharacteristicRestrictionsEditor.Visible = False
            ElseIf Value IsNot mDetailEditor2 Then
                oDefaultCharacteristicRestrictionsEditor.Controls.Remove(oOldEditor)
                oDefaultCharacteristicRestrictionsEditor.Visible = True
                oDefaultCharacteristicRestrictionsEditor.Controls.Add(oNewEditor)
                oNewEditor.Visible = True
            End If
            mDetailEditor2 = oNewEditor
        End Set
    End Property

    '=======================================================================================
    Protected Overrides Sub ToDialog()
        '-----------------------------------------------------------------------------
        Dim bReadOnly As Boolean
        '---------------------------------------------------------------
        Dim m As QDbException = Nothing
        '---------------------------------
        Dim sText As New QDpPropertyMulti
        ' Each collector receives one value per selected exception, so a single control can show
        ' the shared value of a multiple selection.
        Dim sActive As New QDpPropertyMulti
        Dim sStructure1 As New QDpPropertyMulti
        Dim sStructure2 As New QDpPropertyMulti
        Dim eCalculationTime As New QDpPropertyMulti
        Dim sOnDataCells As New QDpPropertyMulti
        Dim sOnDataCellsStructure1 As New QDpPropertyMulti
        Dim sOnDataCellsStructure2 As New QDpPropertyMulti
        Dim sOnDataCellsStructureMember1 As New QDpPropertyMulti
        Dim sOnDataCellsStructureMember2 As New QDpPropertyMulti
        Dim sOnTuple As New QDpPropertyMulti
        Dim sPresentationOnTuple As New QDpPropertyMulti
        Dim sType As New QDpPropertyMulti
        Dim sSwitch As New QDpPropertyMulti
        '---------------------------------
        Dim oSheet As QDbQuery = Nothing
        ' When there is no context or no view, the whole fill step is skipped and only the
        ' read-only flag and the base call below run.
        If Not CommandContext Is Nothing AndAlso CommandContext.ViewsCount > 0 Then
            oSheet = QDgGlobal.CommandManager(Me).ApplicationData.Query
            For Each c As IQDView In CommandContext.Views
                m = DirectCast(c.ModelObject, QDbException)
                ' The flag stays True once any exception denies change rights; for example, three
                ' objects with one denied make the whole page read-only.
                bReadOnly = (bReadOnly OrElse (Not m.IsChangeGranted))
                sText.Add(m.Text)
                sActive.Add(m.Active)
                sStructure1.Add(m.StructureMember1)
                sStructure2.Add(m.StructureMember2)
                eCalculationTime.Add(m.EvaluateBeforeListCalculation)
                sOnDataCells.Add(m.DisplayOnDataCells)
                sOnDataCellsStructure1.Add(m.DisplayOnDataCellsStructure1)
                sOnDataCellsStructure2.Add(m.DisplayOnDataCellsStructure2)
                sOnDataCellsStructureMember1.Add(m.DisplayOnDataCellsStructureMember1)
                sOnDataCellsStructureMember2.Add(m.DisplayOnDataCellsStructureMember2)
                sOnTuple.Add(m.DisplayOnTuple)
                sPresentationOnTuple.Add(m.PresentationOnTuple)
                sType.Add(m.ExceptionType)
                sSwitch.Add(m.Switch)
            Next
            '---------------------------------
            BeginInit()
            '---------------------------------
            If Me.CommandContext.ViewsCount = 1 Then
                Dim Exception As QDbException = _
                DirectCast(Me.CommandContext.FirstView.ModelObject, QDbException)

            End If
            '-----------------------------------------------------------------------------
            oActive.FromPropertyMulti(sActive)

            oDescription.FromPropertyMulti(sText)
            ' The two structure lookups only appear when the sheet has that structure; otherwise
            ' the control is hidden and its collector is not read.
            If Not oSheet.Sheet.FirstStructure Is Nothing Then
                ' The shared MetaStructureAll provider is pointed at the first structure right
                ' before it is assigned and read, and the second block repoints the same instance
                ' to the second structure.
                QDmMetaBase.MetaStructureAll.Structure = oSheet.Sheet.FirstStructure
                oDefinedOnStructure1.DataProvider = QDmMetaBase.MetaStructureAll
                oDefinedOnStructure1.FromPropertyMulti(sStructure1)
                oDefinedOnStructure1.Text = oSheet.Sheet.FirstStructure.Text.ValueResolvedPlain
                oDefinedOnStructure1.Visible = True

            Else
                oDefinedOnStructure1.Visible = False
            End If
            If Not oSheet.Sheet.SecondStructure Is Nothing Then
                QDmMetaBase.MetaStructureAll.Structure = oSheet.Sheet.SecondStructure
                oDefinedOnStructure2.DataProvider = QDmMetaBase.MetaStructureAll
                oDefinedOnStructure2.FromPropertyMulti(sStructure2)
                oDefinedOnStructure2.Text = oSheet.Sheet.SecondStructure.Text.ValueResolvedPlain
                oDefinedOnStructure2.Visible = True
            Else
                oDefinedOnStructure2.Visible = False
            End If
            oCalculationTime.FromPropertyMulti(eCalculationTime)
            ' Both presentation mode lookups share one provider, but each is filled only when its
            ' structure exists.
            oPresentationCellsStructure1.DataProvider = QDmMetaBase.MetaExceptionPresentationOnCells
            oPresentationCellsStructure2.DataProvider = QDmMetaBase.MetaExceptionPresentationOnCells
            If Not oSheet.Sheet.FirstStructure Is Nothing Then
                oPresentationCellsStructure1.FromPropertyMulti(sOnDataCellsStructure1)
                ' The shared MetaStructure provider is repointed here, and the member lookup is
                ' filled while it still refers to this structure.
                QDmMetaBase.MetaStructure.Structure = oSheet.Sheet.FirstStructure
                oPresentationCellsStructureMember1.DataProvider = QDmMetaBase.MetaStructure
                oPresentationCellsStructureMember1.FromPropertyMulti(sOnDataCellsStructureMember1)
                oDefaultPresentationCellsStructure1.Text = oSheet.Sheet.FirstStructure.Text.ValueResolvedPlain
                oDefaultPresentationCellsStructure1.Visible = True
            Else
                oDefaultPresentationCellsStructure1.Visible = False

            End If
            If Not oSheet.Sheet.SecondStructure Is Nothing Then
                oPresentationCellsStructure2.FromPropertyMulti(sOnDataCellsStructure2)
                ' The same MetaStructure instance now refers to the second structure and feeds the
                ' second member lookup.
                QDmMetaBase.MetaStructure.Structure = oSheet.Sheet.SecondStructure
                oPresentationCellsStructureMember2.DataProvider = QDmMetaBase.MetaStructure
                oPresentationCellsStructureMember2.FromPropertyMulti(sOnDataCellsStructureMember2)

                oDefaultPresentationCellsStructure2.Text = oSheet.Sheet.SecondStructure.Text.ValueResolvedPlain
                oDefaultPresentationCellsStructure2.Visible = True
            Else
                oDefaultPresentationCellsStructure2.Visible = False
            End If
            oPresentationTuples.DataProvider = QDmMetaBase.MetaExceptionPresentationOnTuple
            oPresentationTuples.FromPropertyMulti(sPresentationOnTuple)

            oPresentationCellsActive.FromPropertyMulti(sOnDataCells)

            oPresentationTuplesActive.FromPropertyMulti(sOnTuple)

            oSwitch.FromPropertyMulti(sSwitch)


            'show switch tab if needed
            If QDgCapabilities.IsSwitchVisible Then
                ' Checking Contains first means calling ToDialog again never adds the switch tab
                ' twice or removes a tab that is not there.
                If Not Me.oTabControl.TabPages.Contains(Me.oPageContent) Then

                    Me.oTabControl.TabPages.Add(Me.oPageContent)
                End If
            Else
                If Me.oTabControl.TabPages.Contains(Me.oPageContent) Then

                    Me.oTabControl.TabPages.Remove(Me.oPageContent)
                End If
            End If

            ' exception type default operator
            oExceptionType.DataProvider = QDmMetaBase.MetaExceptionType
            oExceptionType.FromPropertyMulti(sType)
            '-----------------------------------------------------------------------------
            oPanelEditButton.Visible = TypeOf Me.ParentForm Is QDfMain

            ' The member lookup is editable only when the presentation mode is "SELECTED"; any
            ' other mode makes it read-only, and a Nothing value leaves its current state
            ' unchanged.
            If Not sOnDataCellsStructure1.Value Is Nothing Then
                If sOnDataCellsStructure1.Value.ToString() = "SELECTED" Then
                    Me.oPresentationCellsStructureMember1.ReadOnly = False
                Else
                    Me.oPresentationCellsStructureMember1.ReadOnly = True
                End If
            End If

            If Not sOnDataCellsStructure2.Value Is Nothing Then
                If sOnDataCellsStructure2.Value.ToString() = "SELECTED" Then
                    Me.oPresentationCellsStructureMember2.ReadOnly = False
                Else
                    Me.oPresentationCellsStructureMember2.ReadOnly = True
                End If
            End If


            '-----------------------------------------------------------------------------
            Me.EndInit()
            '-----------------------------------------------------------------------------
            TargetActiveValueChangedHandler(Nothing, QDaEventArgs.Empty)
        End If
        '-----------------------------------------------------------------------------
        Me.ReadOnly = bReadOnly
        ' The base ToDialog runs last, after every control holds its loaded value.
        MyBase.ToDialog()
    End Sub

    ''' <summary>
    ''' Accepts only QDbException objects, and only after the base check passes; when the base check
    ''' fails, the function ends without a Return and so gives False.
    ''' </summary>
    Public Overrides Function CanDisplay(ByVal iModelObject As IQDDisplayable) As Boolean
        If MyBase.CanDisplay(iModelObject) Then
            Return (TypeOf iModelObject Is QDbException)
        End If
    End Function

    ''' <summary>
    ''' Gives the base page access to this page's tab control.
    ''' </summary>
    Public Overrides ReadOnly Property TabControl() As System.Windows.Forms.TabControl
        Get
            '-----------------------------------------------------------------------------
            Return Me.oTabControl
            '-----------------------------------------------------------------------------
        End Get
    End Property

    ''' <summary>
    ''' Exposes the page's oEventDispatcher through IQDEventDispatcher.
    ''' </summary>
    Public ReadOnly Property EventDispatcher() As QDdEventDispatcher Implements IQDEventDispatcher.EventDispatcher
        Get
            '-----------------------------------------------------------------------------
            Return oEventDispatcher
            '-----------------------------------------------------------------------------
        End Get
    End Property

    '=======================================================================================
    Private Sub TargetActiveValueChangedHandler(ByVal iSender As Object, ByVal e As QDaEventArgs)
        '-----------------------------------------
        If oPresentationCellsActive.Value = CheckState.Checked Then
            Me.oDefaultPresentationCellsStructure1.ReadOnly = False
            Me.oDefaultPresentationCellsStructure2.ReadOnly = False
        Else
            Me.oDefaultPresentationCellsStructure1.ReadOnly = True
            Me.oDefaultPresentationCellsStructure2.ReadOnly = True
        End If
        ' The tuple presentation lookup follows the same rule, and is editable only when its
        ' activation box is Checked.
        If oPresentationTuplesActive.Value = CheckState.Checked Then
            Me.oPresentationTuples.ReadOnly = False
        Else
            Me.oPresentationTuples.ReadOnly = True
        End If
        '-----------------------------------------
    End Sub

End Class
