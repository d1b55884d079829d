Option Strict Off
Option Explicit On 

Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.ComponentModel.Design.Serialization
Imports System.Collections
Imports System.Drawing
Imports System.Windows.Forms

Imports com.sap.catools
''' <summary>
''' Universal Layout facility (this component is not visible and works in the background)
'''		-implements user settings with alternative layout (horizontal/vertical)
'''		-uses inofficial way to implement extension properties (scope is the layout container) with LayoutExtensionGet
''' </summary>
''' <remarks>
''' usage:
'''		1. set SetLayoutContainer (or handle Container.Layout event)
'''		2. LayoutExtension properties can be design or implemented in places where controls will be moved into the scrollableControl
'''		3. NotifyParentProperty should be true in order that changes of LayoutExtension property trigger a re-layout
'''		4. user settings of LayoutDirection, MinimumItemWidth, ResizeContainer will be serialized in the form control ('QDuPropItemDesigner"
'''				. DesignValueAndSerialized will be used in order to deserialize in o sequence
'''				. a TypeConverter is required
''' </remarks>
<ProvideProperty("LayoutExtension", GetType(System.Windows.Forms.Control)), TypeConverter(GetType(QDhLayoutBaseConverter))> Friend Class QDdLayoutBase
	Inherits Component
    Implements IExtenderProvider
    Implements ISupportInitialize

#Region "Private Declarations"
	' constant defaults
	' can be overridden through DesignValueAndSerialized
	' in order to change the default then both functions must be set to the same value
	Const cLayoutDirection As QDeLayoutDirection = QDeLayoutDirection.None
	''' <summary>
	''' These defaults must stay equal to the DefaultValue attributes and to the field initializers
	''' and ResetLayout below. Otherwise ShouldSerializeValue treats a fresh instance as changed,
	''' and the converter writes values that were never set.
	''' </summary>
	Const cMinItemWidth As Integer = 150
	Const cItemSpace As Integer = 5
	Const cResizeContainer As Boolean = True
	Const cMinContainerHeight As Integer = 10

	' container to be layout
	Protected WithEvents pLayoutContainer As ScrollableControl

	''' <summary>
	''' Must match cResizeContainer, because the converter only writes "NoResize" when this differs
	''' from the default.
	''' </summary>
	Private mResizeContainer As Boolean = True
	Private mLayoutDirection As QDeLayoutDirection = QDeLayoutDirection.None ' user settings 
	Private mMinItemWidth As Integer = cMinItemWidth
	Private mSuppressLayout As Boolean ' warriant while loading
	''' <summary>
	''' Must match cItemSpace for the same reason: a mismatch makes a fresh instance serialize
	''' "Space:".
	''' </summary>
	Private mItemSpace As Integer = 5
	Private mPaddingLeft As Integer
	''' <summary>
	''' Keyed by Control. A value may be Nothing, and every loop over this table skips Nothing
	''' values.
	''' </summary>
	Private mLayoutExtension As New Hashtable ' store LayoutPropertyExtensions
	Private mLayoutControls As New ArrayList ' ArrayList of layouted controls
#End Region

#Region " Component Designer generated code "
	''' <summary>
	''' Holds the default settings. Equals compares only the four serialized values, so it can be
	''' used to check whether an instance has defaults.
	''' </summary>
	Public Shared Empty As New QDdLayoutBase(QDeLayoutDirection.None, 150, 5, True)

	'Required by the Component Designer 
	Private components As IContainer

	Public Sub New(ByVal Container As System.ComponentModel.IContainer)
		MyClass.New()
		'Required for Windows.Forms Class Composition Designer support 
		Container.Add(Me)
	End Sub

	Public Sub New()
		MyBase.New()

		'This call is required by the Component Designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call 
	End Sub

	'Component overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		components = New Container
		' 
		' QDuLayoutBase
		' 
	End Sub
#End Region

#Region "New with Parameter to support Switch from Property class to solution"
	''' <summary>
	''' fill with parameters (sometimes used for switch from Property class to solution: 
	'''		the parameters will be set from QDuLayoutProperty)
	''' </summary>
	''' <param name="iLayoutDirection"></param>
	''' <param name="iMinItemWidth"></param>
	''' <param name="iItemSpace"></param>
	''' <remarks>
	''' please note: ResizeContainer parameter is used here (truncate = True occurs when I fall back to values from old code)
	''' </remarks>
	Public Sub New(ByVal iLayoutDirection As QDeLayoutDirection, ByVal iMinItemWidth As Integer, ByVal iItemSpace As Integer, ByVal iResizeContainer As Boolean)
		' This overload skips InitializeComponent, so components stays Nothing, and Dispose checks
		' for that. Fields are set directly, so no layout runs here.
		mLayoutDirection = iLayoutDirection
		mMinItemWidth = iMinItemWidth
		mItemSpace = iItemSpace
		mResizeContainer = iResizeContainer
	End Sub

	''' <summary>
	''' compares values to QDuLayoutBase.Empty
	''' </summary>
	''' <remarks></remarks>
	Public Function Equals(ByVal iObject As Object) As Boolean
		' Only the four serialized settings are compared. Container, extensions and PaddingLeft
		' are ignored.
		If TypeOf iObject Is QDdLayoutBase Then
			Dim vObject As QDdLayoutBase = CType(iObject, QDdLayoutBase)
			Return mLayoutDirection = vObject.mLayoutDirection _
					AndAlso mMinItemWidth = vObject.mMinItemWidth _
					AndAlso mItemSpace = vObject.mItemSpace _
					AndAlso mResizeContainer = vObject.mResizeContainer
		Else
			Return False
		End If
	End Function

    ''' <summary>
    ''' copy values to LayoutBase
    ''' </summary>
    Public Overridable Sub InitFromLayout(ByVal iLayout As QDdLayoutBase)
        ' Copies only the four serialized settings and does not trigger a relayout.
        With iLayout
            mLayoutDirection = .LayoutDirection
            mMinItemWidth = .MinimumItemWidth
            mItemSpace = .ItemSpace
            mResizeContainer = .ResizeContainer
        End With
    End Sub
    Public Overridable Sub ResetLayout()
        mLayoutDirection = QDeLayoutDirection.None
        mMinItemWidth = cMinItemWidth
        mItemSpace = 5
        mResizeContainer = True
    End Sub
