Option Strict On
Option Explicit On 
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.tools.framework.interfaces
Imports com.sap.bi.tools.framework.backend

' ****************************************
' *** QDpExceptionPresentationOnCells ***
' ****************************************
Friend Class QDpExceptionPresentationOnCells
    Inherits QDpEnumeratorBase

    Private Const cPropertyName As String = "DisplayOnCells"
    Public Const OnEvaluated As String = ""
    Public Const OnAll As String = "ALL"
    Public Const OnSelected As String = "SELECTED"
    Private mDisplayOnCell As QDpBoolean = Nothing

    Protected Overrides Sub Init()
        pValuesAllowedRestricted = False
        pCharacteristic = QDmMetaBase.MetaExceptionPresentationOnCells
        pDisplayText = QDgGlobal.TextPool("497", "Data cells")
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

    Protected Overrides Property pValue() As Object
        Get
            ' When a DisplayOnCell flag is present and false, OnEvaluated is reported whatever
            ' value is stored.
            If Not mDisplayOnCell Is Nothing Then
                If Not mDisplayOnCell.Value Then Return OnEvaluated
            End If

            Return MyBase.pValue
        End Get
        Set(ByVal Value As Object)
            MyBase.pValue = Value
            Dim iException As QDbException = TryCast(Me.pOwner, QDbException)
            If Not iException Is Nothing Then
                ' Value must not be Nothing. Any choice other than SELECTED resets the
                ' matching structure member of the owning exception to OnEvaluated, so a
                ' member is only kept while SELECTED is chosen.
                If Value.ToString <> OnSelected Then
                    If Me Is iException.DisplayOnDataCellsStructure1 Then
                        iException.DisplayOnDataCellsStructureMember1.Value = OnEvaluated
                    ElseIf Me Is iException.DisplayOnDataCellsStructure2 Then
                        iException.DisplayOnDataCellsStructureMember2.Value = OnEvaluated
                    End If
                End If
            End If
        End Set
    End Property

    Public Overrides Property AbapValue() As String
        Get
            Return MyBase.AbapValue
        End Get
        Set(ByVal Value As String)
            ' Backend codes other than "" and ALL, including unknown ones, are read as
            ' SELECTED.
            Select Case Value
                Case ""
                    MyBase.AbapValue = OnEvaluated
                Case OnAll
                    MyBase.AbapValue = OnAll
                Case Else
                    MyBase.AbapValue = OnSelected
            End Select
        End Set
    End Property

End Class

#Region "QDpTechnicalNames"
Friend Class QDpName
    Inherits QDpString

    Event NameChanged(ByVal source As Object, ByVal e As QDaEventArgs)
    Protected Sub OnNameChanged()
        RaiseEvent NameChanged(Me, QDaEventArgs.Empty)
    End Sub

    Private Const cPropertyName As String = "Name"
    Private mIsGeneratedName As Boolean

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

