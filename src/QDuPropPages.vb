' Hosts several property pages as child controls and shows the one that can display the model
' objects of every view in the current command context. It also collects the property changes and
' messages those pages raise and sends them together as one "PropertyChange" command. A
' ContextChanged event from the command manager drives page selection through EnablePage. Pages
' raise PropertyItemChanged and MessageChanged, which fill two pending lists. These lists are sent
' by ExecutePropertyChange, either when the outermost EndInitCommand runs or through PreSave on a
' toolbar click. A shared counter suspends page selection for all instances, and
' InitCommandManager must be called before any context change or execution reaches this control.
Imports com.sap.bi.et.common.appl
Imports System.ComponentModel

Partial Friend Class QDuPropPages
    Inherits System.Windows.Forms.UserControl

    Implements IQDEventDispatcher
    Implements IQDPropPageContainer

#Region "Member variables"
    ''' <summary>
    ''' Supplies ContextChanged and creates and runs commands; ExecutePropertyChange uses it without
    ''' a null check, so it must be set first.
    ''' </summary>
    Private WithEvents mCommandManager As QDbCommandManager
    ''' <summary>
    ''' Last context accepted by ContextChangedHandler; EnablePage reads its AreaType directly, so
    ''' it must already be assigned when EnablePage runs.
    ''' </summary>
    Private mCommandContext As QDbCommandContext
    ''' <summary>
    ''' Page currently shown, or oPropEmpty when no page can display all views.
    ''' </summary>
    Private mPropertyPage As IQDPropertyPage
    ''' <summary>
    ''' Last non-empty page chosen; it keeps the tab selection when the same page comes back after
    ''' the empty page was shown.
    ''' </summary>
    Private mPropertyPageNotEmpty As IQDPropertyPage = Nothing
    ''' <summary>
    ''' Nesting depth of BeginInitCommand/EndInitCommand; pending properties are sent only when it
    ''' drops back to zero.
    ''' </summary>
    Private mDeferCommand As Integer
    ''' <summary>
    ''' Pending QDpPropertyMulti items; Contains keeps one entry per equal item.
    ''' </summary>
    Private mProperties As New ArrayList
    ''' <summary>
    ''' Messages gathered from pages; sent and cleared with the properties, but kept while no
    ''' property is pending.
    ''' </summary>
    Private mMessages As New ArrayList
    Private mTechnicalNamePresentation As QDeTechnicalNamePresentation = QDeTechnicalNamePresentation.Nil
    ''' <summary>
    ''' Shared by every instance, so a suspension from any caller blocks page selection in all
    ''' containers.
    ''' </summary>
    Private Shared msEnablePageCounter As Integer
    ' avoid cycles in PropertyPage enabling

#End Region 'Member variables

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        OnNew()
    End Sub


#Region "EnablePage"

    'Only usage: QDbCommand.DoExecute
    Public Shared Sub SuspendEnablePage()
        ' Nested suspensions need the same number of ResumeEnablePage calls before pages switch
        ' again.
        msEnablePageCounter = msEnablePageCounter + 1
    End Sub

    'Only usage: QDbCommand.DoExecute
    Public Shared Sub ResumeEnablePage()
        msEnablePageCounter = msEnablePageCounter - 1
        ' Clamped at zero: an extra resume would otherwise leave the counter negative, and
        ' WithEnablePage, which needs exactly zero, would never become true again.
        If msEnablePageCounter < 0 Then
            msEnablePageCounter = 0
        End If
    End Sub

    Private Shared ReadOnly Property WithEnablePage() As Boolean
        Get
            Return msEnablePageCounter = 0
        End Get
    End Property
#End Region 'EnablePage