#End Region

#Region "BN_Bn"
	''' <summary>
	''' LayoutExtension user interface for controls
	''' </summary>
	''' <remarks></remarks>
	Private Function ControlExtended(ByVal iControl As Control) As Boolean
		Return mLayoutExtension.Contains(iControl)
	End Function

	Default Public Property LayoutExtension(ByVal iControl As Control) As QDhLayoutExtension
		Get
			Dim vQDhLayoutExtension As QDhLayoutExtension = Nothing
			' Returns Nothing when no extension was stored for the control. Nothing is created
			' here.
			If mLayoutExtension.Contains(iControl) Then
				vQDhLayoutExtension = CType(mLayoutExtension(iControl), QDhLayoutExtension)
			End If
			Return vQDhLayoutExtension
		End Get
		Set(ByVal Value As QDhLayoutExtension)
			' Reassigning the same instance does not relayout. Changes made inside an existing
			' extension therefore need an explicit DoLayout.
			If LayoutExtension(iControl) IsNot Value Then
                mLayoutExtension(iControl) = Value
                DoLayout()
			End If
		End Set
	End Property

	<System.ComponentModel.EditorBrowsable(EditorBrowsableState.Never)> _
	<Description("Specific layout information for this control"), _
	Category("QDExtension")> _
	Public Function GetLayoutExtension(ByVal iControl As Control) As QDhLayoutExtension
		' The designer reads through this getter, so reading an extended control stores a new
		' default extension for it.
		Dim vQDhLayoutExtension As QDhLayoutExtension = LayoutExtension(iControl)
		If vQDhLayoutExtension Is Nothing Then
			vQDhLayoutExtension = New QDhLayoutExtension
			LayoutExtension(iControl) = vQDhLayoutExtension
		End If
		Return vQDhLayoutExtension
	End Function

	<System.ComponentModel.EditorBrowsable(EditorBrowsableState.Never)> _
	<Description("Specific layout information for this control"), _
	Category("QDExtension")> _
	Public Sub SetLayoutExtension(ByVal iControl As Control, ByVal iValue As QDhLayoutExtension)
		Me.LayoutExtension(iControl) = iValue
	End Sub
	<EditorBrowsable(EditorBrowsableState.Never)> _
	Public Function ShouldSerializeLayoutExtension(ByVal iControl As Control) As Boolean
		Dim vQDhLayoutExtension As QDhLayoutExtension = LayoutExtension(iControl)
		' A control without an entry falls through and returns False, so it is not serialized.
		If vQDhLayoutExtension IsNot Nothing Then
			Return Not vQDhLayoutExtension.IsEmpty
		End If
	End Function