#Region "Generate Technical Name"
    ''' <summary>
    ''' Returns the String.Format pattern used by TechnicalNameGenerate. {0} is the timestamp
    ''' and {1} the element-type code; element types not listed get the fixed prefix "ANY_"
    ''' instead.
    ''' </summary>
    Private Shared Function NamePatternGet(ByVal iElement As QDbElement) As String
        Select Case True
            Case TypeOf iElement Is QDbQuery
                Return "{1:3}_{0}"
            Case TypeOf iElement Is QDbFilter
                Return "{1:3}_{0}"
            Case TypeOf iElement Is QDbStructure
                Return "{1:3}_{0}"
            Case TypeOf iElement Is QDbRestrictedKeyfigure
                Return "{1:3}_{0}"
            Case TypeOf iElement Is QDbCalculatedKeyfigure
                Return "{1:3}_{0}"
            Case TypeOf iElement Is QDbVariable
                Return "{1:3}_{0}"
            Case TypeOf iElement Is QDbFormula
                Return "{1:3}_{0}"
            Case Else
                Return "ANY_{0}"
        End Select
    End Function

    ''' <summary>
    ''' Shared, so the one-second spacing holds across all instances, not per property.
    ''' </summary>
    Private Shared mTimeStampLast As DateTime 'Date/time of the name generation last executed (UTC).

    ''' <summary>
    ''' Builds a technical name from the UTC time and the element type. The time is formatted as
    ''' 14 digits, yyyyMMddHHmmss.
    ''' </summary>
    Public Shared Function TechnicalNameGenerate(ByVal iInfoProvider As QDbInfoProvider, ByVal iElement As QDbElement) As String
        Dim vTimeStampNow As DateTime = DateTime.UtcNow
        ' A clock that has gone backwards is clamped to the last issued stamp, so generated
        ' names keep increasing.
        If vTimeStampNow < mTimeStampLast Then
            vTimeStampNow = mTimeStampLast
        End If
        ' After the clamp above, a call less than one second after the previous one is pushed
        ' forward by a second. Each result is therefore at least one second later than the
        ' last, and the second-resolution stamps never repeat within the process. Example:
        ' calls at seconds 10.2, 10.5 and 10.7 give 10.2, 11.5 and 12.5, formatted as ...10,
        ' ...11 and ...12.
        If vTimeStampNow < mTimeStampLast.AddSeconds(1.0) Then
            vTimeStampNow = vTimeStampNow.AddSeconds(1.0)
        End If
        mTimeStampLast = vTimeStampNow

        Dim iName As String = vTimeStampNow.ToString("yyyyMMddHHmmss") 'No preceding zeros needed.
        iName = String.Format(NamePatternGet(iElement), iName, QDgEnum.ToAbap(iElement.ElementType), iInfoProvider.Name.Value, QDgGlobal.UserName, QDgGlobal.BWSystemName)
        Return iName
    End Function

    Public Shared Function TechnicalNameGenerate(ByVal iApplicationData As QDbApplicationData, ByVal iElement As QDbElement) As String
        Return TechnicalNameGenerate(iApplicationData.InfoProvider, iElement)
    End Function

    Public Sub Generate(ByVal iApplicationData As QDbApplicationData)
        ' The owner must be a QDbElement; DirectCast throws for any other owner.
        Value = TechnicalNameGenerate(iApplicationData, DirectCast(pOwner, QDbElement))
        ' Must come after the Value assignment, because the pValue setter clears
        ' IsGeneratedName whenever the value changes.
        IsGeneratedName = True
    End Sub