#Region "OnNew/OnDispose"
    Private Sub OnNew()
        ' Only direct children are subscribed; pages nested deeper raise nothing here.
        For Each lControl As Control In Controls
            If TypeOf lControl Is IQDPropertyPage Then
                AddHandler CType(lControl, IQDPropertyPage).PropertyItemChanged, AddressOf PropertyItemChangedHandler
            End If
            If TypeOf lControl Is QDuPropPageBase Then
                AddHandler CType(lControl, QDuPropPageBase).MessageChanged, AddressOf MessageChangedHandler
            End If
        Next lControl
    End Sub

    Private Sub OnDispose()
        For Each lControl As Control In Controls
            If TypeOf lControl Is IQDPropertyPage Then
                RemoveHandler CType(lControl, IQDPropertyPage).PropertyItemChanged, AddressOf PropertyItemChangedHandler
            End If
            If TypeOf lControl Is QDuPropPageBase Then
                RemoveHandler CType(lControl, QDuPropPageBase).MessageChanged, AddressOf MessageChangedHandler
            End If
        Next lControl
        ' ToolbarClicked is a shared event added in OnLoad; removing it here stops the shared
        ' event from keeping this instance alive and calling it after disposal.
        RemoveHandler QDiBarItem.ToolbarClicked, AddressOf ToolbarClickedHandler
    End Sub
#End Region 'OnNew/OnDispose

#Region "OnLoad"
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        ' Docking is set before the toolbar handler is attached, so every page fills the container
        ' whenever it becomes visible.
        InitUI()
        AddHandler QDiBarItem.ToolbarClicked, AddressOf ToolbarClickedHandler
    End Sub
#End Region 'OnLoad

#Region "UI"
    Private Sub InitUI()
        For Each lControl As Control In Controls
            If TypeOf lControl Is IQDPropertyPage Then
                lControl.Dock = DockStyle.Fill
            End If
        Next lControl
    End Sub

#End Region 'UI

#Region "InitCommand(Manager)"
    Public Sub InitCommands()
        QDbApplicationData.Commands()
    End Sub

    Public Sub InitCommandManager(ByVal iCommandManager As QDbCommandManager)
        mCommandManager = iCommandManager
    End Sub

#Region "ContextChanged"
    Private Sub ContextChangedHandler(ByVal iSender As Object, ByVal iCommandContext As QDbCommandContext) Handles mCommandManager.ContextChanged
        ' Contexts for QueryVariable and FormulaGroup areas are ignored, so the previous context
        ' and page stay in place.
        If iCommandContext.AreaType <> QDeAreaType.QueryVariable AndAlso iCommandContext.AreaType <> QDeAreaType.FormulaGroup Then
            mCommandContext = iCommandContext
            EnablePage()
        End If
    End Sub
#End Region 'ContextChanged

#Region "init/endinit"

    Public Sub BeginInitCommand() Implements IQDPropPageContainer.BeginInitCommand
        ' Only the outermost call clears pending properties; a negative depth left by unbalanced
        ' calls is reset to zero here. Example: Begin, Begin, End, End gives depths 1, 2, 1, 0,
        ' and the send happens at the last End.
        If mDeferCommand <= 0 Then
            mProperties.Clear()
            mDeferCommand = 0
        End If

        mDeferCommand += 1
    End Sub

    Public Sub EndInitCommand() Implements IQDPropPageContainer.EndInitCommand
        mDeferCommand -= 1
        Debug.Assert(mDeferCommand >= 0, QDgGlobal.DisplayClassAndMethod + "- To many calls to EndInitCommand", "")

        If mDeferCommand = 0 Then
            ' Sent without forcing, so the command's own forcing state applies.
            ExecutePropertyChange(False)
        End If
    End Sub

#End Region 'init/endinit

#End Region 'initcommand



#Region "Event dispatchers"
#Region "PropertyItemChanged"


    Private Sub PropertyItemChangedHandler(ByVal iSource As Object, ByVal iE As QDaPropertyItemChangedEventArgs) Implements IQDPropPageContainer.PropertyItemChangedHandler
        ' Recieved from property page (with iE.PropertyItem contains single property)
        Dim lMulti As QDpPropertyMulti = iE.PropertyItem.ToPropertyMulti
        ' Repeated changes of the same property while deferred are stored once.
        If Not mProperties.Contains(lMulti) Then
            mProperties.Add(lMulti)
        End If
    End Sub 'PropertyItemChangedHandler

