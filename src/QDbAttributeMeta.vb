' Holds the metadata of one attribute of a characteristic, and adds itself to that
' characteristic's attribute list as soon as it is constructed. Create looks the attribute up by
' name on the characteristic and builds a new one only when it is missing. FromTable fills the
' fields from an RSZ_X_ATTRIBUTES record. The read-only properties then derive their values from
' those fields: the default text presentation comes from the three text flags, and the numeric
' check uses the raw type codes that FromTable keeps.
#Region "Using"
#End Region

Friend Class QDbAttributeMeta
	Inherits QDbValue

#Region "private and protected fields (pxxxx)"
#End Region

#Region "Public and Protected Fields"
	''' <summary>
	''' Raw attribute type and key-figure type codes, copied from the record without conversion.
	''' </summary>
	Protected pAttributeType As String
	Protected pKeyfigureType As String
	Protected pBaseInfoObject As QDbCharacteristic
	''' <summary>
	''' Field initializers run in declaration order, so this instance exists before the next line
	''' hands it to the text presentation; swapping the two declarations would pass Nothing.
	''' </summary>
	Protected mValuePresentation As QDpValuePresentation = New QDpValuePresentation(Me)
	Protected mValuePresentationText As QDpValuePresentationText = New QDpValuePresentationText(Me, mValuePresentation)
	Protected pInternalAbapType As QDeInternalAbapType
	Protected pInfoObjectType As QDeInfoObjectType
	Protected pLongTextExist, pMidTextExist, pShortTextExist As Boolean
#End Region

#Region "Constant"
	Private Const gcDataQuantity As String = "QUAN"
	Private Const gcDataAmount As String = "CURR"
	Private Const gcDataDate As String = "DATS"
	Private Const gcDataTime As String = "TIMS"
	Private Const gcDataNumber As String = "DEC"
	Private Const gcDataInteger As String = "INT4"
	Private Const gcDataNumchar As String = "NUMC"

	Private Const gcKYFQuantity As String = "QUA"
	Private Const gcKYFAmount As String = "AMO"
	Private Const gcKYFDate As String = "DAT"
	Private Const gcKYFTime As String = "TIM"
	Private Const gcKYFNumber As String = "NUM"
	Private Const gcKYFInteger As String = "INT"

#End Region

#Region "Init"
	''' <summary>
	''' Each constructor calls this after the base constructor. The new object is therefore in the
	''' characteristic's attribute list at once, which is what lets a later Create with the same
	''' names find it.
	''' </summary>
	Private Sub Init(ByVal iCharacteristic As QDbCharacteristic)
		pIconId = QDgConstants.IconId.Attribute

		' Hier wird ein Objekt in die entsprechenden Listen aufgenommen.
		iCharacteristic.AttributeAdd(Me)
	End Sub

	Public Sub New(ByVal iCharacteristic As QDbCharacteristic, ByVal iName As String)
		MyBase.New(iCharacteristic, iName)
		Init(iCharacteristic)
	End Sub

	Public Sub New(ByVal iCharacteristic As QDbCharacteristic, ByVal iName As String, ByVal iText As String)
		MyBase.New(iCharacteristic, iName, iText)
		Init(iCharacteristic)
	End Sub

	''' <summary>
	''' Returns the existing attribute when the characteristic's Attributes already holds the name,
	''' and builds one otherwise. The text is written only when it is non-empty, so Create("C","A")
	''' followed by Create("C","A","Sales") yields one object whose text is "Sales", and an empty
	''' text never clears an existing one.
	''' </summary>
	Public Shared Function Create(ByVal iCharacteristicName As String, ByVal iAttributeName As String, Optional ByVal iAttributeText As String = "") As QDbAttributeMeta
		Dim lIobj As QDbCharacteristic
		Dim lAttr As QDbAttributeMeta

		lIobj = QDbCharacteristic.Create(iCharacteristicName)
		If Not lIobj.Attributes.Contains(iAttributeName) Then
			lAttr = New QDbAttributeMeta(lIobj, iAttributeName)
		Else
			lAttr = lIobj.Attributes(iAttributeName)
		End If
		If (iAttributeText <> "") Then
			lAttr.Text.Value = iAttributeText
		End If
		Return lAttr
	End Function

#End Region