#End Region

#Region "BN_SetLayoutContainer"
	Public Sub SetLayoutContainer(ByVal iLayoutContainer As ScrollableControl)
		' Assigning a WithEvents field moves the Layout handler from the previous container to the
		' new one.
		pLayoutContainer = iLayoutContainer
		DoLayout()
	End Sub
#End Region
#Region "BN_layout properties - SuppressLayout"
	<Description("Direction to layout contents of the layout panel"), _
		DefaultValue(GetType(QDeLayoutDirection), "None"), _
		NotifyParentProperty(True)> Public Overridable Property LayoutDirection() As QDeLayoutDirection
		Get
			Return mLayoutDirection
		End Get
		Set(ByVal Value As QDeLayoutDirection)
			mLayoutDirection = Value
            DoLayout()
		End Set
	End Property

	<Description("If the items are smaller than this, the control switches automatically to vertical layout"), _
		DefaultValue(cMinItemWidth), _
		NotifyParentProperty(True)> Public Property MinimumItemWidth() As Integer
		Get
			Return mMinItemWidth
		End Get
		Set(ByVal Value As Integer)
			mMinItemWidth = Value
            DoLayout()
		End Set
	End Property

	<Description("Space between rearranged items"), _
		DefaultValue(cItemSpace), _
		NotifyParentProperty(True)> Public Property ItemSpace() As Integer
		Get
			Return mItemSpace
		End Get
		Set(ByVal Value As Integer)
			mItemSpace = Value
            DoLayout()
		End Set
	End Property

	<Description("True if the surrounding container should be resized if the content gets larger than container"), _
		DefaultValue(cResizeContainer), NotifyParentProperty(True)> _
	Public Property ResizeContainer() As Boolean
		Get
			Return mResizeContainer
		End Get
		Set(ByVal Value As Boolean)
			' Unlike the other settings, this does not relayout. The new value applies at the next
			' DoLayout.
			mResizeContainer = Value
		End Set
	End Property

	Private ReadOnly Property ErrorProvider() As ErrorProvider
		Get
            Dim vProvider As ErrorProvider = Nothing
            ' Only QDuPropItemBase containers provide an ErrorProvider. For other containers this
            ' is Nothing, and no width is reserved for error icons.
            If TypeOf pLayoutContainer Is QDuPropItemBase Then
                vProvider = CType(pLayoutContainer, QDuPropItemBase).ErrorProvider
            End If
            Return vProvider
		End Get
	End Property

#End Region

#Region "BN_Events SubLayout"
	Private Sub LayoutHandler(ByVal sender As Object, ByVal e As LayoutEventArgs) Handles pLayoutContainer.Layout
        ' This also fires for Layout events caused by this class resizing controls or the
        ' container. The guard in DoLayout stops that recursion.
        DoLayout()
	End Sub
#End Region

