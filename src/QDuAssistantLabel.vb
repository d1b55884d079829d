' A Windows Forms control that shows one line or paragraph of text through an inner link label,
' with an optional image painted in the strip to its left, laid out by a style preset (Header,
' Paragraph, Link) or by individual settings (Custom). Setting Text or Style runs DoRenderText,
' which applies the preset, positions the link label via DoTextIndent, measures the wrapped text
' and resizes the control, raising HeightChanged. A bound command drives visibility, text and icon
' through its CommandChanged event, and a click raises LinkClicked with that command. Labels nest
' through ParentLabel and ChildAdd: a parent without a command stays showable while any child is,
' and only the top-level label reports height changes upward.
Option Explicit On
Option Strict On

Partial Friend Class QDuAssistantLabel
    Inherits System.Windows.Forms.UserControl
    Implements IQDCollectionEntry
#Region "Class Fields"
    ''' <summary>
    ''' Both interface events are raised only through OnKeyChanged and OnIsDisposing.
    ''' </summary>
    Event KeyChanged(ByVal obj As IQDCollectionEntry, ByVal args As QDaKeyChangedEventArgs) Implements IQDCollectionEntry.KeyChanged
    Event IsDisposing(ByVal obj As IQDCollectionEntry, ByVal args As QDaDisposeEventArgs) Implements IQDDisposable.IsDisposing

    ''' <summary>
    ''' Raised by DoRenderText with the new measured height, and with 0 by ChildChangedHandler on a
    ''' label that has no parent.
    ''' </summary>
    Public Event HeightChanged(ByVal iSource As Object, ByVal iNewHeight As Integer)
    Public Event LinkClicked(ByVal iSource As Object, ByVal iCommandId As QDbCommandBase)
    Public Event ChildChanged(ByVal iSource As Object, ByVal iE As QDaEventArgs)
    ''' <summary>
    ''' Assigned once in Init; the interface setter discards writes, so the key is fixed for the
    ''' control's lifetime.
    ''' </summary>
    Private mKey As String
    Private mChildIndex As Integer 'the index number in user object arraylists
    Private mImage As System.Drawing.Image
    Private mImageList As System.Windows.Forms.ImageList
    ''' <summary>
    ''' -1 means no list image is used, so ImageToDraw falls back to Image.
    ''' </summary>
    Private mImageIndex As Integer = -1
    Private mImageAlignment As System.Drawing.ContentAlignment = System.Drawing.ContentAlignment.MiddleCenter
    ''' <summary>
    ''' -1 means automatic: DoTextIndent then uses the image width plus 2, or 0 when there is no
    ''' image.
    ''' </summary>
    Private mTextIndent As Integer = -1
    ''' <summary>
    ''' The Style setter ignores an unchanged value, so this default's preset is first applied when
    ''' DoRenderText runs for another reason, such as Text being set.
    ''' </summary>
    Private mStyle As QDeAssistantLabelStyle = QDeAssistantLabelStyle.Paragraph
    ''' <summary>
    ''' Indent and Skip are written directly by the style presets; their public setters accept
    ''' values only in Custom style.
    ''' </summary>
    Private mIndent As Integer
    Private mSkip As Integer
    ''' <summary>
    ''' Because this is WithEvents, assigning a new command moves the CommandChanged and AddBar
    ''' handlers from the old command to the new one.
    ''' </summary>
    Private WithEvents mCommand As QDbCommandBase
    Private mParentLabel As QDuAssistantLabel
    Private mChildren As QDcAssistantLabel = New QDcAssistantLabel("QDuAssistantLabel::Children")
    ''' <summary>
    ''' Kept separately from Visible so the intended state is known; the Showable setter copies it
    ''' into Visible.
    ''' </summary>
    Private mShowable As Boolean = True
    Private mIgnoreCommandText As Boolean
    ''' <summary>
    ''' Font created by SetStyleFont and currently used by the link label; this class disposes it
    ''' when a later style font replaces it.
    ''' </summary>
    Private mStyleFont As Font
#End Region
#Region "Control Design"
    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call
        Init()
    End Sub
