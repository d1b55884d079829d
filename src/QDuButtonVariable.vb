' Extends the Syncfusion ButtonAdv into a two-part button for choosing between a value entry and a
' variable entry. The left 22 pixels hold a state image, and the right 10 pixels hold a drop-down
' arrow. A left click or the keyboard toggles the check state. A right-area click or the Down key
' opens a popup menu whose items SetCheckState shows, hides and enables from the current
' CheckState, ButtonStates and Variable. When ButtonStates is One, clicks and menu choices run the
' command manager's select, new and edit commands instead. Afterwards VariableChanged is raised,
' using mOldVariableName to notice renames.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Drawing
Imports Syncfusion.Windows.Forms
Imports Syncfusion.Windows.Forms.Tools
Imports Syncfusion.Windows.Forms.Tools.XPMenus
Imports Syncfusion.Drawing
Imports System.ComponentModel
Imports com.sap.bi.et.selector.api
Imports com.sap.bi.et.common

Partial Class QDuButtonVariable
	Inherits ButtonAdv

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		Me.InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        MyBase.UseVisualStyle = True
        MyBase.Appearance = Syncfusion.Windows.Forms.ButtonAppearance.Metro
        Me.IsAccessible = True
        ' UserPaint makes the OnPaint override below do all drawing. Double buffering keeps the
        ' layered base paint, clip restore and image overlays from flickering.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.DoubleBuffer Or ControlStyles.UserPaint, True)

		'elemantry pseudo buttonstates
		Me.oContextMenu = New PopupMenu(Me.Container)
		' Every menu entry is added to this parent item, and the popup menu receives it as its
		' ParentBarItem further down.
		Me.oParentBarContext = New QDiParentBarItem
		Me.barChangeButtonStateChecked = New QDiBarItem
		Me.barChangeButtonStateUncecked = New QDiBarItem
		Me.barChangeButtonStateIndeterminate = New QDiBarItem

		Me.barNewVariable = New QDiBarItem
		Me.barEditVariable = New QDiBarItem
		Me.barRemoveVariable = New QDiBarItem

		barChangeButtonStateChecked.ID = "ChangeToChecked"
		' sImageList is already filled here because the shared constructor runs before any
		' instance constructor. Indices 0, 1 and 2 are the plain variable icon, the checked icon
		' and the indeterminate overlay, in the order they were added.
		barChangeButtonStateChecked.ImageList = sImageList
		barChangeButtonStateChecked.ImageIndex = 1
		barChangeButtonStateChecked.Text = QDgGlobal.TextPool("183", "Change to variable entry")

		barChangeButtonStateUncecked.ID = "ChangeToUnchecked"
		barChangeButtonStateUncecked.ImageList = sImageList
		barChangeButtonStateUncecked.ImageIndex = 0
		barChangeButtonStateUncecked.Text = QDgGlobal.TextPool("184", "Change to value entry")


        barChangeButtonStateIndeterminate.ID = "ChangeToIndeterminate"
        barChangeButtonStateIndeterminate.ImageList = sImageList
        barChangeButtonStateIndeterminate.ImageIndex = 2
        barChangeButtonStateIndeterminate.Text = QDgGlobal.TextPool("185", "Change to indeterminate state")

        barNewVariable.ID = "New"
        ' The variable actions use icons from the shared small image list, picked by icon id,
        ' rather than the state images.
        barNewVariable.ImageList = cImageList
        barNewVariable.ImageIndex = QDgConstants.IconId.[New]
        barNewVariable.Text = QDgGlobal.TextPool("106", "New variable...")

        barEditVariable.ID = "Edit"
        barEditVariable.ImageList = cImageList
		barEditVariable.ImageIndex = QDgConstants.IconId.Edit
		barEditVariable.Text = QDgGlobal.TextPool("ZXX", "Edit Variable...")

		barRemoveVariable.ID = "Delete"
		barRemoveVariable.ImageList = cImageList
		barRemoveVariable.ImageIndex = QDgConstants.IconId.Delete
		barRemoveVariable.Text = QDgGlobal.TextPool("182", "Remove")

        oContextMenu.ParentBarItem = Me.oParentBarContext
        oParentBarContext.ID = "VariableContext"
        oParentBarContext.Text = "VariableContext"
		' The item order fixes the separator positions on the next line: index 3 is the New item
		' and index 5 is the Remove item.
		Me.oParentBarContext.Items.AddRange(New BarItem() {barChangeButtonStateUncecked, barChangeButtonStateChecked, barChangeButtonStateIndeterminate, barNewVariable, barEditVariable, barRemoveVariable})
        Me.oParentBarContext.SeparatorIndices.AddRange(New Integer() {3, 5})

		' SetCheckState must run after every bar item exists, because it sets Visible and Enabled
		' on all of them. At this point mCheckState is still Unchecked and Variable is Nothing, so
		' Edit and Remove start disabled.
		SetCheckState()
    End Sub