#Region "BN_LayoutControls (functionality to rearrange layout)"
	''' <summary>
	''' returns reference to current layout information
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function LayoutControls() As ArrayList
        Return mLayoutControls
	End Function

	''' <summary>
	''' assembles the layoutcontrols
	''' </summary>
	''' <remarks>
	''' 1. fills all visible controls by using sort index (see MSDN article "Arranging controls at run-time by setting the Index property")
	''' 2. removes all visibly controls with SkipLayout marked LayoutExtension
	'''		SkipLayout is used by the designer in order to suppress sublayout during MoveListControl operations
	''' </remarks>
	Private Sub LayoutControlsGet()
		Dim vLayoutControls As ArrayList = LayoutControls()
		vLayoutControls.Clear()
		' The order follows the container's Controls collection, so the child index decides the
		' arrangement order.
		For Each vControl As Control In pLayoutContainer.Controls
			If vControl.Visible Then vLayoutControls.Add(vControl)
		Next vControl
        Dim vItemEntry As DictionaryEntry
        ' Visible controls whose extension has SkipLayout are left where they are.
        For Each vItemEntry In mLayoutExtension
            If vItemEntry.Value IsNot Nothing Then
                If CType(vItemEntry.Value, QDhLayoutExtension).SkipLayout Then
                    Dim vControl As Control = CType(vItemEntry.Key, Control)
                    If vLayoutControls.Contains(vControl) Then
                        vLayoutControls.Remove(vControl)
                    End If
                End If
            End If
        Next vItemEntry
	End Sub

	''' <summary>
	''' calculates the needed width according to LayoutContainer size, optional extensions
	''' </summary>
	''' <returns>width</returns>
	''' <remarks>
	''' take the client size of the container, substrat border space and ItemSpace
	''' if iCalculateDetail, consider LayoutExtensions too
	''' 
	''' advanced consideration of extended controls:
	'''	+ use available space for constant controls
	'''	+ do not allow widths for other items which are greater then evenly available space
	'''	+ must be calculated in two phases -
	'''		phase 1:		calculate Constants
	'''		phase 2:		restart loop in order to evaluate ItemWidthGet and width for the other controls 
	'''	+ consider itemspace </remarks>
    Private Function ItemWidthGet(Optional ByVal iCalculateDetail As Boolean = False) As Integer

		' start with evenly distributed space (important for performance)
		Dim vClientSizeWidth As Integer = pLayoutContainer.ClientSize.Width
		' With no layout controls the function returns 0, which is below any positive
		' MinimumItemWidth, so DoLayout chooses the vertical branch.
		Dim vLayoutControlCount As Integer = LayoutControls.Count

		' guard division by zero
		If vLayoutControlCount > 0 Then
			' consider container Padding
			With pLayoutContainer
				' Example: client width 400, no dock padding, 3 controls, ItemSpace 5 gives (400 -
				' 2*5) \ 3 = 130 per item.
				vClientSizeWidth -= .DockPadding.Left + .DockPadding.Right
			End With

			' consider Itemspace
			vClientSizeWidth -= (vLayoutControlCount - 1) * ItemSpace

			'evenly distributed space
			ItemWidthGet = vClientSizeWidth \ vLayoutControlCount

			' consideration of Extended layout controls  (Phase 1 determination of Constants)
			If iCalculateDetail Then
				'need to start over counting available space
				Dim vClientWidth As Integer = pLayoutContainer.ClientSize.Width
				' consider container padding
				vClientWidth -= pLayoutContainer.DockPadding.Left + pLayoutContainer.DockPadding.Right

                Dim vControl As Control
                Dim vItemEntry As DictionaryEntry
                For Each vItemEntry In mLayoutExtension
                    If vItemEntry.Value IsNot Nothing Then
                        Dim vQDhLayoutExtension As QDhLayoutExtension = CType(vItemEntry.Value, QDhLayoutExtension)

                        ' Constant-width controls take their current width out of the shared space
                        ' and out of the item count.
                        If vQDhLayoutExtension.ConstantWidth Then
                            vControl = CType(vItemEntry.Key, Control)
                            vClientWidth -= vControl.Width
                            vLayoutControlCount -= 1
                        End If

                        '	+ do not allow widths for other items which are greater then evenly available space
                        If vQDhLayoutExtension.MaximumWidth > ItemWidthGet Then
                            ' An item capped above the even share is charged at its cap and no
                            ' longer counts as an evenly sized item.
                            vClientWidth -= vQDhLayoutExtension.MaximumWidth
                            vLayoutControlCount -= 1
                        End If

                        ' consider sipace
                        vClientWidth -= ItemSpace
                    End If
                Next vItemEntry

                'Phase 2: recalculate truncated available space
                ItemWidthGet = (vClientWidth + ItemSpace) \ vLayoutControlCount
            End If
        End If
	End Function

	''' <summary>
	''' retrieves or create a LayoutExtension
	''' </summary>
	''' <param name="iControl"></param>
	''' <returns></returns>
	''' <remarks>create a new layout extension for a control if not existing</remarks>
	Private Function LayoutExtensionGet(ByVal iControl As Control) As QDhLayoutExtension
		' get (and optionally create) LayoutExtension
		LayoutExtensionGet = LayoutExtension(iControl)
		If LayoutExtensionGet Is Nothing Then LayoutExtensionGet = New QDhLayoutExtension
	End Function

	''' <summary>
	''' check preconditions
	''' </summary>
	''' <returns></returns>
	''' <remarks>prevent layout calculation with not initialized handle</remarks>
	Private Function SuppressLayout() As Boolean
		' Layout waits during BeginInit/EndInit, without a container, and before the container's
		' handle exists.
		Return mSuppressLayout OrElse pLayoutContainer Is Nothing OrElse Not pLayoutContainer.IsHandleCreated
	End Function