#End Region
#Region "Destructor"
    ''' <summary>
    ''' Clearing the backing delegate fields drops every subscriber of all five events at once.
    ''' </summary>
    Protected Sub RemoveEventHandlers()
        KeyChangedEvent = Nothing
        IsDisposingEvent = Nothing
        HeightChangedEvent = Nothing
        LinkClickedEvent = Nothing
        ChildChangedEvent = Nothing
    End Sub
    Protected Sub OnKeyChanged(ByVal iEventArgs As QDaKeyChangedEventArgs)
        RaiseEvent KeyChanged(Me, iEventArgs)
    End Sub
    Protected Sub OnIsDisposing(ByVal iEventArgs As QDaDisposeEventArgs)
        RaiseEvent IsDisposing(Me, iEventArgs)
    End Sub
#End Region
#Region "Events"
    Protected Overridable Sub OnHeightChanged(ByVal iNewHeight As Integer)
        RaiseEvent HeightChanged(Me, iNewHeight)
    End Sub
    Protected Overridable Sub OnLinkClicked(ByVal iCommand As QDbCommandBase)
        RaiseEvent LinkClicked(Me, iCommand)
    End Sub
    Protected Overridable Sub OnChildChanged(ByVal iE As QDaEventArgs)
        RaiseEvent ChildChanged(Me, iE)
    End Sub
#End Region
#Region "Event Handlers"
    ''' <summary>
    ''' Passes the bound command, which is Nothing when no command was assigned.
    ''' </summary>
    Private Sub LinkClickedHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles oLinkLabel.LinkClicked
        OnLinkClicked(Command)
    End Sub
#Region "Inner Command event handlers"
    Private Sub CommandChangedHandler(ByVal iSender As QDbCommandBase, ByVal iE As QDaEventArgs) Handles mCommand.CommandChanged
        CommandChanged()
    End Sub
    ''' <summary>
    ''' Expects mCommand to be set; the Command setter calls this only for a non-null command.
    ''' ChildChanged is raised only when Showable actually flips, so the parent re-evaluates once
    ''' per transition.
    ''' </summary>
    Private Sub CommandChanged()
        If mCommand.Visible AndAlso mCommand.Enabled Then
            If Not Showable Then
                Showable = True
                OnChildChanged(Nothing)
            End If
        Else
            If Showable Then
                Showable = False
                OnChildChanged(Nothing)
            End If
        End If

        'without this check, the text of links are wiped out if the label is turned
        'off whilst dragging an object
        If Not IgnoreCommandText Then
            ' Reads the command's assistant description through its default indexer; assigning
            ' Text re-renders and may resize the control.
            Text = mCommand(QDeDescriptionType.Assistant)
            ImageIndex = mCommand.IconId
        End If
    End Sub
    ''' <summary>
    ''' Subscribed to every child's ChildChanged by ChildAdd. Without a command, this label is
    ''' showable if any child is; with a command it follows the command's Visible and Enabled. For
    ''' example, if all three children become hidden, tShowable stays False, so this label hides
    ''' itself and its children and notifies its own parent.
    ''' </summary>
    Private Sub ChildChangedHandler(ByVal sender As Object, ByVal e As QDaEventArgs)
        ' A Static local in an instance method persists per instance; it makes calls that arrive
        ' while this handler is already running return at once.
        Static ChildChangedIsRunning As Boolean
        Dim tShowable As Boolean = False
        If ChildChangedIsRunning Then Exit Sub
        ChildChangedIsRunning = True
        If mCommand Is Nothing Then
            Dim tRewiredLabel As QDuAssistantLabel
            For Each tRewiredLabel In mChildren
                If tRewiredLabel.Showable Then
                    tShowable = True
                    Exit For
                End If
            Next
        Else
            tShowable = mCommand.Visible AndAlso mCommand.Enabled
        End If

        If Showable <> tShowable Then
            Showable = tShowable
            OnChildChanged(Nothing)
        End If

        ' Only the top-level label reports, with 0 rather than a measured height, so its owner can
        ' relayout after visibility changed somewhere in the tree.
        If ParentLabel Is Nothing Then _
            OnHeightChanged(0)
        ChildChangedIsRunning = False
    End Sub
    ''' <summary>
    ''' Each child's Showable setter hides that child's own children in turn, so the whole subtree
    ''' is hidden; setting Showable back to True does not re-show them.
    ''' </summary>
    Private Sub HideChildren()
        For Each tChild As QDuAssistantLabel In mChildren
            tChild.Showable = False
        Next
    End Sub
    Public Property Showable() As Boolean
        Get
            Return mShowable
        End Get
        Set(ByVal Value As Boolean)
            mShowable = Value
            Me.Visible = Value
            If Not mShowable Then
                HideChildren()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Reuses the existing children as slots for correction alternatives: child i receives the
    ''' command for the i-th correction ID and any children beyond the list are hidden. With 2
    ''' corrections and 4 children, the first two get commands (whose CommandChanged then sets their
    ''' visibility and text) and the last two are hidden. For any other command type nothing
    ''' happens.
    ''' </summary>
    Private Sub AddBarHandler(ByVal iSender As QDbCommandBase, ByVal ie As QDaEventArgs) Handles mCommand.AddBar
        'This is a very special cases - use ourselves to display rewire alternatives
        Dim tCorrectionCommands As ArrayList
        Dim tCommandId As String
        Dim tCommand As QDbCommandBase
        Dim tIndex As Integer = 0
        Dim tRewiredLabel As QDuAssistantLabel

        If TypeOf mCommand Is QDbCommandMessageCorrect Then
            tCorrectionCommands = CType(mCommand, QDbCommandMessageCorrect).CorrectionCommands
            For Each tRewiredLabel In mChildren
                If tIndex >= tCorrectionCommands.Count Then
                    tRewiredLabel.Showable = False
                Else
                    tCommandId = CStr(tCorrectionCommands(tIndex))

                    ' Looks the ID up in the application's command collection; assigning it to the
                    ' child fires that child's CommandChanged logic.
                    tCommand = QDbApplicationData.Commands()(tCommandId)
                    tRewiredLabel.Command = tCommand
                    tIndex += 1
                End If
            Next
        End If
    End Sub