#Region "Types"
    ''' <summary>
    ''' Records which part of the button is held down between mouse down and mouse up. OnPaint uses
    ''' it to draw only that part in the pressed look.
    ''' </summary>
    Private Enum QDeClickArea
        None = 0
        Left = 1
        Right = 2
    End Enum
#End Region 'Types

#Region "Events"
    ''' <summary>
    ''' Raised by SelectVariable, NewVariable and EditVariable once the Variable property holds the
    ''' outcome.
    ''' </summary>
    Public Event VariableChanged(ByVal iSender As Object, ByVal e As QDaEventArgs)
    Protected Sub OnVariableChanged(ByVal e As QDaEventArgs)
        RaiseEvent VariableChanged(Me, e)
    End Sub

    ''' <summary>
    ''' Raised only by the Remove menu item. The control leaves Variable as it is, so the subscriber
    ''' has to clear or replace it.
    ''' </summary>
    Public Event RemoveVariable(ByVal iSender As Object, ByVal e As QDaEventArgs)
    Protected Sub OnRemoveVariable(ByVal e As QDaEventArgs)
        RaiseEvent RemoveVariable(Me, e)
    End Sub

    ''' <summary>
    ''' Raised from a left-area mouse down and from the state menu items when ButtonStates is not
    ''' One. The property setters and the keyboard path do not raise it.
    ''' </summary>
    Public Event CheckStateChanged(ByVal isender As Object, ByVal e As QDaEventArgs)
    Protected Sub OnCheckStateChanged(ByVal e As QDaEventArgs)
        RaiseEvent CheckStateChanged(Me, e)
    End Sub
#End Region 'Events

#Region "Constants"
    ''' <summary>
    ''' Also returned by the shadowed ImageList property, so every instance reports the same shared
    ''' list.
    ''' </summary>
    Private Shared ReadOnly cImageList As ImageList = BExSharedImageList.SmallImageList
    Private Const cHeight As Integer = 20
    Private Const cArrowAreaWidth As Integer = 10
    Private Const cImageAreaWidth As Integer = 22
    ''' <summary>
    ''' The default width equals cImageAreaWidth plus cArrowAreaWidth (22 + 10). OnPaint and the
    ''' mouse handlers split the button at x = 22.
    ''' </summary>
    Private Const cWidth As Integer = 32
#End Region 'Constants

#Region "Member Variables"
    Private mCheckState As CheckState
    ''' <summary>
    ''' Starts at Two. Setting CheckState to Indeterminate raises it to Three, and nothing in this
    ''' class lowers it again.
    ''' </summary>
    Private mButtonStatesAllowed As QDeButtonStatesAllowed = QDeButtonStatesAllowed.Two
    Private mClickArea As QDeClickArea
    ''' <summary>
    ''' Set and cleared by OnGotFocus and OnLostFocus. OnPaint draws the dotted focus rectangle only
    ''' while it is True.
    ''' </summary>
    Private mFocusRectangle As Boolean
    Private mKeyPressed As Boolean
    ''' <summary>
    ''' Passed to the select and new-variable commands, and used to choose the variable type.
    ''' </summary>
    Private mVariableCharacteristic As QDbCharacteristic
    Private mVariable As QDbVariable
    '#################################################################
    '# ContextMenu
    '#================================================================
    Friend WithEvents oContextMenu As PopupMenu
    Friend WithEvents oParentBarContext As QDiParentBarItem
    '#################################################################
    '# Buttonmenu
    '#================================================================
    Friend WithEvents barChangeButtonStateUncecked As QDiBarItem
    Friend WithEvents barChangeButtonStateChecked As QDiBarItem
    Friend WithEvents barChangeButtonStateIndeterminate As QDiBarItem
    Friend WithEvents barNewVariable As QDiBarItem
    Friend WithEvents barEditVariable As QDiBarItem
    Friend WithEvents barRemoveVariable As QDiBarItem

    ''' <summary>
    ''' These bitmaps are created once in the shared constructor and shared by every instance.
    ''' </summary>
    Private Shared sImageUnchecked As Bitmap
    Private Shared sImageUncheckedLight As Bitmap
    Private Shared sImageChecked As Bitmap
    Private Shared sImageIndeterminate As Bitmap
    Private Shared sImageList As ImageList
    '#################################################################
    '# used for Removal in save mode
    '#================================================================
    Public mOldVariableName As String = ""

#End Region 'Member Variables