#End Region 'PropertyItemChanged

#Region "MessageChanged"
    Private Sub MessageChangedHandler(ByVal iSource As Object, ByVal iE As QDaMessageChangedEventArgs)
        ' Recieved from property page: new message during checking of property values
        Dim lMessage As QDbMessage = iE.Message
        ' Messages are de-duplicated the same way as properties and travel with the next send.
        If Not mMessages.Contains(lMessage) Then
            mMessages.Add(lMessage)
        End If
    End Sub

#End Region 'MessageChanged
#End Region 'Event dispatchers

#Region "ExecutePropertyChange"
    '--------------------------
    Private Sub ExecutePropertyChange(ByVal iForce As Boolean)
        'Launch command to Decoder for assignment of a new element (or memberarray) with exclamation marks
        Dim lForcingWasActivated As Boolean = False

        ' With no pending property nothing is sent, and collected messages stay for a later send.
        If mProperties.Count > 0 Then

            Dim lCmdPropertyChange As QDbCommandPropertyChange = mCommandManager.CommandGet("PropertyChange", mCommandContext)
            lCmdPropertyChange.Properties = mProperties.ToArray
            lCmdPropertyChange.Messages = mMessages.ToArray
            ' The previous forcing state is saved and restored after execution, so iForce affects
            ' only this one execution.
            lForcingWasActivated = lCmdPropertyChange.IsForcingExecution
            If iForce Then
                lCmdPropertyChange.ForceExecution(True)
            End If
            mCommandManager.DoExecuteCommand(lCmdPropertyChange)
            lCmdPropertyChange.ForceExecution(lForcingWasActivated)
            ' Both lists are emptied after execution, so each change is sent once.
            mMessages.Clear()
            mProperties.Clear()

        End If
    End Sub

#End Region 'ExecutePropertyChange

