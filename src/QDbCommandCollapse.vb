Option Strict On
Option Explicit On 

Imports com.sap.bi.et.common.appl

''' <summary>
''' Collapses every selected tree node. Undo is done by running an Expand command on the same
''' selection.
''' </summary>
Friend Class QDbCommandCollapse : Inherits QDbCommandBase

    ' Regular object, cloneable

#Region " Constructors and Initialitazion "

    ' Protected methods

#Region " Initialization "

    ' Private methods

    ' Protected methods
    Protected Overrides Sub Init()
        Init("Collapse", QDgConstants.IconId.Collapse, "006", "Collapse")
    End Sub

    Protected Overrides Sub Init(ByVal iName As String, _
                                 ByVal iIconId As Integer, _
                                 ByVal iTextKey As String, _
                                 ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)

        ' Set after MyBase.Init, which resets these flags and sets NoSelectNeeded.
        pIsUndoable = True
        pIsChanging = False
        ' Multiselect lets the command act on all selected views, not only the first one.
        pMultiselectType = QDeMultiselect.Multiselect
    End Sub

#End Region

#Region " Public methods "

#Region " Object Creation and Initialization "

    ' Public methods
    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

#End Region

#End Region

#End Region

#Region " Behaviour "

#Region " Private methods "

    ' Private methods

#Region "Command Execution"

    ' Protected methods

    ' Public methods

#End Region

#Region " Command State "

#End Region

#End Region

#Region " Protected methods "

#Region "Command Execution"

    ' Protected methods
    Protected Overrides Function ExecuteCommand() As Boolean
        Dim lNode As QDbViewNode = Nothing

        ' Check the first selected object in the selected view

        If TypeOf View Is QDbViewNode OrElse (Views Is Nothing = False AndAlso TypeOf Views.Item(0) Is QDbViewNode) Then
            lNode = DirectCast(View, QDbViewNode)

            If ViewsCount > 0 Then
                ' lNode is reused for each selected view that is a node; other views are
                ' skipped.
                For Each lView As IQDView In Views
                    If Not TypeOf lView Is QDbViewNode Then Continue For
                    lNode = DirectCast(lView, QDbViewNode)
                    lNode.Expanded = False
                    If lNode.ModelObject IsNot Nothing Then
                        ' The model keeps its expanded state per area type. Setting it here
                        ' keeps the node collapsed in this area when the view is rebuilt.
                        lNode.ModelObject.Expanded(CurrentCommandContext.AreaType) = False
                    End If
                Next
            End If

            ' Refreshes all command states so that Collapse, and commands like Expand, reflect
            ' the new tree state.
            CurrentCommandManager.UpdateAllCommandStates(CurrentCommandManager.CurrentCommandContext)
        End If

        Return True
    End Function

    ''' <summary>
    ''' The new Expand command shares this command's context object through the New(iCommand)
    ''' constructor, so it works on the same selected views.
    ''' </summary>
    Public Overrides Function Undo() As Boolean
        ' For collapse expand is to Undo
        Return (New QDbCommandExpand(Me) With {.IsUndo = True}).Execute()
    End Function

#End Region

#End Region

#End Region

#Region " Data Members (Methods) "

#Region " Index (Methods) "

    ' Public methods

#Region " Other "

    ''' <summary>
    ''' Builds the undo/redo text from the selection. With three nodes and Text "Collapse" it
    ''' gives "Collapse of 3 Nodes". One node "Revenue" under "Key Figures" gives "Collapse of
    ''' Revenue for "Key Figures"". A root node gives just the Text.
    ''' </summary>
    Default Public Overrides ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
        Get
            ' If the command's text depends on the objects to be undone, Undo/Redo List message shows the text of the command plus a text concerning the objects
            ' E.g.: Collapsing Selected Objects for 'Objekt'
            ' each command must redefine its Description

            Dim lNode As QDbViewNode = DirectCast(View, QDbViewNode) ' For a collapse, the view is always a node

            Select Case iDescriptionType
                Case QDeDescriptionType.UndoRedoList
                    If Views.Count > 1 Then
                        Return String.Format("{0} of {1} Nodes", Me(QDeDescriptionType.Text), Views.Count)
                    Else
                        If lNode.Parent Is Nothing Then
                            Return MyBase.Description(QDeDescriptionType.Text)
                        Else
                            Return String.Format("{0} of {2} for ""{1}""", Me(QDeDescriptionType.Text), lNode.Parent.Text, lNode.Text)
                        End If
                    End If
                Case Else
                    Return MyBase.Description(iDescriptionType)
            End Select
        End Get
    End Property

#End Region

#End Region

#End Region

#Region " Behaviour "

#Region " Protected methods "

    ' Protected methods

#Region " Command State "

    ''' <summary>
    ''' Enabled only when the command is visible, CommandAllowed left it enabled and at least
    ''' one selected node is expanded. The final assignment overrides what CommandAllowed set,
    ''' and a hidden command always ends up disabled.
    ''' </summary>
    Public Overrides Sub UpdateVisibleState(ByVal iCommandContext As QDbCommandContext)
        Dim lEnabled As Boolean = False

        If Visible Then
            CommandAllowed(iCommandContext)

            If Enabled AndAlso iCommandContext.HasViews Then
                For Each lView As IQDView In iCommandContext.Views
                    If TypeOf lView Is QDbViewNode AndAlso lView.Expanded = True Then
                        lEnabled = True
                        Exit For
                    End If
                Next
            End If
        End If

        ' Mark command as not enabled if no object is collapsable

        Enabled = lEnabled
    End Sub

#End Region

#End Region

#End Region

End Class