#Region "Class Methods"
    ''' <summary>
    ''' Builds the shared state bitmaps from the variable icons. The indeterminate image depends on
    ''' the unchecked and checked bitmaps, so it has to be built after both of them.
    ''' </summary>
    Shared Sub New()
        Dim lImage As Image
        'Unchecked Version
        lImage = cImageList.Images(QDgConstants.IconId.Variable)
        sImageUnchecked = New Bitmap(lImage.Width, lImage.Height)
        Dim lGraph As Graphics = Graphics.FromImage(sImageUnchecked)
        ' The unchecked look is the plain variable icon redrawn with medium semitransparency into
        ' a bitmap of the same size.
        QDgGraphics.DrawImageModified(lGraph, QDeImageModifier.SemitransparentMedium, lImage, 0, 0)
        lGraph.Dispose()

        'Checked Version
        lImage = cImageList.Images(QDgConstants.IconId.VariableChecked)
        ' The target is one pixel narrower and two pixels shorter than the source. Drawing at
        ' (0,0) therefore crops the rightmost column and the bottom two rows of the checked icon.
        sImageChecked = New Bitmap(lImage.Width - 1, lImage.Height - 2) ' SmoothingMode = none
        lGraph = Graphics.FromImage(sImageChecked)
        QDgGraphics.DrawImageModified(lGraph, QDeImageModifier.Unmodified, lImage, 0, 0)
        lGraph.Dispose()

        'Indeterminate Version
        sImageIndeterminate = QDgGraphics.CreateDiagonalOverlay(sImageUnchecked, sImageChecked, True)


        'Disabled Version = Light lila
        lImage = cImageList.Images(QDgConstants.IconId.Variable)
        sImageUncheckedLight = New Bitmap(lImage.Width, lImage.Height)
        lGraph = Graphics.FromImage(sImageUncheckedLight)
        ' Same as the unchecked image, but drawn with the darker semitransparent modifier.
        QDgGraphics.DrawImageModified(lGraph, QDeImageModifier.SemitransparentDark, lImage, 0, 0)
        lGraph.Dispose()

        'Without disabled version
        sImageList = New ImageList
        sImageList.Images.Add(cImageList.Images(QDgConstants.IconId.Variable))
        sImageList.Images.Add(cImageList.Images(QDgConstants.IconId.VariableChecked))
        sImageList.Images.Add(sImageIndeterminate)


    End Sub

    Protected Overrides ReadOnly Property DefaultSize() As Size
        Get
            Return New Size(cWidth, cHeight)
        End Get
    End Property

    Private Shared mArrowBitmap As Bitmap
    ''' <summary>
    ''' Creates the drop-down arrow once and caches it in a shared field. It is a 5x3 downward
    ''' triangle: five black pixels on row 0, the middle three on row 1, and only the centre pixel
    ''' on row 2, with the rest transparent.
    ''' </summary>
    Private Shared Function GetArrowBitmap() As Bitmap
        If mArrowBitmap Is Nothing Then
            Dim lColor As Color = Color.Black
            Dim lBitmap As Bitmap
            lBitmap = New Bitmap(5, 3, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
            lBitmap.SetPixel(0, 0, lColor)
            lBitmap.SetPixel(1, 0, lColor)
            lBitmap.SetPixel(2, 0, lColor)
            lBitmap.SetPixel(3, 0, lColor)
            lBitmap.SetPixel(4, 0, lColor)

            lBitmap.SetPixel(0, 1, Color.Transparent)
            lBitmap.SetPixel(1, 1, lColor)
            lBitmap.SetPixel(2, 1, lColor)
            lBitmap.SetPixel(3, 1, lColor)
            lBitmap.SetPixel(4, 1, Color.Transparent)

            lBitmap.SetPixel(0, 2, Color.Transparent)
            lBitmap.SetPixel(1, 2, Color.Transparent)
            lBitmap.SetPixel(2, 2, lColor)
            lBitmap.SetPixel(3, 2, Color.Transparent)
            lBitmap.SetPixel(4, 2, Color.Transparent)
            mArrowBitmap = lBitmap
        End If
        Return mArrowBitmap
    End Function
    ''' <summary>
    ''' Picks the bitmap for the given state. The vertical offset is always computed from
    ''' sImageUnchecked's height. For example, with a 16-pixel image on the default height of 20,
    ''' lTop is (20-16)\2+1 = 3 for unchecked and indeterminate, and 4 for checked. The checked
    ''' image is also drawn at x = 5 instead of 4.
    ''' </summary>
    Private Sub DrawImage(ByVal iGraphics As Graphics, ByVal iCheckState As CheckState)
        Dim lTop As Integer
        ' Me.Image is the shadowed property returning the shared checked bitmap, so this test only
        ' guards against that bitmap being absent.
        If Me.Image IsNot Nothing Then
            Select Case iCheckState
                Case CheckState.Unchecked
                    ' der button wird um 1 höher gesetzt. Dmit unden kein leerer 
                    ' streifen entsteht, wird 1 high weniger gezeichnet.
                    lTop = (Me.Height - sImageUnchecked.Height) \ 2 + 1
                    QDgGraphics.DrawImageModified(iGraphics, QDeImageModifier.Unmodified, sImageUnchecked, 4, lTop)
                Case CheckState.Checked
                    ' das sing extra markierungen die auch nicht unscharf sein sollen
                    ' dier Bild wird nicht gesmooths, diu um 1 nach rechts und um 2 nach unten 
                    ' gesetzt. 
                    lTop = (Me.Height - sImageUnchecked.Height) \ 2 + 2
                    QDgGraphics.DrawImageModified(iGraphics, QDeImageModifier.Unmodified, sImageChecked, 5, lTop)
                Case CheckState.Indeterminate
                    ' der button wird um 1 höher gesetzt. Dmit unden kein leerer 
                    ' streifen entsteht, wird 1 high weniger gezeichnet.
                    lTop = (Me.Height - sImageUnchecked.Height) \ 2 + 1
                    QDgGraphics.DrawImageModified(iGraphics, QDeImageModifier.Unmodified, sImageIndeterminate, 4, lTop)
            End Select

        End If

    End Sub

    Protected Overloads Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
		' A static local in an instance method is kept per instance. It holds a snapshot of the
		' base rendering taken the first time the button paints while nothing is pressed. The
		' snapshot is used to repaint the half that is not being pressed.
		Static mNormalStateImage As Bitmap
		' lArrowArea spans x 22 to 31. lRightArea spans x 0 to 22, which is the image area plus
		' the separator column.
		Dim lArrowArea As New Rectangle(cImageAreaWidth, 0, cArrowAreaWidth, Me.Height)
		Dim lRightArea As New Rectangle(0, 0, cImageAreaWidth + 1, Me.Height)
		Dim lRegion As Region

		If mClickArea = QDeClickArea.None And mNormalStateImage Is Nothing Then
			mNormalStateImage = New Bitmap(Me.Width, Me.Height)
			Dim lGraphics As Graphics = Graphics.FromImage(mNormalStateImage)
			Dim lEventArgs As New PaintEventArgs(lGraphics, e.ClipRectangle)
			MyBase.OnPaint(lEventArgs)
			lGraphics.Dispose()
		End If
		lRegion = e.Graphics.Clip
		' While a half is pressed, the other half is excluded from the clip, so the base class
		' draws its pressed look only where the user clicked.
		If mClickArea <> QDeClickArea.None Then
			Dim lClip As Region
			lClip = lRegion.Clone
			If mClickArea = QDeClickArea.Left Then
				lClip.Exclude(lArrowArea)
			Else
				lClip.Exclude(lRightArea)
			End If
			e.Graphics.Clip = lClip
		End If
		MyBase.OnPaint(e)

		' The original clip is restored first; otherwise the snapshot copy and the overlays below
		' would be clipped as well.
		e.Graphics.Clip = lRegion
		If (mClickArea <> QDeClickArea.None) Then
			If (mNormalStateImage IsNot Nothing) Then
				If mClickArea = QDeClickArea.Left Then
					' Copies the same rectangle from the unpressed snapshot, so the other half
					' looks normal again.
					e.Graphics.DrawImage(mNormalStateImage, lArrowArea, lArrowArea, GraphicsUnit.Pixel)
				Else
					e.Graphics.DrawImage(mNormalStateImage, lRightArea, lRightArea, GraphicsUnit.Pixel)
				End If
			End If
		End If
		' draw a seperator
		Dim lPen As New Pen(SystemColors.ControlDark)
		' The vertical separator sits at x = 22 and leaves 3 pixels free at the top and bottom.
		e.Graphics.DrawLine(lPen, cImageAreaWidth, 3, cImageAreaWidth, Me.Height - 3)
		' draw a arrow
		e.Graphics.DrawImageUnscaled(GetArrowBitmap(), cImageAreaWidth + 2, Me.Height \ 2 - 1)
		lPen.Dispose()

		'paint the checked pixture
		If Me.Image IsNot Nothing Then
            ' In one-state mode, an assigned variable always shows the checked image, whatever
            ' mCheckState holds.
            If Me.ButtonStates = QDeButtonStatesAllowed.One AndAlso Me.Variable IsNot Nothing Then
                DrawImage(e.Graphics, CheckState.Checked)
            Else
                DrawImage(e.Graphics, Me.CheckState)
            End If
        End If
		If mFocusRectangle Then
			lPen = New Pen(SystemColors.ControlText)
			lPen.DashStyle = Drawing2D.DashStyle.Dot
			' On the default 20-pixel height this draws a 17x14 dotted box at (3,3), inside the
			' image area only.
			e.Graphics.DrawRectangle(lPen, 3, 3, cImageAreaWidth - 5, Me.Height - 6)
			lPen.Dispose()
		End If
	End Sub
#End Region 'Class Methods

#Region "Instance Methods"
#Region "Overrides"
    ''' <summary>
    ''' The following shadowed read-only properties hide the base setters from the designer and from
    ''' code that uses this type. Assignments made through MyBase, as in the constructor, still
    ''' reach the base control.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Shadows ReadOnly Property FlatStyle() As System.Windows.Forms.FlatStyle
        Get
            Return MyBase.FlatStyle
        End Get
    End Property
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Shadows ReadOnly Property Appearance() As ButtonAppearance
		Get
			Return MyBase.Appearance
		End Get
    End Property
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Shadows ReadOnly Property UseVisualStyle() As Boolean
		Get
			Return MyBase.UseVisualStyle
		End Get
	End Property
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Shadows ReadOnly Property Height() As Integer
		Get
			Return MyBase.Height
		End Get
	End Property
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Shadows ReadOnly Property Width() As Integer
		Get
			Return MyBase.Width
		End Get
	End Property
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), EditorBrowsable(EditorBrowsableState.Never)> _
	Public Shadows ReadOnly Property Size() As Size
		Get
			Return MyBase.Size
		End Get
	End Property

	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), EditorBrowsable(EditorBrowsableState.Never)> _
	Public Shadows ReadOnly Property Image() As Image
		Get
			' Always returns the shared checked bitmap, regardless of state. OnPaint's Me.Image
			' tests depend on this.
			Return sImageChecked
		End Get
	End Property
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Shadows ReadOnly Property ImageList() As ImageList
		Get
			Return cImageList
		End Get
	End Property
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), EditorBrowsable(EditorBrowsableState.Never)> _
	Public Shadows ReadOnly Property ImageIndex() As Integer
		Get
			Return 0
		End Get
	End Property

	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
	<DefaultValue(""), Description("Characteristic for new Variables or ValueHelp")> _
	Public Property VariableCharacteristic() As QDbCharacteristic
		Get
			Return mVariableCharacteristic
		End Get
		Set(ByVal Value As QDbCharacteristic)
			mVariableCharacteristic = Value
		End Set
	End Property


    ''' <summary>
    ''' Assigning a variable reruns SetCheckState, so Edit, Remove and New follow it at once. The
    ''' setter itself never raises VariableChanged.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property Variable() As QDbVariable
        Get
            Return mVariable
        End Get
        Set(ByVal Value As QDbVariable)
            mVariable = Value
            SetCheckState()
        End Set
    End Property
