' Stands in for the context classes of the maker's value selector library (namespace
' com.sap.bi.et.selector.api): the context a selector opens with (SELContextFactory, SelContext,
' its selection object), the selection conditions and the chosen values. Written from the
' program's selector commands (QDbCommandSelectorBase and its subclasses).
Namespace com.sap.bi.et.selector.api

    ''' <summary>
    ''' A selector failure that the caller reports as a server error.
    ''' </summary>
    Public Class SelSelectorException
        Inherits Exception

        Public Sub New(ByVal iMessage As String)
            MyBase.New(iMessage)
        End Sub
    End Class

    ''' <summary>
    ''' One restriction of the values offered, taken from another filter on the characteristic.
    ''' </summary>
    Public Class SelSelectionCondition
        Public Property ObjName() As String = ""
        Public Property LowValue() As String = ""
        Public Property HighValue() As String = ""
        Public Property [Operator]() As SELTOperatorType
        Public Property Sign() As SELTSignType
        Public Property PresentationFormat() As SELTPresFormat
    End Class

    Public Class SelSelectionConditions
        Inherits System.Collections.Generic.List(Of SelSelectionCondition)
        Implements ISelSelectionConditions

        Public Sub New(ByVal iName As String)
        End Sub

        Public ReadOnly Property Count1() As Integer
            Get
                Return Count
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The characteristic a selector works on and what the selector may offer for it.
    ''' </summary>
    Public Class SelInfoObject
        Implements ISelInfoObject, ISelAttribute

        Public Property TechName() As String = "" Implements ISelInfoObject.TechName
        Public Property BaseCharName() As String = "" Implements ISelInfoObject.BaseCharName
        Public Property LongText() As String = "" Implements ISelInfoObject.LongText
        Public Property MediumText() As String = "" Implements ISelInfoObject.MediumText
        Public Property ShortText() As String = "" Implements ISelInfoObject.ShortText
        Public Property PresentationType() As SELTPresentation Implements ISelInfoObject.PresentationType
        Public Property TextType() As SELTTextType Implements ISelInfoObject.TextType
        Public Property DisplayType() As SELTDisplayType Implements ISelInfoObject.DisplayType
        Public Property ReadMode() As SELTReadMode Implements ISelInfoObject.ReadMode
        Public Property QueryDesignTimeReadMode() As SELTReadMode = SELTReadMode.NotSet

        Public Property AllowValues() As Boolean = True
        Public Property AllowVariables() As Boolean
        Public Property AllowHierarchyVariables() As Boolean = True
        Public Property AllowOnlyHierarchies() As Boolean
        Public Property AllowExcludeOption() As Boolean = True Implements ISelAttribute.AllowExcludeOption
        Public Property AllowHistory() As Boolean
        Public Property AllowSettings() As Boolean
        Public Property AllowVariableMaintenance() As Boolean
        Public Property ValueMultiplicity() As SELTMultiplicity = SELTMultiplicity.Multiply
        Public Property RangeMultiplicity() As SELTMultiplicity = SELTMultiplicity.Multiply
        Public Property HierMultiplicity() As SELTMultiplicity = SELTMultiplicity.Multiply
        Public Property VariableType() As SELTVariableType = SELTVariableType.Characteristic
        Public Property VariableEditor() As ISelVariableEditor
        Public Property SelectionConditions() As SelSelectionConditions = New SelSelectionConditions("")
        Public Property IsHierarchyActive() As Boolean
    End Class

    Public Interface ISelContext
        ReadOnly Property SelectionObject() As SelInfoObject
        Property ValueSource() As ISelGetMetaData
        Property DisplayFormat() As SELTPresentation
        Property SelectorType() As SELTSelectorType
        Property AllowContainsPattern() As Boolean
    End Interface

    Public Class SelContext
        Implements ISelContext

        Public Sub New(ByVal iSelectionObject As SelInfoObject)
            SelectionObject = iSelectionObject
        End Sub

        Public ReadOnly Property SelectionObject() As SelInfoObject Implements ISelContext.SelectionObject
        Public Property ValueSource() As ISelGetMetaData Implements ISelContext.ValueSource
        Public Property DisplayFormat() As SELTPresentation Implements ISelContext.DisplayFormat
        Public Property SelectorType() As SELTSelectorType Implements ISelContext.SelectorType
        Public Property AllowContainsPattern() As Boolean Implements ISelContext.AllowContainsPattern

        ''' <summary>
        ''' The entries the selector opens with and, after OK, the entries chosen.
        ''' </summary>
        Public ReadOnly Property Selections() As ISelFullSelectedValues = New SelFullSelectedValues
    End Class

    ''' <summary>
    ''' Makes the context a selector opens with. Its value source is the calling program's own
    ''' metadata provider: the class of the program that implements ISelGetMetaData.
    ''' </summary>
    Public NotInheritable Class SELContextFactory

        ''' <summary>
        ''' Set by the caller when the selector is opened from a filter area.
        ''' </summary>
        Public Shared Property ContextQDIsFilterArea() As Boolean

        Private Shared sValueSourceType As Type

        Public Shared Function GetDefaultContext(ByVal iCaller As SELTCaller, ByVal iInfoObjectName As String, ByVal iInfoProviderName As String) As SelContext
            Dim lInfoObject As New SelInfoObject
            lInfoObject.TechName = iInfoObjectName
            Dim lContext As New SelContext(lInfoObject)
            lContext.ValueSource = CreateValueSource()
            Return lContext
        End Function

        ''' <summary>
        ''' A context for values shown in a presentation hierarchy. This selector lists the
        ''' characteristic's values without hierarchy nodes, so the dates are not used.
        ''' </summary>
        Public Shared Function GetDefaultContextByExtDate(ByVal iCaller As SELTCaller, ByVal iInfoObjectName As String, ByVal iInfoProviderName As String,
                                                          ByVal iKeyDate As String, ByVal iDateFrom As String, ByVal iDateTo As String, ByVal iValueSetId As String,
                                                          ByVal iHierarchyChangeable As Boolean, ByVal iTempHierJoinType As String) As SelContext
            Return GetDefaultContext(iCaller, iInfoObjectName, iInfoProviderName)
        End Function

        Private Shared Function CreateValueSource() As ISelGetMetaData
            If sValueSourceType Is Nothing Then
                For Each lAssembly As Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
                    If lAssembly Is GetType(ISelGetMetaData).Assembly Then Continue For
                    Dim lTypes As Type()
                    Try
                        lTypes = lAssembly.GetTypes()
                    Catch ex As Reflection.ReflectionTypeLoadException
                        lTypes = ex.Types
                    End Try
                    For Each lType As Type In lTypes
                        If lType IsNot Nothing AndAlso lType.IsClass AndAlso Not lType.IsAbstract AndAlso GetType(ISelGetMetaData).IsAssignableFrom(lType) Then
                            sValueSourceType = lType
                            Exit For
                        End If
                    Next
                    If sValueSourceType IsNot Nothing Then Exit For
                Next
            End If
            If sValueSourceType Is Nothing Then Return Nothing
            Return CType(Activator.CreateInstance(sValueSourceType, True), ISelGetMetaData)
        End Function
    End Class

    Public Class SelFullSelectedValue
        Implements ISelFullSelectedValue

        Public Property InfoObjectName() As String = "" Implements ISelFullSelectedValue.InfoObjectName
        Public Property ValueSign() As String = "I" Implements ISelFullSelectedValue.ValueSign
        Public Property ValueOperator() As String = "EQ" Implements ISelFullSelectedValue.ValueOperator
        Public Property ValueLowInt() As String = "" Implements ISelFullSelectedValue.ValueLowInt
        Public Property ValueLowExt() As String = "" Implements ISelFullSelectedValue.ValueLowExt
        Public Property ValueLowExtNC() As String = "" Implements ISelFullSelectedValue.ValueLowExtNC
        Public Property ValueLowText() As String = "" Implements ISelFullSelectedValue.ValueLowText
        Public Property LowFlag() As String = "0" Implements ISelFullSelectedValue.LowFlag
        Public Property ShiftLow() As String = "" Implements ISelFullSelectedValue.ShiftLow
        Public Property ValueHighInt() As String = "" Implements ISelFullSelectedValue.ValueHighInt
        Public Property ValueHighExt() As String = "" Implements ISelFullSelectedValue.ValueHighExt
        Public Property ValueHighExtNC() As String = "" Implements ISelFullSelectedValue.ValueHighExtNC
        Public Property ValueHighText() As String = "" Implements ISelFullSelectedValue.ValueHighText
        Public Property HighFlag() As String = "0" Implements ISelFullSelectedValue.HighFlag
        Public Property ShiftHigh() As String = "" Implements ISelFullSelectedValue.ShiftHigh
        Public Property HierName() As String = "" Implements ISelFullSelectedValue.HierName
        Public Property HierNameExt() As String = "" Implements ISelFullSelectedValue.HierNameExt
        Public Property HierText() As String = "" Implements ISelFullSelectedValue.HierText
        Public Property HierNameFlag() As String = "0" Implements ISelFullSelectedValue.HierNameFlag
        Public Property HierVersion() As String = "" Implements ISelFullSelectedValue.HierVersion
        Public Property HierVersionExt() As String = "" Implements ISelFullSelectedValue.HierVersionExt
        Public Property HierVersionText() As String = "" Implements ISelFullSelectedValue.HierVersionText
        Public Property HierVersionFlag() As String = "0" Implements ISelFullSelectedValue.HierVersionFlag
        Public Property HierDateTo() As String = "" Implements ISelFullSelectedValue.HierDateTo
        Public Property HierDateToExt() As String = "" Implements ISelFullSelectedValue.HierDateToExt
        Public Property HierDateToText() As String = "" Implements ISelFullSelectedValue.HierDateToText
        Public Property HierDateToFlag() As String = "0" Implements ISelFullSelectedValue.HierDateToFlag
        Public Property TempHierValue() As String = "" Implements ISelFullSelectedValue.TempHierValue
        Public Property TempHierFlag() As String = "0" Implements ISelFullSelectedValue.TempHierFlag
    End Class

    Public Class SelFullSelectedValues
        Implements ISelFullSelectedValues

        Private mValues As New System.Collections.Generic.List(Of ISelFullSelectedValue)

        Public Function CreateSelectedValue() As ISelFullSelectedValue Implements ISelFullSelectedValues.CreateSelectedValue
            Return New SelFullSelectedValue
        End Function

        Public Sub Add(ByVal iValue As ISelFullSelectedValue) Implements ISelFullSelectedValues.Add
            mValues.Add(iValue)
        End Sub

        Public Sub Clear() Implements ISelFullSelectedValues.Clear
            mValues.Clear()
        End Sub

        Public ReadOnly Property Count() As Integer Implements ISelFullSelectedValues.Count
            Get
                Return mValues.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal iIndex As Integer) As ISelFullSelectedValue Implements ISelFullSelectedValues.Item
            Get
                Return mValues(iIndex)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mValues.GetEnumerator()
        End Function
    End Class

End Namespace
