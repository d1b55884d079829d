Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports System
Imports System.Windows.Forms
Imports Syncfusion.Grid.Windows
Imports Syncfusion.Windows.Forms

Partial Friend Class QDfMain
	Inherits com.sap.bi.et.QueryDesigner.QDfForm

#Region "Dispatcher, undo/redo"
    ''' <summary>
    ''' The command manager takes this dispatcher when it is created, so menu clicks, drag and
    ''' drop, double clicks and edits of the dispatched panes reach it.
    ''' </summary>
    Public Overrides ReadOnly Property EventDispatcher() As QDdEventDispatcher
        Get
            Return oEventDispatcher
        End Get
    End Property

    ''' <summary>
    ''' The viewer of the Undo and Redo buttons, made in OnNew.
    ''' </summary>
    Public Overrides ReadOnly Property UndoRedoViewer() As QDbUndoRedoViewer
        Get
            Return mUndoRedoViewer
        End Get
    End Property
#End Region

#Region "Status bar"
    ''' <summary>
    ''' Connection icon of the status bar, made on the first DisplayBusy with a handle.
    ''' </summary>
    Private mConnectionIcon As System.Drawing.Icon
#End Region

#Region "Views"
    ''' <summary>
    ''' True while the pane is shown, so a view command may close it.
    ''' </summary>
    Public Function ViewControlClosable(ByVal iControl As Control) As Boolean
        If iControl Is Nothing Then Return False
        Return oDockingManager.GetDockVisibility(iControl)
    End Function

    ''' <summary>
    ''' Shows (and brings to front) or hides a docked pane. The view command bound to the pane
    ''' through its bar item's Tag gets the new checked state.
    ''' </summary>
    Public Sub DoViewCommand(ByVal iControl As Control, ByVal iOpen As Boolean)
        If iControl Is Nothing Then Exit Sub
        oDockingManager.SetDockVisibility(iControl, iOpen)
        UpdateViewCommands()
    End Sub

    ''' <summary>
    ''' Each pane's view command, reached through the bar item in the pane's Tag, is checked
    ''' while the pane is shown.
    ''' </summary>
    Private Sub UpdateViewCommands()
        For Each lControl As Control In mViewControlList
            Dim lItem As IQDBarItem = TryCast(lControl.Tag, IQDBarItem)
            If lItem IsNot Nothing AndAlso lItem.Command IsNot Nothing Then
                lItem.Command.Checked = oDockingManager.GetDockVisibility(lControl)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The panes that show names take the presentation the user picked; a pane set to Nil in the
    ''' designer keeps showing plain texts.
    ''' </summary>
    Protected Overrides Sub TechnicalNamePresentationHandler(ByVal iNewValue As QDeTechnicalNamePresentation)
        For Each lControl As Control In mViewControlList
            Dim lNamed As IQDControl = TryCast(lControl, IQDControl)
            If lNamed IsNot Nothing AndAlso lNamed.TechnicalNamePresentation <> QDeTechnicalNamePresentation.Nil Then
                lNamed.TechnicalNamePresentation = iNewValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' The view command whose pane shows the area, or Nothing.
    ''' </summary>
    Private Function ViewCommand(ByVal iAreaType As QDeAreaType) As QDbCommandViewBase
        For Each lCommand As QDbCommandBase In QDbApplicationData.Commands()
            If TypeOf lCommand Is QDbCommandViewBase AndAlso CType(lCommand, QDbCommandViewBase).IsAreaType(iAreaType) Then
                Return CType(lCommand, QDbCommandViewBase)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' True when the pane of the area is shown.
    ''' </summary>
    Public Function ViewVisible(ByVal iAreaType As QDeAreaType) As Boolean
        Dim lCommand As QDbCommandViewBase = ViewCommand(iAreaType)
        Return lCommand IsNot Nothing AndAlso ViewControlClosable(lCommand.ViewControl)
    End Function

    ''' <summary>
    ''' Opens the pane of the first view's area and selects the views in their control.
    ''' </summary>
    Public Function EnsureVisible(ByVal iViews As QDcView) As Boolean
        If iViews Is Nothing OrElse iViews.Count = 0 Then Return False
        Dim lView As IQDView = iViews(0)
        Dim lCommand As QDbCommandViewBase = Nothing
        If lView.DisplayContext IsNot Nothing Then lCommand = ViewCommand(lView.DisplayContext.AreaType)
        If lCommand IsNot Nothing Then DoViewCommand(lCommand.ViewControl, True)
        If lView.RedisplayControl Is Nothing Then Return False
        Return lView.RedisplayControl.EnsureVisible(iViews)
    End Function

    ''' <summary>
    ''' True when the property pages can show the object.
    ''' </summary>
    Public Function CanDisplayProperty(ByVal iModelObject As IQDDisplayable) As Boolean
        Return oProperties.CanDisplay(iModelObject)
    End Function
#End Region

#Region "Documents"
    ''' <summary>
    ''' Address shown in the Documents pane.
    ''' </summary>
    Public Property DocumentUrl() As String
        Get
            Return oDocuments.Url
        End Get
        Set(ByVal Value As String)
            oDocuments.Url = Value
        End Set
    End Property

    ''' <summary>
    ''' HTML text shown in the Documents pane.
    ''' </summary>
    Public Property DocumentHTML() As String
        Get
            Return oDocuments.DocumentHTML
        End Get
        Set(ByVal Value As String)
            oDocuments.DocumentHTML = Value
        End Set
    End Property
#End Region

#Region "Messages"
    ''' <summary>
    ''' Shows the message manager's list in the Messages pane. Check threads call it too, so the
    ''' work goes to the window's thread once the handle exists.
    ''' </summary>
    Public Sub DisplayErrorsThreadSafe()
        If Me.InvokeRequired Then
            Me.BeginInvoke(New QDgGlobal.DelegateForMethodCall(AddressOf DisplayErrors))
        Else
            DisplayErrors()
        End If
    End Sub

    ''' <summary>
    ''' A message marked DocuDisplayImmediately also shows its long text in the Documents pane.
    ''' </summary>
    Private Sub DisplayErrors()
        oMessageList.Root = QDbMessageManager.MessageList.ToDisplay()
        For Each lMessage As QDbMessage In QDbMessageManager.MessageList
            If lMessage.DocuDisplayImmediately AndAlso CommandManager() IsNot Nothing Then
                DocumentHTML = lMessage.Details()
                CommandManager().DoViewCommand("ViewDocumentation", QDeViewOpenMode.Open)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Disables every command, on the window's thread, before the window is closed.
    ''' </summary>
    Public Sub ForbidWorkThreadSafe()
        If Me.InvokeRequired Then
            Me.Invoke(New QDgGlobal.DelegateForMethodCall(AddressOf ForbidWork))
        Else
            ForbidWork()
        End If
    End Sub

    Private Sub ForbidWork()
        QDbCommandBase.DisableAllCommands = True
    End Sub
#End Region

#Region "Handlers"
    ''' <summary>
    ''' Highlighted items of the context menu are painted bold while it is open;
    ''' QDiParentBarItem.OnPopupClosed clears the flag.
    ''' </summary>
    Private Sub oContextMenu_BeforePopup(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles oContextMenu.BeforePopup
        QDiBarItem.IsContextMenuPaint = True
    End Sub

    ''' <summary>
    ''' A page of the assistant opens the pane it is about: Filter, Query view or Messages.
    ''' </summary>
    Private Sub oAssistant_CurrentPageChanged(ByVal iSender As Object, ByVal iPageIndex As Integer) Handles oAssistant.CurrentPageChanged
        If CommandManager() Is Nothing Then Exit Sub
        Select Case CType(iPageIndex, QDeAssistantPage)
            Case QDeAssistantPage.Filter
                CommandManager().DoViewCommand(QDeAreaType.Filter, QDeViewOpenMode.Open)
            Case QDeAssistantPage.QueryView
                CommandManager().DoViewCommand(QDeAreaType.Sheet, QDeViewOpenMode.Open)
            Case QDeAssistantPage.MessageHelp
                CommandManager().DoViewCommand(QDeAreaType.Message, QDeViewOpenMode.Open)
        End Select
    End Sub
#End Region

#Region "Toolbars"
    ''' <summary>
    ''' The Exit toolbar is only attached when it is to be shown; once the toolbars are set up it
    ''' is kept visible, so the way back to the host stays open.
    ''' </summary>
    Private Sub ToolbarVisibleChangedHandler(ByVal sender As Object, ByVal e As EventArgs)
        If mToolbarsInitialized AndAlso Not mIsDisposing AndAlso Not mExitToolbar.Visible Then
            mExitToolbar.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Writes one line per toolbar: name, visible, row and offset.
    ''' </summary>
    Private Sub SaveToolbarStates(ByVal iPath As String)
        Using lWriter As New System.IO.StreamWriter(iPath)
            For Each lBar As Syncfusion.Windows.Forms.Tools.XPMenus.Bar In oMenuManager.Bars
                Dim lControl As Syncfusion.Windows.Forms.Tools.CommandBar = oMenuManager.GetBarControl(lBar)
                If lControl IsNot Nothing Then
                    lWriter.WriteLine(String.Format("{0};{1};{2};{3}", lBar.BarName, lControl.Visible, lControl.RowIndex, lControl.RowOffset))
                End If
            Next
        End Using
    End Sub
#End Region

End Class