#End Region 'Overrides

#Region "Properties"
	<DefaultValue(False), Description("Checked state of two state button")> _
	Public Property Checked() As Boolean
		Get
			Return Me.mCheckState = CheckState.Checked
		End Get
		Set(ByVal Value As Boolean)

			If Me.Checked <> Value Then

				If Value Then
					mCheckState = CheckState.Checked
				Else
					mCheckState = CheckState.Unchecked
				End If
            SetCheckState()

            ' Calls the base OnClick directly, which skips this class's OnClick override. The
            ' Click event reaches subscribers without running SelectVariable.
            MyBase.OnClick(New EventArgs)


				Invalidate()
			End If
		End Set
	End Property
	<DefaultValue(CheckState.Unchecked), Description("Check state of three state button")> _
	Public Property CheckState() As CheckState

		Get
			Return Me.mCheckState
		End Get
		Set(ByVal Value As CheckState)

			If Me.CheckState <> Value Then

				mCheckState = Value
				' Indeterminate needs the three-state menu, so ButtonStates is raised to Three. It
				' is never lowered when leaving that state.
				If Value = CheckState.Indeterminate Then
					mButtonStatesAllowed = QDeButtonStatesAllowed.Three
				End If
            SetCheckState()

            MyBase.OnClick(New EventArgs)

				Invalidate()
			End If
		End Set
    End Property

	<DefaultValue(GetType(QDeButtonStatesAllowed), "2"), Description("The number of states this button allows")> _
		Public Property ButtonStates() As QDeButtonStatesAllowed
		Get
			Return mButtonStatesAllowed
		End Get
		Set(ByVal Value As QDeButtonStatesAllowed)
			' Setting ButtonStates also goes through ChangeCheckState. Any value above 1 therefore
			' flips Checked; for example, an Unchecked button becomes Checked and raises Click.
			' Other values only refresh the menu.
			mButtonStatesAllowed = Value
			ChangeCheckState()
		End Set
	End Property
