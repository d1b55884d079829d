' Holds one threshold row of an owning QDbException: an alert level, an operator and low and high
' values. FromTable fills these from an RSZ_X_RANGE row and ToTable writes them back along with
' fixed fields for a value row. Every read through HighValue first applies the operator rule that
' may clear the high value. ElementsGet passes the low and high values on to an element
' collection.
Imports com.sap.bi.et.Communication.RZX0
Imports r = com.sap.bi.et.QueryDesigner.QDgGlobal

'''<exclude/>
Class QDbExceptionValue
    Inherits QDbModelBase

    Implements IQDNamedObject


#Region "Base"

    ''' <summary>
    ''' The key goes to the base class, and the owning exception is kept for the Exception property.
    ''' </summary>
    Sub New(ByVal iKey As String, ByVal iException As QDbException)
        MyBase.New()
        MyBase.Key = iKey
        mException = iException
    End Sub

#End Region 'Base

#Region "Key"

    ''' <summary>
    ''' Shadows the base Key so that callers can only read it.
    ''' </summary>
    Public Shadows ReadOnly Property Key() As String
        Get
            Return MyBase.Key
        End Get
    End Property

#End Region 'Key

#Region "Properties"

    ''' <summary>
    ''' Every exception value reports the UID flag as a named object.
    ''' </summary>
    Public ReadOnly Property LowHighFlag() As QDeLowHighFlag Implements IQDNamedObject.LowHighFlag
        Get
            Return QDeLowHighFlag.UID
        End Get
    End Property

    Public Property Name() As String Implements IQDNamedObject.Name
        Get
            Return Key
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    Public Event RedisplayNecessary1(ByVal iSender As Object, ByVal iEventArgs As QDaChangeDetailEventArgs) Implements IQDNamedObject.RedisplayNecessary


#End Region 'Properties

#Region "IQDNamedObject"

    Public ReadOnly Property Text() As QDpText Implements IQDNamedObject.Text
        Get
            Return mText
        End Get
    End Property

#End Region 'IQDNamedObject


