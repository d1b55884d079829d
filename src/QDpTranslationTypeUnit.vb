' Holds the unit conversion type of an element and passes its target unit on to a companion
' property. Assigning a new unit conversion-type value through pValue loads its target-unit
' details when needed, writes the target unit into the companion and caches three flags. The
' read-only flag properties prefer the default value while the property is at its default.
' AbapValue builds the value from a plain code through QDgGlobal and sends it through that setter,
' while PrioIndex and Element serve IQDPropertyPrio. The structure matches the currency conversion
' type property in this document, with unit types in place of currency types.
Imports BEx = com.sap.ip.bi.xml.generated
Imports BExIL = com.sap.ip.bi.xml.informationloader.generated

''' -----------------------------------------------------------------------------
''' Project	 : com.sap.bi.et.QueryDesigner
''' Class	 : QDpTranslationTypeUnit
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' 
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Friend Class QDpTranslationTypeUnit

    Inherits QDpNamedObject

    Implements IQDPropertyPrio

    Private Const cPropertyName As String = "ConversionTypeUnit"
    Public Const Nil As String = ""

#Region "Members"

    ''' <summary>
    ''' Set only by the constructor that takes a target-unit property. Without it, the setter never
    ''' copies the target unit or the flags, which then stay False.
    ''' </summary>
    Private mTargetUnit As QDpNamedObject = Nothing

    ''' <summary>
    ''' Cached from the most recent unit conversion-type value. A Nothing value or a value of
    ''' another type leaves them unchanged.
    ''' </summary>
    Private mProvidesTargetUnit As Boolean = False
    Private mTargetUnitFromInfoObject As Boolean = False
    Private mTargetUnitFromVariable As Boolean = False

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
    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iTargetUnit As QDpNamedObject)
        MyBase.New(iOwner, cPropertyName)

        mTargetUnit = iTargetUnit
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
                ' Reference comparison with the getter's current result. Assigning the same object
                ' again skips the refresh, but the base setter still stores it.
                If value IsNot Me.pValue Then
                    Dim vTempValue As QDbValueTranslationTypeUnit = Nothing

                    If Not mTargetUnit Is Nothing Then
                        If TypeOf (value) Is QDbValueTranslationTypeUnit Then
                            vTempValue = value
                            ' Loads the target-unit details only when TargetUnitLoaded is False,
                            ' ahead of reading TargetUnit and the three flags.
                            If vTempValue.TargetUnitLoaded = False Then
                                vTempValue.Init()
                            End If
                            ' Written to the companion before MyBase.pValue is set below.
                            mTargetUnit.Value = vTempValue.TargetUnit
                            mProvidesTargetUnit = vTempValue.ProvidesTargetUnit
                            mTargetUnitFromInfoObject = vTempValue.TargetUnitFromInfoObject
                            mTargetUnitFromVariable = vTempValue.TargetUnitFromVariable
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
    ''' Property provide target time reference
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public ReadOnly Property ProvidesTargetUnit() As Boolean
        Get
            ' Default-first rule: when IsDefault is True and ValueDefault returns a unit
            ' conversion type, that value's flag is reported; otherwise the cached field is.
            ' Example: after a value with ProvidesTargetUnit True has been assigned, a property no
            ' longer at its default reports True from the cache.
            Dim iDefault As IQDNamedObject = ValueDefault()
            If TypeOf (iDefault) Is QDbValueTranslationTypeUnit AndAlso IsDefault = True Then
                Return CType(iDefault, QDbValueTranslationTypeUnit).ProvidesTargetUnit
            Else
                Return mProvidesTargetUnit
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
    Public ReadOnly Property TargetUnitFromInfoObject() As Boolean
        Get
            ' Follows the same rule as ProvidesTargetUnit, using the info-object flag.
            Dim iDefault As IQDNamedObject = ValueDefault()
            If TypeOf (iDefault) Is QDbValueTranslationTypeUnit AndAlso IsDefault = True Then
                Return CType(iDefault, QDbValueTranslationTypeUnit).TargetUnitFromInfoObject
            Else
                Return mTargetUnitFromInfoObject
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
    Public ReadOnly Property TargetUnitFromVariable() As Boolean
        Get
            ' Follows the same rule, using the variable flag.
            Dim iDefault As IQDNamedObject = ValueDefault()
            If TypeOf (iDefault) Is QDbValueTranslationTypeUnit AndAlso IsDefault = True Then
                Return CType(iDefault, QDbValueTranslationTypeUnit).TargetUnitFromVariable
            Else
                Return mTargetUnitFromVariable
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
            ' Fixed priority index; the currency conversion type property in this document returns
            ' 3.
            Return 11
        End Get
    End Property

    ''' <summary>
    ''' The owner is returned only if it is a QDbElement; any other owner yields Nothing.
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
            ' The code is read back from the stored value through QDgGlobal.GetValue.
            Return QDgGlobal.GetValue(pValue)
        End Get
        Set(Value As String)
            ' Goes through the setter above, so the target unit and cached flags are updated
            ' from this value.
            pValue = QDgGlobal.CreateValue(QDeLowHighFlag.Value, Value, QDmMetaBase.MetaTranslationTypeUnit)
        End Set
    End Property

#End Region

End Class