#End Region 'Properties

#Region "Methods"
	''' <summary>
	''' Toggles only between Checked and Unchecked and never produces Indeterminate. From
	''' Indeterminate, Checked reads False, so the result is Checked.
	''' </summary>
	Private Sub ChangeCheckState()
		If Me.ButtonStates > 1 Then
			Me.Checked = Not Me.Checked
		Else
            SetCheckState()
        End If
    End Sub
    ''' <summary>
    ''' Brings the popup menu in line with CheckState, ButtonStates and Variable, then repaints
    ''' immediately. Every state change in this class ends here.
    ''' </summary>
    Private Sub SetCheckState()


        Select Case Me.CheckState
            Case System.Windows.Forms.CheckState.Unchecked
                barChangeButtonStateUncecked.Visible = False
                barChangeButtonStateChecked.Visible = True
                ' The indeterminate item appears only when three states are allowed.
                barChangeButtonStateIndeterminate.Visible = Me.ButtonStates = QDeButtonStatesAllowed.Three
                barChangeButtonStateChecked.IsHighlighted = True
                barChangeButtonStateUncecked.IsHighlighted = False

                If Me.Variable Is Nothing Then
					'#################################################################
                    '# Removal not allowed if nothing selected
                    '#================================================================
                    barRemoveVariable.Enabled = False
                    barEditVariable.Enabled = False
                Else
                    ' In two- or three-state mode, an Unchecked button with a variable leaves Edit
                    ' and Remove as they were.
                    If Me.ButtonStates = QDeButtonStatesAllowed.One Then
                        barRemoveVariable.Enabled = True
                        barEditVariable.Enabled = True
                    End If
                End If
				'#################################################################
                '# new set disabled if no read write is set and value entry
                '#================================================================
				Dim lNewCommand As QDbCommandNewVariable = DirectCast(QDbApplicationData.Commands()("NewVariable"), QDbCommandNewVariable)
                Dim lNewEnabled As Boolean = False
                If lNewCommand IsNot Nothing Then
                    lNewEnabled = (lNewCommand.CreateVarAuthtyCheck = QDeCheckVarAuthty.CheckOk)
                End If
                barNewVariable.Enabled = If((Me.ButtonStates <> QDeButtonStatesAllowed.One), False, lNewEnabled)
            Case System.Windows.Forms.CheckState.Checked
                barChangeButtonStateUncecked.Visible = True
                barChangeButtonStateChecked.Visible = False
                barChangeButtonStateIndeterminate.Visible = Me.ButtonStates = QDeButtonStatesAllowed.Three
                barChangeButtonStateChecked.IsHighlighted = False
                barChangeButtonStateUncecked.IsHighlighted = True

				' In the checked state, Edit and Remove simply follow whether a variable is
				' assigned.
				barRemoveVariable.Enabled = Me.Variable IsNot Nothing
                barEditVariable.Enabled = Me.Variable IsNot Nothing

                Dim lNewCommand As QDbCommandBase = QDbApplicationData.Commands()("NewVariable")
                If lNewCommand IsNot Nothing Then
                    ' New takes the command's own Enabled flag. If the command is missing, the
                    ' item keeps its previous setting.
                    barNewVariable.Enabled = lNewCommand.Enabled
                End If

            ' In the indeterminate state, both other state items are offered and every variable
            ' action is disabled.
            Case System.Windows.Forms.CheckState.Indeterminate
                barChangeButtonStateUncecked.Visible = True
                barChangeButtonStateChecked.Visible = True
                barChangeButtonStateIndeterminate.Visible = False

                barRemoveVariable.Enabled = False
                barEditVariable.Enabled = False

                barNewVariable.Enabled = False
        End Select
        ' Refresh paints synchronously, so the new state image appears before control returns to
        ' the caller.
        Me.Refresh()


    End Sub
    Protected Overloads Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
		' The click area is recorded before the base call, so the pressed-look paint it triggers
		' already knows which half to draw.
		If Not Me.DesignMode AndAlso e.Button = MouseButtons.Left Then
			' click in left area ?
			If e.X < cImageAreaWidth Then
                mClickArea = QDeClickArea.Left
                ' In one-state mode this only refreshes the menu. The following Click then runs
                ' SelectVariable in OnClick.
                ChangeCheckState()

                If ButtonStates <> QDeButtonStatesAllowed.One Then
                    OnCheckStateChanged(QDaEventArgs.Empty)
                End If
            Else
                mClickArea = QDeClickArea.Right
                ' The menu opens at x = 22 on the bottom edge, directly under the arrow area.
                Me.oContextMenu.Show(Me, New Point(cImageAreaWidth, Me.Height - 1))
            End If
        End If
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overloads Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
		MyBase.OnMouseUp(e)
		' Cleared after the base handler, so the next paint shows both halves in their normal
		' look.
		mClickArea = QDeClickArea.None
	End Sub

	''' <summary>
	''' Outside design mode the base OnClick is not called, so mouse clicks do not raise Click. Only
	''' the Checked and CheckState setters raise it.
	''' </summary>
	Protected Overloads Overrides Sub OnClick(ByVal e As System.EventArgs)
		If Me.DesignMode Then
			MyBase.OnClick(e)
            Exit Sub
        End If

        If ButtonStates = QDeButtonStatesAllowed.One Then
            SelectVariable()
        End If

    End Sub
    Protected Overrides ReadOnly Property ShowFocusCues() As Boolean
        Get
            ' Returning True lets the dotted focus rectangle show even when Windows would
            ' otherwise hide keyboard cues.
            Return True
        End Get
    End Property

    Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
        mFocusRectangle = True
        MyBase.OnGotFocus(e)
    End Sub

    Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
        mFocusRectangle = False
        MyBase.OnLostFocus(e)
    End Sub
    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        ' OnKeyDown suppresses the key press for Enter and Space, so this path does not toggle a
        ' second time for those keys. The base handler is never called.
        If e.KeyChar = vbCr Or e.KeyChar = " "c Or e.KeyChar = vbLf Then
            ChangeCheckState()
        End If
    End Sub
    ''' <summary>
    ''' Outside design mode only Down, Enter and Space are handled; every other key bypasses the
    ''' base handler. Down opens the same menu at the same point as a right-area click.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        If Me.DesignMode Then
            MyBase.OnKeyDown(e)
            Exit Sub
        End If
        Select Case e.KeyCode
            Case Keys.Down
                Me.oContextMenu.Show(Me, New Point(cImageAreaWidth, Me.Height - 1))
                Exit Sub
            Case Keys.Enter
                ChangeCheckState()
                e.SuppressKeyPress = True
                Exit Sub
            Case Keys.Space
                ChangeCheckState()
                e.SuppressKeyPress = True
				MyBase.OnKeyDown(e)
				Exit Sub
		End Select
	End Sub
	Protected Overrides Function IsInputKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
		Select Case keyData
			' Reporting Enter and Down as input keys makes them reach OnKeyDown, instead of being
			' taken by the form for default-button handling or focus navigation.
			Case Keys.Enter, Keys.Down
				Return True
			Case Else
				Return MyBase.IsInputKey(keyData)
		End Select
    End Function

#End Region 'Methods

#Region "Context menu"


    Private Sub BeforePopupHandler(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles oParentBarContext.BeforePopup
        ' Sets a shared flag on the bar item type just before the context menu appears.
        QDiBarItem.IsContextMenuPaint = True
    End Sub

    ''' <summary>
    ''' All three state items share this handler; the clicked item selects the target state.
    ''' </summary>
    Private Sub barChangeButtonStateChecked_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles barChangeButtonStateChecked.Click, barChangeButtonStateUncecked.Click, barChangeButtonStateIndeterminate.Click
        ' The indeterminate item always switches to Indeterminate. The unchecked item sets
        ' Unchecked outside one-state mode. Every other case, including the unchecked item in
        ' one-state mode, goes through ChangeCheckState.
        If sender Is barChangeButtonStateIndeterminate Then
            Me.CheckState = CheckState.Indeterminate
        ElseIf sender Is barChangeButtonStateUncecked AndAlso Me.ButtonStates <> QDeButtonStatesAllowed.One Then
            Me.CheckState = CheckState.Unchecked
        Else
            ChangeCheckState()
        End If
        ' In one-state mode a state change leads straight into variable selection; otherwise
        ' listeners are told the state changed.
        If ButtonStates = QDeButtonStatesAllowed.One Then
            SelectVariable()
        Else
            OnCheckStateChanged(QDaEventArgs.Empty)
        End If

    End Sub
    Private Sub barEditVariable_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles barEditVariable.Click
        EditVariable()
    End Sub
    Private Sub barNewVariable_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles barNewVariable.Click
        NewVariable()
    End Sub
    Private Sub barRemoveVariable_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles barRemoveVariable.Click
        ' Only notifies listeners; Variable is left as it is.
        OnRemoveVariable(QDaEventArgs.Empty)
    End Sub