#End Region

    Protected Overrides Property pValue() As Object
        Get
            Return MyBase.pValue
        End Get
        Set(ByVal value As Object)
            ' The comparison uses the value before upper-casing. Assigning a lower-case form
            ' of the stored name therefore still passes this check, clears IsGeneratedName and
            ' raises NameChanged. value must not be Nothing.
            If Not value.Equals(MyBase.pValue) Then
                Dim newValue As String = CStr(value)
                Dim iValue As QDbValue = TryCast(Me.pOwner, QDbValue)
                ' Names are upper-cased unless the owner is a QDbValue whose characteristic
                ' allows lower case.
                If (iValue IsNot Nothing) AndAlso (iValue.Characteristic IsNot Nothing) AndAlso iValue.Characteristic.LowerCaseAllowed Then
                    MyBase.pValue = newValue
                Else
                    MyBase.pValue = newValue.ToUpper
                End If
                ' Any change, including a user edit of a generated name, marks the name as no
                ' longer generated.
                IsGeneratedName = False

                OnNameChanged()
            End If
        End Set
    End Property

    Public Property IsGeneratedName As Boolean
        Get
            Return mIsGeneratedName
        End Get
        Set(ByVal value As Boolean)
            mIsGeneratedName = value
        End Set
    End Property

    Public Overrides Function ValueResolved() As String
        ' A technical name has no resolved or default form. A call fails a debug assertion and
        ' then returns the stored Value.
        Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod + "- Do not call ValueResolved for technical names", "")
        Return MyBase.Value
    End Function

    Public Overrides Function ValueDefault() As String
        Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod + "- Do not call ValueResolved for technical names", "")
        Return MyBase.Value
    End Function

    ''' <summary>
    ''' A technical name never supplies a default.
    ''' </summary>
    Public Overrides Function CanProvideDefault(Optional ByVal iParent As Object = Nothing) As Boolean
        Return False
    End Function

End Class
#End Region

#Region " QDpConditionOperator"
Friend Class QDpConditionOperator
    Inherits QDpEnumeratorBase

    Private Const cPropertyName As String = "ConditionOperator"
    Public Const Nil As String = ""
    Public Const EqualTo As String = "EQ"
    Public Const NotEqualTo As String = "NE"
    Public Const Less As String = "LT"
    Public Const Greater As String = "GT"
    Public Const LessEqual As String = "LE"
    Public Const GreaterEqual As String = "GE"
    Public Const Between As String = "BT"
    Public Const NotBetween As String = "NB"

    ''' <summary>
    ''' Ranking operators; the codes above are comparisons and ranges.
    ''' QDpConditionType.ValuesAllowed depends on this split.
    ''' </summary>
    Public Const TopN As String = "TC"
    Public Const BottomN As String = "BC"
    Public Const TopPercent As String = "TP"
    Public Const BottomPercent As String = "BP"
    Public Const TopSum As String = "TS"
    Public Const BottomSum As String = "BS"

    Protected Overrides Sub Init()
        pValuesAllowedRestricted = False
        pCharacteristic = QDmMetaBase.MetaOperator
        pDisplayText = QDgGlobal.TextPool("502", "Operator")
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

End Class
#End Region

#Region " QDpVCIs & QDpTCIs"
Friend Class QDpConditionType
    Inherits QDpEnumeratorBase

    Private Const cPropertyName As String = "ConditionType"
    Public Const Nil As String = ""
    Public Const Ranking As String = "0"
    Public Const Threshold As String = "1"
    Public Const Both As String = "2"

    Protected Overrides Sub Init()
        pValuesAllowedRestricted = True
        pCharacteristic = QDmMetaBase.MetaConditionType
        pDisplayText = QDgGlobal.TextPool("501", "Type of condition")
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub


    Public Overrides Function ValuesAllowed() As QDcValue
        Dim iMeta As QDmConditionType = QDmMetaBase.MetaConditionType
        Dim iConditionTypes As New QDcValue(iMeta, "QDpValuePresentationText::ValuesAllowed")
        ' Loads the meta values before the lookups below read iMeta.Values.
        iMeta.GetValues(False)

        ' When the owner is not a QDbCondition, the returned collection stays empty.
        Dim iCondition As QDbCondition = TryCast(pOwner, QDbCondition)
        If iCondition IsNot Nothing Then
            Dim iBothNeeded As Boolean = False
            Dim iOnlyOneNeeded As Boolean = False
            ' Comparison and range operators call for the Threshold type, and top/bottom
            ' operators call for Ranking. Lines with any other operator, including Nil, change
            ' nothing.
            For Each CL As QDbConditionLine In iCondition.ConditionLines
                Select Case CL.Operator.Value
                    Case QDpConditionOperator.Between, QDpConditionOperator.NotBetween, _
                        QDpConditionOperator.EqualTo, QDpConditionOperator.NotEqualTo, _
                        QDpConditionOperator.Less, QDpConditionOperator.Greater, _
                        QDpConditionOperator.LessEqual, QDpConditionOperator.GreaterEqual
                        iBothNeeded = True

                    Case QDpConditionOperator.TopN, QDpConditionOperator.BottomN, _
                        QDpConditionOperator.TopPercent, QDpConditionOperator.BottomPercent, _
                        QDpConditionOperator.TopSum, QDpConditionOperator.BottomSum
                        iOnlyOneNeeded = True

                End Select
            Next

            ' If both kinds occur, only Both is allowed. If one kind occurs, its own type plus
            ' Both is allowed. With no classified lines, including an empty list, all three
            ' are offered.
            If iBothNeeded And iOnlyOneNeeded Then
                iConditionTypes.Add(iMeta.Values(QDpConditionType.Both), False)
            ElseIf iBothNeeded Then
                iConditionTypes.Add(iMeta.Values(QDpConditionType.Threshold), False)
                iConditionTypes.Add(iMeta.Values(QDpConditionType.Both), False)
            ElseIf iOnlyOneNeeded Then
                iConditionTypes.Add(iMeta.Values(QDpConditionType.Ranking), False)
                iConditionTypes.Add(iMeta.Values(QDpConditionType.Both), False)
            Else
                iConditionTypes.Add(iMeta.Values(QDpConditionType.Ranking), False)
                iConditionTypes.Add(iMeta.Values(QDpConditionType.Threshold), False)
                iConditionTypes.Add(iMeta.Values(QDpConditionType.Both), False)
            End If
        End If

        Return iConditionTypes
    End Function

End Class
#End Region

#Region "QDpStructureMember"
Friend Class QDpStructureMember
    Inherits QDpString

    Private Const cPropertyName As String = "StructureMember"
    Public Const Nil As String = ""

    ''' <summary>
    ''' Private and not an override, so each constructor calls it explicitly after the base
    ''' constructor.
    ''' </summary>
    Private Sub Init()
        pValuesAllowedRestricted = True
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
        Init()
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
        Init()
    End Sub

    Public Overrides Function ValuesAllowed() As QDcValue
        Dim iMeta As QDmStructure = QDmMetaBase.MetaStructure
        ' Without a structure, the meta values are returned without a reload, in whatever
        ' state the meta object was last left.
        If mStructure IsNot Nothing Then
            iMeta.Structure = mStructure
            iMeta.GetValues(False)
        End If
        Return iMeta.Values
    End Function

    Private mStructure As QDbStructure = Nothing
    Public Property [Structure]() As QDbStructure
        Get
            Return mStructure
        End Get
        Set(ByVal Value As QDbStructure)
            If Not (mStructure Is Value) Then
                mStructure = Value
            End If
        End Set
    End Property

End Class
#End Region

#Region " QDpHierarchyExpand..."
Friend Class QDpHierarchyExpandLevel
    Inherits QDpEnumeratorBase
    Protected Overrides Sub Init()
        pValuesAllowedRestricted = False
        pCharacteristic = QDmMetaBase.MetaHierarchyExpandLevel
        pDisplayText = QDgGlobal.TextPool("352", "Start level")
    End Sub

    Private Const cPropertyName As String = "HierarchyExpandLevel"
    Public Const cNil As String = ""
    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

    Public Overrides Property AbapValue() As String
        Get
            ' The backend uses "00" where the stored value is cNil; the setter maps "00" back,
            ' so both directions round-trip.
            If MyBase.AbapValue = cNil Then
                Return "00"
            Else
                Return MyBase.AbapValue
            End If
        End Get

        Set(ByVal Value As String)
            If Value = "00" Then
                MyBase.AbapValue = cNil
            Else
                MyBase.AbapValue = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Checks apply only when the owner is a drilldown; the other hierarchy properties below
    ''' follow the same rule.
    ''' </summary>
    Public Overrides Function IsCheckAllowed() As Boolean
        Return QDgGlobal.TypeChecks.IsDrilldown(pOwner)
    End Function
End Class
#End Region

#Region "QDpExceptionPresentationOnTuple"
Friend Class QDpExceptionPresentationOnTuple
    Inherits QDpEnumeratorBase

    Private Const cPropertyName As String = "PresentationOnTuple"
    Public Const Nil As String = ""
    Public Const None As String = "0"
    Public Const Row As String = "1"
    Public Const Column As String = "2"
    Public Const RowColumn As String = "3"

    Protected Overrides Sub Init()
        pValuesAllowedRestricted = False
        pCharacteristic = QDmMetaBase.MetaExceptionPresentationOnTuple
        pDisplayText = QDgGlobal.TextPool("499", "Characteristic cells")
    End Sub

    Public Sub New(ByVal iOwner As IQDCollectionEntry)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDCollectionEntry, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

    Protected Overrides Property pValue() As Object
        Get
            ' While the owning exception's DisplayOnTuple flag is off, the value reads as Nil
            ' whatever is stored.
            If TypeOf pOwner Is QDbException Then
                Dim iException As QDbException = DirectCast(pOwner, QDbException)
                If Not iException Is Nothing AndAlso _
                        (Not iException.DisplayOnTuple Is Nothing) AndAlso (Not iException.DisplayOnTuple.Value) Then
                    Return Nil
                End If
            End If

            ' A stored None also reads as Nil, so the user sees None and Nil alike.
            If MyBase.pValue.ToString = None Then
                Return Nil
            Else
                Return MyBase.pValue
            End If
        End Get
        Set(ByVal Value As Object)
            MyBase.pValue = Value
        End Set
    End Property

    Public Overrides Property AbapValue() As String
        Get
            ' With DisplayOnTuple off, the backend always receives None. The stored value is
            ' left untouched, so it applies again once the flag is on.
            If TypeOf pOwner Is QDbException Then
                Dim iException As QDbException = DirectCast(pOwner, QDbException)
                If Not iException Is Nothing AndAlso _
                        (Not iException.DisplayOnTuple Is Nothing) AndAlso (Not iException.DisplayOnTuple.Value) Then
                    Return None
                End If
            End If

            Return MyBase.AbapValue
        End Get
        Set(ByVal Value As String)
            MyBase.AbapValue = Value
        End Set
    End Property

End Class
#End Region

#Region " QDpCharacteristicAssignment"
Friend Class QDpCharacteristicAssignment
    Inherits QDpString

    Private Const cPropertyName As String = "CharacteristicAssignment"
    Public Const All As String = ""
    Public Const DetailColumn As String = "1COLUMN"
    Public Const DetailRow As String = "1ROW"
    Public Const CharacteristicCombination As String = "CHARACTERISTIC_COMBINATION"

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

    Protected Overrides Property pValue() As Object
        Get
            Return MyBase.pValue
        End Get
        Set(ByVal value As Object)
            ' value must not be Nothing. Any assignment other than CharacteristicCombination
            ' first empties the owning condition's characteristic list, even when the value is
            ' unchanged. The list is therefore only kept in combination mode.
            If value.ToString <> CharacteristicCombination Then
                Dim iCondition As QDbCondition = TryCast(Me.pOwner, QDbCondition)
                If Not iCondition Is Nothing Then
                    iCondition.Characteristics.Clear()
                End If
            End If
            MyBase.pValue = value
        End Set
    End Property
End Class
#End Region

#Region " QDpHierarchySortTyp..."
Friend Class QDpHierarchySortType
    Inherits QDpEnumeratorBase

    Private Const cPropertyName As String = "HierarchySortType"
    Public Const Nil As String = ""
    Public Const AsSelectedInHierarchy As String = "H"
    Protected Overrides Sub Init()
        pValuesAllowedRestricted = False
        pCharacteristic = QDmMetaBase.MetaHierarchySortType
        pDisplayText = QDgGlobal.TextPool("343", "Sort by")
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

    Public Overrides Property AbapValue() As String
        Get
            ' An empty value is sent as AsSelectedInHierarchy ("H"), so the backend always
            ' gets an explicit code. The setter stores "H" as it comes.
            If MyBase.AbapValue = Nil Then
                Return AsSelectedInHierarchy
            Else
                Return MyBase.AbapValue
            End If
        End Get
        Set(ByVal Value As String)
            MyBase.AbapValue = Value
        End Set
    End Property

    Public Overrides Function IsCheckAllowed() As Boolean
        Return QDgGlobal.TypeChecks.IsDrilldown(pOwner)
    End Function
End Class

Friend Class QDpHierarchySortDirection
    Inherits QDpEnumeratorBase

    Private Const cPropertyName As String = "HierarchySortDirection"
    Public Const Nil As String = ""
    Public Const Ascending As String = "A"
    Public Const Descending As String = "D"

    Protected Overrides Sub Init()
        pValuesAllowedRestricted = False
        pCharacteristic = QDmMetaBase.MetaSortDirection
        pDisplayText = QDgGlobal.TextPool("344", "Sort direction")
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

    Public Overrides Function IsCheckAllowed() As Boolean
        Return QDgGlobal.TypeChecks.IsDrilldown(pOwner)
    End Function
End Class
#End Region

#Region " QDpHierarchySuppressPostableNodes ..."
Friend Class QDpHierarchySuppressPostableNodes
    Inherits QDpEnumeratorBase

    Private Const cPropertyName As String = "HierarchySuppressPostableNodes"
    Public Const Nil As String = ""
    Public Const Hide As String = "X"
    Public Const Show As String = "Y"
    Public Const [Default] As String = "#"

    Protected Overrides Sub Init()
        pValuesAllowedRestricted = False
        pCharacteristic = QDmMetaBase.MetaHierarchySuppressPostableNodes
        pDisplayText = QDgGlobal.TextPool("356", "Booked value display")
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

    Public Overrides Property AbapValue() As String
        Get
            ' Show is the internal form of the backend's empty code; the setter maps the empty
            ' code back to Show.
            If MyBase.AbapValue = Show Then
                Return Nil
            ElseIf MyBase.AbapValue = [Default] AndAlso Not QDgCapabilities.HierarchySuppressPostableNodesEnableDefault Then
                Return GetALeafNoDspFromHierachy()
            Else
                Return MyBase.AbapValue
            End If
        End Get
        Set(ByVal Value As String)
            ' An empty code, after normalizing, becomes Show. Other codes are assigned through
            ' Value rather than AbapValue.
            If QDgGlobal.Normalize(Value) = Nil Then
                MyBase.AbapValue = Show
            Else
                MyBase.Value = Value
            End If
        End Set
    End Property

    Public Overrides Function IsCheckAllowed() As Boolean
        Return QDgGlobal.TypeChecks.IsDrilldown(pOwner)
    End Function

    Public Overrides Property IsDefault() As Boolean
        Get
            Return MyBase.Value = [Default]
        End Get
        Set(ByVal Value As Boolean)
            ' Setting False leaves the value unchanged; only True forces Default.
            If Value Then
                pValue = [Default]
            End If
        End Set
    End Property


    Protected Overrides Function pValueDefault() As Object
        ' Falls back to Show when the hierarchy gives no setting, so the default is never
        ' empty.
        Dim iName As String = GetALeafNoDspFromHierachy()
        If iName = Nil Then iName = Show
        Return iName
    End Function

    Protected Overrides Function ValueInitial() As String
        ' A new property starts at Default ("#").
        Return [Default]
    End Function

    Private Function GetALeafNoDspFromHierachy() As String
        ' The owner must be a QDbDrilldown; DirectCast throws for any other owner. The
        ' presentation hierarchy's meta is read without a Nothing check.
        Dim iDrilldown As QDbDrilldown = DirectCast(pOwner, QDbDrilldown)
        Dim iHierarchy As QDsHierarchyMeta = iDrilldown.PresentationHierarchy.GetHierachyMeta(iDrilldown.Characteristic, True)
        Return iHierarchy.HierarchySuppressPostableNodes.Value
    End Function

End Class
#End Region

#Region "QDpHierarchySuppressParentsWithOneChild"
Friend Class QDpHierarchySuppressParentsWithOneChild
    Inherits QDpEnumeratorBase

    Private Const cPropertyName As String = "HierarchySuppressParentsWithOneChild"
    Public Const Nil As String = ""
    Public Const Hide As String = "1"
    Public Const Show As String = "0"
    Private Const ErrorDefault As String = "2"

    Protected Overrides Sub Init()
        pValuesAllowedRestricted = False
        pCharacteristic = QDmMetaBase.MetaHierarchySuppressParentsWithOneChild
        pDisplayText = QDgGlobal.TextPool("355", "Parents with only one child")
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

    Public Overrides Property AbapValue() As String
        Get
            Return MyBase.AbapValue
        End Get
        Set(ByVal Value As String)
            ' Empty codes and ErrorDefault ("2") are both stored as Show. The getter passes
            ' the stored value through, so a backend "2" comes back as "0".
            If QDgGlobal.Normalize(Value) = Nil OrElse Value = ErrorDefault Then
                MyBase.AbapValue = Show
            Else
                MyBase.Value = Value
            End If
        End Set
    End Property

    Public Overrides Function IsCheckAllowed() As Boolean
        Return QDgGlobal.TypeChecks.IsDrilldown(pOwner)
    End Function
End Class
#End Region

#Region " QDpHierarchyChildPosition"
Friend Class QDpHierarchyChildPosition
    Inherits QDpEnumeratorBase

    Private Const cPropertyName As String = "HierarchyChildPosition"
    Public Const Nil As String = ""
    Public Const Above As String = "1"
    Public Const Below As String = "2"

    Protected Overrides Sub Init()
        pValuesAllowedRestricted = False
        pCharacteristic = QDmMetaBase.MetaHierarchyChildPosition
        pDisplayText = QDgGlobal.TextPool("354", "Position of child nodes")
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

    Public Overrides Function IsCheckAllowed() As Boolean
        Return QDgGlobal.TypeChecks.IsDrilldown(pOwner)
    End Function
End Class
#End Region

#Region " QDpAggregationCallLate"
Friend Class QDpAggregationCallLate
    Inherits QDpBoolean

    Private Const cPropertyName As String = "AggregationCallLate"

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

    Protected Overrides Property pValue() As Object
        Get
            ' Formula owners always report True, whatever was stored.
            If TypeOf pOwner Is QDbStructureMemberFormula Then
                Return True
            ElseIf TypeOf pOwner Is QDbCellFormula Then
                Return True
            Else
                Return MyBase.pValue
            End If
        End Get
        Set(ByVal Value As Object)
            MyBase.pValue = Value
        End Set
    End Property

    Public Overrides Property AbapValue() As String
        Get
            ' The backend code is derived from the stored text: a stored " " is sent as "0",
            ' and anything else as "".
            If MyBase.AbapValue = " " Then
                Return "0"
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            ' "0" is stored as " ", and every other code, including "", is stored as "X". Both
            ' "0" and "" therefore round-trip unchanged.
            If Value = "0" Then
                MyBase.AbapValue = " "
            Else
                MyBase.AbapValue = "X"
            End If
        End Set
    End Property
End Class
#End Region

#Region "QDpLocalAggregationOnItems"
Friend Class QDpLocalAggregationOnItems
    Inherits QDpEnumeratorBase
    Implements IQDPropertyPrio

    Private Const cPropertyName As String = "LocalAggregationOnItems"
    Public Const [Default] As String = ""
    Public Const Characteristic As String = "C"
    Public Const Result As String = "G"
    Public Const Report As String = "R"
    Public Const RankedList As String = "S"
    Public Const RankedListOlympic As String = "O"
    Public Const Maximum As String = "2"
    Public Const Minimum As String = "3"
    Public Const CountAllValues As String = "4"
    Public Const CountAllValuesNonZero As String = "5"
    Public Const AverageAllValues As String = "6"
    Public Const AverageAllValuesNonZeros As String = "7"
    Public Const SuppressResult As String = "0"
    Public mCalculateCumulated As QDpBoolean
    Public mCalculateResultsAlso As QDpBoolean

    Protected Overrides Sub Init()
        pValuesAllowedRestricted = False
        pCharacteristic = QDmMetaBase.MetaLocalAggregationOnItems
        pDisplayText = QDgGlobal.TextPool("314", "Calculate values as...")
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, _
                   ByVal iCalculateCumulated As QDpBoolean, _
                   ByVal iCalculateResutlsAlso As QDpBoolean)
        MyBase.New(iOwner, cPropertyName)
        mCalculateCumulated = iCalculateCumulated
        mCalculateResultsAlso = iCalculateResutlsAlso

        Init()
    End Sub

    Protected Overrides Property pValue() As Object
        Get
            Return MyBase.pValue
        End Get
        Set(ByVal value As Object)
            ' Resetting to the default clears the results-also flag, and choosing a ranked
            ' list clears the cumulated flag. These branches need the three-argument
            ' constructor, which is the only one that assigns the two flags.
            If value.ToString = "" Then
                mCalculateResultsAlso.Value = False
            ElseIf value.ToString = RankedList OrElse value.ToString = RankedListOlympic Then
                mCalculateCumulated.Value = False
            End If
            MyBase.pValue = value
        End Set
    End Property

    Public Overrides Function IsCheckAllowed() As Boolean
        ' Applies only to structure members, cells, restricted key figures and calculated key
        ' figures.
        Return QDgGlobal.TypeChecks.IsStructureMember(pOwner) OrElse _
               QDgGlobal.TypeChecks.IsCell(pOwner) OrElse _
               QDgGlobal.TypeChecks.IsRestrictedKeyfigure(pOwner) OrElse _
               QDgGlobal.TypeChecks.IsCalculatedKeyfigure(pOwner)
    End Function

    Public ReadOnly Property PrioIndex() As Integer Implements IQDPropertyPrio.PrioIndex
        Get
            Return 7
        End Get
    End Property

    ''' <summary>
    ''' The owner as a QDbElement, or Nothing when the owner is any other kind of object.
    ''' </summary>
    Public ReadOnly Property Element() As QDbElement Implements IQDPropertyPrio.Element
        Get
            Dim iElement As QDbElement = Nothing

            Dim iStructureMember As QDbElement = TryCast(pOwner, QDbElement)
            If Not iStructureMember Is Nothing Then
                iElement = iStructureMember
            End If

            Return iElement
        End Get
    End Property


