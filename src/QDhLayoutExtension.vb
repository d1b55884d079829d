' Holds per-control layout hints (a skip flag, a maximum width, four paddings, a constant-width
' flag and a vertical-fill flag) and tells listeners about every real change through
' PropertyChanged. The attached QDhLayoutExtensionConverter gives the designer three ways to
' handle an instance. It can persist the instance as a call to the eight-argument constructor,
' rebuild it from a dictionary of edited sub-property values, or show it as a short text summary.
' That summary lists only the properties whose values differ from their DefaultValue attributes.
Option Explicit On 
Option Strict On

Imports System.ComponentModel
Imports System.ComponentModel.Design.Serialization
Imports System.Globalization
Imports Syncfusion.ComponentModel

''' <summary>
''' The TypeConverter attribute makes the designer and property grid route all conversion and
''' re-creation of this type through QDhLayoutExtensionConverter.
''' </summary>
<Serializable()> _
<TypeConverter(GetType(QDhLayoutExtensionConverter))> _
Friend Class QDhLayoutExtension
#Region "Variables"
	''' <summary>
	''' The DefaultValue attributes are not only documentation: ConvertTo's text summary uses
	''' ShouldSerializeValue, which compares against them. Changing a default here changes which
	''' parts appear in that summary.
	''' </summary>
	<DefaultValue(False), Description("This control is not affected by layout engine")> _
	Public Property SkipLayout() As Boolean
		Get
			Return mSkipLayout
		End Get
		Set(ByVal Value As Boolean)
			' Comparing before assigning means assigning the same value raises no PropertyChanged,
			' so each event marks an actual change.
			If (mSkipLayout <> Value) Then
				mSkipLayout = Value
				OnPropertyChanged("SkipLayout")
			End If
		End Set
	End Property 'SkipLayout
	Private mSkipLayout As Boolean = False

	''' <summary>
	''' The setter does no range check, so negative values are stored as given.
	''' </summary>
	<DefaultValue(0), Description("Specifies the maximum with of the control, 0 means unlimited width")> _
	Public Property MaximumWidth() As Integer
		Get
			Return mMaximumWidth
		End Get
		Set(ByVal Value As Integer)
			If (mMaximumWidth <> Value) Then
				mMaximumWidth = Value
				OnPropertyChanged("MaximumWidth")
			End If
		End Set
	End Property 'MaximumWidth
	Private mMaximumWidth As Integer = 0

	<DefaultValue(0), Description("Adds some space to the left position of the control during layout")> _
	Public Property PaddingLeft() As Integer
		Get
			Return mPaddingLeft
		End Get
		Set(ByVal Value As Integer)
			If (mPaddingLeft <> Value) Then
				mPaddingLeft = Value
				OnPropertyChanged("PaddingLeft")
			End If
		End Set
	End Property 'PaddingLeft
	Private mPaddingLeft As Integer = 0

	<DefaultValue(0), Description("Adds some space to the right position of the control during layout")> _
	Public Property PaddingRight() As Integer
		Get
			Return mPaddingRight
		End Get
		Set(ByVal Value As Integer)
			If (mPaddingRight <> Value) Then
				mPaddingRight = Value
				OnPropertyChanged("PaddingRight")
			End If
		End Set
	End Property 'PaddingRight
	Private mPaddingRight As Integer = 0

	<DefaultValue(0), Description("Adds some space to the top position of the control during layout")> _
	Public Property PaddingTop() As Integer
		Get
			Return mPaddingTop
		End Get
		Set(ByVal Value As Integer)
			If (mPaddingTop <> Value) Then
				mPaddingTop = Value
				OnPropertyChanged("PaddingTop")
			End If
		End Set
	End Property 'PaddingTop
	Private mPaddingTop As Integer = 0

	<DefaultValue(0), Description("Adds some space to the bottom position of the control during layout")> _
	Public Property PaddingBottom() As Integer
		Get
			Return mPaddingBottom
		End Get
		Set(ByVal Value As Integer)
			If (mPaddingBottom <> Value) Then
				mPaddingBottom = Value
				OnPropertyChanged("PaddingBottom")
			End If
		End Set
	End Property 'PaddingBottom
	Private mPaddingBottom As Integer = 0

	<DefaultValue(False), Description("The control width is not affected by layout engine")> _
	Public Property ConstantWidth() As Boolean
		Get
			Return mConstantWidth
		End Get
		Set(ByVal Value As Boolean)
			If (mConstantWidth <> Value) Then
				mConstantWidth = Value
				OnPropertyChanged("ConstantWidth")
			End If
		End Set
	End Property 'ConstantWidth
	Private mConstantWidth As Boolean = False

	<DefaultValue(False), Description("The control width is not affected by layout engine")> _
	Public Property FillVertical() As Boolean
		Get
			Return mFillVertical
		End Get
		Set(ByVal Value As Boolean)
			If mFillVertical <> Value Then
				mFillVertical = Value
				OnPropertyChanged("FillVertical")
			End If
		End Set
	End Property 'FillVertical
	Private mFillVertical As Boolean = False