#Region "CanDisplay"
    ''' <summary>
    ''' True at the first direct child page that can display the object; False when none can.
    ''' </summary>
    Public Function CanDisplay(ByVal iModelObject As IQDDisplayable) As Boolean
        CanDisplay = False
        For Each lControl As Control In Controls
            If TypeOf lControl Is IQDPropertyPage Then
                CanDisplay = CType(lControl, IQDPropertyPage).CanDisplay(iModelObject)
                If CanDisplay Then
                    Exit For
                End If
            End If
        Next lControl
    End Function
#End Region 'CanDisplay

#Region "EnablePage"
    Private Sub EnablePage()
        ' Select the propertypage to display:
        ' 1. loop over all propertypages
        '    a. if propertypage can display all objects then
        '       set it visible (and remember it as lValidPage)
        '    c. if propertypage is visible then (and remember it as lCurrentVpage)
        ' 2. switch to the new page (lValidPage)
        '    hide the current page
        '    enable commands (part of of activation)
        ' 3. any changes are executed when command is selected but here we deactivate the current control
        '    so in such a case property change will not be executed (the commands will be disabled).
        Dim lValidPage As IQDPropertyPage = Nothing
        Dim lCurrentVpage As Control = Nothing
        Dim lPageChanged As Boolean = False
        Dim lCurrentTab As QDiTabPage = Nothing
        Dim lVisibleTab As TabPage = Nothing

        SuspendLayout()

        If mCommandContext.AreaType <> QDeAreaType.QueryVariable _
            AndAlso mCommandContext.AreaType <> QDeAreaType.FormulaGroup Then

            ' Page selection happens only when no suspension is outstanding and the context has at
            ' least one view. Otherwise lValidPage stays Nothing and the empty page is shown.
            If WithEnablePage AndAlso Not mCommandContext Is Nothing AndAlso mCommandContext.ViewsCount > 0 Then
                Dim lView As IQDView

                lView = mCommandContext.FirstView

                ' The last page in Controls order that can display FirstView's object wins.
                ' Example: if pages A and B can both display it, B is chosen. The last visible
                ' page is remembered so it can be hidden.
                For Each lControl As Control In Controls
                    If TypeOf lControl Is IQDPropertyPage Then
                        Dim lPage As IQDPropertyPage = CType(lControl, IQDPropertyPage)
                        Dim lCanAll As Boolean
                        lCanAll = lPage.CanDisplay(lView.ModelObject)

                        If lControl.Visible Then
                            lCurrentVpage = lControl
                        End If

                        If lCanAll Then
                            lValidPage = lPage
                        End If
                    End If
                Next lControl

                If Not lValidPage Is Nothing Then
                    ' The candidate must also display every other view's object; one failure drops
                    ' it and leads to the empty page.
                    For Each lView In mCommandContext.Views
                        If Not lValidPage.CanDisplay(lView.ModelObject) Then
                            lValidPage = Nothing
                            Exit For
                        End If
                    Next lView
                End If
            End If

            If lValidPage Is Nothing Then
                mPropertyPage = oPropEmpty
            Else
                ' Example: A is shown, then the empty page, then A again; A equals
                ' mPropertyPageNotEmpty, so the tabs are not reset.
                If lValidPage IsNot PropertyPage AndAlso lValidPage IsNot mPropertyPageNotEmpty Then
                    lPageChanged = True
                End If
                mPropertyPage = lValidPage
                mPropertyPageNotEmpty = lValidPage
            End If

            ' The previously visible page is hidden unless it is the newly chosen one, so only one
            ' page shows at a time.
            If Not lCurrentVpage Is Nothing AndAlso lCurrentVpage IsNot PropertyPage Then
                lCurrentVpage.Visible = False
            End If

            If Not PropertyPage Is Nothing Then
                mPropertyPage.Visible = True
                mPropertyPage.CommandContext = mCommandContext

                ' For logging purposes: the technical reference of the last clicked element
                ' is written to the log file for debugging

                If Not mCommandContext Is Nothing AndAlso Not mCommandContext.FirstView Is Nothing _
                    AndAlso Not mCommandContext.FirstView.ModelObject Is Nothing _
                    AndAlso TypeOf mCommandContext.FirstView.ModelObject Is QDbElement _
                    Then
                    ' Set only when the first view's model object is a QDbElement; otherwise it is
                    ' cleared so an older element is not logged.
                    QDgDebug.LastClickedElement = CType(mCommandContext.FirstView.ModelObject, QDbElement)
                Else
                    QDgDebug.LastClickedElement = Nothing
                End If

                mPropertyPage.AutoScroll = True
                mPropertyPage.MultilineTabs = True
                If lPageChanged Then
                    ' Defaults to the first tab. The first tab with IsVisibleRequested is selected
                    ' instead, and its flag is reset so the request applies only once.
                    lVisibleTab = mPropertyPage.TabControl.TabPages(0)
                    For Each lCurrentTab In mPropertyPage.TabControl.TabPages
                        If lCurrentTab.IsVisibleRequested Then
                            lCurrentTab.IsVisibleRequested = False
                            lVisibleTab = lCurrentTab
                            Exit For
                        End If
                    Next
                    mPropertyPage.TabControl.SelectedTab = lVisibleTab
                End If
            End If
        End If

        ' Matches SuspendLayout at the start; no path returns early, so layout is always resumed.
        ResumeLayout()
    End Sub
#End Region 'EnablePage

#Region "BeginInit/EndInit helper"

    ''' <summary>
    ''' Walks every nested control. The order of the type tests matters: QDuPropItemDefaultGroup
    ''' uses its own BeginInit, and QDiEditControl is skipped even if it implements
    ''' ISupportInitialize.
    ''' </summary>
    Public Shared Sub BeginInitHelper(ByVal iControl As Control)
        Dim lControl As Control
        Dim lList As ArrayList

        lList = QDgGlobal.GetControlListDeep(iControl)

        For Each lControl In lList
            If TypeOf lControl Is QDuPropItemDefaultGroup Then
                CType(lControl, QDuPropItemDefaultGroup).BeginInit()
            ElseIf TypeOf lControl Is QDiEditControl Then
                ' skip
            ElseIf TypeOf lControl Is ISupportInitialize Then
                CType(lControl, ISupportInitialize).BeginInit()
            End If
        Next
    End Sub

    Public Shared Sub EndInitHelper(ByVal iControl As Control)
        Dim lControl As Control
        Dim lList As ArrayList

        lList = QDgGlobal.GetControlListDeep(iControl)

        For Each lControl In lList
            If TypeOf lControl Is QDuPropItemDefaultGroup Then
                CType(lControl, QDuPropItemDefaultGroup).EndInit()
            ElseIf TypeOf lControl Is QDiEditControl Then
                ' skip
            ElseIf TypeOf lControl Is QDiTree Then
                ' EndInitHelper calls QDiTree's own EndInit before the ISupportInitialize test;
                ' BeginInitHelper has no matching QDiTree branch.
                CType(lControl, QDiTree).EndInit()
            ElseIf TypeOf lControl Is ISupportInitialize Then
                CType(lControl, ISupportInitialize).EndInit()
            End If
        Next
    End Sub

