' Shows and edits the settings of one query object as a tabbed property page. InitUI prepares an
' empty variable-order tree and the date and technical-name checks. ToDialog then reads the query
' from the first view of the command context, wraps each setting in a QDpPropertyMulti and loads
' the controls between BeginInit and EndInit. The read-only state follows the query's change
' permission and planning status. The result-position and zero-suppression controls share one
' preview picture, which UpdateRowsColumnsValueVisualization picks from embedded bitmaps whenever
' any of the four values changes. InitTexts fills every caption from the text pool.
Imports System.ComponentModel
Imports Syncfusion.Windows.Forms.Tools
Imports System.Reflection
Imports Syncfusion.Windows.Forms.Grid

#Region "QDuPropPageQuery"
Partial Friend Class QDuPropPageQuery
    Inherits QDuPropPageBase
    Implements IQDEventDispatcher


    ''' <summary>
    ''' Context for the QueryVariable area, created in InitUI and used only to build the initial
    ''' empty tree root there.
    ''' </summary>
    Private mDisplayContext As QDbDisplayContext
    ''' <summary>
    ''' InitUI sets this to an empty placeholder node; ToDialog replaces it with the displayed
    ''' variable order of the loaded query and hands it to oTreeVariableOrder.
    ''' </summary>
    Private mRoot As QDbViewNode

    ''' <summary>
    ''' InitializeComponent must run before OnNew, because OnNew assigns commands to buttons that
    ''' the designer code creates.
    ''' </summary>
    Sub New()
        MyBase.New()
        InitializeComponent()
        'set the button commands
        Me.OnNew()
    End Sub