#End Region
#End Region
#Region "Methods and Functions"
    Private Sub Init()
        mKey = QDgGlobal.NewVirtualKey
    End Sub
#End Region
#Region "Properites"

    ''' <summary>
    ''' Text lives in the inner link label; setting it re-renders, so the control's Height can
    ''' change as a side effect.
    ''' </summary>
    <ComponentModel.Browsable(True), _
    ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Visible)> _
       Public Overrides Property Text() As String
        Get
            Return oLinkLabel.Text
        End Get
        Set(ByVal Value As String)
            oLinkLabel.Text = Value
            DoRenderText()
        End Set
    End Property
    Public Property TextAlign() As System.Drawing.ContentAlignment
        Get
            Return oLinkLabel.TextAlign
        End Get
        Set(ByVal Value As System.Drawing.ContentAlignment)
            oLinkLabel.TextAlign = Value
        End Set
    End Property
    Private Property mLinkArea() As System.Windows.Forms.LinkArea
        Get
            Return oLinkLabel.LinkArea
        End Get
        Set(ByVal Value As System.Windows.Forms.LinkArea)
            oLinkLabel.LinkArea = Value
        End Set
    End Property
    ''' <summary>
    ''' Presets write mLinkArea directly, so outside Custom style the public setter is ignored and
    ''' the preset's link area stays.
    ''' </summary>
    Public Property LinkArea() As System.Windows.Forms.LinkArea
        Get
            Return mLinkArea
        End Get
        Set(ByVal Value As System.Windows.Forms.LinkArea)
            If Style = QDeAssistantLabelStyle.Custom Then _
                mLinkArea = Value
        End Set
    End Property
    Public Property Image() As System.Drawing.Image
        Get
            Return mImage
        End Get
        Set(ByVal Value As System.Drawing.Image)
            ' The automatic text indent depends on the image width, so every image-related setter
            ' recomputes the layout.
            mImage = Value
            DoTextIndent()
        End Set
    End Property
    Public Property ImageList() As System.Windows.Forms.ImageList
        Get
            Return mImageList
        End Get
        Set(ByVal Value As System.Windows.Forms.ImageList)
            mImageList = Value
            DoTextIndent()
        End Set
    End Property
    Public Property ImageIndex() As Integer
        Get
            Return mImageIndex
        End Get
        Set(ByVal Value As Integer)
            mImageIndex = Value
            DoTextIndent()
        End Set
    End Property

    ''' <summary>
    ''' 32 is the numeric value of ContentAlignment.MiddleCenter, matching the field's initial
    ''' value.
    ''' </summary>
    <System.ComponentModel.DefaultValue(32)>
    Public Property ImageAlignment() As System.Drawing.ContentAlignment
        Get
            Return mImageAlignment
        End Get
        Set(ByVal Value As System.Drawing.ContentAlignment)
            If Style <> QDeAssistantLabelStyle.Custom Then Exit Property
            mImageAlignment = Value
            Refresh()
        End Set
    End Property
    Public Property TextIndent() As Integer
        Get
            Return mTextIndent
        End Get
        Set(ByVal Value As Integer)
            mTextIndent = Value
            DoTextIndent()
        End Set
    End Property
    ''' <summary>
    ''' Maps straight to the underline control's visibility; DoRenderText adds that control's height
    ''' to the measured height while it is visible.
    ''' </summary>
    Private Property mUnderline() As Boolean
        Get
            Return oUnderline.Visible
        End Get
        Set(ByVal Value As Boolean)
            oUnderline.Visible = Value
        End Set
    End Property
    Public Property Underline() As Boolean
        Get
            Return mUnderline
        End Get
        Set(ByVal Value As Boolean)
            If Style <> QDeAssistantLabelStyle.Custom Then Exit Property
            mUnderline = Value
        End Set
    End Property
    Public Property Style() As QDeAssistantLabelStyle
        Get
            Return mStyle
        End Get
        Set(ByVal Value As QDeAssistantLabelStyle)
            ' Re-rendering only on an actual change avoids rebuilding the style font for a
            ' repeated assignment.
            If mStyle <> Value Then
                mStyle = Value
                DoRenderText()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Gets sets apart from the icon text is indented
    ''' </summary>
    ''' <value></value>
    ''' <remarks>0 is no indentation</remarks>
    Public Property Indent() As Integer
        Get
            Return mIndent
        End Get
        Set(ByVal Value As Integer)
            ' Ignored outside Custom style, because the presets overwrite mIndent on every render.
            If Style <> QDeAssistantLabelStyle.Custom Then Exit Property
            mIndent = Value
            DoTextIndent()
        End Set
    End Property
    ''' <summary>
    ''' The number of pixel from the top of the control to skip
    ''' and the heigth of the control is reduce by the same amount
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property Skip() As Integer
        Get
            Return mSkip
        End Get
        Set(ByVal Value As Integer)
            ' Ignored outside Custom style; a new skip changes both the link label's top and the
            ' control height, hence a full re-render.
            If Style <> QDeAssistantLabelStyle.Custom Then Exit Property
            mSkip = Value
            DoRenderText()
        End Set
    End Property
    Public Overloads Property Command() As QDbCommandBase
        Get
            Return mCommand
        End Get
        Set(ByVal Value As QDbCommandBase)
            ' Assigning Nothing detaches the command events but leaves visibility, text and icon
            ' as they were.
            mCommand = Value
            If Not mCommand Is Nothing Then
                CommandChanged()
            End If
        End Set
    End Property
    Public Property ParentLabel() As QDuAssistantLabel
        Get
            Return mParentLabel
        End Get
        Set(ByVal Value As QDuAssistantLabel)
            ' A non-null parent registers this label through ChildAdd, which subscribes the parent
            ' to this label's ChildChanged.
            mParentLabel = Value
            If Not Value Is Nothing Then
                ParentLabel.ChildAdd(Me)
            End If
        End Set
    End Property
    Public Function ChildAdd(ByVal iLabel As QDuAssistantLabel) As Integer
        ' Returns whatever the children collection's Add returns for the new entry.
        AddHandler iLabel.ChildChanged, AddressOf ChildChangedHandler
        Return mChildren.Add(iLabel, True)
    End Function
    Private Function ImageToDraw() As System.Drawing.Image
        ' A list image wins when the list is non-empty and ImageIndex is 0 or more; otherwise the
        ' single Image, possibly Nothing, is used.
        If ImageList IsNot Nothing AndAlso ImageList.Images.Count > 0 AndAlso ImageIndex > -1 Then
            Return ImageList.Images(ImageIndex)
        Else
            Return Image
        End If
    End Function
    ''' <summary>
    ''' Example: a 16-pixel-wide image, TextIndent -1 and mIndent 20 give tTextIndent 18, so the
    ''' link label starts at 38, fills the remaining width, and starts mSkip pixels down with its
    ''' height reduced by the same amount.
    ''' </summary>
    Private Sub DoTextIndent()
        Dim tTextIndent As Integer = TextIndent
        Dim tImage As System.Drawing.Image = ImageToDraw()

        ' The Else belongs to the inner If, so an explicit TextIndent of 0 or more is used
        ' unchanged.
        If tTextIndent < 0 Then _
            If tImage Is Nothing Then _
                tTextIndent = 0 Else _
                tTextIndent = tImage.Width + 2

        oLinkLabel.Left = (tTextIndent) + mIndent
        oLinkLabel.Width = Me.Width - oLinkLabel.Left
        oLinkLabel.Top = mSkip
        oLinkLabel.Height = Me.Height - mSkip

        Refresh()
    End Sub
    ''' <summary>
    ''' Whichever branch runs, exactly one font is disposed: either the redundant new one, or the
    ''' previous style font the label no longer uses.
    ''' </summary>
    Private Sub SetStyleFont(ByVal iFont As Font)
        oLinkLabel.Font = iFont
        ' The label keeps its old font when the new one is equal, so the unused one is disposed.
        If oLinkLabel.Font IsNot iFont Then
            iFont.Dispose()
        Else
            If mStyleFont IsNot Nothing Then mStyleFont.Dispose()
            mStyleFont = iFont
        End If
    End Sub
    ''' <summary>
    ''' Setting Height inside DoRenderText triggers OnResize, which calls DoRenderText again; this
    ''' flag turns that nested call into a no-op.
    ''' </summary>
    Private bDoRenderTextIsRunning As Boolean
    Private Sub DoRenderText()
        Dim tNewHeight As Integer
        Dim tStyle As QDeAssistantLabelStyle = QDeAssistantLabelStyle.Nil
        Dim tSize As System.Drawing.Size
        Dim tLinkArea As New System.Windows.Forms.LinkArea(0, 0)

        If bDoRenderTextIsRunning Then Exit Sub
        bDoRenderTextIsRunning = True

        ' tStyle always starts as Nil, so the preset for the current style is reapplied on every
        ' run unless the style itself is Nil.
        If tStyle <> mStyle Then
            tStyle = mStyle

            Select Case mStyle
                Case QDeAssistantLabelStyle.Custom
                    'Nothing, all local values are set individually
                Case QDeAssistantLabelStyle.Header
                    ' Header: 11-point bold, underline bar shown, plain text with no link, image
                    ' centred vertically, and 10 pixels skipped at the top.
                    SetStyleFont(New Font(oLinkLabel.Font.FontFamily, 11, FontStyle.Bold))
                    mUnderline = True
                    mLinkArea = tLinkArea
                    mIndent = 0
                    mImageAlignment = ContentAlignment.MiddleCenter
                    mSkip = 10
                Case QDeAssistantLabelStyle.Paragraph
                    SetStyleFont(New Font(oLinkLabel.Font.FontFamily, 9))
                    mUnderline = False
                    mLinkArea = tLinkArea
                    mIndent = 5
                    mImageAlignment = ContentAlignment.TopCenter
                    mSkip = 0
                Case QDeAssistantLabelStyle.Link
                    SetStyleFont(New Font(oLinkLabel.Font.FontFamily, 9))
                    mUnderline = False
                    ' The link spans the whole current text, so each re-render after a Text change
                    ' keeps the entire text clickable.
                    mLinkArea = New LinkArea(0, Text.Length)
                    mIndent = 20
                    mImageAlignment = ContentAlignment.TopCenter
                    mSkip = 0
                Case Else
                    com.sap.bi.et.common.appl.Log.Trace.Fail(QDgGlobal.DisplayClassAndMethod & "- Unknown style", "")
            End Select
        End If

        DoTextIndent()

        ' Measures the text wrapped to the link label's current width, which DoTextIndent has just
        ' set.
        With oLinkLabel.CreateGraphics
            tSize = .MeasureString(Text, oLinkLabel.Font, oLinkLabel.Width).ToSize
            .Dispose()
        End With
        If Underline Then tSize.Height += oUnderline.Height
        ' Example: Paragraph text measuring 15 pixels high with skip 0 gives a control height of
        ' 18; the 3 pixels are extra margin.
        tNewHeight = tSize.Height + mSkip + 3
        If Height <> tNewHeight Then
            Height = tNewHeight
            ' Layout runs again because the link label's height is derived from the new control
            ' height.
            DoTextIndent()

            'Move the handler further up, raise our own
            OnHeightChanged(tNewHeight)
        End If

        bDoRenderTextIsRunning = False
    End Sub
#End Region
#Region "Overridden Methods and Functions"
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim tImage As System.Drawing.Image = ImageToDraw()
        Dim tLinkLabelLeft As Integer = oLinkLabel.Left
        Dim tControlHeight As Integer = Me.Height
        Dim tX As Integer
        Dim tY As Integer

        If Not tImage Is Nothing Then
            Select Case ImageAlignment
                Case ContentAlignment.TopLeft, ContentAlignment.TopCenter, ContentAlignment.TopRight
                    tY = mSkip
                Case ContentAlignment.MiddleLeft, ContentAlignment.MiddleCenter, ContentAlignment.MiddleRight
                    tY = ((tControlHeight - mSkip - tImage.Height) \ 2) + mSkip
                Case ContentAlignment.BottomLeft, ContentAlignment.BottomCenter, ContentAlignment.BottomRight
                    ' Bottom alignment measures from the full control height, so the skip does not
                    ' affect it.
                    tY = tControlHeight - tImage.Height
            End Select
            Select Case ImageAlignment
                Case ContentAlignment.TopLeft, ContentAlignment.MiddleLeft, ContentAlignment.BottomLeft
                    tX = mIndent
                Case ContentAlignment.TopCenter, ContentAlignment.MiddleCenter, ContentAlignment.BottomCenter
                    tX = ((tLinkLabelLeft - mIndent - tImage.Width) \ 2) + mIndent
                Case ContentAlignment.TopRight, ContentAlignment.MiddleRight, ContentAlignment.BottomRight
                    tX = tLinkLabelLeft - tImage.Width
            End Select
            e.Graphics.DrawImage(tImage, tX, tY)
        End If

        ' The base call comes after the image is drawn, so handlers of the Paint event draw on top
        ' of it.
        MyBase.OnPaint(e)
    End Sub
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
        Dim bOnResizeIsRunning As Boolean
        If Not bOnResizeIsRunning Then
            bOnResizeIsRunning = True
            DoRenderText()
            Refresh()
            bOnResizeIsRunning = False
        End If

        MyBase.OnResize(e)
    End Sub
#End Region
#Region "Interface methods"
    ''' <summary>
    ''' Exposes the key fixed in Init; writes through the interface are discarded.
    ''' </summary>
    Private Property IQDCollectionEntry_Key() As String Implements IQDCollectionEntry.Key
        Get
            Return mKey
        End Get
        Set(ByVal Value As String)
            'mKey never changes
        End Set
    End Property
#End Region

    ''' <summary>
    ''' When True, CommandChanged still updates visibility but leaves the text and icon unchanged.
    ''' </summary>
    Public Property IgnoreCommandText() As Boolean
        Get
            Return mIgnoreCommandText
        End Get
        Set(ByVal Value As Boolean)
            mIgnoreCommandText = Value
        End Set
    End Property
End Class