#End Region

#Region "BN_DoLayout (the workhorse which does the Layout)"
    Public Sub DoLayout()
        ' A Static local in an instance method is kept per instance. It blocks re-entry while the
        ' resizes below raise Layout again.
        Static sRunning As Boolean
        If sRunning Then Return
        sRunning = True
        If Not SuppressLayout() Then
            LayoutControlsGet()
            ' With LayoutDirection None, nothing is arranged while items fit, and items are
            ' stacked once they would be narrower than MinimumItemWidth. Horizontal also falls
            ' back to stacking when items get too narrow.
            If LayoutDirection = QDeLayoutDirection.Horizontal And ItemWidthGet() >= MinimumItemWidth Then
                DoHorizontalLayout()
            ElseIf LayoutDirection = QDeLayoutDirection.Vertical OrElse ItemWidthGet() < MinimumItemWidth Then
                DoVerticalLayout()
            End If
        End If
        sRunning = False
    End Sub

    Private Function FontOffsetGet() As Integer
        FontOffsetGet = 0
        ' A group box that shows its label shifts the content down by one font height, so the
        ' controls do not cover the caption.
        If TypeOf pLayoutContainer Is QDiGroupBox Then
            With CType(pLayoutContainer, QDiGroupBox)
                If .GroupLabelDisplay Then FontOffsetGet = .Font.Height
            End With
        End If
    End Function

    Private Sub DoHorizontalLayout()
        With pLayoutContainer
            Dim vLayoutControl As Control
            Dim vPreviousLayoutControl As Control = Nothing
            LayoutControls()
            Dim vQDhLayoutExtension As QDhLayoutExtension
            ' Horizontally, the left edge uses DockPadding while the top uses Padding.
            Dim vLeft As Integer = .DockPadding.Left
            '  for horizontal layout DockPadding.Top is not considered, use Padding instead
            Dim vTop As Integer = Me.pLayoutContainer.Padding.Top + FontOffsetGet()
            Dim vItemWidth As Integer = ItemWidthGet()
            Dim vItemHeightMax As Integer = cMinContainerHeight
            For Each vLayoutControl In LayoutControls()
                If vLayoutControl.Visible Or DesignMode Then
                    vQDhLayoutExtension = LayoutExtensionGet(vLayoutControl)
                    ' align top
                    vLayoutControl.Top = vTop

                    'consideration of Extended layout controls  (Phase 2 recalculation with constants result with truncated width)
                    If vQDhLayoutExtension.ConstantWidth Then
                        ' preserve layout controls with constant width, don't readjust again
                        If vPreviousLayoutControl IsNot Nothing Then
                            ' A constant-width control keeps its own Left and Width. The previous
                            ' control is stretched to end one ItemSpace before it, and placement
                            ' continues from its Left.
                            vPreviousLayoutControl.Width = vLayoutControl.Left - vPreviousLayoutControl.Left - ItemSpace
                            vLeft = vLayoutControl.Left
                        End If
                    ElseIf vQDhLayoutExtension.MaximumWidth > 0 Then
                        ' limit the width of controls to Extension.MaximumWidth
                        vLayoutControl.Width = Math.Min(vItemWidth, vQDhLayoutExtension.MaximumWidth)

                        ' readjust truncated controls, keep their own controlsize and adjust the ItemSpace
                        If vPreviousLayoutControl IsNot Nothing AndAlso vItemWidth > vQDhLayoutExtension.MaximumWidth Then
                            ' Example: item width 130 and MaximumWidth 100 move this control 30
                            ' pixels right, and the previous control is widened to take the gap.
                            vLeft += vItemWidth - vQDhLayoutExtension.MaximumWidth
                            vPreviousLayoutControl.Width = vLeft - vPreviousLayoutControl.Left - ItemSpace
                        End If
                    Else
                        ' use evenly spaced width
                        vLayoutControl.Width = vItemWidth
                    End If

                    ' align horizontal
                    vLayoutControl.Left = vLeft
                    'rearrange vLeft
                    vLeft += vLayoutControl.Width + ItemSpace

                    'take care of the vertikal size
                    vItemHeightMax = Math.Max(vItemHeightMax, vLayoutControl.Height)
                    ' Kept so that a later constant or capped control can stretch this one.
                    vPreviousLayoutControl = vLayoutControl
                End If
            Next vLayoutControl

            ' Resize the container only if requested
            If ResizeContainer Then
                ' Only the height changes: the tallest control (at least cMinContainerHeight) plus
                ' top and bottom dock padding plus the group label offset. The width is kept.
                .ClientSize = New Size(.ClientSize.Width, vItemHeightMax + .DockPadding.Top + .DockPadding.Bottom + FontOffsetGet())
                .Refresh()
            End If
        End With
    End Sub

    Private Sub DoVerticalLayout()
        With pLayoutContainer
            Dim vLayoutControl As Control = Nothing
            Dim vPlaceHolderHeight As Integer
            Dim vQDhLayoutExtension As QDhLayoutExtension = Nothing

            ' begin: variables to facilitate wishes for limited vertical size (such a placeholder fills the rest down to the bottom padding border)
            Dim vWidth As Integer
            Dim vLayoutControlCount As Integer
            ' The container is resized only when ResizeContainer is set.
            Dim vClientSizeIsContainerSize As Boolean = ResizeContainer
            Dim vFirstLoop As Boolean = False
            Dim vPlaceHolderH As Integer = -1
            Dim vLayoutControls As Integer
            ' end: variables used there
            Do

                ' get top. Consider Font (Groupbox usage)
                vPlaceHolderHeight = .Padding.Top + FontOffsetGet()
                ' Counts every control, including ones skipped in the loop, so that the last
                ' element can be recognised.
                vLayoutControlCount = 0
                For Each vLayoutControl In LayoutControls()
                    vLayoutControlCount += 1
                    If vLayoutControl.Visible Or DesignMode Then

                        ' get (and optionally create) LayoutExtension
                        vQDhLayoutExtension = LayoutExtensionGet(vLayoutControl)

                        ' align left
                        vLayoutControl.Left = .DockPadding.Left + vQDhLayoutExtension.PaddingLeft

                        ' calculate vWidth and apply
                        vWidth = .ClientSize.Width - .DockPadding.Right - .DockPadding.Left - vQDhLayoutExtension.PaddingLeft - vQDhLayoutExtension.PaddingRight
                        ' The width fills the client area inside the dock padding and the
                        ' extension's PaddingLeft and PaddingRight, capped by MaximumWidth when
                        ' that is positive.
                        If vQDhLayoutExtension.MaximumWidth > 0 Then vWidth = Math.Min(vWidth, vQDhLayoutExtension.MaximumWidth)

                        vLayoutControl.Width = vWidth

                        'consider ErrorProvider
                        If ErrorProvider IsNot Nothing AndAlso ErrorProvider.GetError(vLayoutControl) <> "" Then
                            ' Makes room for the error icon beside a control that currently shows
                            ' an error.
                            vLayoutControl.Width -= 18
                        End If

                        ' Example: Padding.Top 3, two controls of height 20 without extension
                        ' padding, ItemSpace 5 give tops 3 and 28, and an end of 48.
                        vPlaceHolderHeight += vQDhLayoutExtension.PaddingTop
                        ' set vertical layout
                        vLayoutControl.Top = vPlaceHolderHeight

                        If vQDhLayoutExtension.FillVertical Then
                            ' for fill .Top is correct
                        End If
                        vPlaceHolderHeight += vLayoutControl.Height + vQDhLayoutExtension.PaddingBottom

                        ' append ItemSpace if vLayoutControl is not last element
                        If vLayoutControlCount < LayoutControls.Count Then vPlaceHolderHeight += ItemSpace
                    End If
                Next vLayoutControl

                ' limited vertical size extension
                If vFirstLoop AndAlso vPlaceHolderH = -1 Then
                    vPlaceHolderH = (.Height - .Padding.Bottom - vPlaceHolderHeight) \ vLayoutControls
                    If vPlaceHolderH <= 0 Then
                        vFirstLoop = False
                    Else
                        vClientSizeIsContainerSize = False
                    End If
                End If
            Loop While vFirstLoop

            ' Resize the container only if requested
            If vClientSizeIsContainerSize Then
                vPlaceHolderHeight = Math.Max(vPlaceHolderHeight, cMinContainerHeight)
                ' Keeps the width. The height becomes the stacked content, at least
                ' cMinContainerHeight, plus DockPadding.Bottom.
                .ClientSize = New Size(.ClientSize.Width, vPlaceHolderHeight + .DockPadding.Bottom)
                .Refresh()
            End If
        End With
    End Sub
