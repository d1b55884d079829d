' Holds one line of a condition: either references to one or two structure members or an operator
' with low and high values, and moves these to and from a range record. FromTable picks the
' structure branch or the value branch from the record's FACIOBJNM, and ToTable writes the branch
' selected by RangeLineType through a private overload for the structure case. When a structure
' member read from the record has no parent structure yet, FromTable links it and leaves ErrorBag
' entries that RepairFinish later consumes. The remaining methods resolve the stored member uids
' through the global element registry to collect, exchange or check visibility of the referenced
' elements.
Imports com.sap.bi.et.common.appl

Partial Friend Class QDbConditionLine
    Inherits QDbModelBase
    Implements IQDNamedObject

    ''' <summary>
    ''' Selects which record ToTable produces: the first structure member, the second, or the
    ''' operator with its low/high values.
    ''' </summary>
    Friend Enum RangeLineType As Integer
        Struct1 = 1
        Struct2 = 2
        Value = 3
    End Enum

#Region " Members"
    Private mStructureMember1 As New QDpStructureMember(Me, "StructureMember1")
    Private mStructureMember2 As New QDpStructureMember(Me, "StructureMember2")
    Private mOperator As New QDpConditionOperator(Me, "Operator")
    Private mLow As New QDpNamedObject(Me, "Low")
    Private mHigh As New QDpNamedObject(Me, "High")
    ''' <summary>
    ''' Returned by ConditionLines; this class never assigns it.
    ''' </summary>
    Private mConditionLineList As QDcConditionLine = Nothing

    Private mText As New QDpText(Me, "Text")
#End Region 'Members

#Region "Init"
    Public Sub New(ByVal iKey As String)
        MyBase.new()
        MyBase.Key = iKey
    End Sub
#End Region 'Init

#Region " Property"
    ''' <summary>
    '''  returns the correct element
    ''' return nothing if no element can be found
    ''' </summary>
    ''' <value></value>
    ''' <returns>Element</returns>
    ''' <remarks>
    ''' </remarks>
    Public ReadOnly Property StrMem1Element() As IQDStructureMember
        Get
            Dim lElement As IQDStructureMember = Nothing
            ' An empty uid yields Nothing without a lookup. Otherwise the uid is resolved through
            ' the global element registry and cast to a structure member.
            If mStructureMember1.Value <> "" Then
                lElement = CType(QDgGlobal.Elements(mStructureMember1.Value), IQDStructureMember)

            End If
            Return lElement
        End Get
    End Property

    Public ReadOnly Property StrMem2Element() As IQDStructureMember
        Get
            Dim lElement As IQDStructureMember = Nothing
            If mStructureMember2.Value <> "" Then
                lElement = CType(QDgGlobal.Elements(mStructureMember2.Value), IQDStructureMember)
            End If
            Return lElement
        End Get
    End Property

    '------------ Properties ------------

    Public ReadOnly Property StructureMember1() As QDpStructureMember
        Get
            Return mStructureMember1
        End Get
    End Property
    Public ReadOnly Property StructureMember2() As QDpStructureMember
        Get
            Return mStructureMember2
        End Get
    End Property
    Public ReadOnly Property [Operator]() As QDpConditionOperator
        Get
            Return mOperator
        End Get
    End Property
    Public ReadOnly Property Low() As QDpNamedObject
        Get
            Return mLow
        End Get
    End Property
    Public ReadOnly Property High() As QDpNamedObject
        Get
            ' Reading High has a side effect: for any operator other than BT or NB the stored high
            ' value is cleared, so callers never see a stale upper bound.
            If mOperator.Value <> "BT" AndAlso mOperator.Value <> "NB" Then
                mHigh.Value = Nothing
            End If
            Return mHigh
        End Get
    End Property

    Public ReadOnly Property ConditionLines() As QDcConditionLine
        Get
            ConditionLines = mConditionLineList
        End Get
    End Property

    ''' <summary>
    ''' Read-only view of the base key, set once in the constructor; Name returns the same value.
    ''' </summary>
    Public Shadows ReadOnly Property Key() As String
        Get
            Return MyBase.Key
        End Get
    End Property

    ''' <summary>
    '''   read from table isRange
    ''' </summary>
    ''' <param name="isRange">info from selector</param>
    ''' <param name="iElements">list of elements, generated from objects</param>
    ''' <remarks>
    ''' documented in QDbApplicationData.(InitSelections,AddKeyfigureSelection
    '''                                      ,AddCharacteristicSelection
    '''                                      ,ConditionAdd)</remarks>
    Friend Sub FromTable(ByVal isRange As Communication.RZX0.RSZ_X_RANGE, ByVal iElements As QDcElement)
        Dim lKey As Integer
        Dim lElement As QDbElement = Nothing
        Dim lStructure As QDbElement
        Dim lIStructureMember As IQDStructureMember = Nothing
        ' FACTOR tells which member slot the record fills: 1 for the first structure member, 2 for
        ' the second, anything else is reported as a debug failure.
        lKey = QDgEnum.ToInteger(isRange.FACTOR)
        ' The record's TERM must equal this line's key; a mismatch is only asserted, and reading
        ' continues.
        Log.Debug.Assert(key = isRange.TERM, _
        QDgGlobal.DisplayClassAndMethod() & "wrong term for current condition line", "")
        Select Case isRange.FACIOBJNM
            Case "1STRUC"
                'strings in dict are not sorted
                'e.g. strucmbr1=STRUC, strucmbr2=STRUC_X
                'would find STRUC_X for STRUC
                lElement = iElements(isRange.LOW)
                If lElement IsNot Nothing Then
                    If TypeOf lElement Is IQDStructureMember Then
                        lIStructureMember = CType(lElement, IQDStructureMember)
                        Select Case lKey
                            Case 1
                                mStructureMember1.AbapValue = lIStructureMember.Uid
                                ' The member's uid and its parent structure are stored together,
                                ' so later lookups and ToTable can reach the structure.
                                mStructureMember1.Structure = lIStructureMember.ParentStructure
                            Case 2
                                mStructureMember2.AbapValue = lIStructureMember.Uid
                                mStructureMember2.Structure = lIStructureMember.ParentStructure
                            Case Else
                                Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod & "Unknown LOW", "")
                        End Select
                        'it is save to act on ParentStructure only when it was undefined
                        'the case ParentStructure IsNot Nothing can occur
                        'a condition is not recreated now
                        'previous line->after line move->before move line,after move line
                        'before move line is recreated at the place of after move line
                        'recreation of condition line with already existing structure member 1/2
                        If lIStructureMember.ParentStructure Is Nothing Then
                            lStructure = iElements(isRange.ATTRINM)
                            If lStructure IsNot Nothing Then
                                If TypeOf lStructure Is QDbStructure Then
                                    lIStructureMember.ParentStructure = CType(lStructure, QDbStructure)
                                    If lElement.ErrorBag.Contains("AddToStructure") = False Then
                                        lElement.ErrorBag.Add("AddToStructure", lStructure)
                                    End If
                                    If ErrorBag.Contains("AddStructureMember") = False Then
                                        ErrorBag.Add("AddStructureMember", lIStructureMember)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Case "1VALUE"
                ' The value branch reads operator, low and high; each value is built from its
                ' flag, raw value and long text, and may be resolved against iElements.
                mOperator.AbapValue = isRange.OPT
                mLow.Value = QDgGlobal.CreateValue(isRange.LOWFLAG, _
                                                                                isRange.LOW, _
                                                                                isRange.LOWTXTLG, _
                                                                                iElements)
                mHigh.Value = QDgGlobal.CreateValue(isRange.HIGHFLAG, _
                                                                                 isRange.HIGH, _
                                                                                 isRange.HIGHTXTLG, _
                                                                                 iElements)
            Case Else
                Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod() & "Unknown FACIOBJNM", "")
        End Select
    End Sub

    Public Overrides Sub RepairFinish()
        Dim lIStructureMember As QDbElement
        MyBase.RepairFinish()
        ' Only after a repair is the member stored by FromTable taken out of the ErrorBag and
        ' finished. The entry is removed first, so a later call does not process it again.
        If IsRepaired Then
            lIStructureMember = CType(ErrorBag("AddStructureMember"), QDbElement)
            ErrorBag.Remove("AddStructureMember")
            lIStructureMember.RepairFinish()
        End If
    End Sub

    ''' <summary>
    '''   generate lRange of type structure
    ''' </summary>
    ''' <param name="isRange">info selector</param>
    ''' <param name="iToTableInfo">terms for errors</param>
    ''' <param name="iType">to enable different output for range and others</param>
    ''' <returns>
    '''   generated at least one record
    ''' </returns>
    ''' <remarks>
    ''' documented in QDbApplicationData.(GetSelections, GetSelectionsFinish)
    ''' </remarks>
    Friend Overloads Function ToTable(ByVal isRange As Communication.RZX0.RSZ_X_RANGE, ByVal iType As RangeLineType, ByVal iToTableInfo As QDbCopyInfo) As Boolean

        Dim lStructureMember As IQDStructureMember = Nothing

        ' These fields are common to every record type and are written before the branch, so a
        ' structure line whose member cannot be resolved still gets them and the result is still
        ' True.
        isRange.TERM = Key
        isRange.IOBJNM = "1CONDITION"
        isRange.FACTORTYPE = "0"  ' yes for keyfigs
        isRange.SIGN = "I"

        With isRange
            Select Case iType
                Case RangeLineType.Struct1
                    ' The uid is resolved without an empty check here; if the lookup returns
                    ' Nothing, the member-specific fields are simply not written.
                    lStructureMember = CType(QDgGlobal.Elements(mStructureMember1.Value), IQDStructureMember)
                    If lStructureMember IsNot Nothing Then
                        ToTable(isRange, iToTableInfo, lStructureMember)
                    End If
                Case RangeLineType.Struct2
                    lStructureMember = CType(QDgGlobal.Elements(mStructureMember2.Value), IQDStructureMember)
                    If lStructureMember IsNot Nothing Then
                        ToTable(isRange, iToTableInfo, lStructureMember)
                    End If
                Case RangeLineType.Value
                    isRange.FACIOBJNM = "1VALUE"
                    isRange.ATTRINM = ""
                    .SELTP = "1"
                    .OPT = mOperator.Value
                    .LOW = QDgGlobal.GetValue(mLow.Value, iToTableInfo)
                    ' mHigh is read directly rather than through High, so this write does not
                    ' clear the stored value.
                    .HIGH = QDgGlobal.GetValue(mHigh.Value, iToTableInfo)
                    .LOWFLAG = QDgEnum.ToAbap(QDgGlobal.GetValueFlag(mLow.Value))
                    .HIGHFLAG = QDgEnum.ToAbap(QDgGlobal.GetValueFlag(mHigh.Value))
            End Select
        End With 'lRange
        Return True
    End Function ' ToTable

    Private Overloads Function ToTable(ByVal isRange As Communication.RZX0.RSZ_X_RANGE, _
                                           ByVal iToTableInfo As QDbCopyInfo, _
                                           ByVal iStructureMember As IQDStructureMember) As Boolean
        Dim lResult As Boolean = True
        ' Writes the structure form that FromTable's "1STRUC" branch reads: LOW carries the member
        ' uid, ATTRINM the parent structure uid, with operator Equal and the UID flag. The
        ' member's ParentStructure must be set, since its UidGet is called without a check.
        isRange.FACIOBJNM = "1STRUC"
        isRange.ATTRINM = iStructureMember.ParentStructure.UidGet(iToTableInfo)
        isRange.SELTP = "7"
        isRange.OPT = QDgEnum.ToAbap(QDeOpt.Equal)
        isRange.LOW = iStructureMember.UidGet(iToTableInfo)
        isRange.LOWFLAG = QDgEnum.ToAbap(QDeLowHighFlag.UID)
        Return lResult
    End Function

#End Region

#Region "IQDNamedObject"

    Protected Overrides ReadOnly Property Deps() As QDcCollectionBase
        Get
            Return Nothing
        End Get
    End Property

    Public Overloads ReadOnly Property LowHighFlag() As QDeLowHighFlag Implements IQDNamedObject.LowHighFlag
        Get
            Return QDeLowHighFlag.UID
        End Get
    End Property

    Public Overloads Property Name() As String Implements IQDNamedObject.Name
        Get
            ' The key is the name; assignments are ignored, so a condition line cannot be renamed
            ' through this interface.
            Return Key
        End Get
        Set(ByVal Value As String)
            'do nothing
        End Set
    End Property

    Public Event RedisplayNecessary(ByVal iSender As Object, ByVal iEventArgs As QDaChangeDetailEventArgs) Implements IQDNamedObject.RedisplayNecessary

    Public ReadOnly Property Text() As QDpText Implements IQDNamedObject.Text
        Get
            Return mText
        End Get
    End Property

#End Region
    ''' <summary>
    ''' Adds low, high and both resolved structure members to cElements when they match iType.
    ''' Reading through Low and High means the High getter may clear a high value that no longer
    ''' fits the operator.
    ''' </summary>
    Public Sub ElementsGet(ByVal cElements As QDcElement, Optional ByVal iType As System.Type = Nothing)
        Dim lElement As QDbElement

        If QDgGlobal.TypeChecks.IsType(Low.Value, iType, True) Then
            cElements.Add(CType(Low.Value, QDbElement), True)
        End If

        If QDgGlobal.TypeChecks.IsType(High.Value, iType, True) Then
            cElements.Add(CType(High.Value, QDbElement), True)
        End If

        lElement = CType(StrMem1Element, QDbElement)
        If QDgGlobal.TypeChecks.IsType(lElement, iType, True) Then
            cElements.Add(lElement, True)
        End If

        lElement = CType(StrMem2Element, QDbElement)
        If QDgGlobal.TypeChecks.IsType(lElement, iType, True) Then
            cElements.Add(lElement, True)
        End If

    End Sub

    Public Overloads Sub ExchangeElementDetail(ByVal iElementSource As QDbElement, ByVal iElementTarget As QDbElement, ByVal iCopyInfo As QDbCopyInfo)

        ' Matching is by reference: the slot holding the source element is repointed to the
        ' target's uid under the copy info; both slots can change in one call.
        If StrMem1Element Is iElementSource Then
            mStructureMember1.Value = iElementTarget.UidGet(iCopyInfo)
        End If

        If StrMem2Element Is iElementSource Then
            mStructureMember2.Value = iElementTarget.UidGet(iCopyInfo)
        End If

    End Sub
    ''' <summary>
    ''' Checks if both structure members are visible
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Function CheckStructureMemberVisibility() As Boolean

        Dim lVisibility As Boolean = True
        Dim lStructureMember1 As IQDStructureMember = Nothing
        Dim lStructureMember2 As IQDStructureMember = Nothing

        ' A member counts as hidden when its Hidden value is "X". Example: if member 1 is hidden,
        ' the result is False and member 2 is not looked up. An unset uid counts as visible, and
        ' an unresolvable uid is logged and also leaves the result True.
        If mStructureMember1.Value <> "" Then
            lStructureMember1 = CType(QDgGlobal.Elements(mStructureMember1.Value), IQDStructureMember)
            If Not lStructureMember1 Is Nothing Then
                lVisibility = Not CType(lStructureMember1, QDbElement).Hidden.Value = "X"
            Else
                Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod & mStructureMember1.Value & "  not in global elements", "")
            End If
        End If

        If lVisibility AndAlso mStructureMember2.Value <> "" Then
            lStructureMember2 = CType(QDgGlobal.Elements(mStructureMember2.Value()), IQDStructureMember)
            If Not lStructureMember2 Is Nothing Then
                lVisibility = Not CType(lStructureMember2, QDbElement).Hidden.Value = "X"
            Else
                Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod & mStructureMember2.Value & "  not in global elements", "")
            End If
        End If

        Return lVisibility

    End Function
End Class 'QDbConditionLine
