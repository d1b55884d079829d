' Keeps a designer-facing item list separate from the list the Syncfusion base box displays, and
' copies into the base only the items that should be shown. Changes to the private list and
' Visible changes on its items rerun that filter, and so do InitCommands and the AddBar event.
' InitCommands must be called at run time: until then the box is in design mode and shows every
' item. It binds the box and each tagged item to commands looked up by their Tag text. The box's
' own command can hide the whole box.
Option Strict On
Option Explicit On
Imports com.sap.bi.et.common.appl
Imports Syncfusion.Windows.Forms.Tools

''' <summary>
''' provides a possiblity to use task bar items also as popup items connected to commands
''' </summary>
''' <remarks>
''' we intentional do not rename the class to something seperate in order to allow MO identify this control
''' </remarks>
Friend Class QDuTaskBarBox
    Inherits Syncfusion.Windows.Forms.Tools.XPTaskBarBox
    '------- attributes for managment of automatic gen command references ----- 
    Private WithEvents mItems As New Syncfusion.Windows.Forms.Tools.XPTaskBarItemsCollection
    ''' <summary>
    ''' Starts True so the designer also shows hidden items, and only InitCommands clears it.
    ''' </summary>
    Private mDesignMode As Boolean = True
    Private WithEvents mCommand As QDbCommandBase
    ''' <summary>
    ''' Holds the visibility last reported by the box's command. UpdateBaseItems applies it whenever
    ''' at least one item is shown.
    ''' </summary>
    Private mVisible As Boolean = True
    Private mCollapsed As Boolean

    Private Sub CommandChangedHandler(ByVal iSender As QDbCommandBase, ByVal iE As QDaEventArgs) Handles mCommand.CommandChanged
        ' The box only hides itself here. Showing it again waits for the next UpdateBaseItems,
        ' which applies mVisible.
        mVisible = mCommand.Visible AndAlso mCommand.Enabled
        If Not mVisible Then
            Visible = False
        End If
    End Sub


    ''' <summary>
    ''' Hides the base Items so that the designer and callers edit mItems. The base list is rebuilt
    ''' from mItems.
    ''' </summary>
    Public Shadows ReadOnly Property Items() As XPTaskBarItemsCollection
        Get
            Return mItems
        End Get
    End Property

    Private Sub UpdateBaseItems()
        'indicateditem getting lost
        Dim lBaseItems As XPTaskBarItemsCollection = MyBase.Items
        Dim lBaseNewItems As New XPTaskBarItemsCollection
        Dim lItem As XPTaskBarItem
        Dim lVisibleCount As Boolean
        Dim lSetItems As Boolean

        ' Items that are not QDuTaskBarItem are always kept, and a QDuTaskBarItem is kept if it is
        ' Visible or the box is in design mode. For example, with A visible and B hidden, only A
        ' is copied at run time.
        For Each lItem In mItems
            lVisibleCount = True
            If TypeOf lItem Is QDuTaskBarItem Then
                lVisibleCount = CType(lItem, QDuTaskBarItem).Visible OrElse mDesignMode
            End If
            If lVisibleCount Then
                lBaseNewItems.Add(lItem)
                lSetItems = True
            End If
        Next

        ' When nothing qualifies, the box is hidden and the base list is left as it was.
        If lSetItems Then
            lBaseItems.Clear()
            lBaseItems.AddRange(lBaseNewItems)
            Visible = mVisible
        Else
            Visible = False
        End If

    End Sub

    Private Sub CollectionChangedHandler(ByVal sender As Object, ByVal e As System.ComponentModel.CollectionChangeEventArgs) Handles mItems.CollectionChanged
        UpdateBaseItems()
    End Sub

    Private Sub ItemPropertyChanged(ByVal sender As Object, ByVal e As Syncfusion.ComponentModel.SyncfusionPropertyChangedEventArgs) Handles mItems.ItemPropertyChanged
        If e.PropertyName = "Visible" Then
            UpdateBaseItems()
        End If
    End Sub

    ''--- Generation of commands and menu events
    Public Sub InitCommands(ByVal iCommands As QDcCommand)

        'enable management in contrict with commands 
        mDesignMode = False

        mCollapsed = Collapsed

        ' The box's Tag, when it is non-empty, names the box's command in iCommands.
        If (Not Tag Is Nothing) AndAlso Tag.ToString <> "" Then
            Command = iCommands.Item(Tag.ToString)
        End If

        Dim lItem As XPTaskBarItem
        Dim lTaskBarItem As QDuTaskBarItem
        Dim lCommand As QDbCommandBase
        For Each lItem In Items
            ' A tagged item whose command is not found is hidden rather than removed, so
            ' UpdateBaseItems filters it out.
            If TypeOf lItem Is QDuTaskBarItem AndAlso (Not lItem.Tag Is Nothing) Then
                lTaskBarItem = CType(lItem, QDuTaskBarItem)
                lCommand = iCommands.Item(lItem.Tag.ToString)
                If Not lCommand Is Nothing Then
                    lTaskBarItem.Command = lCommand
                Else
                    lTaskBarItem.Visible = False
                End If
            End If
        Next
        UpdateBaseItems()
    End Sub
    ''' <summary>
    ''' Handles changes on commands
    ''' </summary>
    Private Sub AddBarHandler(ByVal iSender As QDbCommandBase, _
                                    ByVal ie As QDaEventArgs) Handles mCommand.AddBar

        ' Only a correction command rebuilds the list, and any other command just refreshes it.
        ' Each new item takes its text and icon from its command and its command id as Tag. It is
        ' visible only if that command is both visible and enabled.
        If TypeOf mCommand Is QDbCommandMessageCorrect Then
            Dim lCmdCorrect As QDbCommandMessageCorrect = CType(mCommand, QDbCommandMessageCorrect)
            Dim lCommandId As String
            Dim lTaskBarItem As QDuTaskBarItem
            Dim lCommand As QDbCommandBase
            mItems.Clear()
            For Each lCommandId In lCmdCorrect.CorrectionCommands
                lCommand = QDbApplicationData.Commands().Item(lCommandId)
                lTaskBarItem = New QDuTaskBarItem(lCommand(QDeDescriptionType.TaskBarDescription), Color.Blue, lCommand.IconId, lCommandId)
                ' CommandDynamic attaches the command without calling UpdateVisibleState, so
                ' visibility is set explicitly on the next line.
                lTaskBarItem.CommandDynamic = lCommand
                lTaskBarItem.Visible = lCommand.Visible AndAlso lCommand.Enabled
                mItems.Add(lTaskBarItem)
            Next
        End If

        UpdateBaseItems()

    End Sub

    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'QDuTaskBarBox
        '
        Me.ResumeLayout(False)

    End Sub

    <System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property Command() As QDbCommandBase
        Get
            Return mCommand
        End Get
        Set(ByVal Value As QDbCommandBase)
            Log.Trace.Assert(mCommand Is Value = (Value Is Nothing), _
                             QDgGlobal.DisplayClassAndMethod() & "- Changing of commands is not suppported")
            mCommand = Value
            If Not mCommand Is Nothing Then
                ' Requests a visible-state update from the newly attached command.
                mCommand.UpdateVisibleState(True)
            End If
        End Set
    End Property
End Class
