''' <summary>
''' Models a cell restriction of an exception as a characteristic, an operator and a low value, and
''' moves them to and from a range record: FromTable reads OPT, the low value and the characteristic
''' from FACIOBJNM, and ToTable writes them back together with the enum, term, key and a selection
''' type derived from the low value. Reading LowCellRestriction clears the low value when the
''' operator is AL, NA or AG. ElementsGet extends the base collection with the low value, when it is
''' an element, and with the drilldown that the query sheet holds for the characteristic, when the
''' exception's parent query has one.
''' </summary>
Friend Class QDbExceptionCellRestriction
    Inherits QDbExceptionValue

#Region " Constructors"
    Public Sub New(ByVal iKey As String, ByVal iException As QDbException)

        MyBase.New(iKey, iException)

    End Sub

#End Region 'Constructors

#Region " Members"
    Private mCharacteristic As New QDpCharacteristicQuery(Me, "Characteristic")
    Private mOperator As New QDpExceptionCellRestrictionOperator(Me, "OperatorCellRestriction")
    Private mLow As New QDpNamedObject(Me, "LowCellRestriction")

#End Region 'Members

#Region " from table"

    'read info out of table and fills this object.
    Friend Overrides Sub FromTable(ByVal isRange As Communication.RZX0.RSZ_X_RANGE, ByVal iElements As QDcElement)

        'operator
        mOperator.AbapValue = isRange.OPT

        'low
        mLow.Value = QDgGlobal.CreateValue(isRange.LOWFLAG, _
                                                            isRange.LOW, _
                                                            isRange.LOWTXTLG, _
                                                               iElements)

        'characteristic
        mCharacteristic.Value = isRange.FACIOBJNM

    End Sub

    Friend Overrides Function ToTable(ByVal isRange As Communication.RZX0.RSZ_X_RANGE, ByVal iEnum As Integer, ByVal iToTableInfo As QDbCopyInfo) As Boolean
        Dim lResult As Boolean = True

        isRange.ENUM = QDgEnum.ToAbap(iEnum, 4)
        isRange.FACIOBJNM = mCharacteristic.Value
        isRange.ATTRINM = ""
        isRange.TERM = cTERM
        isRange.FACTOR = Key
        isRange.FACTORTYPE = "0"
        isRange.SELTP = QDgEnum.ToAbap(GetSELTP(mLow))
        isRange.SIGN = "I"
        isRange.OPT = mOperator.Value
        isRange.LOW = QDgGlobal.GetValue(mLow.Value, iToTableInfo)
        isRange.LOWFLAG = QDgEnum.ToAbap(QDgGlobal.GetValueFlag(mLow.Value))
        Return lResult
    End Function ' ToTable
#End Region 'from table

#Region " deps "

    Protected Overrides ReadOnly Property Deps() As QDcCollectionBase
        Get
            'empty
            Return Nothing
        End Get
    End Property
#End Region 'deps

    Public ReadOnly Property Characteristic() As QDpCharacteristicQuery
        Get
            Characteristic = mCharacteristic
        End Get
    End Property

    Public ReadOnly Property OperatorCellRestriction() As QDpExceptionCellRestrictionOperator
        Get
            OperatorCellRestriction = mOperator
        End Get
    End Property

    Public ReadOnly Property LowCellRestriction() As QDpNamedObject
        Get
            If OperatorCellRestriction.Value = "AL" _
            OrElse OperatorCellRestriction.Value = "NA" OrElse OperatorCellRestriction.Value = "AG" Then
                mLow.Value = Nothing
            End If
            LowCellRestriction = mLow
        End Get
    End Property

    Public Overrides Sub Clear()
        MyBase.Clear()
        mCharacteristic.Value = Nothing
        mOperator.Value = Nothing
        mLow.Value = Nothing

    End Sub

    Public Overrides Sub ElementsGet(ByVal cElements As QDcElement, Optional ByVal iType As System.Type = Nothing)
        Dim lQuery As QDbQuery = Nothing
        Dim lQDbElement As QDbElement = Nothing
        Dim lQDbDrilldown As QDbDrilldown = Nothing

        MyBase.ElementsGet(cElements, iType)
        If TypeOf LowCellRestriction.Value Is QDbElement Then
            cElements.Add(CType(LowCellRestriction.Value, QDbElement), True)
        End If

        lQDbElement = Exception.Parent(QDeElementType.Query)
        If TypeOf lQDbElement Is QDbQuery Then
            lQuery = CType(lQDbElement, QDbQuery)

            If Not Characteristic Is Nothing AndAlso Not Characteristic.Value Is Nothing Then
                lQDbDrilldown = lQuery.Sheet.FindDrilldown(Characteristic.Value)
                If lQDbDrilldown IsNot Nothing Then  'without it exception goodFromTable fails

                    cElements.Add(lQDbDrilldown, True)

                End If
            End If

        End If

    End Sub


End Class 'QDbExceptionCellRestriction
