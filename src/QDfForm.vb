' Base form for windows driven by a command manager: it exposes shared menu managers, keeps the
' command manager and command context, and manages the busy cursor. Construction shows a wait
' cursor. After load, each layout pass restarts a 200 ms timer, and once layouts pause that long
' the tick restores the default cursor, raises AfterDisplay and stops further restarts.
' InitFromCommandManager is meant to be called by QDbCommandManager and hooks technical-name
' presentation changes. Other threads change the cursor through InvokeDisplayBusy, which marshals
' to the UI thread through a parameter-count-checked Invoke.
Option Explicit On

Imports System.ComponentModel
Imports System.Reflection
Imports COMMON_APPL = com.sap.bi.et.common.appl
Imports COMMON_CONTROLS = com.sap.bi.et.common.controls
Imports SharedImageList = com.sap.bi.et.toolkit.ctrl

Partial Friend Class QDfForm
    Inherits System.Windows.Forms.Form
    Implements IQDEventDispatcher

#Region "Member"
    ''' <summary>
    ''' Shared by every instance of the form and returned unchanged by the read-only properties;
    ''' they stay Nothing until assigned.
    ''' </summary>
    Protected Shared psMenuManager As Syncfusion.Windows.Forms.Tools.XPMenus.MainFrameBarManager = Nothing
    Protected Shared psPopupMenusManager As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenusManager = Nothing
    Protected Shared psPopupMenusContainer As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem = Nothing

    Protected WithEvents pCommandManager As QDbCommandManager
    Protected pCommandContext As QDbCommandContext


#End Region

#Region "Events"
    ' Events for initializing layout parameters in splitcontainer
    Public Event AfterDisplay(ByVal sender As Object, ByVal e As System.EventArgs)
    Protected Overridable Sub OnAfterDisplay(ByVal e As System.EventArgs)
        RaiseEvent AfterDisplay(Me, e)
    End Sub
#End Region

#Region "new, initialize"
    Public Sub New()
        MyBase.New()

        ' The wait cursor covers InitializeComponent and stays until Timer1_Tick resets it after
        ' layout settles.
        DisplayBusy(System.Windows.Forms.Cursors.WaitCursor, "")
        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        ' Layout passes before this point are ignored, so the timer only starts once the form is
        ' loaded.
        mLoaded = True
    End Sub

    Protected Overrides Sub OnLayout(ByVal e As System.Windows.Forms.LayoutEventArgs)
        MyBase.OnLayout(e)
        If mLoaded Then
            ' Each layout restarts the countdown: layouts at 0, 100 and 150 ms give a single tick
            ' near 350 ms.
            StartTimer()
        End If
    End Sub

    Private Sub StartTimer()
        ' Stopping first resets the elapsed time, since starting a running timer would not.
        Timer1.Stop()
        Timer1.Interval = 200
        Timer1.Start()
    End Sub

    Private mLoaded As Boolean = False

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' work is done
        mLoaded = False
        ' With mLoaded cleared above, later layouts no longer restart the timer, so AfterDisplay
        ' fires once per load.
        Timer1.Enabled = False
        ' working with "Timer" always triggers busy cursor
        ' therefore set cursor to default
        DisplayBusy(System.Windows.Forms.Cursors.Default, "")
        OnAfterDisplay(e)
    End Sub

#End Region

