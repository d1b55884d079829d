' Hosts a set of task boxes, gives them captions from the text pool and one shared global image
' list, and turns clicks on their command items into ExecuteCommand events. It also follows a
' command manager's context changes to retitle the element box from the selected views. The
' constructor sets images and texts itself. Boxes receive commands only through InitCommands, and
' context updates arrive only after InitCommandManager supplies the manager.
Imports Syncfusion.Windows.Forms.Tools

Imports com.sap.bi.et.QueryDesigner.bc.gc
Imports com.sap.bi.et.QueryDesigner.bc.os
Imports com.sap.bi.et.QueryDesigner.bc.pe
Imports com.sap.bi.et.QueryDesigner.cm.ui.xtp.covariants

Partial Friend Class QDuTaskBar
    Implements IQDControl

    Public Sub New()
        MyBase.New()
        'Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()
        'Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        OnNew()
    End Sub

#Region " Command Emitting "
    ''' <summary>
    ''' Raised with this control as sender; handlers of this event, not the task bar, run the
    ''' command.
    ''' </summary>
    Public Event ExecuteCommand(ByVal iSender As Object, ByVal iCommand As QDbCommandBase)

    Protected Sub OnExecuteCommand(ByVal iCommand As QDbCommandBase)
        RaiseEvent ExecuteCommand(Me, iCommand)
    End Sub
#End Region

#Region " Command Hooking "
    ''' <summary>
    ''' WithEvents, so assigning a manager attaches ContextChangedHandler, and replacing it detaches
    ''' the handler from the previous one; while Nothing, no context changes are seen.
    ''' </summary>
    Private WithEvents mCommandManager As QDbCommandManager
#End Region

#Region " New "
    Private Sub OnNew()
        InitImageLists()
        InitTexts()
    End Sub

#End Region

#Region "IQDControl Members"
    ''' <summary>
    ''' Each caption is fetched with a pool key and an English text; the element box gets no caption
    ''' here, only from ContextChangedHandler.
    ''' </summary>
    Public Overridable Sub InitTexts() Implements IQDControl.InitTexts
        ' Tasks Help
        oTasksHelp.Text = QDgGlobal.TextPool("089", "Help tasks")

        ' Tasks Correct
        oTasksCorrect.Text = QDgGlobal.TextPool("091", "Correction tasks")

        ' Tasks SelectionObject
        oTasksSelectionObject.Text = QDgGlobal.TextPool("059", "Selection Object tasks")

        ' Tasks Query
        oTasksQuery.Text = QDgGlobal.TextPool("060", "Query tasks")

        ' Tasks Details
        oTasksDetails.Text = QDgGlobal.TextPool("061", "Details")
    End Sub

    Public Overridable Sub InitContextMenu(ByVal iPopupMenuManager As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenusManager, ByVal iPopupMenu As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu) Implements IQDControl.InitContextMenu
    End Sub

    ''' <summary>
    ''' All six boxes point at the same ImageList instance rather than each holding its own.
    ''' </summary>
    Protected Overridable Sub InitImageLists() Implements IQDControl.InitImageLists
        Dim oImageList As System.Windows.Forms.ImageList = QDgGlobal.ImageList
        oTasksHelp.ImageList = oImageList
        oTasksCorrect.ImageList = oImageList
        oTasksQuery.ImageList = oImageList
        oTasksElement.ImageList = oImageList
        oTasksDetails.ImageList = oImageList
        oTasksSelectionObject.ImageList = oImageList
    End Sub

    ''' <summary>
    ''' Always reports Nil and the setter discards the value, so this control ignores technical-name
    ''' presentation.
    ''' </summary>
    Public Overridable Property TechnicalNamePresentation() As QDeTechnicalNamePresentation Implements IQDControl.TechnicalNamePresentation
        Get
            Return QDeTechnicalNamePresentation.Nil
        End Get
        Set(ByVal Value As QDeTechnicalNamePresentation)
        End Set
    End Property

    ''' <summary>
    ''' One command collection is fetched and the same instance is passed to every box.
    ''' </summary>
    Public Sub InitCommands() Implements IQDControl.InitCommands
        Dim oCommands As QDcCommand = QDbApplicationData.Commands()
        oTasksHelp.InitCommands(oCommands)
        oTasksCorrect.InitCommands(oCommands)
        oTasksElement.InitCommands(oCommands)
        oTasksSelectionObject.InitCommands(oCommands)
        oTasksQuery.InitCommands(oCommands)
        oTasksDetails.InitCommands(oCommands)
    End Sub

    Public Sub InitCommandManager(ByVal iCommandManager As QDbCommandManager)
        mCommandManager = iCommandManager
    End Sub
#End Region

#Region " Control Property Overrides "
    ''' <summary>
    ''' Passes straight through to the base control so the interface's Cursor member is satisfied.
    ''' </summary>
    Public Overrides Property Cursor() As System.Windows.Forms.Cursor Implements IQDControl.Cursor
        Get
            Return MyBase.Cursor
        End Get
        Set(ByVal Value As System.Windows.Forms.Cursor)
            MyBase.Cursor = Value
        End Set
    End Property
#End Region

#Region " Event Processing "
    ''' <summary>
    ''' Clicks are only taken from these five boxes; an item that is not a QDuTaskBarItem, or has no
    ''' command, is ignored.
    ''' </summary>
    Private Sub TasksItemClickHandler(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Tools.XPTaskBarItemClickArgs) Handles oTasksElement.ItemClick, oTasksSelectionObject.ItemClick, oTasksQuery.ItemClick, oTasksCorrect.ItemClick, oTasksHelp.ItemClick
        Dim oTask As QDuTaskBarBox = CType(sender, QDuTaskBarBox)
        If (TypeOf (e.XPTaskBarItem) Is QDuTaskBarItem) Then
            Dim oCommand As QDbCommandBase = CType(e.XPTaskBarItem, QDuTaskBarItem).Command
            If Not oCommand Is Nothing Then
                OnExecuteCommand(oCommand)
            End If
        Else
            ' Do nothing
        End If
    End Sub

    ''' <summary>
    ''' Example: one selected view sets the element caption to its TaskBarDescription; three views
    ''' give "Multiple " followed by the first view's description. With no views, or a view without
    ''' a model object, the caption stays unchanged.
    ''' </summary>
    Private Sub ContextChangedHandler(ByVal iSender As Object, ByVal iCommandContext As QDbCommandContext) Handles mCommandManager.ContextChanged
        Dim oView As IQDView
        Dim sReference As String = ""
        Dim bIsProperties As Boolean
        If iCommandContext.HasViews Then
            If iCommandContext.ViewsCount = 1 Then
                oView = iCommandContext.View
                bIsProperties = True
            Else
                oView = iCommandContext.Views(0)
                ' The prefix is concatenated directly, so the trailing space separates it from the
                ' description.
                sReference = "Multiple "
                Dim sText As String = String.Format("{0} objects selected", iCommandContext.ViewsCount)
            End If

            If Not oView.ModelObject Is Nothing Then
                ' TaskbarElement
                oTasksElement.Text = sReference & oView.ModelObject.Description(QDeDescriptionType.TaskBarDescription)
                If bIsProperties Then
                    ' TaskbarDetails
                    Dim sDescription As String = oView.ModelObject.Description(QDeDescriptionType.TaskBarDetails)
                End If
            End If
        End If
    End Sub
#End Region

End Class
