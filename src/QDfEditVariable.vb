' Provides a variable-editing form that binds the property page oProp and the shared main-window
' toolbar to a command context. Initialize creates the command manager on first use and attaches
' the toolbar. Both the CommandContext setter and context-change events feed oProp.
' BeginInit/EndInit only toggle an initialization flag.
Imports System.ComponentModel

Friend Class QDfEditVariable
    Inherits QDfEditBase
    Implements ISupportInitialize

    Private mInitializing As Boolean

#Region " Initialize Component "
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Unlike the element form, there is no detail editor here, and the command manager is created
    ''' without calling Init.
    ''' </summary>
    Public Sub Initialize(ByVal iApplicationData As QDbApplicationData)
        If pCommandManager Is Nothing Then
            pCommandManager = New QDbCommandManager(iApplicationData, Me)
        End If
        oToolbar.Bar = iApplicationData.MainWindow.tBarEditElement
        InitContextMenu()
    End Sub

    Public Overrides Property CommandContext() As QDbCommandContext
        Get
            Return MyBase.CommandContext
        End Get
        Set(ByVal iCommandContext As QDbCommandContext)
            MyBase.CommandContext = iCommandContext
            oProp.CommandContext = iCommandContext
            ' Each new context starts on the first tab of the property page.
            oProp.TabControl.SelectedIndex = 0
        End Set
    End Property

    Private Sub InitContextMenu()
    End Sub

    Public Overrides ReadOnly Property EventDispatcher() As QDdEventDispatcher
        Get
            Return oEventDispatcher
        End Get
    End Property

#End Region

#Region " iSupportInitialize Implementation "

    Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        mInitializing = True
    End Sub

    Public Sub EndInit() Implements ISupportInitialize.EndInit
        If mInitializing Then
            mInitializing = False
        End If
    End Sub
#End Region

    Private Sub oPropertiesPropertyItemChangedHandler(ByVal iSource As Object, ByVal iE As QDaPropertyItemChangedEventArgs) Handles oProp.PropertyItemChanged
        PropertyItemChangedHandler(iSource, iE)
    End Sub

    Private Sub OnDispose(ByVal iDisposing As Boolean)
        If iDisposing Then
            mInitializing = False
            If pCommandManager IsNot Nothing Then
                pCommandManager = Nothing
            End If
        End If
    End Sub

#Region " Implementation Specific "
    ''' <summary>
    ''' An incoming context that compares equal to the form's own context is passed to oProp. Any
    ''' other context resets oProp to the form's context, so contexts from other areas never stay on
    ''' this page.
    ''' </summary>
    Private Sub ContextChangedHandler(ByVal iSender As Object, ByVal iCommandContext As QDbCommandContext) Handles pCommandManager.ContextChanged

        If iCommandContext.CompareTo(CommandContext) = 0 Then
            oProp.CommandContext = iCommandContext
        Else
            oProp.CommandContext = CommandContext
        End If
    End Sub

    Protected Overrides Sub TechnicalNamePresentationHandler(ByVal iValue As QDeTechnicalNamePresentation)
        ' Only forwards to the base class, because this form has no hosted editor to update.
        MyBase.TechnicalNamePresentationHandler(iValue)
    End Sub

#End Region

#Region " QDfEditBase Implementation "
    Protected Overrides Function PropPageGet() As QDuPropPageBase
        ' The base class reaches the property page through this method, so oProp is the page it
        ' works with.
        Return oProp
    End Function

    Protected Overrides ReadOnly Property Toolbar() As Syncfusion.Windows.Forms.Tools.XPMenus.XPToolBar
        Get
            Return oToolbar
        End Get
    End Property

#End Region

End Class
