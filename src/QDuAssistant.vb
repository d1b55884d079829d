' Task-pane style assistant control that hosts wizard pages of guidance links and relays between
' them and its host. Commands raised by any of the four embedded assistant panels are forwarded
' through one ExecuteCommand event. Page selections made in the wizard surface as
' CurrentPageChanged with the page's position. The host is expected to call InitImageLists,
' InitTexts, InitCommands and InitCommandManager after construction, and no command context
' changes are observed until InitCommandManager supplies a manager. Page positions become
' QDeAssistantPage values by plain casting, so the enum and the wizard page order have to line up.
Imports Syncfusion.Windows.Forms.Tools


Friend Class QDuAssistant
    Inherits System.Windows.Forms.UserControl
    Implements IQDControl


    ''' <summary>
    ''' OnNew must run after InitializeComponent, because it sets properties on controls that only
    ''' exist once the designer code has created them.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        'Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        OnNew()
    End Sub
    ''' <summary>
    ''' Because this is a WithEvents field, assigning it hooks ContextChangedHandler to the new
    ''' manager and unhooks it from any previous one. While it is Nothing, no context changes
    ''' arrive.
    ''' </summary>
    Private WithEvents mCommandManager As QDbCommandManager

    Public Event ExecuteCommand(ByVal iSender As Object, ByVal iCommand As QDbCommandBase)
    ''' <summary>
    ''' Shadows hides any base member of the same name. The event always names this control as
    ''' sender, not the child panel that raised the command.
    ''' </summary>
    Protected Shadows Sub OnExecuteCommand(ByVal iCommand As QDbCommandBase)
        RaiseEvent ExecuteCommand(Me, iCommand)
    End Sub
    Public Event CurrentPageChanged(ByVal iSender As Object, ByVal iPageIndex As Integer)
    ''' <summary>
    ''' Receives the raw position from GetPageIndex, so -1 can be passed on when the selected page
    ''' is not found in WizardPages.
    ''' </summary>
    Protected Shadows Sub OnCurrentPageChanged(ByVal iPageIndex As Integer)
        RaiseEvent CurrentPageChanged(Me, iPageIndex)
    End Sub

    ''' <summary>
    ''' Only image indexes are set here. They refer to the shared image list that InitImageLists
    ''' hands out later. The header menu must have at least four items, otherwise Items(3) throws.
    ''' </summary>
    Private Sub OnNew()

        ' OK - the next part will only bring the icons to the links
        ' and the tabs on the task pane
        With Me.oAssistantPages
            .HeaderMenuItem.Items(0).ImageIndex = CInt(QDgConstants.IconId.NewQuery)
            .HeaderMenuItem.Items(1).ImageIndex = CInt(QDgConstants.IconId.Filter)
            .HeaderMenuItem.Items(2).ImageIndex = CInt(QDgConstants.IconId.QueryView)
            .HeaderMenuItem.Items(3).ImageIndex = CInt(QDgConstants.IconId.Help)
        End With
        Me.oLinkDocuOverview.ImageIndex = CInt(QDgConstants.IconId.Help)

        Me.oLinkRecent1.ImageIndex = CInt(QDgConstants.IconId.QueryView)
        Me.oLinkRecent2.ImageIndex = CInt(QDgConstants.IconId.QueryView)
        Me.oLinkRecent3.ImageIndex = CInt(QDgConstants.IconId.QueryView)
        Me.oLinkRecent4.ImageIndex = CInt(QDgConstants.IconId.QueryView)

        Me.oLinkFilterSpace.ImageIndex = CInt(QDgConstants.IconId.ContextMenu)
        Me.oLinkFilterStart.ImageIndex = CInt(QDgConstants.IconId.ContextMenu)

        ' Im bereich view steht ein icon immer im link...warum auch nicht
        Me.oLinkAggregated.ImageIndex = CInt(QDgConstants.IconId.AggregatedAdd)
        Me.oLinkRows.ImageIndex = CInt(QDgConstants.IconId.RowsAdd)
        Me.oLinkColumns.ImageIndex = CInt(QDgConstants.IconId.ColumnsAdd)

    End Sub

    ''' <summary>
    ''' Each text is looked up by key, with an English default as the second argument. Headings and
    ''' link captions come from TextPool, and the longer explanatory paragraphs come from
    ''' TextAssistant. Calling it again simply overwrites the texts, for example after a language
    ''' change.
    ''' </summary>
    Public Overridable Sub InitTexts() Implements IQDControl.InitTexts
        ' hier orientiert sich die Reihenfolge an der des Assistenten 

        Me.oTaskPageStart.Title = QDgGlobal.TextPool("143", "Start query definition")
        Me.oHeadDocu.Text = QDgGlobal.TextPool("136", "Before you start")
        Me.oParaDocu.Text = QDgGlobal.TextAssistant("001", "If you need any information about the Query Designer you can use these documentation links:")
        Me.oLinkDocuOverview.Text = QDgGlobal.TextPool("137", "Query Designer overview")
        Me.oLinkDocu.Text = QDgGlobal.TextPool("138", "Full documentaion Query Designer")

        Me.oHeadNew.Text = QDgGlobal.TextPool("139", "Create new query")
        Me.oParaNew.Text = QDgGlobal.TextAssistant("002", "To create a new query you need to choose an InfoProvider first:")
        Me.oLinkNew.Text = QDgGlobal.TextPool("140", "Choose InfoProvider...")

        Me.oHeadOpen.Text = QDgGlobal.TextPool("141", "Open existing Query")
        Me.oParaOpenRecent.Text = QDgGlobal.TextAssistant("003", "To open an existing query you can choose one of the recent queries")
        Me.oParaOpen.Text = QDgGlobal.TextAssistant("004", "Or you choose a query with the open dialog")
        Me.oLinkOpen.Text = QDgGlobal.TextPool("142", "Choose query...")

        Me.oTaskPageFilter.Title = QDgGlobal.TextPool("144", "Define filter")

        Me.oHeadFilterSpace.Text = QDgGlobal.TextPool("145", "Define selection space")
        Me.oParaFilterSpace.Text = QDgGlobal.TextAssistant("005", "Choose your required characteristics and drag and drop them to the left filter area. Afterwards you can restrict any of these characteristics by the value set you want to filter. To do this, select any characteristic you want to restrict and follow the link below:")
        Me.oLinkFilterSpace.Text = QDgGlobal.TextPool("146", "Create selection space")
        Me.oHeadFilterStart.Text = QDgGlobal.TextPool("147", "Define start values")
        Me.oParaFilterStart.Text = QDgGlobal.TextAssistant("006", "Any characteristic in the selection space, which filters on more than one value can also specify a start value, which is used for the initial start of the query. To specify a start value, select any characteristic in the query and follow the link below:")
        Me.oLinkFilterStart.Text = QDgGlobal.TextPool("148", "Create start values")

        Me.oTaskPageView.Title = QDgGlobal.TextPool("149", "Define query view")
        Me.oHeadAggregated.Text = QDgGlobal.TextPool("150", "Aggregated area")
        Me.oParaAggregated.Text = QDgGlobal.TextAssistant("007", "In this area you put all characteristics, which should be aggregated at query startup, but should allow a drilldown for the user.")
        Me.oLinkAggregated.Text = QDgGlobal.TextPool("151", "Add aggregated characteristic")

        Me.oHeadRows.Text = QDgGlobal.TextPool("152", "Rows area")
        Me.oParaRows.Text = QDgGlobal.TextAssistant("008", "Each characterisitc in this area shows all its members in rows.")
        Me.oLinkRows.Text = QDgGlobal.TextPool("153", "Add characteristic to rows")
        Me.oHeadColumns.Text = QDgGlobal.TextPool("154", "Columns area")
        Me.oParaColumns.Text = QDgGlobal.TextAssistant("009", "Each characterisitc in this area shows all its members in columns.")
        Me.oLinkColumns.Text = QDgGlobal.TextPool("155", "Add characteristic to columns")

        Me.oTaskPageMessageHelp.Title = QDgGlobal.TextPool("178", "Problem help")

        Me.oHeadMessageHelp.Text = QDgGlobal.TextPool("179", "Problem related help")
        Me.oParaMessageLocate.Text = QDgGlobal.TextAssistant("012", "The link below helps you to locate the problem")
        Me.oLinkMessageLocate.Text = QDgGlobal.TextPool("100", "Navigate to the error")
        Me.oParaMessageHelp.Text = QDgGlobal.TextAssistant("010", "Using the links below, you can easily locate the problem and  you will get a more detailed description of this error. Usually you will also get an Information how to solve this problem.")
        Me.oLinkMessageHelp.Text = QDgGlobal.TextPool("180", "Explain this problem")

        Me.oHeadMessageSolve.Text = QDgGlobal.TextPool("181", "Solution help")
        Me.oParaMessageSolve.Text = QDgGlobal.TextAssistant("011", "The links below start actions which allow you to solve the problem. If the automatic solution does not bring the intended result, you can always use the undo funtion to revert the automatic step.")

    End Sub

    Public Overridable Sub InitContextMenu(ByVal iPopupMenuManager As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenusManager, ByVal iPopupMenu As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu) Implements IQDControl.InitContextMenu

    End Sub

    ''' <summary>
    ''' One list instance is shared by the four header items and all four panels, so every index set
    ''' in OnNew refers to the same image set.
    ''' </summary>
    Protected Overridable Sub InitImageLists()
        Dim lImageList As System.Windows.Forms.ImageList = QDgGlobal.ImageList
        With Me.oAssistantPages
            .HeaderMenuItem.Items(0).ImageList = lImageList
            .HeaderMenuItem.Items(1).ImageList = lImageList
            .HeaderMenuItem.Items(2).ImageList = lImageList
            .HeaderMenuItem.Items(3).ImageList = lImageList
        End With

        Me.oAssistantStart.ImageList = lImageList
        Me.oAssistantFilter.ImageList = lImageList
        Me.oAssistantView.ImageList = lImageList
        Me.oAssistantMessageHelp.ImageList = lImageList
    End Sub

    ''' <summary>
    ''' Kept private and routed through the overridable InitImageLists, so a subclass override also
    ''' runs when the host calls through IQDControl.
    ''' </summary>
    Private Sub IQDControl_InitImageLists() Implements IQDControl.InitImageLists
        InitImageLists()
    End Sub

    ''' <summary>
    ''' The getter always reports Nil and the setter discards the value, so technical-name display
    ''' settings do not change this control.
    ''' </summary>
    Public Overridable Property TechnicalNamePresentation() As QDeTechnicalNamePresentation Implements IQDControl.TechnicalNamePresentation
        Get
            Return QDeTechnicalNamePresentation.Nil
        End Get
        Set(ByVal Value As QDeTechnicalNamePresentation)

        End Set
    End Property

    ''' <summary>
    ''' Every panel receives the same application-wide command collection from QDbApplicationData.
    ''' </summary>
    Public Sub InitCommands() Implements IQDControl.InitCommands
        Dim lCommands As QDcCommand = QDbApplicationData.Commands
        Me.oAssistantStart.InitCommands(lCommands)
        Me.oAssistantFilter.InitCommands(lCommands)
        Me.oAssistantView.InitCommands(lCommands)
        Me.oAssistantMessageHelp.InitCommands(lCommands)
    End Sub

    Public Sub InitCommandManager(ByVal iCommandManager As QDbCommandManager)
        mCommandManager = iCommandManager
    End Sub

    ''' <summary>
    ''' Overrides Cursor only to satisfy the IQDControl member. Reads and writes go straight to the
    ''' base control.
    ''' </summary>
    Public Overrides Property Cursor() As Cursor Implements IQDControl.Cursor
        Get
            Return MyBase.Cursor
        End Get
        Set(ByVal Value As Cursor)
            MyBase.Cursor = Value
        End Set
    End Property

    ''' <summary>
    ''' One handler serves all four panels. A Nothing command is dropped here, so subscribers of
    ''' ExecuteCommand never receive a null command.
    ''' </summary>
    Private Sub ExecuteCommandHandler(ByVal iSender As Object, ByVal iCommand As QDbCommandBase) Handles oAssistantStart.ExecuteCommand, oAssistantFilter.ExecuteCommand, oAssistantView.ExecuteCommand, oAssistantMessageHelp.ExecuteCommand
        If iCommand IsNot Nothing Then
            Me.OnExecuteCommand(iCommand)
        End If
    End Sub

    ''' <summary>
    ''' Returns the zero-based position of the page in WizardPages, or -1 for a page not contained
    ''' in it, such as Nothing.
    ''' </summary>
    Private Function GetPageIndex(ByVal iPage As Syncfusion.Windows.Forms.Tools.WizardPage) As Integer
        Return Array.IndexOf(Me.oAssistantPages.WizardPages, iPage)
    End Function
    ''' <summary>
    ''' Pages map to QDeAssistantPage by casting their position, so enum values must equal page
    ''' positions. The setter indexes WizardPages directly with the enum value, and a value outside
    ''' 0 to count minus one throws IndexOutOfRangeException.
    ''' </summary>
    Public Property CurrentPageIndex() As QDeAssistantPage
        Get
            Return CType(Me.GetPageIndex(Me.oAssistantPages.SelectedPage), QDeAssistantPage)
        End Get
        Set(ByVal iPage As QDeAssistantPage)
            Me.oAssistantPages.SelectedPage = Me.oAssistantPages.WizardPages(iPage)
        End Set
    End Property

    Private Sub oAssistantPages_AfterPageSelect(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Tools.WizardPageSelectEventArgs) Handles oAssistantPages.AfterPageSelect
        ' A Static local keeps its value between calls on this instance. It blocks re-entry when a
        ' CurrentPageChanged subscriber changes the selection and AfterPageSelect fires again
        ' before the first call returns, so the nested selection raises no second event.
        Static inAfterPageSelect As Boolean
        If Not inAfterPageSelect Then
            inAfterPageSelect = True
            Me.OnCurrentPageChanged(Me.GetPageIndex(e.Page))
            inAfterPageSelect = False
        End If
    End Sub


    ''' <summary>
    ''' Chooses a target page from the first view of the new context. If there is no view, or the
    ''' view has no display context, nothing is chosen.
    ''' </summary>
    Private Sub ContextChangedHandler(ByVal iSender As Object, ByVal iCommandContext As QDbCommandContext) Handles mCommandManager.ContextChanged
        Dim lView As IQDView = iCommandContext.FirstView
        If lView IsNot Nothing AndAlso lView.DisplayContext IsNot Nothing Then
            Dim lAreaType As QDeAreaType = lView.DisplayContext.AreaType
            Dim lMessageType As QDeMessageType = QDeMessageType.Success
            Dim lNewPage As QDeAssistantPage = QDeAssistantPage.Nil
            ' A view without a message counts as Success, so only its area type decides.
            If lView.Message IsNot Nothing Then lMessageType = lView.Message.MessageType
            ' The message test comes first. For example, a view with a warning whose area is a
            ' sheet still maps to MessageHelp. Otherwise a sheet area maps to QueryView, a filter
            ' area maps to Filter, and any other area leaves the value at Nil.
            If lMessageType <> QDeMessageType.Success OrElse _
               lAreaType = QDeAreaType.Message Then
                lNewPage = QDeAssistantPage.MessageHelp
            ElseIf QDgGlobal.AreaChecks.AreaIsSheet(lAreaType) Then
                lNewPage = QDeAssistantPage.QueryView
            ElseIf QDgGlobal.AreaChecks.AreaIsFilter(lAreaType) Then
                lNewPage = QDeAssistantPage.Filter
            End If
            If lNewPage > -1 Then
                If Me.CurrentPageIndex <> lNewPage Then
                End If
            End If
        End If
    End Sub

End Class