#End Region

#Region "IExtenderProvider"
	''' <summary>
	''' Determines whether this instance can extend the specified extendee.
	''' </summary>
	''' <param name="iExtendee">The extendee.</param>
	''' <returns>
	''' 	<c>true</c> if this instance [can extend] the specified extendee; otherwise, <c>false</c>.
	''' </returns>
	Public Function CanExtend(ByVal iExtendee As Object) As Boolean Implements IExtenderProvider.CanExtend
		CanExtend = False
		If TypeOf iExtendee Is Control Then
			' Only direct children of the current container get the LayoutExtension property, so
			' the container must be set before the designer asks for it.
			If CType(iExtendee, Control).Parent Is pLayoutContainer Then CanExtend = True
		End If
	End Function
#End Region

#Region "ISupportInitialize"
    Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        mSuppressLayout = True
    End Sub

    Public Sub EndInit() Implements ISupportInitialize.EndInit
        ' Only clears the flag. Layout resumes with the next DoLayout call, for example the
        ' container's next Layout event.
        mSuppressLayout = False
    End Sub

#End Region
End Class

''' <summary>
''' TypeConverter to convert between string and QDuLayoutBase
''' </summary>
Friend Class QDhLayoutBaseConverter
    Inherits Syncfusion.ComponentModel.ByteStreamTypeConverter
    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Function CreateInstance(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal propertyValues As System.Collections.IDictionary) As Object
        ' Each setter calls DoLayout, which does nothing here because the new instance has no
        ' container yet.
        Return New QDdLayoutBase With _
        {.LayoutDirection = CType(propertyValues("LayoutDirection"), QDeLayoutDirection), _
        .MinimumItemWidth = CType(propertyValues("MinimumItemWidth"), Integer), _
        .ItemSpace = CType(propertyValues("ItemSpace"), Integer), _
        .ResizeContainer = CType(propertyValues("ResizeContainer"), Boolean)}
    End Function

    Public Overrides Function GetCreateInstanceSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
        Return True
    End Function


    Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
        If sourceType Is GetType(String) Then
            Return True
        End If
        Return MyBase.CanConvertFrom(context, sourceType)
    End Function

    Private Function GetInteger(ByVal iValue As String) As Integer
        ' Reads the number after the first colon. Val returns 0 for text that is not numeric, so
        ' "width:abc" gives 0.
        Return CInt(Val(iValue.Split(New Char() {":"c})(1)))
    End Function
    Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
        'handel string conversion
        If TypeOf value Is String Then
            Dim vValueText As String
            ' Split always returns at least one element. An empty string therefore yields an
            ' instance with all defaults.
            Dim Values As String() = value.ToString.Split(New Char() {";"c})

            If Values.Length > 0 Then
                Dim vLayoutBaseDesignValueAndSerialized As New QDdLayoutBase
                For Each vValueText In Values
                    ' Tokens are matched case-insensitively and by prefix. Unknown tokens are
                    ' ignored, and settings that are not mentioned keep their constructor
                    ' defaults.
                    vValueText = vValueText.Trim.ToLower(If(culture, System.Globalization.CultureInfo.CurrentCulture))
                    Select Case True
                        Case vValueText.StartsWith("horizontal")
                            vLayoutBaseDesignValueAndSerialized.LayoutDirection = QDeLayoutDirection.Horizontal
                        Case vValueText.StartsWith("vertical")
                            vLayoutBaseDesignValueAndSerialized.LayoutDirection = QDeLayoutDirection.Vertical
                        Case vValueText.StartsWith("width")
                            vLayoutBaseDesignValueAndSerialized.MinimumItemWidth = GetInteger(vValueText)
                        Case vValueText.StartsWith("space")
                            vLayoutBaseDesignValueAndSerialized.ItemSpace = GetInteger(vValueText)
                        Case vValueText.StartsWith("noresize")
                            vLayoutBaseDesignValueAndSerialized.ResizeContainer = False
                    End Select
                Next vValueText

                Return vLayoutBaseDesignValueAndSerialized
            End If
        End If
        Return MyBase.ConvertFrom(context, culture, value)
    End Function

    Public Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, ByVal destinationType As Type) As Boolean
        If destinationType Is GetType(InstanceDescriptor) Then
            Return True
        End If
        Return MyBase.CanConvertTo(context, destinationType)
    End Function

    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
        Dim isInstanceDescriptor As Boolean = (destinationType Is GetType(InstanceDescriptor))
        Dim isLayoutBase As Boolean = TypeOf value Is QDdLayoutBase

        If isInstanceDescriptor AndAlso isLayoutBase Then
            Dim lb As QDdLayoutBase = DirectCast(value, QDdLayoutBase)
            ' You need a constructor that accepts the initialization data
            ' as arguments
            Dim types As Type() = New Type() {GetType(QDeLayoutDirection), GetType(Integer), GetType(Integer), GetType(Boolean)}

            ' Get the constructor
            Dim constructor As System.Reflection.ConstructorInfo = GetType(QDdLayoutBase).GetConstructor(types)

            ' Return an instance descriptor
            If constructor IsNot Nothing Then
                Dim args As Object() = New Object() {lb.LayoutDirection, _
                    lb.MinimumItemWidth, lb.ItemSpace, lb.ResizeContainer}
                Return New InstanceDescriptor(constructor, args)
            End If
        End If

        ' other string (most cases)
        If (destinationType Is GetType(String) AndAlso TypeOf value Is QDdLayoutBase) Then
            Dim lb As QDdLayoutBase = DirectCast(value, QDdLayoutBase)
            Dim vDescriptors As PropertyDescriptorCollection = TypeDescriptor.GetProperties(lb)
            Dim vItems As String = ""
            ' LayoutDirection
            Dim vPropertyDescriptor As PropertyDescriptor = vDescriptors.Find("LayoutDirection", True)
            If vPropertyDescriptor.ShouldSerializeValue(lb) Then
                vItems = lb.LayoutDirection.ToString & "; "
            End If
            ' MinimumItemWidth
            vPropertyDescriptor = vDescriptors.Find("MinimumItemWidth", True)
            If vPropertyDescriptor.ShouldSerializeValue(lb) Then
                vItems &= "Width:" & lb.MinimumItemWidth.ToString & "; "
            End If
            ' ItemSpace
            vPropertyDescriptor = vDescriptors.Find("ItemSpace", True)
            If vPropertyDescriptor.ShouldSerializeValue(lb) Then
                vItems &= "Space:" & lb.ItemSpace.ToString & "; "
            End If
            ' ResizeContainer
            vPropertyDescriptor = vDescriptors.Find("ResizeContainer", True)
            ' ResizeContainer defaults to True, so only the False case is written, as a bare
            ' "NoResize" token.
            If Not lb.ResizeContainer AndAlso vPropertyDescriptor.ShouldSerializeValue(lb) Then
                vItems &= "NoResize"
            End If

            Return vItems
        End If
        ' Always call the base to give the default converter a chance to
        ' convert what we didn't do here to the destination type

        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function