End Class
#End Region


#Region "QDpLocalAggregationOnResult"
Friend Class QDpLocalAggregationOnResult
    Inherits QDpEnumeratorBase
    Implements IQDPropertyPrio

    Private Const cPropertyName As String = "LocalAggregationOnResult"
    Public Const Nil As String = ""
    Public Const DefaultValue As String = "00"
    Public Const Summation As String = "01"
    Public Const Maximum As String = "02"
    Public Const Minimum As String = "03"
    Public Const CountAll As String = "04"
    Public Const CountAllNonZeros As String = "05"
    Public Const AverageAll As String = "06"
    Public Const AverageAllNonZeros As String = "07"
    Public Const StDev As String = "08"
    Public Const Variance As String = "09"
    Public Const NoResult As String = "10"
    Public Const FirstValue As String = "11"
    Public Const LastValue As String = "12"
    Public Const SummationRounded As String = "13"

    Protected Overrides Sub Init()
        pValuesAllowedRestricted = False
        pCharacteristic = QDmMetaBase.MetaLocalAggregationOnResult
        pDisplayText = QDgGlobal.TextPool("313", "Calculate result as...")
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

    Public Overrides Property AbapValue() As String
        Get
            Return MyBase.AbapValue
        End Get
        Set(ByVal Value As String)
            ' DefaultValue "00" is stored as Nil. After a load with "00", the getter returns
            ' "" rather than "00".
            If Value = DefaultValue Then
                Value = Nil
            End If
            MyBase.AbapValue = Value
        End Set
    End Property

    Public Overrides Function IsCheckAllowed() As Boolean
        Return QDgGlobal.TypeChecks.IsStructureMember(pOwner) OrElse _
               QDgGlobal.TypeChecks.IsCell(pOwner) OrElse _
               QDgGlobal.TypeChecks.IsRestrictedKeyfigure(pOwner) OrElse _
               QDgGlobal.TypeChecks.IsCalculatedKeyfigure(pOwner)
    End Function

    Public ReadOnly Property PrioIndex() As Integer Implements IQDPropertyPrio.PrioIndex
        Get
            Return 9
        End Get
    End Property


    Public ReadOnly Property Element() As QDbElement Implements IQDPropertyPrio.Element
        Get
            Dim iElement As QDbElement = Nothing
            Dim iStructureMember As QDbElement = TryCast(pOwner, QDbElement)
            If Not iStructureMember Is Nothing Then
                iElement = iStructureMember
            End If
            Return iElement
        End Get
    End Property

End Class
#End Region