#Region "Deps"

    ''' <summary>
    ''' Returns no dependency collection for this object.
    ''' </summary>
    Protected Overrides ReadOnly Property Deps() As QDcCollectionBase
        Get
            Return Nothing
        End Get
    End Property

#End Region 'Deps

    Protected mException As QDbException = Nothing
    Public ReadOnly Property Exception() As QDbException
        Get
            Return mException
        End Get
    End Property

    Protected mAlertLevel As New QDpAlertLevel(Me)
    Public ReadOnly Property AlertLevel() As QDpAlertLevel
        Get
            Return mAlertLevel
        End Get
    End Property

    Protected mOperator As New QDpExceptionOperator(Me, "OperatorValue")
    Public ReadOnly Property OperatorValue() As QDpExceptionOperator
        Get
            Return mOperator
        End Get
    End Property

    Protected mLow As New QDpNamedObject(Me, "LowValue")
    Public ReadOnly Property LowValue() As QDpNamedObject
        Get
            Return mLow
        End Get
    End Property

    Protected mHigh As New QDpNamedObject(Me, "HighValue")
    Public ReadOnly Property HighValue() As QDpNamedObject
        Get
            ' BT and NB (the between and not-between range options) are the only operators that
            ' keep a high value. Any other operator clears mHigh on each read, so after switching
            ' from BT to EQ the old high value is dropped at the next read.
            If OperatorValue.Value <> "BT" AndAlso OperatorValue.Value <> "NB" Then
                mHigh.Value = Nothing
            End If

            Return mHigh
        End Get
    End Property

    Protected mExceptionLineList As QDcExceptionLine = Nothing

    ''' <summary>
    ''' Fillers for the range columns a row kind leaves unused: a value row is keyed by TERM and
    ''' a cell restriction row by FACTOR. FromTable reads neither filler back.
    ''' </summary>
    Protected Const cTERM As String = "0000"
    Protected Const cFACTOR As String = "0000"

    ''' <summary>
    ''' Rebuilds low and high from each side's flag, raw value and long text, resolving them against
    ''' iElements. High is set directly here, so the clearing rule only runs at the next HighValue
    ''' read.
    ''' </summary>
    Friend Overridable Sub FromTable(ByVal isRange As RSZ_X_RANGE, ByVal iElements As QDcElement)
        mAlertLevel.AbapValue = isRange.ALERTLEVEL
        mOperator.AbapValue = isRange.OPT
        mLow.Value = r.CreateValue(isRange.LOWFLAG, isRange.LOW, isRange.LOWTXTLG, iElements)
        mHigh.Value = r.CreateValue(isRange.HIGHFLAG, isRange.HIGH, isRange.HIGHTXTLG, iElements)
    End Sub


    Protected mText As New QDpText(Me, "Text")

    Friend Overridable Function ToTable(ByVal isRange As RSZ_X_RANGE, ByVal iEnum As Integer, ByVal iToTableInfo As QDbCopyInfo) As Boolean

        Dim lOk As Boolean = True

        ' ENUM holds the row position in a four-character ABAP form.
        isRange.ENUM = QDgEnum.ToAbap(iEnum, 4)
        ' These fields are the same for every value row; only TERM, taken from the key, varies.
        isRange.FACIOBJNM = "1VALUE"
        isRange.ATTRINM = ""
        isRange.TERM = Key
        isRange.FACTOR = cFACTOR
        isRange.FACTORTYPE = "0"
        ' The selection type comes from the low value alone.
        isRange.SELTP = QDgEnum.ToAbap(GetSELTP(mLow))
        isRange.SIGN = "I"
        isRange.OPT = mOperator.Value
        isRange.LOW = r.GetValue(mLow.Value, iToTableInfo)
        ' This reads through HighValue, so the clearing rule applies before the row gets the
        ' high value.
        isRange.HIGH = r.GetValue(HighValue.Value, iToTableInfo)
        ' Each flag is taken from the same object as its value, so a cleared high value is written
        ' with its matching flag.
        isRange.LOWFLAG = QDgEnum.ToAbap(r.GetValueFlag(mLow.Value))
        isRange.HIGHFLAG = QDgEnum.ToAbap(r.GetValueFlag(HighValue.Value))
        isRange.ALERTLEVEL = mAlertLevel.Value

        Return lOk

    End Function

    ''' <summary>
    ''' Constant and Value both map to Range, Nil maps to Nil, and UID maps to RestrictedKeyfigure.
    ''' </summary>
    Protected Function GetSELTP(ByVal iLow As QDpNamedObject) As QDeSelectionType
        Select Case r.GetValueFlag(iLow.Value)
            Case QDeLowHighFlag.Constant
                Return QDeSelectionType.Range

            Case QDeLowHighFlag.Value
                Return QDeSelectionType.Range

            Case QDeLowHighFlag.Nil
                Return QDeSelectionType.Nil

            Case QDeLowHighFlag.UID
                Return QDeSelectionType.RestrictedKeyfigure

        End Select
    End Function

    ''' <summary>
    ''' Resets only the four row values; the key, owner and text are kept.
    ''' </summary>
    Public Overridable Sub Clear()
        mAlertLevel.Value = Nothing
        mOperator.Value = Nothing
        mLow.Value = Nothing
        mHigh.Value = Nothing
    End Sub

    ''' <summary>
    ''' High is read through HighValue, so the clearing rule runs before the type check.
    ''' </summary>
    Public Overridable Sub ElementsGet(ByVal cElements As QDcElement, Optional ByVal iType As System.Type = Nothing)
        If r.TypeChecks.IsType(LowValue.Value, iType, True) Then cElements.Add(LowValue.Value, True)
        If r.TypeChecks.IsType(HighValue.Value, iType, True) Then cElements.Add(HighValue.Value, True)
    End Sub

End Class
