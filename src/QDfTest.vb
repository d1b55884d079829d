' Shows the global options object in a property grid with the help pane hidden, as a modal form
' whose IQDPropPageContainer members all do nothing.
Option Explicit On 

Imports System.Windows.Forms

Friend Class QDfTest
    Inherits QDfForm
    Implements IQDPropPageContainer

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Hides the base parameterless ShowDialog and drops its DialogResult, so callers cannot tell
    ''' how the form closed.
    ''' </summary>
    Public Overloads Sub ShowDialog()
        MyBase.ShowDialog()
    End Sub

    Private Sub CheckBox1_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
    End Sub

    Private Sub QDfTest_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The grid edits QDgGlobal.Options itself, so changes take effect on the shared options.
        Me.oGrid.SelectedObject = QDgGlobal.Options
        Me.oGrid.HelpVisible = False
    End Sub

    Public Sub BeginInitCommand() Implements IQDPropPageContainer.BeginInitCommand

    End Sub

    Public Sub EndInitCommand() Implements IQDPropPageContainer.EndInitCommand

    End Sub

    Public Sub PropertyItemChangedHandler(ByVal iSource As Object, ByVal iE As QDaPropertyItemChangedEventArgs) Implements IQDPropPageContainer.PropertyItemChangedHandler

    End Sub

    Public Sub ToolbarClickedHandler(ByRef iCancel As Boolean) Implements IQDPropPageContainer.ToolbarClickedHandler

    End Sub
End Class