End Class

''' <summary>
''' Uses ComponentConverter instead of the string converter of the base class.
''' </summary>
<TypeConverter(GetType(ComponentConverter))> _
Friend Class QDdLayoutProperty
	Inherits QDdLayoutBase

#Region " Component Designer generated code "

	'Required by the Component Designer 
	Private components As System.ComponentModel.IContainer


	Public Sub New(ByVal Container As System.ComponentModel.IContainer)
		MyClass.New()

		'Required for Windows.Forms Class Composition Designer support 
		Container.Add(Me)
	End Sub

	Public Sub New()
		MyBase.New()

		'This call is required by the Component Designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call
		OnNew()
	End Sub

	'Component overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		components = New System.ComponentModel.Container
	End Sub

#End Region

	Private Sub OnNew()
        ' Sets the default that matches the DefaultValue "Horizontal" below. Both must change
        ' together, or Horizontal gets serialized as a change.
        MyBase.LayoutDirection = QDeLayoutDirection.Horizontal
    End Sub

	<Description("The panel on which layout is performed")> Public Property LayoutContainer() As ScrollableControl
		Get
			Return pLayoutContainer
		End Get
		Set(ByVal Value As ScrollableControl)
			SetLayoutContainer(Value)
		End Set
	End Property

	''' <summary>
	''' Overridden only to give a different DefaultValue. The setter still relayouts through the
	''' base property.
	''' </summary>
	<DefaultValue(GetType(QDeLayoutDirection), "Horizontal")> Public Overrides Property LayoutDirection() As QDeLayoutDirection
		Get
			Return MyBase.LayoutDirection
		End Get
		Set(ByVal Value As QDeLayoutDirection)
			MyBase.LayoutDirection = Value
		End Set
	End Property
End Class
