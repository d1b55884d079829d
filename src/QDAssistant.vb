Imports System.ComponentModel
Friend Class QDAssistant

  ''' <summary>
  ''' Raised with this panel as sender whenever any registered label reports a link click, so
  ''' callers subscribe once instead of to each label.
  ''' </summary>
  Public Event ExecuteCommand(ByVal iSender As Object, ByVal iCommand As QDbCommandBase)
  Protected Overridable Sub OnExecuteCommand(ByVal iCommand As QDbCommandBase)
    RaiseEvent ExecuteCommand(Me, iCommand)
  End Sub

  Public Sub New()
    mLables = New QDcAssistantLabel("QDuAssistantPanel")
  End Sub

  ''' <summary>
  ''' WithEvents is needed so that mLables_AfterInsert runs when a label is inserted through the
  ''' collection.
  ''' </summary>
  Private WithEvents mLables As QDcAssistantLabel

  Private mImageList As ImageList

  Public ReadOnly Property Lables() As QDcAssistantLabel
    Get
      Return mLables
    End Get
  End Property

  Public Property ImageList() As System.Windows.Forms.ImageList
    Get
      Return mImageList
    End Get
    Set(ByVal Value As System.Windows.Forms.ImageList)
      mImageList = Value
      If Not Lables Is Nothing Then
        Dim assistantLabel As QDuAssistantLabel
        For Each assistantLabel In Lables
          assistantLabel.ImageList = Value
        Next
      End If
    End Set
  End Property

  Protected Overrides Sub OnControlAdded(ByVal e As System.Windows.Forms.ControlEventArgs)
    MyBase.OnControlAdded(e)
    If TypeOf e.Control Is QDuAssistantLabel Then
      Dim assistantLabel As QDuAssistantLabel
      assistantLabel = CType(e.Control, QDuAssistantLabel)
      ' A label added straight to Controls is also put in Lables, so layout, ImageList and
      ' InitCommands reach it either way.
      Lables.Add(assistantLabel, False)
      ' Handlers are attached once per added control, and OnControlRemoved detaches them, so a
      ' removed label no longer triggers a relayout or ExecuteCommand.
      AddHandler assistantLabel.HeightChanged, AddressOf Me.HeightChangedHandler
      AddHandler assistantLabel.LinkClicked, AddressOf Me.LinkClickedHandler
      assistantLabel.ImageList = Me.ImageList
    End If
  End Sub

  Private Sub HeightChangedHandler(ByVal iSource As Object, ByVal iNewHeight As Integer)
    DoResizeHeight()
  End Sub

  Private Sub LinkClickedHandler(ByVal iSource As Object, ByVal iCommand As QDbCommandBase)
    OnExecuteCommand(iCommand)
  End Sub

  Protected Overrides Sub OnControlRemoved(ByVal e As System.Windows.Forms.ControlEventArgs)
    MyBase.OnControlRemoved(e)
    If TypeOf e.Control Is QDuAssistantLabel Then
      Dim assistantLabel As QDuAssistantLabel
      assistantLabel = CType(e.Control, QDuAssistantLabel)
      Lables.Remove(assistantLabel)
      RemoveHandler assistantLabel.HeightChanged, AddressOf Me.HeightChangedHandler
      RemoveHandler assistantLabel.LinkClicked, AddressOf Me.LinkClickedHandler
    End If
  End Sub

  Private Sub mLables_AfterInsert(ByVal iSource As Object, ByVal iAssistantLabel As QDuAssistantLabel) Handles mLables.AfterInsert
    ' The Contains check keeps a label that is already a child from being added to Controls a
    ' second time.
    If Not iAssistantLabel Is Nothing AndAlso Not Me.Controls.Contains(iAssistantLabel) Then
      Me.Controls.Add(iAssistantLabel)
      iAssistantLabel.SendToBack()
      iAssistantLabel.Left = Me.DockPadding.Left
      DoResizeHeight()
    End If
  End Sub

  ''' <summary>
  ''' Stacks labels from the top in collection order. A label whose Showable is False still gets Top
  ''' set but adds no height, so the next label shares its Top; heights 20, 30 (hidden) and 25 give
  ''' tops 0, 20 and 20.
  ''' </summary>
  Private Sub DoResizeHeight()
    Dim lTop As Integer = 0
    Dim assistantLabel As QDuAssistantLabel
    For Each assistantLabel In Lables
      assistantLabel.Top = lTop
      If assistantLabel.Showable Then
        lTop = lTop + assistantLabel.Height
      End If
      assistantLabel.Left = Me.DockPadding.Left
      ' Each label spans the panel's width between the left and right dock padding.
      assistantLabel.Width = Me.Width - Me.DockPadding.Left - Me.DockPadding.Right
    Next
  End Sub

  Protected Overrides Sub InitLayout()
    MyBase.InitLayout()
    DoResizeHeight()
  End Sub

  Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
    MyBase.OnResize(e)
    ' The layout is redone on every resize so that label widths follow the panel.
    DoResizeHeight()
  End Sub

  Public Sub InitCommands(ByVal iCommands As QDcCommand)
    Dim assistantLabel As QDuAssistantLabel
    Dim lName As String
    For Each assistantLabel In Lables
      ' The label's Tag holds the command name, and a label with an empty Tag keeps its current
      ' Command.
      lName = CStr(assistantLabel.Tag)
      If Not lName = "" Then
        assistantLabel.Command = iCommands.Item(lName)
      End If
    Next
  End Sub
End Class