#End Region

#Region "Constructors & Destructors"
	''' <summary>
	''' CreateInstance uses this constructor through an object initializer. The setters raise
	''' PropertyChanged there, but no handler can be attached yet, so nothing is notified.
	''' </summary>
	Public Sub New()
	End Sub 'New

	''' <summary>
	''' Forwards to the full overload with FillVertical set to False.
	''' </summary>
	Public Sub New(ByVal iSkipLayout As Boolean, ByVal iMaximumWidth As Integer, ByVal iPaddingLeft As Integer, ByVal iPaddingRight As Integer, ByVal iPaddingTop As Integer, ByVal iPaddingBottom As Integer, ByVal iConstantWidth As Boolean)
		Me.New(iSkipLayout, iMaximumWidth, iPaddingLeft, iPaddingRight, iPaddingTop, iPaddingBottom, iConstantWidth, False)
	End Sub 'New
	''' <summary>
	''' Assigns the fields directly instead of going through the properties, so construction raises
	''' no PropertyChanged. ConvertTo finds this exact signature by reflection. Reordering or
	''' retyping its parameters makes that lookup return Nothing and stops designer code generation
	''' for this type.
	''' </summary>
	Public Sub New(ByVal iSkipLayout As Boolean, ByVal iMaximumWidth As Integer, ByVal iPaddingLeft As Integer, ByVal iPaddingRight As Integer, ByVal iPaddingTop As Integer, ByVal iPaddingBottom As Integer, ByVal iConstantWidth As Boolean, ByVal iFillVertical As Boolean)
		mSkipLayout = iSkipLayout
		mMaximumWidth = iMaximumWidth
		mPaddingLeft = iPaddingLeft
		mPaddingRight = iPaddingRight
		mPaddingTop = iPaddingTop
		mPaddingBottom = iPaddingBottom
		mConstantWidth = iConstantWidth
		mFillVertical = iFillVertical
	End Sub 'New
#End Region

#Region "Methods"
#Region "Static"
	''' <summary>
	''' Every value matches the DefaultValue attributes, so Default.IsEmpty() returns True. Being a
	''' shared, publicly writable field, it is one instance seen by all callers.
	''' </summary>
	Public Shared [Default] As QDhLayoutExtension = _
		New QDhLayoutExtension(False, 0, 0, 0, 0, 0, False, False)
#End Region

#Region "Public"
	Public Event PropertyChanged(ByVal iSource As Object, ByVal iName As String)

	''' <summary>
	''' True only when all eight properties hold their defaults. For example, PaddingLeft = 3 with
	''' everything else at default gives False.
	''' </summary>
	Public Function IsEmpty() As Boolean
		Return SkipLayout = False AndAlso MaximumWidth = 0 AndAlso PaddingLeft = 0 AndAlso PaddingRight = 0 AndAlso PaddingTop = 0 AndAlso PaddingBottom = 0 AndAlso ConstantWidth = False AndAlso FillVertical = False
	End Function 'IsEmpty
#End Region

#Region "Friend"
#End Region

#Region "Private"
	''' <summary>
	''' Passes the property name as a plain string, so it must match the property's real name for
	''' listeners that look the property up by name.
	''' </summary>
	Protected Sub OnPropertyChanged(ByVal iName As String)
		RaiseEvent PropertyChanged(Me, iName)
	End Sub 'OnPropertyChanged
#End Region
#End Region
End Class 'QDhLayoutExtension

Friend Class QDhLayoutExtensionConverter
	Inherits ByteStreamTypeConverter

	Public Sub New()
	End Sub 'New

	''' <summary>
	''' Called after a sub-property is edited in the property grid, with the current values keyed by
	''' property name. A missing key yields Nothing, which CBool and CInt turn into False and 0, so
	''' that property falls back to its default.
	''' </summary>
	Public Overrides Function CreateInstance(ByVal context As ITypeDescriptorContext, ByVal propertyValues As IDictionary) As Object
		' Returns the object to save 
		Return New QDhLayoutExtension With _
		{ _
			.SkipLayout = CBool(propertyValues.Item("SkipLayout")), _
			.MaximumWidth = CInt(propertyValues.Item("MaximumWidth")), _
			.PaddingLeft = CInt(propertyValues.Item("PaddingLeft")), _
			.PaddingRight = CInt(propertyValues.Item("PaddingRight")), _
			.PaddingTop = CInt(propertyValues.Item("PaddingTop")), _
			.PaddingBottom = CInt(propertyValues.Item("PaddingBottom")), _
			.ConstantWidth = CBool(propertyValues.Item("ConstantWidth")), _
			.FillVertical = CBool(propertyValues.Item("FillVertical")) _
		}
	End Function 'CreateInstance

	''' <summary>
	''' Returning True makes the property grid rebuild the whole object through CreateInstance
	''' rather than set sub-properties on the existing instance.
	''' </summary>
	Public Overrides Function GetCreateInstanceSupported(ByVal context As ITypeDescriptorContext) As Boolean
		' Specify that we do have something that knows how to 
		Return True
	End Function 'GetCreateInstanceSupported

	''' <summary>
	''' Advertising InstanceDescriptor lets the designer serializer emit a constructor call for this
	''' type.
	''' </summary>
	Public Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, ByVal destinationType As Type) As Boolean
		If destinationType Is GetType(InstanceDescriptor) Then
			Return True
		End If
		Return MyBase.CanConvertTo(context, destinationType)
	End Function 'CanConvertTo

	Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
		Dim isInstanceDescriptor As Boolean = destinationType Is GetType(InstanceDescriptor)
		Dim isEditorLayoutControlsCollection As Boolean = TypeOf value Is QDhLayoutExtension
		' Both checks are needed, because a request for InstanceDescriptor with any other value
		' type is left to the later branches.
		If isInstanceDescriptor AndAlso isEditorLayoutControlsCollection Then
			Dim __layoutExtension As QDhLayoutExtension = CType(value, QDhLayoutExtension)

			' Obtain the ConstructorInfo object needed to name the constructor 
			Dim argTypes(7) As Type
			Dim args(7) As Object
			argTypes(0) = GetType(Boolean)
			argTypes(1) = GetType(Integer)
			argTypes(2) = GetType(Integer)
			argTypes(3) = GetType(Integer)
			argTypes(4) = GetType(Integer)
			argTypes(5) = GetType(Integer)
			argTypes(6) = GetType(Boolean)
			argTypes(7) = GetType(Boolean)

			' The argTypes order must mirror the eight-argument constructor exactly: Boolean, five
			' Integers, then two Booleans.
			Dim constructorInfo As Reflection.ConstructorInfo = GetType(QDhLayoutExtension).GetConstructor(argTypes)

			' If no matching constructor exists, execution falls through to the string and
			' base-class branches instead of failing here.
			If Not constructorInfo Is Nothing Then
				args(0) = __layoutExtension.SkipLayout
				args(1) = __layoutExtension.MaximumWidth
				args(2) = __layoutExtension.PaddingLeft
				args(3) = __layoutExtension.PaddingRight
				args(4) = __layoutExtension.PaddingTop
				args(5) = __layoutExtension.PaddingBottom
				args(6) = __layoutExtension.ConstantWidth
				args(7) = __layoutExtension.FillVertical

				Return New InstanceDescriptor(constructorInfo, args)
			End If
		End If

		' Build string version 
		If (destinationType Is GetType(String)) AndAlso (TypeOf value Is QDhLayoutExtension) Then
			Dim layoutExtension As QDhLayoutExtension = CType(value, QDhLayoutExtension)
			' The properties are read through TypeDescriptor so that ShouldSerializeValue can
			' compare each value with its DefaultValue attribute.
			Dim properties As PropertyDescriptorCollection = TypeDescriptor.GetProperties(layoutExtension)
			Dim myConverted As String = ""

			' Every included part ends with "; ". SkipLayout = True, PaddingLeft = 4 and
			' FillVertical = True give "Skip; L:4; Fill; ", while an all-default instance gives an
			' empty string.
			If properties.Find("SkipLayout", True).ShouldSerializeValue(layoutExtension) Then
				myConverted &= "Skip; "
			End If

			If properties.Find("MaximumWidth", True).ShouldSerializeValue(layoutExtension) Then
				' Numbers are formatted with the thread's current culture; the culture parameter
				' is not used here.
				myConverted &= "Max:" & layoutExtension.MaximumWidth.ToString & "; "
			End If

			If properties.Find("PaddingLeft", True).ShouldSerializeValue(layoutExtension) Then
				myConverted &= "L:" & layoutExtension.PaddingLeft.ToString & "; "
			End If

			If properties.Find("PaddingRight", True).ShouldSerializeValue(layoutExtension) Then
				myConverted &= "R:" & layoutExtension.PaddingRight.ToString & "; "
			End If

			If properties.Find("PaddingTop", True).ShouldSerializeValue(layoutExtension) Then
				myConverted &= "T:" & layoutExtension.PaddingTop.ToString & "; "
			End If

			If properties.Find("PaddingBottom", True).ShouldSerializeValue(layoutExtension) Then
				myConverted &= "B:" & layoutExtension.PaddingBottom.ToString & "; "
			End If

			If properties.Find("ConstantWidth", True).ShouldSerializeValue(layoutExtension) Then
				myConverted &= "Width; "
			End If

			If properties.Find("FillVertical", True).ShouldSerializeValue(layoutExtension) Then
				myConverted &= "Fill; "
			End If

			Return myConverted
		End If

		' Call the base class 
		Return MyBase.ConvertTo(context, culture, value, destinationType)
	End Function 'ConvertTo

End Class 'QDhLayoutExtensionConverter