#End Region

#Region "BW 2.0 functionality"
    ''' <summary>
    ''' Configures the shared SelectVariable command for single selection of a variable matching the
    ''' characteristic, with the current variable preselected, and runs it. The function returns
    ''' True only when a variable comes back; otherwise it keeps the default False.
    ''' </summary>
    Private Function SelectVariable() As Boolean
        Dim lCommandManager As QDbCommandManager = QDgGlobal.CommandManager(Me)
		Dim lSelectVariableCommand As QDbCommandSelectVariable = DirectCast(lCommandManager.CommandGet("SelectVariable", lCommandManager.CurrentCommandContext), QDbCommandSelectVariable)
		lSelectVariableCommand.IsContextDependent = False
		lSelectVariableCommand.Characteristic = Me.VariableCharacteristic
		' Select Case True with Is compares references. Only the exact MetaText or MetaFormula
		' object picks Text or Formula; any other characteristic, including Nothing, gives BEx.
		Select Case True
			Case Me.VariableCharacteristic Is QDmMetaBase.MetaText
				lSelectVariableCommand.VariableType = QDeVariableType.Text
			Case Me.VariableCharacteristic Is QDmMetaBase.MetaFormula
				lSelectVariableCommand.VariableType = QDeVariableType.Formula
			Case Else
				lSelectVariableCommand.VariableType = QDeVariableType.BEx
		End Select
		lSelectVariableCommand.SelectedVariable = Me.Variable
		lSelectVariableCommand.ParameterSelection = QDeParameterSelection.SelectOne

        If Me.Variable IsNot Nothing Then
			mOldVariableName = Me.Variable.Name.Value
		End If

		lCommandManager.DoExecuteCommand(lSelectVariableCommand)

		' The outcome is read back from the command's SelectedVariable property once
		' DoExecuteCommand returns.
		If lSelectVariableCommand.SelectedVariable IsNot Nothing Then
			SelectVariable = True
            Me.Variable = lSelectVariableCommand.SelectedVariable
            ' VariableChanged is raised only when the name differs, so reselecting the same
            ' variable stays silent.
            If Not mOldVariableName = Me.Variable.Name.Value Then
                OnVariableChanged(QDaEventArgs.Empty)
            End If
        Else
            ' With no variable returned, the variable is cleared through the property setter, so
            ' SetCheckState runs. VariableChanged is always raised here.
            Me.Variable = Nothing
            OnVariableChanged(QDaEventArgs.Empty)
        End If

        mOldVariableName = ""
    End Function

    ''' <summary>
    ''' Creates a variable through the NewVariable command and then opens it for editing. It needs a
    ''' current command context and a characteristic; without them nothing runs and the function
    ''' returns False.
    ''' </summary>
    Private Function NewVariable() As Boolean
        Dim lCommandManager As QDbCommandManager = Nothing
        Dim lNewVarCommand As QDbCommandNewVariable = Nothing

        lCommandManager = QDgGlobal.CommandManager(Me)
		lNewVarCommand = DirectCast(lCommandManager.CommandGet("NewVariable"), QDbCommandNewVariable)

        If lCommandManager.CurrentCommandContext IsNot Nothing Then

			' The context is cloned before the new-variable command runs, so the later edit
			' receives the context as it was before creation.
			Dim lOldCommandContext = DirectCast(lCommandManager.CurrentCommandContext.Clone, QDbCommandContext)
			If (lOldCommandContext IsNot Nothing) AndAlso (Me.VariableCharacteristic IsNot Nothing) Then

				lNewVarCommand.VariableCharacteristic = Me.VariableCharacteristic

                lNewVarCommand.IsContextDependent = False
                lCommandManager.DoExecuteCommand(lNewVarCommand)


				Dim lVariableCreated As QDbVariable = lNewVarCommand.VariableCreated
				If Not (lVariableCreated Is Nothing) Then
					' The new variable is kept only if the edit is confirmed. A cancelled edit, or
					' a refused edit access, deletes it again.
					NewVariable = _EditVariable(lVariableCreated, lOldCommandContext)
					If Not NewVariable Then
						lVariableCreated.Delete(New QDbDeleteInfo(QDeMode.FlatWithRoot, QDeAreaType.Nil), Nothing)
					Else
                        Me.Variable = lVariableCreated
                        OnVariableChanged(QDaEventArgs.Empty)
                    End If
				End If
			End If
		End If
	End Function

    ''' <summary>
    ''' Edits the current variable in place. mVariable must be set, because its name is read before
    ''' the edit starts.
    ''' </summary>
    Private Function EditVariable() As Boolean
		Dim lVariable As QDbVariable = mVariable
        mOldVariableName = lVariable.Name.Value
		Dim lRets As Boolean = _EditVariable(lVariable)

        ' Reassigning the same object reruns SetCheckState. VariableChanged is raised only when
        ' the edit changed the name.
        Me.Variable = lVariable
        If Not mOldVariableName = lVariable.Name.Value Then
            OnVariableChanged(QDaEventArgs.Empty)
        End If
        mOldVariableName = ""
		Return lRets
	End Function

	''' <summary>
	''' Runs the EditElement command for the variable, with the given context or a clone of the
	''' current one. The function returns False when the variable is Nothing or edit access is
	''' refused, and otherwise True unless the user cancelled.
	''' </summary>
	Private Function _EditVariable(ByVal iVariable As QDbVariable, Optional ByVal iOldCommandContext As QDbCommandContext = Nothing) As Boolean
		If (iVariable IsNot Nothing) AndAlso iVariable.RequestAccessLevel(QDeAccess.Edit) Then
			Dim lCommandManager As QDbCommandManager = QDgGlobal.CommandManager(Me)
			Dim lEditVarCommand As QDbCommandEditElement = DirectCast(lCommandManager.CommandGet("EditElement"), QDbCommandEditElement)
			If iOldCommandContext Is Nothing Then
				iOldCommandContext = DirectCast(lCommandManager.CurrentCommandContext.Clone, QDbCommandContext)
			End If
			lEditVarCommand.ProvideCommandContext = iOldCommandContext

			' The command's view is set to the variable's display object, which makes the variable
			' the element being edited.
			lEditVarCommand.CurrentCommandContext.View = iVariable.ToDisplay(QDeAreaType.Nil)
			lEditVarCommand.IsContextDependent = False
			lCommandManager.DoExecuteCommand(lEditVarCommand)
			Return Not lEditVarCommand.Canceled
		End If
	End Function
#End Region 'BW 2.0 functions
#End Region 'Instance Methods
End Class
