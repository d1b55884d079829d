' Sets up and tears down the main window's docked panels, toolbars, menus, texts and command
' bindings, and keeps its status bar and cursor in step with the app's state. Setup runs in two
' phases. OnNew creates the docking manager and wires image lists, the initial dock layout, icons,
' control-to-menu tags, context menus and commands. OnLoad then applies localized texts, toolbars,
' an optional saved layout and the command manager. The flags mIsOnNew and mIsInLoad tell the
' shared InitDocking which phase it is in. ResetDocking and InitDockingPostprocessing bracket a
' re-layout, and OnDispose releases the managers and services in a fixed order.
Option Strict Off
Option Explicit On 

Imports com.sap.bi.et.common
Imports Syncfusion.Windows.Forms
Imports Syncfusion.Windows.Forms.Tools
Imports Syncfusion.Windows.Forms.Tools.XPMenus

Partial Friend Class QDfMain
    Inherits QDfForm

    ''' <summary>
    ''' Records whether mConnectionIcon currently holds the connected icon (True) or the
    ''' disconnected one, so DisplayBusy loads a new icon only when the connection state flips.
    ''' </summary>
    Private mIconConnected As Boolean

    ''' <summary>
    ''' The call order matters here. The docking manager must exist before any Init* method touches
    ''' it. InitImageLists must come before InitIcons, because icon ids are indexes into that list.
    ''' InitTags must come before InitCommands, which reads each menu item's Tag. mIsOnNew must be
    ''' True while InitDocking runs so that it performs DoDocking.
    ''' </summary>
    Private Sub OnNew()
        mIsOnNew = True

        ' Passing the form's components container registers the manager as a component of the
        ' form.
        oDockingManager = New DockingManager(components)

        InitImageLists()
        InitDockingManager()
        InitDocking()
        InitIcons()
        InitTags()
        InitContextMenu()
        InitCommands()

        ' Binds the undo/redo history display to the two toolbar items barUndo and barRedo.
        mUndoRedoViewer = New QDbUndoRedoViewer(barUndo, barRedo)
        ' Exposes this form's menu manager, popup manager, context container and shared context
        ' menu through the ps* members.
        psMenuManager = oMenuManager
        psPopupMenusManager = oPopupMenusManager
        psPopupMenusContainer = oParentBarContextContainer
        psPopupMenu = oContextMenu

        oContextMenu.SynchronousPopup = False
        mIsOnNew = False
    End Sub

    ''' <summary>
    ''' By the time OnLoad runs, mIsOnNew is False, so the InitDocking call below skips DoDocking
    ''' and only applies a non-default layout option, which needs mIsInLoad to be True. Texts are
    ''' set before docking so panel labels are localized first. Commands get their manager last,
    ''' after OnNew has bound them to menu items.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        mIsInLoad = True
        MyBase.OnLoad(e)

        InitTexts()
        InitUI()
        InitDocking()
        mToolbarsInitialized = False
        If Not mToolbarsInitialized Then InitToolbars()
        mToolbarsInitialized = True

        InitCommandManager(CommandManager())

        ' Forces the "TechnicalNameKey" command to recompute its visibility once the menus are
        ' fully built.
        QDbApplicationData.Commands().Item("TechnicalNameKey").UpdateVisibleState(True)
        mIsInLoad = False
    End Sub

    ''' <summary>
    ''' mIsDisposing is set first so code triggered during teardown can tell the form is shutting
    ''' down. The VisibleChanged handler added in InitToolbars is removed before oMenuManager, which
    ''' supplied that bar control, is disposed. The scratch directory is cleaned up last, after the
    ''' application data has been released.
    ''' </summary>
    Protected Overridable Sub OnDispose()
        mIsDisposing = True
        oEventDispatcher.Dispose()

        QDbLateBinding.EndExplorer()

        If mExitToolbar IsNot Nothing Then RemoveHandler mExitToolbar.VisibleChanged, AddressOf ToolbarVisibleChangedHandler

        oMenuManager.Dispose()
        oDockingManager.Dispose()

        ' Dispose all actions at the application data
        If CommandManager() IsNot Nothing Then CommandManager().ApplicationData.Dispose()
        BExFileServices.CleanUpScratchDirectory()

    End Sub

    ''' <summary>
    ''' PersistState False means the manager neither saves nor restores its own layout. Panel
    ''' placement therefore comes only from DoDocking and the layout option applied in InitDocking.
    ''' DockTabHeight is in pixels.
    ''' </summary>
    Private Sub InitDockingManager()

        oDockingManager.HostForm = Me
        oDockingManager.DockToFill = True
        oDockingManager.ShowToolTips = True
        oDockingManager.DockTabHeight = 25
        oDockingManager.ThemesEnabled = True
        oDockingManager.AutoHideEnabled = False
        oDockingManager.PersistState = False
        oDockingManager.ShowCaptionImages = false
        oDockingManager.MenuButtonEnabled = False
        oDockingManager.VisualStyle = VisualStyle.Default
    End Sub

    ''' <summary>
    ''' Second half of a re-layout started by ResetDocking. It reapplies the icons and labels lost
    ''' while docking was disabled, releases the update lock, and refreshes the view commands'
    ''' states. Skipping this after ResetDocking leaves the form frozen.
    ''' </summary>
    Public Sub InitDockingPostprocessing()
        InitIcons()
        InitDockingTexts()
        oDockingManager.UnlockHostFormUpdate()
        UpdateViewCommands()
    End Sub

    ''' <summary>
    ''' Locks form repainting and turns off docking for each control that TagAssign put into
    ''' mViewControlList. Untagged controls keep their docking. Must be followed by
    ''' InitDockingPostprocessing to unlock.
    ''' </summary>
    Public Sub ResetDocking()
        oDockingManager.LockHostFormUpdate()
        Dim oControl As Control
        For Each oControl In mViewControlList
            oDockingManager.SetEnableDocking(oControl, False)
        Next
    End Sub

    ''' <summary>
    ''' Builds the default layout between BeginInit and EndInit. Each Tabbed call docks a control
    ''' into the group of the control named before it, so call order fixes the tab order. lHeight is
    ''' the size given to each group: 400 for the left group, 225 for the right group and
    ''' InfoProvider, and 130 for the bottom strip.
    ''' </summary>
    Public Shared Sub DoDocking(ByVal iMainForm As QDfMain)

        Dim oDockingManager As DockingManager = iMainForm.oDockingManager

        oDockingManager.BeginInit()

        ' Dock Document area and show it first
        Dim lHeight As Integer = 400
        ' Documents is docked against the form itself, and the next six calls chain onto it. The
        ' left group therefore holds seven tabs: Documents, Conditions, Exceptions, Cells,
        ' Tabular, Query view and Filter.
        oDockingManager.DockControl(iMainForm.oDocuments, iMainForm, DockingStyle.Left, lHeight)
        oDockingManager.DockControl(iMainForm.oConditions, iMainForm.oDocuments, DockingStyle.Tabbed, lHeight)
        oDockingManager.DockControl(iMainForm.oExceptions, iMainForm.oConditions, DockingStyle.Tabbed, lHeight)
        oDockingManager.DockControl(iMainForm.oCells, iMainForm.oExceptions, DockingStyle.Tabbed, lHeight)
        oDockingManager.DockControl(iMainForm.oTabularView, iMainForm.oCells, DockingStyle.Tabbed, lHeight)
        oDockingManager.DockControl(iMainForm.oQueryView, iMainForm.oTabularView, DockingStyle.Tabbed, lHeight)
        oDockingManager.DockControl(iMainForm.oFilter, iMainForm.oQueryView, DockingStyle.Tabbed, lHeight)

        ' Dock Assistant area and assistant
        lHeight = 225
        ' A second group on the form's right side: Assistant, Tasks and Properties.
        oDockingManager.DockControl(iMainForm.oAssistant, iMainForm, DockingStyle.Right, lHeight)
        oDockingManager.DockControl(iMainForm.oTaskBar, iMainForm.oAssistant, DockingStyle.Tabbed, lHeight)
        oDockingManager.DockControl(iMainForm.oHostProperties, iMainForm.oTaskBar, DockingStyle.Tabbed, lHeight)

        ' Dock Search area and search results list
        lHeight = 130
        ' Docking below oFilter rather than the form splits the left area, placing Search,
        ' Where-used and Messages under the Filter group.
        oDockingManager.DockControl(iMainForm.lstSearch, iMainForm.oFilter, DockingStyle.Bottom, lHeight)
        oDockingManager.DockControl(iMainForm.oWhereUsed, iMainForm.lstSearch, DockingStyle.Tabbed, lHeight)
        oDockingManager.DockControl(iMainForm.oMessageList, iMainForm.oWhereUsed, DockingStyle.Tabbed, lHeight)

        ' Docking infoprovider
        lHeight = 225
        ' InfoProvider is docked left of the Filter group, inside the left area, not as a new form
        ' edge.
        oDockingManager.DockControl(iMainForm.oInfoProvider, iMainForm.oFilter, DockingStyle.Left, lHeight)

        ' Dock the views according to their visibility state
        oDockingManager.SetDockVisibility(iMainForm.oInfoProvider, True)
        oDockingManager.SetDockVisibility(iMainForm.oFilter, True)
        oDockingManager.SetDockVisibility(iMainForm.oQueryView, True)
        oDockingManager.SetDockVisibility(iMainForm.oHostProperties, True)
        oDockingManager.SetDockVisibility(iMainForm.oTaskBar, True)

        oDockingManager.SetDockVisibility(iMainForm.oMessageList, True)
        oDockingManager.SetDockVisibility(iMainForm.oWhereUsed, True)
        ' Seven panels stay visible and seven are hidden. In the left group this leaves only
        ' Filter and Query view visible, Tasks and Properties on the right, and Where-used and
        ' Messages at the bottom. Hidden panels remain docked in their groups.
        Dim lNotVisible As Boolean = False
        oDockingManager.SetDockVisibility(iMainForm.oTabularView, lNotVisible)
        oDockingManager.SetDockVisibility(iMainForm.oCells, lNotVisible)
        oDockingManager.SetDockVisibility(iMainForm.oExceptions, lNotVisible)
        oDockingManager.SetDockVisibility(iMainForm.oConditions, lNotVisible)
        oDockingManager.SetDockVisibility(iMainForm.oDocuments, lNotVisible)
        oDockingManager.SetDockVisibility(iMainForm.oAssistant, lNotVisible)
        oDockingManager.SetDockVisibility(iMainForm.lstSearch, lNotVisible)

        ' Hide the close buttons of all doc tabs
        lNotVisible = False
        ' Every one of the fourteen docked panels loses its close button, so panels cannot be
        ' closed from their tabs.
        oDockingManager.SetCloseButtonVisibility(iMainForm.oInfoProvider, lNotVisible)
        oDockingManager.SetCloseButtonVisibility(iMainForm.oFilter, lNotVisible)
        oDockingManager.SetCloseButtonVisibility(iMainForm.oQueryView, lNotVisible)
        oDockingManager.SetCloseButtonVisibility(iMainForm.oHostProperties, lNotVisible)
        oDockingManager.SetCloseButtonVisibility(iMainForm.oTaskBar, lNotVisible)
        oDockingManager.SetCloseButtonVisibility(iMainForm.oMessageList, lNotVisible)
        oDockingManager.SetCloseButtonVisibility(iMainForm.oTabularView, lNotVisible)
        oDockingManager.SetCloseButtonVisibility(iMainForm.oCells, lNotVisible)
        oDockingManager.SetCloseButtonVisibility(iMainForm.oExceptions, lNotVisible)
        oDockingManager.SetCloseButtonVisibility(iMainForm.oConditions, lNotVisible)
        oDockingManager.SetCloseButtonVisibility(iMainForm.oDocuments, lNotVisible)
        oDockingManager.SetCloseButtonVisibility(iMainForm.oAssistant, lNotVisible)
        oDockingManager.SetCloseButtonVisibility(iMainForm.oWhereUsed, lNotVisible)
        oDockingManager.SetCloseButtonVisibility(iMainForm.lstSearch, lNotVisible)

        ' Brings one tab forward in each group: InfoProvider, Filter in the left group, Messages
        ' at the bottom and Properties on the right.
        oDockingManager.ActivateControl(iMainForm.oInfoProvider)
        oDockingManager.ActivateControl(iMainForm.oFilter)
        oDockingManager.ActivateControl(iMainForm.oMessageList)
        oDockingManager.ActivateControl(iMainForm.oHostProperties)

        oDockingManager.EndInit()
        ' The 150×200 minimum is applied after EndInit, once InfoProvider's dock is final.
        oDockingManager.SetControlMinimumSize(iMainForm.oInfoProvider, New Size(150, 200))
    End Sub

    ''' <summary>
    ''' Called from both OnNew and OnLoad. The flags decide what runs: the full default docking only
    ''' during OnNew, and the layout option only during OnLoad, and only when it differs from the
    ''' default.
    ''' </summary>
    Public Sub InitDocking()
        If mIsOnNew Then
            DoDocking(Me)
        End If

        ' test the Layout option
        If mIsInLoad AndAlso QDgGlobal.Options.Layout <> QDeLayout.Default Then
            QDgGlobal.Options.DoLayoutCommand(pCommandManager)
        End If
    End Sub

    ''' <summary>
    ''' Also rerun by LoadLastUIState. Bars that are neither the main menu nor in the show list are
    ''' removed from the manager. The Exit toolbar is shown only when the app was not started as an
    ''' application or the user is a debug user. Each remaining non-main bar is hidden and stripped
    ''' of floating, drop-down and chevron. The main menu gets row 0 alone.
    ''' </summary>
    Private Sub InitToolbars()
        Dim oToolbarsToShow As ArrayList
        Dim oToolbarsToHide As New ArrayList
        barAbort.ImageIndex = QDgConstants.IconId.Abort

        If Not CommandManager().ApplicationData.StartedAsApplication OrElse QDgDebug.IsDebugUser() Then
            oToolbarsToShow = New ArrayList(New Bar() {tBarExit, tbarStandard, tbarView})
        Else
            oToolbarsToShow = New ArrayList(New Bar() {tbarStandard, tbarView})
        End If

        oDockingManager.BeginInit()

        With oMenuManager
            .EnableCustomizing = False

            Dim oBar As Bar
            Dim oBarControl As CommandBar

            For Each oBar In .Bars
                If oBar IsNot tbarMain AndAlso Not oToolbarsToShow.Contains(oBar) Then _
                oToolbarsToHide.Add(oBar)
            Next
            For Each oBar In oToolbarsToHide
                .Bars.Remove(oBar)
            Next
            For Each oBar In .Bars
                oBarControl = .GetBarControl(oBar)
                If oBarControl IsNot Nothing AndAlso oBar IsNot tbarMain Then
                    oBarControl.Visible = False
                    oBarControl.OccupyFullRow = False
                    oBarControl.RowIndex = -1
                    oBarControl.RowOffset = 0
                    oBarControl.DisableFloating = True
                    oBarControl.HideDropDownButton = True
                    oBarControl.HideChevron = True
                End If
            Next
            ' Toolbar Main
            oBarControl = .GetBarControl(tbarMain)
            oBarControl.OccupyFullRow = True
            oBarControl.RowIndex = 0
            oBarControl.RowOffset = 0
            oBarControl.Visible = True
       
#If MDIPARENT6TOOLBARS = 0 Then

            ' The shown bars are laid out left to right on row 1, each starting where the previous
            ' one ends. For example, with Exit 60 pixels wide and Standard 200 pixels wide,
            ' Standard gets offset 60 and View gets offset 260.
            Dim lOffset As Integer = 0
            For Each oBar In oToolbarsToShow
                oBarControl = .GetBarControl(oBar)
                If oBarControl IsNot Nothing AndAlso oBar IsNot tbarMain Then
                    oBarControl.Visible = False
                    oBarControl.RowOffset = lOffset
                    oBarControl.Parent = Nothing
                    oBarControl.RowIndex = 1
                    Try
                        ' Make visible and refresh the command bar to its optimal width 
                        oBarControl.Visible = True
                    Catch e As Exception

                    End Try
                    oBarControl.CalcCommandBarMaxLength(oBarControl.ClientSize.Width)

                    lOffset += oBarControl.Width
                End If
            Next
#End If
        End With

        ' Attaches the handler only the first time a bar control is found. Repeated InitToolbars
        ' calls do not stack handlers, and OnDispose removes this single one.
        If mExitToolbar Is Nothing Then
            mExitToolbar = oMenuManager.GetBarControl(tBarExit)
            If mExitToolbar IsNot Nothing Then AddHandler mExitToolbar.VisibleChanged, AddressOf ToolbarVisibleChangedHandler
        End If


        oMenuManager.EnableCustomizing = False
        oDockingManager.EndInit()

        oProperties.oToolbar.Bar = tBarEditElement
    End Sub

    ''' <summary>
    ''' All captions come from the text pool by key, with the English default as the second
    ''' argument. They are set inside the menu manager's BeginInit/EndInit, so the menus update
    ''' once.
    ''' </summary>
    Private Sub InitTexts()

        oMenuManager.BeginInit()

        barRedo.Text = QDgGlobal.TextPool("030", "Redo")
        barRedoList.Text = barRedo.Text
        barUndo.Text = QDgGlobal.TextPool("040", "Undo")
        barUndoList.Text = barUndo.Text
        barViewWhereUsed.Text = QDgGlobal.TextPool("043", "Where used list")
        ' Copies are made after the source item's text is set, so paired items, such as a toolbar
        ' button and its list, always show the same caption.
        barWhereUsed.Text = barViewWhereUsed.Text
        tbarQuery.Caption = QDgGlobal.TextPool("044", "Query")
        tbarEdit.Caption = QDgGlobal.TextPool("045", "Edit")
        tbarMain.Caption = QDgGlobal.TextPool("046", "Main menu")
        tbarExtras.Caption = QDgGlobal.TextPool("047", "Tools")
        tbarView.Caption = QDgGlobal.TextPool("048", "View")
        tbarStandard.Caption = QDgGlobal.TextPool("441", "Standard")
        tBarExit.Caption = QDgGlobal.TextPool("ZUY", "Exit")

        ' InitTexts of docking
        InitDockingTexts()

        ' Panel headers reuse the view menu items' captions, so a menu caption and its panel
        ' header stay identical.
        oInfoProvider.HeaderText = barViewInfoProvider.Text
        oExceptions.HeaderText = barViewExceptions.Text
        oConditions.HeaderText = barViewConditions.Text
        oWhereUsed.HeaderText = barViewWhereUsed.Text
        oTabularView.HeaderText = barViewFlat.Text
        oCell.Text = barViewCells.Text

        barViewToolbarList.Text = QDgGlobal.TextPool("051", True, "Standard Toolbars")
        oParentBarQuery.Text = QDgGlobal.TextPool("049", True, "Query")
        oParentBarEdit.Text = QDgGlobal.TextPool("045", True, "Edit")
        oParentBarView.Text = QDgGlobal.TextPool("048", True, "View")
        oParentBarTools.Text = QDgGlobal.TextPool("047", True, "Tools")
        oParentBarHelp.Text = QDgGlobal.TextPool("156", True, "Help")
        oParentBarPredefined.Text = QDgGlobal.TextPool("ZXT", True, "Predefined layout")
        oParentBarPublish.Text = QDgGlobal.TextPool("539", True, "Publish")
        oParentBarMessageCorrect.Text = QDgGlobal.TextPool("ZXS", True, "Correction help")
        oParentBarContextErrorHelp.Text = QDgGlobal.TextPool("ZXR", True, "Message help")

        oRecentQueries.Text = QDgGlobal.TextPool("050", "Recent queries")
        lbarQueriesList.Text = oRecentQueries.Text
        oRecentQueries.Visible = False

        ' Builds the menu path from the localized captions and substitutes it for &1. With default
        ' texts, the hint reads "Use menu 'View->Predefined layout' to restore other available
        ' layouts".
        Dim oPathStr As String = oParentBarView.Text & "->" & oParentBarPredefined.Text
        oTextRestoreHint.Text = QDgGlobal.TextPool("ZWF", "Use menu '&1' to restore other available layouts", _
            oPathStr)

        Me.Text = QDgGlobal.TextPool("052", "BEx Query Designer")

        ' InitTexts of other views
        oFilter.InitTexts()
        oQueryView.InitTexts()

        ' InitTexts of assistant
        oAssistant.InitTexts()
        oMenuManager.EndInit()
    End Sub

    Private Sub InitUI()
        oInfoProvider.mTooltip = pToolTip
        oInfoProvider.SortAllowed = True
    End Sub

    ''' <summary>
    ''' Called from InitTexts and from InitDockingPostprocessing, because a docking reset needs the
    ''' labels reapplied. It labels all fourteen docked panels in one BeginInit/EndInit batch.
    ''' </summary>
    Private Sub InitDockingTexts()
        oDockingManager.BeginInit()

        oDockingManager.SetDockLabel(oFilter, QDgGlobal.TextPool("017", "Filter"))
        oDockingManager.SetDockLabel(oQueryView, QDgGlobal.TextPool("029", "Query view"))
        oDockingManager.SetDockLabel(oDocuments, QDgGlobal.TextPool("012", "Documents"))
        oDockingManager.SetDockLabel(oMessageList, QDgGlobal.TextPool("038", "Messages"))
        oDockingManager.SetDockLabel(oConditions, QDgGlobal.TextPool("008", "Conditions"))
        oDockingManager.SetDockLabel(oExceptions, QDgGlobal.TextPool("013", "Exceptions"))
        oDockingManager.SetDockLabel(oWhereUsed, QDgGlobal.TextPool("043", "Where used list"))
        oDockingManager.SetDockLabel(lstSearch, QDgGlobal.TextPool("035", "Search results"))
        oDockingManager.SetDockLabel(oTabularView, QDgGlobal.TextPool("018", "Tabular mode"))
        oDockingManager.SetDockLabel(oCells, QDgGlobal.TextPool("004", "Cells"))
        oDockingManager.SetDockLabel(oAssistant, QDgGlobal.TextPool("001", "Assistant"))
        oDockingManager.SetDockLabel(oHostProperties, QDgGlobal.TextPool("026", "Properties"))
        oDockingManager.SetDockLabel(oTaskBar, QDgGlobal.TextPool("037", "Tasks"))
        oDockingManager.SetDockLabel(oInfoProvider, QDgGlobal.TextPool("020", "InfoProvider"))

        oDockingManager.EndInit()
    End Sub

    ''' <summary>
    ''' Called from OnNew and InitDockingPostprocessing. Each IconId is an index into the shared
    ''' image list set by InitImageLists.
    ''' </summary>
    Private Sub InitIcons()
        barUndo.ImageIndex = QDgConstants.IconId.Undo
        barRedo.ImageIndex = QDgConstants.IconId.Redo

        oDockingManager.BeginInit()

        oDockingManager.SetDockIcon(oFilter, QDgConstants.IconId.Filter)
        oDockingManager.SetDockIcon(oQueryView, QDgConstants.IconId.QueryView)
        oDockingManager.SetDockIcon(oConditions, QDgConstants.IconId.Conditions)
        oDockingManager.SetDockIcon(oExceptions, QDgConstants.IconId.Exceptions)
        oDockingManager.SetDockIcon(oTabularView, QDgConstants.IconId.FlatMode)
        oDockingManager.SetDockIcon(oCells, QDgConstants.IconId.Cells)
        oDockingManager.SetDockIcon(oWhereUsed, QDgConstants.IconId.WhereUsed)
        oDockingManager.SetDockIcon(lstSearch, QDgConstants.IconId.Search)
        oDockingManager.SetDockIcon(oMessageList, QDgConstants.IconId.Messages)
        oDockingManager.SetDockIcon(oDocuments, QDgConstants.IconId.Documents)
        oDockingManager.SetDockIcon(oInfoProvider, QDgConstants.IconId.InfoProvider)
        oDockingManager.SetDockIcon(oAssistant, QDgConstants.IconId.Assistant)
        oDockingManager.SetDockIcon(oTaskBar, QDgConstants.IconId.TaskBar)
        oDockingManager.SetDockIcon(oHostProperties, QDgConstants.IconId.Properties)

        oDockingManager.EndInit()
    End Sub

    ''' <summary>
    ''' The menu and docking managers share one image list, so one IconId value means the same
    ''' picture in both. The two cell controls initialize their own lists through IQDControl.
    ''' </summary>
    Private Sub InitImageLists()
        Dim oImageList As ImageList = QDgGlobal.ImageList

        oMenuManager.ImageList = oImageList
        oDockingManager.ImageList = oImageList


        CType(oCell, IQDControl).InitImageLists()
        CType(oCellExternal, IQDControl).InitImageLists()
    End Sub

    ''' <summary>
    ''' Binds each application command to the menu item with the same name. Commands with no
    ''' matching item are skipped. For view commands, the target control is read from the item's
    ''' Tag, which TagAssign set. An untagged item yields Nothing, and a non-Control Tag makes the
    ''' cast throw. Must run after InitTags.
    ''' </summary>
    Public Sub InitCommands()
        Dim oCommand As QDbCommandBase
        Dim lItem As IQDBarItem

        For Each oCommand In QDbApplicationData.Commands()
            lItem = CType(oMenuManager.Items.FindItem(oCommand.Name), IQDBarItem)
            If lItem IsNot Nothing Then
                lItem.Command = oCommand
                If TypeOf oCommand Is QDbCommandViewBase Then _
                CType(oCommand, QDbCommandViewBase).ViewControl = CType(lItem.Tag, Control)
            End If
        Next
        ' The restore-default button is bound directly to the "PredefinedDefault" command rather
        ' than by name lookup.
        oButtonRestoreDefault.Command = QDbApplicationData.Commands().Item("PredefinedDefault")
        oAssistant.InitCommands()

        ' The following line is not very beautiful but there is no extra init function with
        ' command for GUI Components
        oTaskBar.InitCommands()
        oProperties.InitCommands()
        UpdateViewCommands()
    End Sub


    ''' <summary>
    ''' Called from OnLoad. The same manager instance is passed to all four panels.
    ''' </summary>
    Public Sub InitCommandManager(ByVal iCommandManager As QDbCommandManager)
        oAssistant.InitCommandManager(iCommandManager)
        oTaskBar.InitCommandManager(iCommandManager)
        oProperties.InitCommandManager(iCommandManager)
        oPropertySelector.InitCommandManager(iCommandManager)
    End Sub

#Region "Tags"
    'Links the control and the bar item by their tags and adds the control to the viewcontrollist
    Private Sub TagAssign(ByVal iControl As Control, ByVal iBarItem As BarItem)
        ' The link is two-way: the panel finds its menu item and the menu item finds its panel.
        ' Calling this twice for one control adds it twice to mViewControlList.
        iControl.Tag = iBarItem
        iBarItem.Tag = iControl
        mViewControlList.Add(iControl)
    End Sub

    ''' <summary>
    ''' Fourteen panel/menu pairs. This list also defines which controls ResetDocking will undock.
    ''' </summary>
    Private Sub InitTags()
        TagAssign(oInfoProvider, barViewInfoProvider)
        TagAssign(oFilter, barViewFilter)
        TagAssign(oQueryView, barViewQueryView)
        TagAssign(oTabularView, barViewFlat)
        TagAssign(oCells, barViewCells)
        TagAssign(oConditions, barViewConditions)
        TagAssign(oExceptions, barViewExceptions)
        TagAssign(oMessageList, barViewMessages)
        TagAssign(oWhereUsed, barViewWhereUsed)
        TagAssign(oDocuments, barViewDocumetation)
        TagAssign(lstSearch, barViewSearchResults)
        TagAssign(oTaskBar, barViewTaskBar)
        TagAssign(oAssistant, barViewAssistant)
        TagAssign(oHostProperties, barViewProperties)
    End Sub
