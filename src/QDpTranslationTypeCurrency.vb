' Holds the currency conversion type of an element and forwards its target currency to a companion
' property. When a new conversion-type value is assigned through pValue, the setter loads the
' value's target-currency details if needed, writes the target currency into the companion and
' caches three flags. The public flag properties read from the default value while the property is
' at its default, and from the cached flags otherwise. AbapValue builds a value from a plain code
' through QDgGlobal and routes it through the same setter.
Imports BEx = com.sap.ip.bi.xml.generated
Imports BExIL = com.sap.ip.bi.xml.informationloader.generated

''' -----------------------------------------------------------------------------
''' Project	 : com.sap.bi.et.QueryDesigner
''' Class	 : QDpTranslationTypeCurrency
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' 
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Friend Class QDpTranslationTypeCurrency

    Inherits QDpNamedObject

    Implements IQDPropertyPrio

    Private Const cPropertyName As String = "ConversionTypeCurrency"
    Public Const Nil As String = ""

#Region "Members"

    ''' <summary>
    ''' Companion property that receives the target currency. Only the two-argument constructor sets
    ''' it; while it is Nothing, the setter caches nothing and the flags stay False.
    ''' </summary>
    Private mTargetCurrency As QDpNamedObject = Nothing

    ''' <summary>
    ''' Flags copied from the last conversion-type value assigned. A Nothing value or a value of
    ''' another type does not reset them, so they keep their previous state.
    ''' </summary>
    Private mProvidesTargetCurrency As Boolean = False
    Private mTargetCurrencyFromInfoObject As Boolean = False
    Private mTargetCurrencyFromVariable As Boolean = False

#End Region

#Region "Construction"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iTargetCurrency As QDpNamedObject)
        MyBase.New(iOwner, cPropertyName)

        mTargetCurrency = iTargetCurrency
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

#End Region

#Region "Write Operations"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Property read and write access
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Protected Overrides Property pValue() As Object
        Get
            Return MyBase.pValue
        End Get
        Set(value As Object)
            If Not value Is Nothing Then
                ' Compares by reference with the value the getter currently returns. Reassigning
                ' the same instance skips the refresh and only reaches the base setter.
                If value IsNot Me.pValue Then
                    Dim vTempValue As QDbValueTranslationTypeCurrency = Nothing

                    If Not mTargetCurrency Is Nothing Then
                        If TypeOf (value) Is QDbValueTranslationTypeCurrency Then
                            vTempValue = value
                            ' Init is called only while TargetCurrencyLoaded is False, so the
                            ' details are loaded before TargetCurrency and the flags are read.
                            If vTempValue.TargetCurrencyLoaded = False Then
                                vTempValue.Init()
                            End If
                            ' The companion is updated before the base value is stored, so it
                            ' already holds the new target currency when the base setter runs.
                            mTargetCurrency.Value = vTempValue.TargetCurrency

                            mProvidesTargetCurrency = vTempValue.ProvidesTargetCurrency
                            mTargetCurrencyFromInfoObject = vTempValue.TargetCurrencyFromInfoObject
                            mTargetCurrencyFromVariable = vTempValue.TargetCurrencyFromVariable
                        End If
                    End If
                End If
            End If

            MyBase.pValue = value
        End Set
    End Property

#End Region 'Write operations

#Region "interface  getter/setter"
#Region "publicProperty"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Property provide target currency
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public ReadOnly Property ProvidesTargetCurrency() As Boolean
        Get
            ' While IsDefault is True and the default value is a currency conversion type, the
            ' answer comes from that default. Otherwise the flag cached at the last assignment is
            ' returned. Example: a property at its default reports the default's flag even while
            ' the cached field is still False.
            Dim iDefault As IQDNamedObject = ValueDefault()
            If TypeOf (iDefault) Is QDbValueTranslationTypeCurrency AndAlso IsDefault = True Then
                Return CType(iDefault, QDbValueTranslationTypeCurrency).ProvidesTargetCurrency
            Else
                Return mProvidesTargetCurrency
            End If
        End Get
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Property target time reference derives from an info object
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public ReadOnly Property TargetCurrencyFromInfoObject() As Boolean
        Get
            ' Same default-first rule as ProvidesTargetCurrency, applied to the info-object flag.
            Dim iDefault As IQDNamedObject = ValueDefault()
            If TypeOf (iDefault) Is QDbValueTranslationTypeCurrency AndAlso IsDefault = True Then
                Return CType(iDefault, QDbValueTranslationTypeCurrency).TargetCurrencyFromInfoObject
            Else
                Return mTargetCurrencyFromInfoObject
            End If
        End Get
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Property the target time reference derives from a variable
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public ReadOnly Property TargetCurrencyFromVariable() As Boolean
        Get
            ' Same default-first rule, applied to the variable flag.
            Dim iDefault As IQDNamedObject = ValueDefault()
            If TypeOf (iDefault) Is QDbValueTranslationTypeCurrency AndAlso IsDefault = True Then
                Return CType(iDefault, QDbValueTranslationTypeCurrency).TargetCurrencyFromVariable
            Else
                Return mTargetCurrencyFromVariable
            End If
        End Get
    End Property

#End Region

#End Region

#Region "QDIPropertyPriorityList"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Property the priority of this property in pack area
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    ReadOnly Property PrioIndex() As Integer Implements IQDPropertyPrio.PrioIndex
        Get
            ' Fixed priority index for this property; the unit conversion type property in this
            ' document returns 11.
            Return 3
        End Get
    End Property

    ''' <summary>
    ''' Returns the owner only when it is a QDbElement, and Nothing otherwise.
    ''' </summary>
    ReadOnly Property Element() As QDbElement Implements IQDPropertyPrio.Element
        Get
            Dim iReturn As QDbElement = Nothing
            If TypeOf pOwner Is QDbElement Then
                iReturn = pOwner
            End If
            Return iReturn
        End Get
    End Property

    Property AbapValue() As String
        Get
            ' Reads the code back from the stored value through QDgGlobal.GetValue.
            Return QDgGlobal.GetValue(pValue)
        End Get
        Set(Value As String)
            ' Goes through the setter above, so the target currency and cached flags are
            ' updated from this value.
            pValue = QDgGlobal.CreateValue(QDeLowHighFlag.Value, Value, QDmMetaBase.MetaTranslationTypeCurrency)
        End Set
    End Property

#End Region

End Class