#Region "Properties"
    Public Overridable ReadOnly Property MenuManager() As Syncfusion.Windows.Forms.Tools.XPMenus.MainFrameBarManager
        Get
            Return psMenuManager
        End Get
    End Property

    Public Overridable ReadOnly Property PopupMenusManager() As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenusManager
        Get
            Return psPopupMenusManager
        End Get
    End Property

    Public Overridable ReadOnly Property UndoRedoViewer() As QDbUndoRedoViewer
        Get
            ' The base form has no undo/redo viewer and returns the Empty value; derived forms
            ' override this.
            Return QDbUndoRedoViewer.Empty
        End Get
    End Property

    Public Overridable ReadOnly Property PopupMenu() As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu
        Get
            Return psPopupMenu
        End Get
    End Property

    Public Overridable ReadOnly Property PopupMenusContainer() As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
        Get
            Return psPopupMenusContainer
        End Get
    End Property

    Protected Shared psPopupMenu As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu

    Public Sub InitFromCommandManager(ByVal iCommandManager As QDbCommandManager)
        ' Checks that the caller is a QDbCommandManager.
        COMMON_APPL.Log.Debug.Assert(QDgGlobal.CheckCaller(GetType(QDbCommandManager), False, ""), QDgGlobal.DisplayClassAndMethod() & "- Method not called from CommandManager", "")
        pCommandManager = iCommandManager
        ' The presentation-change handler is only attached when ApplicationData exists; it is not
        ' removed anywhere in this class.
        If Not pCommandManager.ApplicationData Is Nothing Then
            AddHandler pCommandManager.ApplicationData.TechnicalNamePresentationChanged, AddressOf TechnicalNamePresentationHandler
        End If
    End Sub

    Public Overridable Function CommandManager() As QDbCommandManager
        Return pCommandManager
    End Function

    Public Overridable Property CommandContext() As QDbCommandContext
        Get
            Return pCommandContext
        End Get
        Set(ByVal value As QDbCommandContext)
            pCommandContext = value
        End Set
    End Property

    ''' <summary>
    ''' Empty in the base form; overrides react to the new presentation value.
    ''' </summary>
    Protected Overridable Sub TechnicalNamePresentationHandler(ByVal iNewValue As QDeTechnicalNamePresentation)

    End Sub

    Public Overridable ReadOnly Property EventDispatcher() As QDdEventDispatcher Implements IQDEventDispatcher.EventDispatcher
        Get
            ' The base form supplies no dispatcher, so callers of the interface get Nothing.
            Return Nothing
        End Get
    End Property

#End Region

#Region "Busy"
    Public Sub InvokeDisplayBusy(ByVal iOn As Boolean)
        InvokeDisplayBusy(iOn, "")
    End Sub
    ''' <summary>
    ''' True maps to the wait cursor and False to the default cursor; the message is passed through.
    ''' </summary>
    Public Sub InvokeDisplayBusy(ByVal iOn As Boolean, ByVal iMessage As String)
        If iOn Then
            InvokeDisplayBusy(System.Windows.Forms.Cursors.WaitCursor, iMessage)
        Else
            InvokeDisplayBusy(System.Windows.Forms.Cursors.Default, iMessage)
        End If
    End Sub
    Public Sub InvokeDisplayBusy(ByVal iCursor As System.Windows.Forms.Cursor)
        InvokeDisplayBusy(iCursor, "")
    End Sub
    Public Sub InvokeDisplayBusy(ByVal iCursor As System.Windows.Forms.Cursor, ByVal iMessage As String)
        Dim DDisplayBusy As New InvokeDisplayBusyDelegate(AddressOf DisplayBusy)
        ' Invoke needs a window handle, so before the handle exists the request is skipped and the
        ' cursor stays as it is.
        If Me.IsHandleCreated Then
            ' Synchronous: the calling thread waits until DisplayBusy has run on the UI thread.
            Invoke(DDisplayBusy, iCursor, iMessage)
        End If
    End Sub

    Private Delegate Sub InvokeDisplayBusyDelegate(ByVal iCursor As System.Windows.Forms.Cursor, ByVal iMessage As String)

    ''' <summary>
    ''' The base only sets the cursor and ignores iMessage; overrides can show the message.
    ''' </summary>
    Protected Overridable Sub DisplayBusy(ByVal iCursor As System.Windows.Forms.Cursor, ByVal iMessage As String)
        Me.Cursor = iCursor
    End Sub

    Public Overloads Sub Invoke(ByVal iDelegate As [Delegate], ByVal ParamArray iParameter() As Object)
        Dim lParameterInfos() As System.Reflection.ParameterInfo = iDelegate.Method.GetParameters()
        ' Compares the delegate's declared parameters with the supplied arguments, e.g.
        ' DisplayBusy takes two and InvokeDisplayBusy passes two.
        COMMON_APPL.Log.Debug.Assert(lParameterInfos.Length = iParameter.Length, QDgGlobal.DisplayClassAndMethod() & "- Wrong number of parameters", "")
        MyBase.Invoke(iDelegate, iParameter)
    End Sub

    ''' <summary>
    ''' Same parameter-count check as Invoke, but the call is queued and the caller does not wait.
    ''' </summary>
    Public Overloads Sub BeginInvoke(ByVal iDelegate As [Delegate], ByVal ParamArray iParameter() As Object)
        Dim lParameterInfos() As System.Reflection.ParameterInfo = iDelegate.Method.GetParameters()
        COMMON_APPL.Log.Debug.Assert(lParameterInfos.Length = iParameter.Length, QDgGlobal.DisplayClassAndMethod() & "- Wrong number of parameters", "")
        MyBase.BeginInvoke(iDelegate, iParameter)
    End Sub

#End Region

End Class