#End Region

#Region "Property: CurrentPropertyPage"
    Private Property PropertyPage() As IQDPropertyPage
        Get
            Return mPropertyPage
        End Get

        Set(ByVal value As IQDPropertyPage)
            mPropertyPage = value
        End Set
    End Property

#End Region 'Property: CurrentPropertyPage

#Region "Property: TechnicalNamePresentation"
    Public Overridable Property TechnicalNamePresentation() As QDeTechnicalNamePresentation
        Get
            Return mTechnicalNamePresentation
        End Get
        Set(ByVal value As QDeTechnicalNamePresentation)
            Dim lControl As Control = Nothing

            ' The value is pushed to each direct child QDuPropPageBase before it is stored, so
            ' pages and container agree after the set.
            For Each lControl In Controls
                If TypeOf lControl Is QDuPropPageBase Then
                    CType(lControl, QDuPropPageBase).TechnicalNamePresentation = value
                End If
            Next lControl

            mTechnicalNamePresentation = value
        End Set
    End Property

#End Region 'Property: TechnicalNamePresentation

#Region ": IQDEventDispatcher Members"
    ' / does not matter what is returned; just events are used within Init and EndInit
    Public ReadOnly Property EventDispatcher() As com.sap.bi.et.QueryDesigner.QDdEventDispatcher Implements com.sap.bi.et.QueryDesigner.IQDEventDispatcher.EventDispatcher
        Get
            EventDispatcher = oEventDispatcher
        End Get
    End Property

#End Region 'Members

    Private Sub ToolbarClickedHandler(ByRef iCancel As Boolean) Implements IQDPropPageContainer.ToolbarClickedHandler
        UpdateOnToolbarClick(iCancel)
    End Sub

    ' if iCancel is true, then PreSave is not called, that would fire the CheckVariable etc.
    ' but we need to update the controls with changed data anyway on click of a dropdown menu
    Protected Sub UpdateOnToolbarClick(ByRef iCancel As Boolean)
        ' iCancel becomes True when PreSave returns False. Because OrElse short-circuits, a
        ' cancellation that already happened stays and PreSave is skipped.
        iCancel = iCancel OrElse Not PreSave()
    End Sub


    ''' <summary>
    ''' Pending properties are cleared before the page's PreSave, so only changes raised during
    ''' PreSave are sent, with forced execution. The cast requires the current page to derive from
    ''' QDuPropPageBase. The page's result is returned unchanged, and False is returned when no page
    ''' is set.
    ''' </summary>
    Public Function PreSave() As Boolean
        Dim lCancel As Boolean = False

        If Not mPropertyPage Is Nothing Then
            mProperties.Clear()
            lCancel = CType(mPropertyPage, QDuPropPageBase).PreSave
            ExecutePropertyChange(True)
            mProperties.Clear()
        End If

        Return lCancel
    End Function
End Class