#End Region

    ''' <summary>
    ''' All nine controls register into one popup manager and the same shared context menu.
    ''' </summary>
    Private Sub InitContextMenu()
        oInfoProvider.InitContextMenu(oPopupMenusManager, oContextMenu)
        oConditions.InitContextMenu(oPopupMenusManager, oContextMenu)
        oExceptions.InitContextMenu(oPopupMenusManager, oContextMenu)
        oTabularView.InitContextMenu(oPopupMenusManager, oContextMenu)
        oMessageList.InitContextMenu(oPopupMenusManager, oContextMenu)
        oCell.InitContextMenu(oPopupMenusManager, oContextMenu)
        oCellExternal.InitContextMenu(oPopupMenusManager, oContextMenu)
        oFilter.InitContextMenu(oPopupMenusManager, oContextMenu)
        oQueryView.InitContextMenu(oPopupMenusManager, oContextMenu)
    End Sub

    ''' <summary>
    ''' Forwards to the base form's ShowDialog and discards its DialogResult.
    ''' </summary>
    Public Shadows Sub ShowDialog()
        MyBase.ShowDialog()
    End Sub

    ' Handles the BeforePopup event for toplevel menus
    Private Sub ParentBarBeforePopupHandler(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles barToggleTechName.BeforePopup, oParentBarQuery.BeforePopup, oParentBarEdit.BeforePopup, oParentBarView.BeforePopup, oParentBarTools.BeforePopup, oParentBarHelp.BeforePopup, oParentBarContext.BeforePopup
        ' Only the context parent bar is ever cancelled, and only when it is invisible. Every
        ' other listed menu opens unchanged.
        Dim lParentBar As ParentBarItem = CType(sender, ParentBarItem)

        If sender Is oParentBarContext AndAlso Not lParentBar.Visible Then e.Cancel = True
    End Sub

    ''' <summary>
    ''' The status bar is touched only after the window handle exists, so calls made earlier change
    ''' only the base display. Panel 2 shows the connected system's name, or "FIL" when there is no
    ''' connection.
    ''' </summary>
    Protected Overrides Sub DisplayBusy(ByVal iCursor As Cursor, ByVal iMessage As String)
        MyBase.DisplayBusy(iCursor, iMessage)
        If Me.IsHandleCreated Then
            StatusBarAdvPanel1.Text = iMessage
            If com.sap.bi.et.Communication.CommunicationFactory.Connected Then
                StatusBarAdvPanel2.Text = com.sap.bi.et.Communication.CommunicationFactory.SAPConnection.BWSystem
                ' The icon is created when the connection state changes and is reused while the
                ' state stays the same.
                If mConnectionIcon Is Nothing OrElse Not mIconConnected Then
                    mConnectionIcon = New System.Drawing.Icon(QDgGlobal.GetStreamFromResources("QDConnected.ico"))
                    mIconConnected = True
                End If
            Else
                StatusBarAdvPanel2.Text = "FIL"
                If mConnectionIcon Is Nothing OrElse mIconConnected Then
                    mConnectionIcon = New System.Drawing.Icon(QDgGlobal.GetStreamFromResources("QDDisconnected.ico"))
                    mIconConnected = False
                End If
            End If
            StatusBarAdvPanel2.Icon = mConnectionIcon
            StatusBarAdv1.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Once the handle exists, the setter copies the cursor to eight panels. Other docked panels,
    ''' such as Cells, Documents and Assistant, keep their own cursors.
    ''' </summary>
    Public Overrides Property Cursor() As System.Windows.Forms.Cursor
        Get
            Return MyBase.Cursor
        End Get
        Set(ByVal Value As System.Windows.Forms.Cursor)
            MyBase.Cursor = Value
            If Me.IsHandleCreated Then
                Me.oInfoProvider.Cursor = Value
                Me.oFilter.Cursor = Value
                Me.oQueryView.Cursor = Value
                Me.oTabularView.Cursor = Value
                Me.oConditions.Cursor = Value
                Me.oExceptions.Cursor = Value
                Me.oMessageList.Cursor = Value
                Me.oWhereUsed.Cursor = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The Static local keeps the path across calls on the same form. Only the first call creates
    ''' the directory if it is missing, and later calls return the cached value.
    ''' </summary>
    Private Function GetStatesPath() As String
        Static mStatesPath As String = ""
        Dim lSuffix As String = Application.UserAppDataPath
        If mStatesPath = "" Then
            mStatesPath = Application.UserAppDataPath
            If Not System.IO.Directory.Exists(mStatesPath) Then
                System.IO.Directory.CreateDirectory(mStatesPath)
            End If
        End If
        Return mStatesPath
    End Function

    Private Sub SaveCurrentUIState()
        ' The toolbar state file is named "QDToolbars" inside the per-user app data folder.
        SaveToolbarStates(System.IO.Path.Combine(GetStatesPath(), "QDToolbars"))
    End Sub

    ''' <summary>
    ''' Reruns the full toolbar setup with layout suspended, so the form lays out once when layout
    ''' resumes instead of after each bar change.
    ''' </summary>
    Public Sub LoadLastUIState(ByVal iFromDesigner As Boolean)
        Me.SuspendLayout()
        InitToolbars()
        Me.ResumeLayout()
    End Sub

End Class