#Region "Methods"
    ''' <summary>
    ''' Binds the two reorder buttons to commands looked up by name in the shared command
    ''' collection. It is overridable, so a derived page can bind other commands.
    ''' </summary>
    Protected Overridable Sub OnNew()
        oButtonVariableOrderUp.Command = QDbApplicationData.Commands.Item("VariableOrderUp")
        oButtonVariableOrderDown.Command = QDbApplicationData.Commands.Item("VariableOrderDown")
    End Sub


    ''' <summary>
    ''' Sets up this page's own fields and control options before handing over to the base InitUI.
    ''' </summary>
    Protected Overrides Sub InitUI()
        mDisplayContext = New QDbDisplayContext(QDeAreaType.QueryVariable)
        mRoot = QDbViewNode.Create(mDisplayContext, "")
        oTextBoxTechnicalName.CheckTechnicalName = True
        oTextBoxKeyDate.Characteristic = QDmMetaBase.MetaDate
        MyBase.InitUI()
    End Sub

    ''' <summary>
    ''' The setter stores the value in the shared field and also forwards it to the variable-order
    ''' tree, so the tree's node labels follow the same technical-name presentation as the rest of
    ''' the page.
    ''' </summary>
    Public Overrides Property TechnicalNamePresentation() As QueryDesigner.QDeTechnicalNamePresentation
        Get
            Return mTechnicalNamePresentation
        End Get
        Set(ByVal Value As QDeTechnicalNamePresentation)
            mTechnicalNamePresentation = Value
            oTreeVariableOrder.TechnicalNamePresentation = Value
        End Set
    End Property

    'copy model -> dialog
    Protected Overrides Sub ToDialog()
        ' The key date control gets the date characteristic again on every load, not only in
        ' InitUI.
        oTextBoxKeyDate.Characteristic = QDmMetaBase.MetaDate

        ' Stays False when there is no view, so an empty context leaves the page editable.
        Dim lDialogReadOnly As Boolean
        Dim lQuery As QDbQuery
        Dim lFrm As QDfForm = Me.FindForm()

        ' Each setting is wrapped in its own QDpPropertyMulti, because the controls load through
        ' FromPropertyMulti. Only view 0 is read, so each wrapper holds exactly one value.
        Dim lTextProperty As New QDpPropertyMulti
        Dim lTechnicalNameProperty As New QDpPropertyMulti
        Dim lKeyDateProperty As New QDpPropertyMulti
        Dim lActualDataProperty As New QDpPropertyMulti
        Dim lAddNLSProperty As New QDpPropertyMulti

        Dim lShowStylesProperty As New QDpPropertyMulti
        Dim lShowMultipleTextsProperty As New QDpPropertyMulti
        Dim lShowFormatsProperty As New QDpPropertyMulti
        Dim lShowBorUrlProperty As New QDpPropertyMulti
        Dim lShowDocumentLinksInfoProviderProperty As New QDpPropertyMulti
        Dim lShowDocumentLinksMasterDataProperty As New QDpPropertyMulti
        Dim lShowDocumentLinksMetaDataProperty As New QDpPropertyMulti
        Dim lResultColsProperty As New QDpPropertyMulti
        Dim lResultRowsProperty As New QDpPropertyMulti

        Dim lZeroSuppressionProperty As New QDpPropertyMulti
        Dim lZeroSuppressionUsageProperty As New QDpPropertyMulti
        Dim lSignPresentationProperty As New QDpPropertyMulti
        Dim lZeroPresentationProperty As New QDpPropertyMulti
        Dim lZeroStringProperty As New QDpPropertyMulti

        Dim lInputModePropertyProperty As New QDpPropertyMulti
        Dim lInputModeCalulcationHintPropertyProperty As New QDpPropertyMulti
        Dim lRfcSupportProperty As New QDpPropertyMulti
        Dim lEQSupportProperty As New QDpPropertyMulti
        Dim lODataSupportProperty As New QDpPropertyMulti
        Dim lUIDProperty As New QDpPropertyMulti

        ' Without a context or without any view, no control is touched, but ReadOnly and the base
        ' ToDialog below still run.
        If Not CommandContext Is Nothing AndAlso CommandContext.ViewsCount > 0 Then

            ' The cast needs the model object to be a QDbQuery, which CanDisplay requires before
            ' the page is shown for an object.
            lQuery = CType(CommandContext.Views(0).ModelObject, QDbQuery)
            ' A query the user may not change puts the whole page in read-only mode at the end of
            ' this method.
            lDialogReadOnly = Not lQuery.IsChangeGranted

            lTextProperty.Add(lQuery.Text)
            lTechnicalNameProperty.Add(lQuery.Name)
            lKeyDateProperty.Add(lQuery.KeyDate)
            lShowStylesProperty.Add(lQuery.ShowStyles)
            lShowMultipleTextsProperty.Add(lQuery.ShowMultipleTexts)
            lShowFormatsProperty.Add(lQuery.ShowFormats)
            lShowBorUrlProperty.Add(lQuery.ShowBorURL)

            lShowDocumentLinksInfoProviderProperty.Add(lQuery.ShowDocumentLinksInfoProvider)
            lShowDocumentLinksMasterDataProperty.Add(lQuery.ShowDocumentLinksMasterData)
            lShowDocumentLinksMetaDataProperty.Add(lQuery.ShowDocumentLinksMetaData)

            lResultColsProperty.Add(lQuery.ResultCols)
            lResultRowsProperty.Add(lQuery.ResultRows)

            lZeroSuppressionProperty.Add(lQuery.ZeroSuppression)
            lZeroSuppressionUsageProperty.Add(lQuery.ZeroSuppressionUsage)
            lSignPresentationProperty.Add(lQuery.SignPresentation)
            lZeroPresentationProperty.Add(lQuery.ZeroPresentation)
            lZeroStringProperty.Add(lQuery.ZeroString)

            lInputModePropertyProperty.Add(lQuery.InputModeQuery)
            lInputModeCalulcationHintPropertyProperty.Add(lQuery.InputModeCalculationHint)
            lRfcSupportProperty.Add(lQuery.RfcSupport)
            lEQSupportProperty.Add(lQuery.EQSupport)
            lODataSupportProperty.Add(lQuery.ODataSupport)

            lUIDProperty.Add(lQuery._UID)
            lActualDataProperty.Add(lQuery.ActualData)
            lAddNLSProperty.Add(lQuery.AddNLS)

            ' All control loading below stays inside this BeginInit, up to the matching EndInit.
            Me.BeginInit()

            ' name & description

            oTextBoxTechnicalName.FromPropertyMulti(lTechnicalNameProperty)

            ' The InfoProvider name is not wrapped in a QDpPropertyMulti; it is written straight
            ' into the control's Value.
            oTextBoxInfoProvider.Value = lQuery.InfoProvider.Name.Value

            oTextBoxDescription.FromPropertyMulti(lTextProperty)
            oTextBoxKeyDate.FromPropertyMulti(lKeyDateProperty)

            ' The last-changed text comes from the query's description of type LastChanged, not
            ' from a property wrapper.
            oLastChanged.Text = lQuery.Description(QDeDescriptionType.LastChanged)

            'Display Options
            oCheckBoxShowStyles.FromPropertyMulti(lShowStylesProperty)
            oCheckBoxShowMultiTxt.FromPropertyMulti(lShowMultipleTextsProperty)
            oCheckBoxShowFormats.FromPropertyMulti(lShowFormatsProperty)
            oCheckBoxShowBorUrl.FromPropertyMulti(lShowBorUrlProperty)

            'Display documentlinks
            oCheckBoxShowDocuLinksInfoProvider.FromPropertyMulti(lShowDocumentLinksInfoProviderProperty)
            oCheckBoxShowDocuLinksMaster.FromPropertyMulti(lShowDocumentLinksMasterDataProperty)
            oCheckBoxShowDocuLinksMeta.FromPropertyMulti(lShowDocumentLinksMetaDataProperty)


            ' Rows/Columns
            oRadioResultCols.DataProvider = QDmMetaBase.MetaResultCols
            ' Each combo or radio control gets its DataProvider metadata before its value is
            ' loaded from the wrapper; the same order is kept for the controls below.
            oRadioResultCols.FromPropertyMulti(lResultColsProperty)
            oRadioResultRows.DataProvider = QDmMetaBase.MetaResultRows
            oRadioResultRows.FromPropertyMulti(lResultRowsProperty)

            oZeroSuppression.DataProvider = QDmMetaBase.MetaZeroSuppression
            oZeroSuppression.FromPropertyMulti(lZeroSuppressionProperty)
            oZeroSuppressionUsage.DataProvider = QDmMetaBase.MetaZeroSuppressionUsage
            oZeroSuppressionUsage.FromPropertyMulti(lZeroSuppressionUsageProperty)

            ' Presentation
            oSignPresentation.DataProvider = QDmMetaBase.MetaSignPresentation
            oSignPresentation.FromPropertyMulti(lSignPresentationProperty)
            oZeroPresentation.DataProvider = QDmMetaBase.MetaZeroPresentation
            oZeroPresentation.FromPropertyMulti(lZeroPresentationProperty)
            oZeroString.FromPropertyMulti(lZeroStringProperty)

            'variable order
            mRoot = CType(lQuery.VariableOrder.ToDisplay(QDeAreaType.Nil), QDbViewNode)
            ' The tree shows the query's VariableOrder as converted by ToDisplay with the Nil area
            ' type; the reorder buttons bound in OnNew act on this tree.
            oTreeVariableOrder.Root = mRoot

            'Planning
            oInputMode.FromPropertyMulti(lInputModePropertyProperty)
            oInputModeCalculationHint.FromPropertyMulti(lInputModeCalulcationHintPropertyProperty)

            'the inverse formula extended capabilities group is only visible when the capability is available
            oDefaultInverseFormulaExtendedCapabilities.Visible = QDgCapabilities.IsInverseFormulaV2()

            ' The three external-access options (OLE DB for OLAP, Easy Query, OData) are loaded as
            ' independent values.
            oRfcSupport.FromPropertyMulti(lRfcSupportProperty)
            oEQSupport.FromPropertyMulti(lEQSupportProperty)
            oODataSupport.FromPropertyMulti(lODataSupportProperty)

            oUID.FromPropertyMulti(lUIDProperty)

            ' As with the combos above, both DataProviders are assigned before either value is
            ' loaded.
            oTextBoxActualData.DataProvider = QDmMetaBase.MetaActualData
            oTextBoxAddNLS.DataProvider = QDmMetaBase.MetaAddNLS
            oTextBoxActualData.FromPropertyMulti(lActualDataProperty)
            oTextBoxAddNLS.FromPropertyMulti(lAddNLSProperty)

            ' Only on the first load, the two change handlers are called directly so that the
            ' ZeroString and ZeroSuppressionUsage read-only states and the preview picture match
            ' the loaded values. PropPageInitializedSet then marks the page, so later loads skip
            ' this block.
            If Not pPropPageInitialized Then
                ZeroSuppressionValueChangedHandler(Me.oZeroSuppression, QDaEventArgs.Empty)
                ZeroPresentationValueChangedHandler(Me.oZeroPresentation, QDaEventArgs.Empty)
                PropPageInitializedSet()
            End If

            ' The variable-order tab can be used only when the query's VariableOrder has at least
            ' one entry in Using.
            oPageVariableOrder.Enabled = lQuery.VariableOrder.Using.Count > 0

            'inverse formula
            oDefaultInputMode.ReadOnly = Not lQuery.IsPlanningQuery()
            ' Both planning groups, start view and inverse-formula calculation mode, are editable
            ' only for a planning query.
            oDefaultInverseFormulaExtendedCapabilities.ReadOnly = Not lQuery.IsPlanningQuery()

            ' These two fields are shown only when the matching capability check returns True;
            ' their values were loaded above in either case.
            oTextBoxActualData.Visible = QDgCapabilities.WithActualDataProperty()
            oTextBoxAddNLS.Visible = QDgCapabilities.WithNLSProperty()

            'El nombre del informe sólo puede cambiarse en modo ALTA.
            oTextBoxTechnicalName.ReadOnly = Not lQuery.IsNew

            ' Ends the bulk load begun at BeginInit above.
            Me.EndInit()
        End If

        ' Set outside the If, so it is applied even when no query was loaded.
        Me.ReadOnly = lDialogReadOnly

        ' The base ToDialog runs last, after every control holds the query's values.
        MyBase.ToDialog()
    End Sub

    ''' <summary>
    ''' The base captions are set first, then this page's own. Several keys are shared on purpose:
    ''' 274 titles both the tab and its group, 287 is the default text of four controls, and 613
    ''' serves both InfoProvider-default fields.
    ''' </summary>
    Protected Overrides Sub InitTexts()
        MyBase.InitTexts()

        oPageGeneral.Text = QDgGlobal.TextPool("300", "General")
        oTextBoxTechnicalName.Text = QDgGlobal.TextPool("269", "Technical name")
        oTextBoxInfoProvider.Text = QDgGlobal.TextPool("020", "InfoProvider")
        oTextBoxDescription.Text = QDgGlobal.TextPool("270", "Description")
        oTextBoxDescription.TextDefault = QDgGlobal.TextPool("271", "Use precalculated default text")
        oTextBoxKeyDate.Text = QDgGlobal.TextPool("272", "Key date")
        ' oTextBoxActualData.Text is assigned again further down with key ZTH, and that later
        ' value is the one shown.
        oTextBoxActualData.Text = QDgGlobal.TextPool("ZTP", "Data actuality")
        oTextBoxKeyDate.TextDefault = QDgGlobal.TextPool("273", "Use default date")

        ' Variable Order
        oPageVariableOrder.Text = QDgGlobal.TextPool("274", "Variable order")
        oDefaultGroupVariableOrder.Text = QDgGlobal.TextPool("274", "Variable order")

        ' Display
        oPageDisplay.Text = QDgGlobal.TextPool("275", "Display")

        ' Display options
        oDefaultGroupDisplayOptions.Text = QDgGlobal.TextPool("276", "Display options")
        oCheckBoxShowStyles.Text = QDgGlobal.TextPool("277", "Adjust formatting after refresh")
        oCheckBoxShowMultiTxt.Text = QDgGlobal.TextPool("278", "Suppress repeating key figures")
        oCheckBoxShowFormats.Text = QDgGlobal.TextPool("279", "Show scaling factors for key figures")
        ' Only this caption goes through QDgGlobal.FormatText after the text-pool lookup.
        oCheckBoxShowBorUrl.Text = QDgGlobal.FormatText(QDgGlobal.TextPool("280", "Show drag and relate links"))

        ' Documentlinks
        oDefaultGroupDocumentLinks.Text = QDgGlobal.TextPool("281", "Document links")
        oCheckBoxShowDocuLinksInfoProvider.Text = QDgGlobal.TextPool("282", "for InfoProvider Data")
        oCheckBoxShowDocuLinksMaster.Text = QDgGlobal.TextPool("283", "for Master Data")
        oCheckBoxShowDocuLinksMeta.Text = QDgGlobal.TextPool("284", "for Meta Data")

        'Rows Columns        
        oPageRowsCols.Text = QDgGlobal.TextPool("285", "Rows / Columns")
        oGroupResultPosition.Text = QDgGlobal.TextPool("286", "Result position")
        oRadioResultRows.Text = QDgGlobal.TextPool("057", "Rows")
        oRadioResultRows.TextDefault = QDgGlobal.TextPool("287", "Use keyfigure setting")
        oRadioResultCols.Text = QDgGlobal.TextPool("056", "Columns")
        oRadioResultCols.TextDefault = QDgGlobal.TextPool("287", "Use keyfigure setting")
        oGroupZeroSuppression.Text = QDgGlobal.TextPool("288", "Zero suppression")
        oZeroSuppression.Text = QDgGlobal.TextPool("288", "Zero suppression")
        oZeroSuppression.TextDefault = QDgGlobal.TextPool("287", "Use keyfigure setting")
        oZeroSuppressionUsage.Text = QDgGlobal.TextPool("289", "Affects")
        oZeroSuppressionUsage.TextDefault = QDgGlobal.TextPool("287", "Use keyfigure setting")

        'Value Presentation
        oPageValuePresentation.Text = QDgGlobal.TextPool("290", "Value presentation")
        oSignPresentation.Text = QDgGlobal.TextPool("291", "Sign presentation")
        oSignPresentation.TextDefault = QDgGlobal.TextPool("287", "Use keyfigure setting")
        oGroupZeroPresentation.Text = QDgGlobal.TextPool("292", "Zero presentation")
        oGroupZeroPresentation.TextDefault = QDgGlobal.TextPool("ZWN", "Use default setting")
        oZeroPresentation.Text = QDgGlobal.TextPool("293", "Present zeros")
        oZeroString.Text = QDgGlobal.TextPool("294", "Display zero's as...")

        'Rfc Support
        oDefaultRfcSupport.Text = QDgGlobal.TextPool("605", "Release for External Access")

        oRfcSupport.Text = QDgGlobal.TextPool("606", "By OLE DB for OLAP")
        oEQSupport.Text = QDgGlobal.TextPool("607", "By Easy Query")
        oODataSupport.Text = QDgGlobal.TextPool("616", "By OData")
        oLabelQueryExternalAccess.Text = QDgGlobal.TextPool("434", "Allow External Access to this Query")
        oLabelQueryLightweightConsumption.Text = QDgGlobal.TextPool("617", "Lightweight consumption")

        ' Special
        oPageExtended.Text = QDgGlobal.TextPool("329", "Special")

        ' Last Changed On/By
        oGroupLastChanged.Text = QDgGlobal.TextPool("440", "Last Changed On/By")

        ' Planning
        oPagePlanning.Text = QDgGlobal.TextPool("325", "Planning")

        oLabelPlanning.Text = QDgGlobal.TextPool("479", "This setting defines if the query is started in edit mode or in display mode.")
        oDefaultInputMode.Text = QDgGlobal.TextPool("477", "Start view")
        oInputMode.Text = QDgGlobal.TextPool("478", "Start query in edit mode")
        'Extended
        oUID.Text = QDgGlobal.TextPool("439", "UID")

        oTextBoxActualData.Text = QDgGlobal.TextPool("ZTH", "Requeststatus")
        oTextBoxActualData.TextDefault = QDgGlobal.TextPool("613", "Use InfoProvider default")

        oTextBoxAddNLS.Text = QDgGlobal.TextPool("ZTG", "Nearlinestorage")
        oTextBoxAddNLS.TextDefault = QDgGlobal.TextPool("613", "Use InfoProvider default")

        'Texts for inverse formula
        oGroupInverseFormula.Text = QDgGlobal.TextPool("597", "Calculation of Inverse Formulas")
        ' The label joins two text-pool entries with a single space between them.
        oLabelInverseFormulaExtendedCapabilities.Text = QDgGlobal.TextPool("601", "Use the check box below to trigger the calculation of a formula group if an element in the group is changed or fixed.") _
        + " " + QDgGlobal.TextPool("602", "Otherwise, the calculation will only be performed if the actual value of the input-ready formula is changed or fixed.")
        oDefaultInverseFormulaExtendedCapabilities.Text = QDgGlobal.TextPool("598", "Calculation Mode")
        oInputModeCalculationHint.Text = QDgGlobal.TextPool("599", "Symmetrical calculation mode for inverse formulas")

    End Sub

    ''' <summary>
    ''' Returns True only when the base accepts the object, the object is a QDbQuery and the
    ''' PropertiesQuery command is enabled. In every other case the Boolean keeps its default of
    ''' False.
    ''' </summary>
    Public Overrides Function CanDisplay(ByVal iModelObject As IQDDisplayable) As Boolean
        Dim lReturn As Boolean
        If MyBase.CanDisplay(iModelObject) AndAlso TypeOf iModelObject Is QDbQuery Then
            lReturn = QDbApplicationData.Commands.Item("PropertiesQuery").Enabled
        End If
        Return lReturn
    End Function

    ''' <summary>
    ''' Gives the base class the designer's tab control that holds all pages of this dialog.
    ''' </summary>
    Public Overrides ReadOnly Property TabControl() As System.Windows.Forms.TabControl
        Get
            Return oTabControl
        End Get
    End Property

    ''' <summary>
    ''' The zero string is editable only when the zero-presentation value reads as 3. Val gives 0
    ''' for text that does not start with a number, so "3" makes the field editable, while "2" or
    ''' non-numeric text leaves it read-only. The sender check means a direct call must pass
    ''' oZeroPresentation, as ToDialog does.
    ''' </summary>
    Private Sub ZeroPresentationValueChangedHandler(ByVal iSender As Object, ByVal e As QDaEventArgs) Handles oZeroPresentation.Changed
        If iSender Is Me.oZeroPresentation Then
            If CInt(Val(CType(iSender, QDuPropItemComboBox).Value)) = 3 Then
                oZeroString.ReadOnly = False
            Else
                oZeroString.ReadOnly = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' A zero-suppression value of "0" makes the usage choice read-only, and any other value makes
    ''' it editable. The preview is redrawn in both cases. The sender is not checked here.
    ''' </summary>
    Private Sub ZeroSuppressionValueChangedHandler(ByVal iSender As Object, ByVal e As QDaEventArgs) Handles oZeroSuppression.Changed
        If Me.oZeroSuppression.Value.ToString = "0" Then
            Me.oZeroSuppressionUsage.ReadOnly = True
        Else
            Me.oZeroSuppressionUsage.ReadOnly = False
        End If
        UpdateRowsColumnsValueVisualization()
    End Sub

    ''' <summary>
    ''' Usage is one of the four inputs of the preview picture, so every change redraws it.
    ''' </summary>
    Private Sub ZeroSuppressionUsageValueChangedHandler(ByVal iSender As Object, ByVal e As QDaEventArgs) Handles oZeroSuppressionUsage.Changed
        UpdateRowsColumnsValueVisualization()
    End Sub


    ''' <summary>
    ''' The column result position is one of the four preview inputs.
    ''' </summary>
    Private Sub ResultColsValueChanged(ByVal iSender As Object, ByVal e As QDaEventArgs) Handles oRadioResultCols.Changed
        UpdateRowsColumnsValueVisualization()
    End Sub

    ''' <summary>
    ''' The row result position is one of the four preview inputs.
    ''' </summary>
    Private Sub ResultRowsValueChanged(ByVal iSender As Object, ByVal e As QDaEventArgs) Handles oRadioResultRows.Changed
        UpdateRowsColumnsValueVisualization()
    End Sub

    ''' <summary>
    ''' Exposes the designer's event dispatcher to callers through IQDEventDispatcher.
    ''' </summary>
    Public ReadOnly Property EventDispatcher() As QDdEventDispatcher Implements IQDEventDispatcher.EventDispatcher
        Get
            Return oEventDispatcher
        End Get
    End Property

    ''' <summary>
    ''' Picks a bitmap name from the string forms of the four control values, loads it from the
    ''' assembly's embedded resources and shows it as the preview. The handlers in this class ignore
    ''' the returned Boolean.
    ''' </summary>
    Private Function UpdateRowsColumnsValueVisualization() As Boolean
        Dim lResultCols As String = Me.oRadioResultCols.Value.ToString
        Dim lResultRows As String = Me.oRadioResultRows.Value.ToString
        Dim lZeroSuppression As String = Me.oZeroSuppression.Value.ToString
        Dim lZeroSuppressionUsage As String = Me.oZeroSuppressionUsage.Value.ToString
        Dim lBitmap As System.Drawing.Image = Nothing
        Dim lBitmapName As String = Nothing
        ' Becomes True only when a bitmap was actually loaded; it drives both the preview's
        ' visibility and the return value.
        Dim lWithOrange As Boolean = False


        ' The preview bitmaps are embedded in the assembly that contains this code.
        Dim lAssembly As Assembly = [Assembly].GetExecutingAssembly()
        Dim lStream As IO.Stream = Nothing

        ' The nesting goes result columns, then result rows, then zero suppression, and usage only
        ' when suppression is "1" or "2". Any value outside the listed strings leaves lBitmapName
        ' as Nothing. For example, columns "1", rows "0", suppression "2" and usage "1" give
        ' ".table_c2_o_r.bmp".
        Select Case lResultCols
            Case "0"
                Select Case lResultRows
                    Case "0"
                        Select Case lZeroSuppression
                            Case "0"
                                ' With suppression "0" the usage value is not read, so each of the
                                ' four result-position pairs has exactly one unsuppressed picture.
                                lBitmapName = ".table_o_l.bmp"
                            Case "1"
                                Select Case lZeroSuppressionUsage
                                    Case "0"
                                        lBitmapName = ".table_r12_o_l.bmp"
                                    Case "1"
                                        lBitmapName = ".table_c12_o_l.bmp"
                                    Case "2"
                                        lBitmapName = ".table_c12r12_o_l.bmp"
                                End Select
                            Case "2"
                                Select Case lZeroSuppressionUsage
                                    Case "0"
                                        lBitmapName = ".table_r2_o_l.bmp"
                                    Case "1"
                                        lBitmapName = ".table_c2_o_l.bmp"
                                    Case "2"
                                        lBitmapName = ".table_c2r2_o_l.bmp"
                                End Select
                        End Select
                    Case "1"
                        Select Case lZeroSuppression
                            Case "0"
                                lBitmapName = ".table_u_l.bmp"
                            Case "1"
                                Select Case lZeroSuppressionUsage
                                    Case "0"
                                        lBitmapName = ".table_r12_u_l.bmp"
                                    Case "1"
                                        lBitmapName = ".table_c12_u_l.bmp"
                                    Case "2"
                                        lBitmapName = ".table_c12r12_u_l.bmp"
                                End Select
                            Case "2"
                                Select Case lZeroSuppressionUsage
                                    Case "0"
                                        lBitmapName = ".table_r2_u_l.bmp"
                                    Case "1"
                                        lBitmapName = ".table_c2_u_l.bmp"
                                    Case "2"
                                        lBitmapName = ".table_c2r2_u_l.bmp"
                                End Select
                        End Select
                End Select
            Case "1"
                Select Case lResultRows
                    Case "0"
                        Select Case lZeroSuppression
                            Case "0"
                                lBitmapName = ".table_o_r.bmp"
                            Case "1"
                                Select Case lZeroSuppressionUsage
                                    Case "0"
                                        lBitmapName = ".table_r12_o_r.bmp"
                                    Case "1"
                                        lBitmapName = ".table_c12_o_r.bmp"
                                    Case "2"
                                        lBitmapName = ".table_c12r12_o_r.bmp"
                                End Select
                            Case "2"
                                Select Case lZeroSuppressionUsage
                                    Case "0"
                                        lBitmapName = ".table_r2_o_r.bmp"
                                    Case "1"
                                        lBitmapName = ".table_c2_o_r.bmp"
                                    Case "2"
                                        lBitmapName = ".table_c2r2_o_r.bmp"
                                End Select
                        End Select
                    Case "1"
                        Select Case lZeroSuppression
                            Case "0"
                                ' Columns "1" with rows "1" is the only pair whose names carry
                                ' neither the "_o"/"_u" nor the "_l"/"_r" part.
                                lBitmapName = ".table.bmp"
                            Case "1"
                                Select Case lZeroSuppressionUsage
                                    Case "0"
                                        lBitmapName = ".table_r12.bmp"
                                    Case "1"
                                        lBitmapName = ".table_c12.bmp"
                                    Case "2"
                                        lBitmapName = ".table_c12r12.bmp"
                                End Select
                            Case "2"
                                Select Case lZeroSuppressionUsage
                                    Case "0"
                                        lBitmapName = ".table_r2.bmp"
                                    Case "1"
                                        lBitmapName = ".table_c2.bmp"
                                    Case "2"
                                        lBitmapName = ".table_c2r2.bmp"
                                End Select
                        End Select
                End Select
        End Select

        ' The resource name is this page type's namespace followed by the chosen name, which
        ' already begins with a dot.
        If lBitmapName IsNot Nothing Then
            ' GetManifestResourceStream returns Nothing when no resource has that name, which the
            ' next check handles.
            lStream = lAssembly.GetManifestResourceStream(Me.[GetType]().Namespace & lBitmapName)
        End If

        ' Image.FromStream needs its stream to stay open for the image's lifetime, so the image is
        ' copied into a new Bitmap before both the image and the stream are disposed.
        If lStream IsNot Nothing Then
            Using lStream
                Using lImage As System.Drawing.Image = System.Drawing.Image.FromStream(lStream)
                    lBitmap = New Bitmap(lImage)
                End Using
            End Using
        End If

        ' The picture box only changes when an image was loaded. Otherwise it keeps the previous
        ' image, hidden below.
        If lBitmap IsNot Nothing Then
            oZeroSuppressionVisualization.Image = lBitmap
            ' The flag is raised only here, after a bitmap was really loaded and assigned.
            lWithOrange = True
        End If
        ' The preview is shown, and True returned, only when an image was found for the current
        ' combination.
        oZeroSuppressionVisualization.Visible = lWithOrange
        Return lWithOrange

    End Function

    ''' <summary>
    ''' Keeps the variable-order tree filling the page below the button panel. For example, a client
    ''' height of 400 gives a tree height of 338. Top and Height change only when the height
    ''' differs, so repeated layout passes with the same size do nothing.
    ''' </summary>
    Private Sub oGroupVariableOrder_Layout(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LayoutEventArgs) Handles oGroupVariableOrder.Layout

        Dim lNewHeigth As Integer = Me.oPageVariableOrder.ClientSize.Height - 62 ' 32 (height of uppanel) + 25 (padding of groupbox) + 5 (margin of page)
        If Me.oTreeVariableOrder.Height <> lNewHeigth Then
            ' The tree is placed 5 pixels below the panel that holds the reorder buttons.
            Me.oTreeVariableOrder.Top = Me.oPanelVariableOrder.Height + 5
            Me.oTreeVariableOrder.Height = lNewHeigth
        End If
    End Sub

#End Region
End Class
#End Region