#Region "Properties (default Access)"
	''' <summary>
	''' A Nil type, which is what an attribute has before FromTable sets a type, is reported as
	''' Attribute.
	''' </summary>
	Public ReadOnly Property InfoObjectType As QDeInfoObjectType
		Get
			If pInfoObjectType = QDeInfoObjectType.Nil Then
				Return QDeInfoObjectType.Attribute
			Else
				Return pInfoObjectType
			End If
		End Get
	End Property

	Public ReadOnly Property LongTextExist() As Boolean
		Get
			Return pLongTextExist
		End Get
	End Property

	Public ReadOnly Property MediumTextExist() As Boolean
		Get
			Return pMidTextExist
		End Get
	End Property

	Public ReadOnly Property ShortTextExist() As Boolean
		Get
			Return pShortTextExist
		End Get
	End Property

	Public ReadOnly Property ValuePresentation() As QDpValuePresentation
		Get
			Return mValuePresentation
		End Get
	End Property

	''' <summary>
	''' When the text presentation is still default, this getter writes a value into it on read,
	''' chosen by priority: long text first, then medium, then short. Long false, medium true and
	''' short true gives "1". With no flag set, the object stays default.
	''' </summary>
	Public ReadOnly Property ValuePresentationText() As QDpValuePresentationText
		Get
			If mValuePresentationText.IsDefault Then
				If LongTextExist Then
					mValuePresentationText.Value = "2"
				ElseIf MediumTextExist Then
					mValuePresentationText.Value = "1"
				ElseIf ShortTextExist Then
					mValuePresentationText.Value = "0"
				End If
			End If
			Return mValuePresentationText
		End Get
	End Property

	Public ReadOnly Property IsNumeric() As Boolean
		Get
			Dim lIsNumeric As Boolean
			lIsNumeric = False
			' True when either the data type code or the key-figure code matches one of the
			' constants. The NUMC data type has no key-figure counterpart. Before FromTable runs,
			' both codes are "", so the result is False.
			If mDATATP = gcDataQuantity OrElse mKYFTP = gcKYFQuantity OrElse _
			    mDATATP = gcDataAmount OrElse mKYFTP = gcKYFAmount OrElse _
			    mDATATP = gcDataDate OrElse mKYFTP = gcKYFDate OrElse _
			    mDATATP = gcDataTime OrElse mKYFTP = gcKYFTime OrElse _
			    mDATATP = gcDataNumber OrElse mKYFTP = gcKYFNumber OrElse _
			    mDATATP = gcDataInteger OrElse mKYFTP = gcKYFInteger OrElse _
			    mDATATP = gcDataNumchar Then
				lIsNumeric = True
			End If
			Return lIsNumeric
		End Get
	End Property

	''' <summary>
	''' Unconverted DATATP and KYFTP strings, kept only so IsNumeric can compare them with the
	''' constants.
	''' </summary>
	Dim mDATATP As String = ""
	Dim mKYFTP As String = ""

#End Region

#Region "Methods Default Access"
	Friend Overloads Sub FromTable(ByVal isAttribute As Communication.RZX0.RSZ_X_ATTRIBUTES)

		Name = isAttribute.ATTRINM
		Text.Value = isAttribute.TXTLG
		pAttributeType = isAttribute.ATTRITP
		pKeyfigureType = isAttribute.KYFTP
		' The base info object is resolved through the global info-object lookup by its name.
		pBaseInfoObject = QDgGlobal.InfoObjects(isAttribute.CHABASNM)

		' Both presentation objects receive the same CHAPRSNT value.
		mValuePresentation.AbapValue = isAttribute.CHAPRSNT
		mValuePresentationText.AbapValue = isAttribute.CHAPRSNT

		pInternalAbapType = QDgEnum.ToInternalAbapType(isAttribute.DATATP)
		pInfoObjectType = QDgEnum.ToInfoObjectType(isAttribute.IOBJTP)

		pLongTextExist = QDgEnum.ToBoolean(isAttribute.TXTLGFL)
		pMidTextExist = QDgEnum.ToBoolean(isAttribute.TXTMDFL)
		pShortTextExist = QDgEnum.ToBoolean(isAttribute.TXTSHFL)

		mDATATP = isAttribute.DATATP
		mKYFTP = isAttribute.KYFTP
	End Sub

	Public Overrides Sub DebugProtocol(ByVal cProtocol As IQDProtocolOutput)
		cProtocol.WriteLine("ATR: Name {0}, Text {1}", Name, Text.Value)
	End Sub

	Default Public Overrides ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
		Get
			' Only the object-name description is specific to attributes; every other type is
			' resolved by the base class.
			Select Case iDescriptionType
				Case QDeDescriptionType.ObjectName
					Return QDgGlobal.TextPool("177", "Attribute")
				Case Else
					Return MyBase.Description(iDescriptionType)
			End Select
		End Get
	End Property

	Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext, ByRef cResult As QDeCommandAllowed)
		Select Case iCommand.Name
			Case "Cut"
				QDgGlobal.ToCommandAllowed(False, cResult)
			Case "Copy"
				QDgGlobal.ToCommandAllowed(True, cResult)
		End Select
		' Runs after the Cut and Copy decisions, so the base implementation can still change
		' cResult.
		MyBase.CommandAllowed(iCommand, iCommandContext, cResult)
	End Sub
#End Region

#Region "Methods Private Access"
#End Region
End Class
