' Implements a property page that shows and edits the settings of one or more drilldowns selected
' together. InitUI fills the fixed combo box lists and presentation options, and InitTexts sets
' every caption. ToDialog reads each selected view's QDbDrilldown into one QDpPropertyMulti per
' property, then loads those collectors into the controls between BeginInit and EndInit. It then
' sets read-only state, visibility and tabs from two sources: whether hierarchies are available
' and which server capabilities QDgCapabilities reports. The two Changed handlers keep dependent
' sort and text-kind controls in step with their driving control, and ToDialog calls them directly
' so the state is right immediately after loading.
Option Strict On
Option Explicit On

''' <summary>
''' This class implements a property page to edit the properties of a drilldown.
''' </summary>
Partial Friend Class QDuPropPageDrilldown
    Inherits QDuPropPageBase

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Initializes all controls of the UI.
    ''' </summary>
    Protected Overrides Sub InitUI()

        ' The list is cleared before entries are added, so a repeated InitUI call rebuilds the
        ' list instead of appending duplicates; the same pattern is used for every fixed list
        ' below.
        oHierarchyBookedValues.Items.Clear()
        oHierarchyBookedValues.Items.Add( _
            QDgGlobal.TextPool("363", "Do not display booked values"))
        oHierarchyBookedValues.Items.Add( _
            QDgGlobal.TextPool("364", "Display booked values as additional child node"))

        oHierarchyChildPosition.Items.Clear()
        oHierarchyChildPosition.Items.Add( _
            QDgGlobal.TextPool("365", "Display children below parent"))
        oHierarchyChildPosition.Items.Add( _
            QDgGlobal.TextPool("366", "Display children above parent"))

        oHierarchySPOC.Items.Clear()
        oHierarchySPOC.Items.Add( _
            QDgGlobal.TextPool("367", "Display the single children of a node"))
        oHierarchySPOC.Items.Add( _
            QDgGlobal.TextPool("368", "Suppress the single children of a node"))

        oResultStandardisation.Items.Clear()
        oResultStandardisation.Items.Add( _
            QDgGlobal.TextPool("369", "No normalization"))
        oResultStandardisation.Items.Add( _
            QDgGlobal.TextPool("370", "Query result"))
        oResultStandardisation.Items.Add( _
            QDgGlobal.TextPool("371", "Overall result"))
        oResultStandardisation.Items.Add( _
            QDgGlobal.TextPool("372", "Result"))

        ' Binds the hierarchy field's F4 button to the application's "SelectHierarchy" command,
        ' makes the button available, and shows it as an icon only.
        oHierarchy.oButtonF4.Command = QDbApplicationData.Commands().Item( _
            "SelectHierarchy")
        oHierarchy.WithF4 = True
        oHierarchy.oButtonF4.PresentationStyle = QDiButtonCommand.Presentation.Icon

        ' Sets these combo based controls to present their entries as text rather than as
        ' technical names.
        oValuePresentation.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oValuePresentationText.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oSortDirection.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oSortDisplay.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oResultStandardisation.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oDisplayResult.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oVisualizationLevel.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oHierarchyStartLevel.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oHierarchySPOC.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oHierarchySortDisplay.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oHierarchySortDirection.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oHierarchyChildPosition.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oHierarchyBookedValues.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oIsEmpty.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oF4QueryDesign.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oF4QueryExec.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text

        oIsEmpty.Items.Clear()
        oIsEmpty.Items.Add(QDgGlobal.TextPool("548", "Booked values"))
        oIsEmpty.Items.Add(QDgGlobal.TextPool("549", "Characteristic relationships"))
        oIsEmpty.Items.Add(QDgGlobal.TextPool("550", "Master data"))

        oF4QueryDesign.Items.Clear()
        oF4QueryDesign.Items.Add(QDgGlobal.TextPool("553", "Only posted values for navigation"))
        oF4QueryDesign.Items.Add(QDgGlobal.TextPool("554", "Only values in InfoProvider"))
        oF4QueryDesign.Items.Add(QDgGlobal.TextPool("555", "Values in master data table"))
        ' The design-time read mode list is filled and later loaded in ToDialog, but the control
        ' stays hidden on this page.
        oF4QueryDesign.Visible = False

        oF4QueryExec.Items.Clear()
        ' Uses the same text keys, 553 to 555, as the design-time list, so both read mode lists
        ' show identical entries.
        oF4QueryExec.Items.Add(QDgGlobal.TextPool("553", "Only posted values for navigation"))
        oF4QueryExec.Items.Add(QDgGlobal.TextPool("554", "Only values in InfoProvider"))
        oF4QueryExec.Items.Add(QDgGlobal.TextPool("555", "Values in master data table"))

        ' Refresh priority has a fixed list of exactly two literal entries, "1" and "2", rather
        ' than text pool entries.
        oIniViewPrio.Items.Clear()
        oIniViewPrio.Items.Add("1")
        oIniViewPrio.Items.Add("2")


        oDefaultSelectionMode.Visible = False

        oHierarchyDisaggregation.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text

        ' The base initialization runs only after this page has configured its own controls.
        MyBase.InitUI()

    End Sub

    ''' <summary>
    ''' Initializes all texts.
    ''' </summary>
    Protected Overrides Sub InitTexts()

        ' The base texts are set first, and then this page assigns its own captions.
        MyBase.InitTexts()

        oPageGeneral.Text = QDgGlobal.TextPool("300", "General")
        oTechicalName.Text = QDgGlobal.TextPool("269", "Technical name")
        oDescription.Text = QDgGlobal.TextPool("270", "Description")
        ' TextDefault holds the caption for the option that falls back to a default instead of a
        ' value of its own.
        oDescription.TextDefault = QDgGlobal.TextPool("271", "Use precalculated default text")

        oPageDisplay.Text = QDgGlobal.TextPool("275", "Display")
        oDefaultTextPresentation.Text = QDgGlobal.TextPool("337", "Text presentation")
        oDefaultTextPresentation.TextDefault = QDgGlobal.TextPool("338", "Use characteristic setting")
        oValuePresentation.Text = QDgGlobal.TextPool("339", "Display as...")
        ' Display-related defaults use key 287 here, while the characteristic-level settings use
        ' key 338.
        oValuePresentation.TextDefault = QDgGlobal.TextPool("287", "Use keyfigure setting")
        oValuePresentationText.Text = QDgGlobal.TextPool("340", "Text kind")
        oValuePresentationText.TextDefault = QDgGlobal.TextPool("287", "Use keyfigure setting")

        oDefaultSort.Text = QDgGlobal.TextPool("341", "Sort settings")
        oDefaultSort.TextDefault = QDgGlobal.TextPool("338", "Use characteristic setting")
        oSortCharacteristic.Text = QDgGlobal.TextPool("342", "Sort object")
        oSortCharacteristic.TextDefault = QDgGlobal.TextPool("287", "Use keyfigure setting")
        oSortDisplay.Text = QDgGlobal.TextPool("343", "Sort by")
        oSortDisplay.TextDefault = QDgGlobal.TextPool("287", "Use keyfigure setting")
        oSortDirection.Text = QDgGlobal.TextPool("344", "Sort direction")
        oSortDirection.TextDefault = QDgGlobal.TextPool("287", "Use keyfigure setting")

        oGroupResultPresentation.Text = QDgGlobal.TextPool("345", "Result presentation")

        oDisplayResult.Text = QDgGlobal.TextPool("346", "Display of result lines")

        ' The visualization level texts use letter keys such as ZUA rather than numeric ones, and
        ' are looked up the same way.
        oGroupVisualizationLevel.Text = QDgGlobal.TextPool("ZUA", "Visualization level")
        oVisualizationLevelInfo.Text = _
            QDgGlobal.TextPool("ZTV", _
            "Specify here in which overview list the characteristic should appear")
        oVisualizationLevel.Text = QDgGlobal.TextPool("ZTQ", "Display characteristic:")

        oDisplayResult.TextDefault = QDgGlobal.TextPool("338", "Use characteristic setting")
        oVisualizationLevel.TextDefault = QDgGlobal.TextPool("338", "Use characteristic setting")

        oResultStandardisation.Text = QDgGlobal.TextPool("347", "Standardisation of result lines")
        oResultStandardisation.TextDefault = QDgGlobal.TextPool("287", "Use keyfigure setting")

        oPageHierarchy.Text = QDgGlobal.TextPool("348", "Hierarchy")
        oActive.Text = QDgGlobal.TextPool("349", "You activate all hierarchy settings below with this checkbox")
        oHierarchy.Text = QDgGlobal.TextPool("350", "Selected hierarchy")

        oHierarchySort.Text = QDgGlobal.TextPool("341", "Sort settings")
        oHierarchySort.TextDefault = QDgGlobal.TextPool("338", "Use characteristic setting")
        oHierarchySortDisplay.Text = QDgGlobal.TextPool("343", "Sort by")
        oHierarchySortDisplay.TextDefault = QDgGlobal.TextPool("287", "Use keyfigure setting")
        oHierarchySortDirection.Text = QDgGlobal.TextPool("344", "Sort direction")
        oHierarchySortDirection.TextDefault = QDgGlobal.TextPool("287", "Use keyfigure setting")

        oGroupHierarchySettings.Text = QDgGlobal.TextPool("351", "Hierarchy settings")
        oHierarchyStartLevel.Text = QDgGlobal.TextPool("352", "Start level")
        oHierarchyStartLevel.TextDefault = QDgGlobal.TextPool("353", "Use hierarchy setting")
        oHierarchyChildPosition.Text = QDgGlobal.TextPool("354", "Position of child nodes")
        oHierarchyChildPosition.TextDefault = QDgGlobal.TextPool("353", "Use hierarchy setting")
        oHierarchySPOC.Text = QDgGlobal.TextPool("355", "Parents with only one child")
        oHierarchySPOC.TextDefault = QDgGlobal.TextPool("353", "Use hierarchy setting")
        oHierarchyBookedValues.Text = QDgGlobal.TextPool("356", "Booked value display")
        oHierarchyBookedValues.TextDefault = QDgGlobal.TextPool("353", "Use hierarchy setting")

        oPageSpecial.Text = QDgGlobal.TextPool("329", "Special")
        oSelectionMode.Text = QDgGlobal.TextPool("359", "Restrictable only by a single value")
        oConversionTypeUnit.Text = QDgGlobal.TextPool("320", "Conversion type")
        oConversionTypeUnit.TextDefault = QDgGlobal.TextPool("287", "Use keyfigure setting")
        oTargetUnit.Text = QDgGlobal.TextPool("324", "Target amount")
        oTargetUnit.TextDefault = QDgGlobal.TextPool("287", "Use keyfigure setting")

        oIsEmpty.Text = QDgGlobal.TextPool("551", "Result set access mode")
        oIsEmpty.TextDefault = QDgGlobal.TextPool("338", "Use characteristic setting")

        oF4QueryDesign.Text = QDgGlobal.TextPool("556", "Design Time - Member access read mode")
        oF4QueryDesign.TextDefault = QDgGlobal.TextPool("338", "Use characteristic setting")

        oF4QueryExec.Text = QDgGlobal.TextPool("552", "Member access read mode")
        oF4QueryExec.TextDefault = QDgGlobal.TextPool("338", "Use characteristic setting")

        oGroupSelectionMode.Text = QDgGlobal.TextPool("557", "Selection mode")

        oPagePlanning.Text = QDgGlobal.TextPool("325", "Planning")
        oLabelPlanning.Text = QDgGlobal.TextPool("586", "This setting is only enabled if a presentation hierarchy is set to the characteristic")
        ' Planning on hierarchy nodes falls back to the hierarchy's own setting when it has no
        ' value, as the other hierarchy settings do.
        oHierarchyDisaggregation.Text = QDgGlobal.TextPool("577", "Planning On Hierarchy Nodes")
        oHierarchyDisaggregation.TextDefault = QDgGlobal.TextPool("353", "Use hierarchy setting")

        oIniViewPrio.Text = QDgGlobal.TextPool("ZUH", "Refresh Variables")
        oIniViewPrio.TextDefault = QDgGlobal.TextPool("338", "Use characteristic setting")

        oUID.Text = QDgGlobal.TextPool("439", "UID")

        oPageContent.Text = QDgGlobal.TextPool("ZTJ", "Content")
        oSwitch.Text = QDgGlobal.TextPool("ZTK", "Switch")
        oLabelSwitch.Text = QDgGlobal.TextPool("ZTI", "Entering a switch here makes the switch element dependent on this switch. It will only be available in the executed report if the switch is activated in the switch framework. Enter the name of the switch here.")


        oCumulatedDisplay.Text = QDgGlobal.TextPool("317", "Cumulated")
        oCumulatedDisplay.TextDefault = QDgGlobal.TextPool("338", "Use characteristic setting")
    End Sub

    ''' <summary>
    ''' Sets the data into the UI.
    ''' </summary>
    Protected Overrides Sub ToDialog()

        ' iReadOnly starts as False and is ORed over all views, so a single drilldown without
        ' change permission makes the whole page read-only.
        Dim iReadOnly As Boolean
        Dim iDrilldown As QDbDrilldown
        ' Each QDpPropertyMulti collects the value of one property from every selected drilldown,
        ' and the matching control later receives the whole set through FromPropertyMulti.
        Dim iPropDescription As New QDpPropertyMulti
        Dim iPropValuePresentation As New QDpPropertyMulti
        Dim iPropValuePresentationText As New QDpPropertyMulti

        Dim iPropHierarchySortDirection As New QDpPropertyMulti
        Dim iPropHierarchySortType As New QDpPropertyMulti
        Dim iPropSortDirection As New QDpPropertyMulti
        Dim iPropSortType As New QDpPropertyMulti
        Dim iPropSortObject As New QDpPropertyMulti

        Dim iPropDisplayResult As New QDpPropertyMulti
        Dim iPropVisualizationLevel As New QDpPropertyMulti
        Dim iPropStandardisation As New QDpPropertyMulti
        Dim iPropRestrictOneValue As New QDpPropertyMulti
        Dim iPropHierarchyDisaggregation As New QDpPropertyMulti

        Dim iPropHierarchyActive As New QDpPropertyMulti
        Dim iPropHierarchy As New QDpPropertyMulti
        Dim iPropHierarchyExpandLevel As New QDpPropertyMulti
        Dim iPropHierarchyChildPosition As New QDpPropertyMulti
        Dim iPropHierarchySuppress As New QDpPropertyMulti
        Dim iPropHierarchySuppressPostableNodes As New QDpPropertyMulti

        Dim iPropIsEmpty As New QDpPropertyMulti
        Dim iPropF4QueryDesign As New QDpPropertyMulti
        Dim iPropF4QueryExec As New QDpPropertyMulti
        Dim iPropIniViewPrio As New QDpPropertyMulti
        Dim iPropUID As New QDpPropertyMulti

        Dim iPropSwitch As New QDpPropertyMulti
        Dim iPropCumulated As New QDpPropertyMulti

        ' Both value presentation lists are emptied before their data providers are assigned
        ' further down.
        oValuePresentation.Items.Clear()
        oValuePresentationText.Items.Clear()
        ' The following four flags start as True and can only turn False while the views are
        ' scanned, so each one holds only if every drilldown agrees.
        Dim iCharacteristicFound As Boolean = True
        Dim iHierarchyFound As Boolean = True
        Dim iCanDisaggregeted As Boolean = True
        Dim iIsFilterWithSortinfo As Boolean = True

        ' Without a command context or with zero views nothing is loaded, but the page is still
        ' set writable and the base ToDialog still runs.
        If Not (CommandContext Is Nothing) AndAlso CommandContext.ViewsCount > 0 Then

            For Each iView As IQDView In CommandContext.Views

                ' CType raises an InvalidCastException if a view's model object is not a
                ' QDbDrilldown.
                iDrilldown = CType(iView.ModelObject, QDbDrilldown)
                iReadOnly = iReadOnly OrElse Not iDrilldown.IsChangeGranted

                iPropDescription.Add(iDrilldown.Text)
                iPropValuePresentation.Add(iDrilldown.ValuePresentation)
                iPropValuePresentationText.Add(iDrilldown.ValuePresentationText)

                iPropSortObject.Add(iDrilldown.SortObject)
                iPropSortDirection.Add(iDrilldown.SortDirection)
                iPropSortType.Add(iDrilldown.SortType)

                iPropDisplayResult.Add(iDrilldown.DisplayResult)
                iPropVisualizationLevel.Add(iDrilldown.VisualizationLevel)

                ' Drilldowns without a parent filter leave the flag unchanged; any drilldown whose
                ' parent filter is reusable sets it to False.
                If Not iDrilldown.ParentFilter Is Nothing Then
                    iIsFilterWithSortinfo = iIsFilterWithSortinfo AndAlso (Not (iDrilldown.ParentFilter.Reusable))
                End If

                iPropIsEmpty.Add(iDrilldown.IsEmpty)

                iPropHierarchyActive.Add(iDrilldown.HierarchyActive)
                iPropHierarchy.Add(iDrilldown.HierarchyText)
                iPropHierarchyChildPosition.Add(iDrilldown.HierarchyChildPosition)
                iPropHierarchyExpandLevel.Add(iDrilldown.HierarchyExpandLevel)
                iPropHierarchySuppress.Add(iDrilldown.HierarchySuppressParentsWithOneChild)
                iPropHierarchySuppressPostableNodes.Add(iDrilldown.HierarchySuppressPostableNodes)
                iPropHierarchySortDirection.Add(iDrilldown.HierarchySortDirection)
                iPropHierarchySortType.Add(iDrilldown.HierarchySortType)

                ' Once False the flag is never checked again, and a drilldown without a
                ' characteristic does not change it. For example, with views A (has hierarchies),
                ' B (none) and C, the flag becomes False at B and C is not examined.
                If iCharacteristicFound Then
                    If (Not iDrilldown.Characteristic Is Nothing) Then
                        iCharacteristicFound = iDrilldown.Characteristic.HierarchiesExist
                    End If
                End If

                ' The flag stays True only if every drilldown has a hierarchy assigned.
                If iHierarchyFound Then
                    iHierarchyFound = iDrilldown.WithHierarchy
                End If

                ' The flag stays True only if postable-node suppression is changeable on every
                ' drilldown; it is used later to restrict the booked values control.
                If iCanDisaggregeted Then
                    iCanDisaggregeted = iDrilldown.HierarchySuppressPostableNodesChangeable
                End If

                iPropHierarchyDisaggregation.Add(iDrilldown.HierarchyDisaggregation)
                iPropF4QueryDesign.Add(iDrilldown.F4QueryDesign)
                iPropF4QueryExec.Add(iDrilldown.F4QueryExec)
                iPropRestrictOneValue.Add(iDrilldown.RestrictOnlyOneValue)
                iPropIniViewPrio.Add(iDrilldown.IniViewPrio)
                iPropUID.Add(iDrilldown._UID)

                iPropSwitch.Add(iDrilldown.Switch)
                iPropCumulated.Add(iDrilldown.Cumulated)
            Next

            ' All control loading and state changes below happen between BeginInit and EndInit.
            BeginInit()

            ' The technical name is shown, read-only, only when exactly one drilldown is selected;
            ' with several drilldowns the field is hidden.
            If CommandContext.ViewsCount = 1 Then
                iDrilldown = CType(CommandContext.FirstView.ModelObject, QDbDrilldown)
                oTechicalName.Value = iDrilldown.Name.Value
                oTechicalName.ReadOnly = True
                WithTechnicalName = True
            Else
                WithTechnicalName = False
            End If

            oDescription.FromPropertyMulti(iPropDescription)
            oDescription.WithVariables = QDgCapabilities.IsVariableInCharacteristicDescriptionAllowed()

            ' Data providers are assigned before the matching FromPropertyMulti calls, so each
            ' control has its value source in place before values are loaded into it.
            oValuePresentation.DataProvider = QDmMetaBase.MetaValuePresentation
            oValuePresentationText.DataProvider = QDmMetaBase.MetaValuePresentationText
            oDisplayResult.DataProvider = QDmMetaBase.MetaDisplayResult
            oVisualizationLevel.DataProvider = QDmMetaBase.MetaVisualizationLevel
            oSortCharacteristic.DataProvider = QDmMetaBase.MetaSortObject
            oSortDirection.DataProvider = QDmMetaBase.MetaSortDirection
            oSortDisplay.DataProvider = QDmMetaBase.MetaSortType

            oValuePresentation.FromPropertyMulti(iPropValuePresentation)
            ' The handler is invoked explicitly so that oValuePresentationText gets its read-only
            ' state and EmptyValue from the loaded presentation before its own values are loaded
            ' on the next line.
            ValuePresentationValueChangedHandler(oValuePresentation, QDaEventArgs.Empty)

            oValuePresentationText.FromPropertyMulti(iPropValuePresentationText)
            oDisplayResult.FromPropertyMulti(iPropDisplayResult)
            oVisualizationLevel.FromPropertyMulti(iPropVisualizationLevel)

            ' The visualization level group is visible only if the server supports filters with
            ' sort info and no selected drilldown has a reusable parent filter. If either
            ' condition fails, the group is hidden.
            oGroupVisualizationLevel.Visible = If(QDgCapabilities.IsFilterWithSortInfo, iIsFilterWithSortinfo, False)

            ' EmptyValue is set before loading so that a missing sort object is shown as "as in
            ' query".
            oSortCharacteristic.EmptyValue = QDuPropItemBase.QDeEmptyValue.AsInQuery
            oSortCharacteristic.FromPropertyMulti(iPropSortObject)
            ' Called explicitly so that sort direction and sort display get their EmptyValue and
            ' lock state from the loaded sort object before their own values are loaded.
            SortCharacteristicValueChangedHandler(oSortCharacteristic, QDaEventArgs.Empty)
            oSortDirection.FromPropertyMulti(iPropSortDirection)
            oSortDisplay.FromPropertyMulti(iPropSortType)

            oHierarchyStartLevel.EmptyValue = QDuPropItemBase.QDeEmptyValue.NoDefaultDeterminable
            oHierarchyStartLevel.DataProvider = QDmMetaBase.MetaHierarchyExpandLevel
            oHierarchyChildPosition.DataProvider = QDmMetaBase.MetaHierarchyChildPosition
            oHierarchySPOC.DataProvider = QDmMetaBase.MetaHierarchySuppressParentsWithOneChild
            oHierarchyBookedValues.DataProvider = QDmMetaBase.MetaHierarchySuppressPostableNodes

            oHierarchySortDirection.DataProvider = QDmMetaBase.MetaSortDirection
            oHierarchySortDisplay.DataProvider = QDmMetaBase.MetaHierarchySortType

            oActive.FromPropertyMulti(iPropHierarchyActive)
            oHierarchy.FromPropertyMulti(iPropHierarchy)
            oHierarchyStartLevel.FromPropertyMulti(iPropHierarchyExpandLevel)
            oHierarchyChildPosition.FromPropertyMulti(iPropHierarchyChildPosition)
            oHierarchySPOC.FromPropertyMulti(iPropHierarchySuppress)
            oHierarchyBookedValues.FromPropertyMulti(iPropHierarchySuppressPostableNodes)
            ' The hierarchy sort controls show empty values as "as in hierarchy", and in each case
            ' this is set before the values are loaded.
            oHierarchySortDirection.EmptyValue = QDuPropItemBase.QDeEmptyValue.AsInHierarchy
            oHierarchySortDirection.FromPropertyMulti(iPropHierarchySortDirection)

            oHierarchySortDisplay.EmptyValue = QDuPropItemBase.QDeEmptyValue.AsInHierarchy
            oHierarchySortDisplay.FromPropertyMulti(iPropHierarchySortType)

            oHierarchy.EditBoxReadOnly = QDeEditBoxReadOnly.Never

            ' If any drilldown's characteristic has no hierarchies, the hierarchy field shows a
            ' message, the whole hierarchy tab is disabled and hierarchy activation is unchecked.
            ' The wording depends on whether one view or several are selected.
            If Not iCharacteristicFound Then
                If CommandContext.Views.Count > 1 Then
                    oHierarchy.Value = QDgGlobal.TextPool("418", "For at least one characteristic no hierarchy exists")
                Else
                    oHierarchy.Value = QDgGlobal.TextPool("416", "No hierarchies exist for this characteristic")
                End If
                oPageHierarchy.Enabled = False
                oActive.Checked = False
            Else
                oPageHierarchy.Enabled = True
                oHierarchy.ReadOnly = False
                ' Hierarchies exist, but at least one drilldown has no hierarchy assigned. A
                ' single view prompts the user to pick one through the F4 button, while several
                ' views make the field read-only. In both cases activation and the dependent
                ' hierarchy controls are locked.
                If Not iHierarchyFound Then
                    If CommandContext.Views.Count <= 1 Then
                        oHierarchy.ReadOnly = False
                        oHierarchy.Value = QDgGlobal.TextPool("417", "Please press button to select hierarchy")
                    Else
                        oHierarchy.ReadOnly = True
                    End If
                    oActive.Checked = False
                    oActive.ReadOnly = True
                    EnableHierarchyControls(False)
                Else
                    ' Every drilldown has a hierarchy. The hierarchy can be edited only for a
                    ' single view, while activation and the dependent controls are unlocked.
                    If CommandContext.Views.Count > 1 Then
                        oHierarchy.ReadOnly = True
                    Else
                        oHierarchy.ReadOnly = False
                    End If

                    oActive.ReadOnly = False
                    EnableHierarchyControls(True)

                    ' Runs after EnableHierarchyControls(True), so it overrides that call:
                    ' hierarchy sort direction is locked whenever hierarchy sort display has the
                    ' value "H".
                    CType(oHierarchySortDirection, QDuPropItemComboBoxVariable).ReadOnly = oHierarchySortDisplay.Value = "H"
                End If
            End If

            ' This step can only add a lock and never remove one. A control already locked above
            ' stays locked; otherwise it is locked unless every drilldown allows changing
            ' postable-node suppression.
            If Not oHierarchyBookedValues.ReadOnly Then
                oHierarchyBookedValues.ReadOnly = Not iCanDisaggregeted
            End If

            oHierarchyDisaggregation.DataProvider = QDmMetaBase.MetaHierarchyDisaggregation
            oHierarchyDisaggregation.FromPropertyMulti(iPropHierarchyDisaggregation)

            oIsEmpty.DataProvider = QDmMetaBase.MetaIsEmpty
            oIsEmpty.FromPropertyMulti(iPropIsEmpty)

            oF4QueryDesign.DataProvider = QDmMetaBase.MetaMemberAccessMode
            oF4QueryDesign.FromPropertyMulti(iPropF4QueryDesign)
            oF4QueryExec.DataProvider = QDmMetaBase.MetaMemberAccessMode
            oF4QueryExec.FromPropertyMulti(iPropF4QueryExec)
            oSelectionMode.FromPropertyMulti(iPropRestrictOneValue)

            oIniViewPrio.DataProvider = QDmMetaBase.MetaIniViewPrio
            oIniViewPrio.FromPropertyMulti(iPropIniViewPrio)

            oUID.FromPropertyMulti(iPropUID)
            oSwitch.FromPropertyMulti(iPropSwitch)

            ' The content tab is added or removed according to the switch capability, and the
            ' Contains checks keep repeated ToDialog calls from adding it twice or removing it
            ' when it is absent.
            If QDgCapabilities.IsSwitchVisible() Then
                If Not oTabControl.TabPages.Contains(oPageContent) Then
                    oTabControl.TabPages.Add(oPageContent)
                End If
            Else
                If oTabControl.TabPages.Contains(oPageContent) Then
                    oTabControl.TabPages.Remove(oPageContent)
                End If
            End If

            ' Each setting the server does not support is made read-only and marked through
            ' SetIncompatibleServer after its values are loaded, so existing values remain
            ' visible.
            If Not QDgCapabilities.IsEmptyFlag Then
                oIsEmpty.ReadOnly = True
                oIsEmpty.SetIncompatibleServer()
            End If

            If Not QDgCapabilities.IsF4QueryExec Then
                oF4QueryExec.ReadOnly = True
                oF4QueryExec.SetIncompatibleServer()
            End If

            If Not QDgCapabilities.IsBudgeting Then
                oHierarchyDisaggregation.ReadOnly = True
                oHierarchyDisaggregation.SetIncompatibleServer()
            End If

            ' Unlike the other capability checks, refresh priority is also hidden when the server
            ' does not support it.
            If Not QDgCapabilities.IsIniviewPio Then
                oIniViewPrio.Visible = False
                oIniViewPrio.ReadOnly = True
                oIniViewPrio.SetIncompatibleServer()
            End If

            oCumulatedDisplay.DataProvider = QDmMetaBase.MetaCumulated
            oCumulatedDisplay.FromPropertyMulti(iPropCumulated)
            ' Cumulated display is hidden and locked without support, but it is not marked as
            ' incompatible with the server.
            If Not QDgCapabilities.IsWithCumulatedDrilldown Then
                oCumulatedDisplay.Visible = False
                oCumulatedDisplay.ReadOnly = True
            End If

            EndInit()
        End If
        ' The page-wide read-only state is applied after EndInit, and the base ToDialog runs last,
        ' even when no views were loaded.
        Me.ReadOnly = iReadOnly
        MyBase.ToDialog()

    End Sub

    ''' <summary>
    ''' Sets or gets if inputs field for the meta object should be enabled for edit.
    ''' </summary>
    Public Property WithTechnicalName() As Boolean
        Get
            ' The property is backed entirely by the visibility of oTechicalName; it stores no
            ' separate state.
            Return oTechicalName.Visible
        End Get
        Set(ByVal iEnabled As Boolean)
            oTechicalName.Visible = iEnabled
        End Set
    End Property

    ''' <summary>
    ''' Returns True, if the property dialog can display the object.
    ''' </summary>
    ''' <param name="iModelObject"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function CanDisplay(ByVal iModelObject As IQDDisplayable) As Boolean
        ' Returns True only for drilldowns that the base accepts, that are not QDbVariable
        ' instances and that are not key figures. Every other object reaches End Function and
        ' returns the Boolean default, False.
        If MyBase.CanDisplay(iModelObject) AndAlso TypeOf iModelObject Is QDbDrilldown AndAlso Not TypeOf iModelObject Is QDbVariable Then
            Return Not DirectCast(iModelObject, QDbDrilldown).IsKeyfigure
        End If
    End Function

    ''' <summary>
    ''' Gives the base class access to this page's tab control.
    ''' </summary>
    Public Overrides ReadOnly Property TabControl() As System.Windows.Forms.TabControl
        Get
            Return oTabControl
        End Get
    End Property

    ''' <summary>
    ''' Handles if value for presentation is Key -> Disable Text kind.
    ''' </summary>
    ''' <param name="iSender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ValuePresentationValueChangedHandler(ByVal iSender As Object, _
             ByVal e As QDaEventArgs) Handles oValuePresentation.Changed

        ' Presentation values "4" and "1" lock text kind and make its empty value Empty. Any other
        ' value, including an empty one, unlocks it and shows the empty value as
        ' NoDefaultDeterminable.
        If oValuePresentation.Value = "4" Then
            oValuePresentationText.EmptyValue = QDuPropItemBase.QDeEmptyValue.Empty
            oValuePresentationText.ReadOnly = True
        ElseIf oValuePresentation.Value = "1" Then
            oValuePresentationText.EmptyValue = QDuPropItemBase.QDeEmptyValue.Empty
            oValuePresentationText.ReadOnly = True
        Else
            oValuePresentationText.EmptyValue = QDuPropItemBase.QDeEmptyValue.NoDefaultDeterminable
            oValuePresentationText.ReadOnly = False
        End If

    End Sub

    Private Sub SortCharacteristicValueChangedHandler(ByVal iSender As Object, _
            ByVal e As QDaEventArgs) Handles oSortCharacteristic.Changed

        ' An empty value, the name of the AsInQuery constant and the literal "AS_IN_QUERY" are all
        ' treated as sorting as in the query. In that case direction and display are locked and
        ' show "as in query"; any other sort object unlocks both, with an empty value meaning
        ' Empty.
        If oSortCharacteristic.Value = "" OrElse _
            oSortCharacteristic.Value = QDgConstants.Values.AsInQuery.Name OrElse _
            oSortCharacteristic.Value = "AS_IN_QUERY" Then

            oSortDirection.EmptyValue = QDuPropItemBase.QDeEmptyValue.AsInQuery
            oSortDirection.ReadOnly = True
            oSortDisplay.EmptyValue = QDuPropItemBase.QDeEmptyValue.AsInQuery
            oSortDisplay.ReadOnly = True

        Else
            oSortDirection.EmptyValue = QDuPropItemBase.QDeEmptyValue.Empty
            oSortDirection.ReadOnly = False
            oSortDisplay.EmptyValue = QDuPropItemBase.QDeEmptyValue.Empty
            oSortDisplay.ReadOnly = False
        End If

    End Sub

    ''' <summary>
    ''' Sets each control's ReadOnly to the negation of the argument, so True unlocks the hierarchy
    ''' sort and settings controls and False locks them. The three CType conversions raise an
    ''' InvalidCastException if a control is not a QDuPropItemComboBoxVariable.
    ''' </summary>
    Private Sub EnableHierarchyControls(ByVal iReadOnly As Boolean)
        oHierarchySort.ReadOnly = Not (iReadOnly)
        CType(oHierarchySortDisplay, QDuPropItemComboBoxVariable).ReadOnly = Not iReadOnly
        CType(oHierarchySortDirection, QDuPropItemComboBoxVariable).ReadOnly = Not iReadOnly

        CType(oHierarchyStartLevel, QDuPropItemComboBoxVariable).ReadOnly = Not iReadOnly

        oHierarchyChildPosition.ReadOnly = Not iReadOnly
        oHierarchySPOC.ReadOnly = Not iReadOnly
        oHierarchyBookedValues.ReadOnly = Not iReadOnly
    End Sub
End Class
