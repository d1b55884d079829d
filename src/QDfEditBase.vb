''' <summary>
''' Base of the edit dialogs (element, condition, exception, variable). The dialog is the property
''' page container of the page it hosts: the page's property changes are collected and sent as one
''' PropertyChange command when the outermost EndInitCommand comes, and a toolbar click first lets
''' the page save what is still pending.
''' </summary>
Friend MustInherit Class QDfEditBase
    Inherits QDfForm
    Implements IQDPropPageContainer

    Private mDeferCommand As Integer
    Private mProperties As New ArrayList
    Private mIsVisibleChangeable As Boolean = True
    ''' <summary>
    ''' Set while the dialog itself refills its page (a new context): the changes the page reports
    ''' meanwhile are not the user's and are not sent.
    ''' </summary>
    Protected pPreventPropertyChange As Boolean

    ''' <summary>The property page that the dialog hosts.</summary>
    Protected MustOverride Function PropPageGet() As QDuPropPageBase

    ''' <summary>The dialog's toolbar.</summary>
    Protected MustOverride ReadOnly Property Toolbar() As Syncfusion.Windows.Forms.Tools.XPMenus.XPToolBar

#Region "Visible, AcceptButton"
    ''' <summary>
    ''' While False, showing or hiding the dialog is held back (the hosted editors set it off
    ''' while they replace their text).
    ''' </summary>
    Public Property IsVisibleChangeable() As Boolean
        Get
            Return mIsVisibleChangeable
        End Get
        Set(ByVal Value As Boolean)
            mIsVisibleChangeable = Value
        End Set
    End Property

    Protected Overrides Sub SetVisibleCore(ByVal value As Boolean)
        If mIsVisibleChangeable Then
            MyBase.SetVisibleCore(value)
        End If
    End Sub

    ''' <summary>
    ''' The button that Enter presses; Nothing for none.
    ''' </summary>
    Public Sub AcceptButtonChange(ByVal iButton As IButtonControl)
        AcceptButton = iButton
    End Sub
#End Region

#Region "IQDPropPageContainer"
    ''' <summary>
    ''' Only the outermost call starts a fresh batch of property changes.
    ''' </summary>
    Public Sub BeginInitCommand() Implements IQDPropPageContainer.BeginInitCommand
        If mDeferCommand <= 0 Then
            mProperties.Clear()
            mDeferCommand = 0
        End If
        mDeferCommand += 1
    End Sub

    ''' <summary>
    ''' The outermost call sends the batch.
    ''' </summary>
    Public Sub EndInitCommand() Implements IQDPropPageContainer.EndInitCommand
        mDeferCommand -= 1
        If mDeferCommand = 0 Then
            ExecutePropertyChange(False)
        End If
    End Sub

    ''' <summary>
    ''' Collects a changed property of the page; a property changed twice in one batch is sent once.
    ''' </summary>
    Protected Sub PropertyItemChangedHandler(ByVal iSource As Object, ByVal iE As QDaPropertyItemChangedEventArgs) Implements IQDPropPageContainer.PropertyItemChangedHandler
        If pPreventPropertyChange Then Exit Sub
        Dim lMulti As QDpPropertyMulti = iE.PropertyItem.ToPropertyMulti
        If Not mProperties.Contains(lMulti) Then
            mProperties.Add(lMulti)
        End If
    End Sub

    ''' <summary>
    ''' Before a toolbar command runs, the page saves what is still pending; the command is
    ''' cancelled when the page refuses.
    ''' </summary>
    Private Sub ToolbarClickedHandler(ByRef iCancel As Boolean) Implements IQDPropPageContainer.ToolbarClickedHandler
        Dim lPage As QDuPropPageBase = PropPageGet()
        If lPage IsNot Nothing AndAlso Visible Then
            mProperties.Clear()
            iCancel = iCancel OrElse Not lPage.PreSave()
            ExecutePropertyChange(True)
        End If
    End Sub

    Private Sub ExecutePropertyChange(ByVal iForce As Boolean)
        If mProperties.Count > 0 AndAlso pCommandManager IsNot Nothing Then
            Dim lCmdPropertyChange As QDbCommandPropertyChange = CType(pCommandManager.CommandGet("PropertyChange", CommandContext), QDbCommandPropertyChange)
            Dim lForcingWasActivated As Boolean = lCmdPropertyChange.IsForcingExecution
            lCmdPropertyChange.Properties = mProperties.ToArray
            lCmdPropertyChange.Messages = New Object() {}
            If iForce Then
                lCmdPropertyChange.ForceExecution(True)
            End If
            pCommandManager.DoExecuteCommand(lCmdPropertyChange)
            lCmdPropertyChange.ForceExecution(lForcingWasActivated)
            mProperties.Clear()
        End If
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        AddHandler QDiBarItem.ToolbarClicked, AddressOf ToolbarClickedHandler
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            RemoveHandler QDiBarItem.ToolbarClicked, AddressOf ToolbarClickedHandler
        End If
        MyBase.Dispose(disposing)
    End Sub
#End Region

End Class
