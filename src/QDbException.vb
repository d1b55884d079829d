' Models an exception element of a query: a condition made of alert-level value ranges, optional
' cell restrictions on characteristics, and up to two structure members that choose the cells it
' applies to and where it is shown. The FromTable overloads load it from RSZ_X_ELTDIR,
' RSZ_X_SELECT and RSZ_X_RANGE rows. The ToTable overloads write the select row and then the range
' rows in a fixed order: structure rows, then value rows, then cell-restriction rows. One edited
' value and one edited cell restriction act as a cursor for the Add, Remove, Select and New
' methods, which work on separate edited lists. Structure members are held as uid strings and
' resolved through QDgGlobal.Elements. UsingRefreshGet, ExchangeElementUID and the repair queue
' keep those references consistent.
Option Explicit On
Option Strict On


Imports Syncfusion.Windows.Forms.Tools
Imports Syncfusion.Windows.Forms.Grid
Imports System.Globalization

Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.Communication.RZX0
Imports com.sap.bi.et.Communication.IRZX0

''' <summary>
''' Adds exception-specific state to QDbSelection. Every property object is created with Me as its
''' owner, and other elements are always reached by uid through the global registry, never by a
''' stored object reference.
''' </summary>
Friend Class QDbException
    Inherits QDbSelection

    ''' <summary>
    ''' The one shared instance returned by EmptyInstance. The shared constructor builds it once,
    ''' before the class is first used.
    ''' </summary>
    Private Shared Empty As QDbException
    ''' <summary>
    ''' A counter shared by all exceptions. The base class reaches it through psElementNumber.
    ''' FromTable(RSZ_X_ELTDIR) raises it to the highest number it loads, and ResetElementNumber
    ''' sets it back to zero.
    ''' </summary>
    Private Shared sElementNumber As Integer
    ''' <summary>
    ''' TERM filler of the structure rows; FromTable does not read it back.
    ''' </summary>
    Private Const cTERM As String = "0000"

    Shared Sub New()
        Empty = New QDbException
        Empty.mDisplayOnDataCells.Value = True
    End Sub

    Public Overrides Function EmptyInstance() As QDbElement
        Return QDbException.Empty
    End Function

#Region " constructors and Init() "

    ''' <summary>
    ''' Both constructors call this, so the subtype, icon, display flags and required tables are the
    ''' same however the element is built. The Or joins three table flags into one mask. The
    ''' FromTable overloads set the matching bits in pLoadedTables as each table is read.
    ''' </summary>
    Private Sub Init()
        pElementSubType = QDeElementType.Exception
        pIconId = QDgConstants.IconId.Exception
        pRequiredTables = QueryTableName.RSZ_X_ELTDIR Or QueryTableName.RSZ_X_SELECT Or QueryTableName.RSZ_X_RANGE
        ' DisplayOnDataCells starts True. While it keeps its default, ToTable(RSZ_X_SELECT) writes
        ' EXC_NO_DISP_CELL as False, which agrees with this value.
        DisplayOnDataCells.Value = True
        DisplayOnTuple.Value = False
    End Sub

    ''' <summary>
    ''' default constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()
        Init()
    End Sub

    ''' <summary>
    ''' non-default constructor
    ''' </summary>
    ''' <param name="iUid"></param>
    ''' <remarks>used in <see cref="create">create</see></remarks>
    Public Sub New(ByVal iUid As String)
        MyBase.New(iUid)
        Init()
    End Sub

    ''' <summary>
    ''' create this class and add it to the global elements list
    ''' </summary>
    ''' <param name="iUid"></param>
    ''' <returns></returns>
    ''' <remarks>sets the parent if the parent is not yet set</remarks>
    Friend Shared Function Create(ByVal iUid As String) As QDbException
        ' The registry is checked first, so calling Create twice with one uid returns the same
        ' object rather than a second instance.
        Dim eElt As QDbElement = QDgGlobal.Elements(iUid)

        If eElt Is Nothing Then
            '  create the instance if it doesn't exist
            eElt = New QDbException(iUid)
        ElseIf Not TypeOf eElt Is QDbException Then
            ' A uid already used by another element type is an error. The thrown exception carries
            ' that element's uid, so the caller can identify the conflicting element.
            Throw New QDxElementException(String.Format("Element {0} ({1}) is of type {2}, requested type is {3}.", eElt.Text.Value, eElt.Uid, eElt.GetType.Name, "QDbException")) With {.Uid = eElt.Uid}
        End If

        ' The cast cannot fail here, because both paths that reach it leave eElt holding a
        ' QDbException.
        Return DirectCast(eElt, QDbException)
    End Function

#End Region

    Dim mDummyProp As QDpExceptionCellRestrictionOperator = New QDpExceptionCellRestrictionOperator(Me, "DummyProp")
    Private TEST_FOR_ARND As Boolean = False
    Private mActive As New QDpBoolean(Me, "Active")
    Private mExceptionType As New QDpExceptionType(Me)
    ''' <summary>
    ''' Holds the inverse of the EXC_NO_DISP_CELL column: FromTable stores Not flag, and ToTable
    ''' writes Not Value.
    ''' </summary>
    Private mDisplayOnDataCells As New QDpBoolean(Me, "DisplayOnDataCells")
    ''' <summary>
    ''' The display choice for the first structure. The code tests for three values: empty, "ALL"
    ''' and "SELECTED". Only "SELECTED" makes DisplayOnDataCellsStructureMember1 matter.
    ''' </summary>
    Private mDisplayOnDataCellsStructure1 As New QDpExceptionPresentationOnCells(Me, "DisplayOnDataCellsStructure1")
    Private mDisplayOnDataCellsStructure2 As New QDpExceptionPresentationOnCells(Me, "DisplayOnDataCellsStructure2")
    ''' <summary>
    ''' Uid of the member used for display when the first structure's choice is "SELECTED". ToTable
    ''' writes it as the HIGH of that structure's range row.
    ''' </summary>
    Private mDisplayOnDataCellsStructureMember1 As New QDpStructureMember(Me, "DisplayOnDataCellsStructureMember1")
    Private mDisplayOnDataCellsStructureMember2 As New QDpStructureMember(Me, "DisplayOnDataCellsStructureMember2")
    Private mPresentationOnTuple As New QDpExceptionPresentationOnTuple(Me)
    Private mDisplayOnTuple As New QDpExceptionDisplayOnTuple(Me)
    Private mEvaluateBeforeListCalculation As New QDpBoolean(Me, "EvaluateBeforeListCalculation")
    ''' <summary>
    ''' Uid of the condition member in the first structure. Empty or "ALL" means the whole
    ''' structure; any other value is written by ToTable as the LOW of a list-variant row.
    ''' </summary>
    Private mStructureMember1 As New QDpStructureMemberAll(Me, "StructureMember1")
    Private mStructureMember2 As New QDpStructureMemberAll(Me, "StructureMember2")
    ''' <summary>
    ''' The scratch value that the editing methods work on. AlertLevel, OperatorValue, LowValue and
    ''' HighValue forward to whatever object this field holds at the time they are read.
    ''' </summary>
    Private mEditedExceptionValue As New QDbExceptionValue("Edited Exception Value", Me)
    ''' <summary>
    ''' Filled by AddExceptionValue. GetNextKeyExceptionValue and SelectExceptionValue scan only
    ''' this list. FromTable, ToTable, IsInitial and CheckValues use mExceptionValues instead.
    ''' </summary>
    Private mEditedExceptionValues As New QDcExceptionLine(QDgGlobal.DisplayClassAndMethod)
    Private mExceptionValues As New QDcExceptionLine(QDgGlobal.DisplayClassAndMethod)
    ''' <summary>
    ''' The scratch cell restriction behind Characteristic, OperatorCellRestriction and
    ''' LowCellRestriction. It joins mEditedExceptionCellRestrictions only through
    ''' AddCellRestriction.
    ''' </summary>
    Private mEditedExceptionCellRestriction As New QDbExceptionCellRestriction("Edited Exception Cell Restriction", Me)
    Private mEditedExceptionCellRestrictions As New QDcExceptionLine(QDgGlobal.DisplayClassAndMethod)
    ''' <summary>
    ''' The loaded cell restrictions. FromTable fills this list from range rows, keyed by FACTOR.
    ''' ToTable writes it after the value rows, and EndInit links their characteristics to
    ''' drilldowns.
    ''' </summary>
    Private mExceptionCellRestrictions As New QDcExceptionLine(QDgGlobal.DisplayClassAndMethod)

    ''' <summary>
    ''' The working set of referenced elements for UsingRefreshGet. It is created on first use and
    ''' cleared at the start of every call, so nothing carries over between refreshes.
    ''' </summary>
    Private eElements As QDcElement

    Public ReadOnly Property DummyProp() As QDpExceptionCellRestrictionOperator
        Get
            Return mDummyProp
        End Get
    End Property

    ''' <summary>
    ''' Sets the shared counter back to zero. FromTable(RSZ_X_ELTDIR) then raises it again to the
    ''' largest number it loads.
    ''' </summary>
    Public Overloads Shared Sub ResetElementNumber()
        sElementNumber = 0
    End Sub

    ''' <summary>
    ''' Routes the base class's element numbering to the shared counter, so all exceptions draw
    ''' their numbers from one sequence.
    ''' </summary>
    Protected Overrides Property psElementNumber() As Integer
        Get
            Return sElementNumber
        End Get
        Set(ByVal Value As Integer)
            sElementNumber = Value
        End Set
    End Property

    'added for mixed structures---
    Public ReadOnly Property StrMem1Element() As IQDStructureMember
        Get
            ' Returns Nothing only when no uid is stored. Otherwise the registry's answer is
            ' returned, and an element that does not implement IQDStructureMember makes DirectCast
            ' throw InvalidCastException.
            Dim lStructureMember As IQDStructureMember = Nothing
            If mStructureMember1.Value <> String.Empty Then
                lStructureMember = DirectCast(QDgGlobal.Elements(mStructureMember1.Value), IQDStructureMember)
            End If
            Return CType(lStructureMember, IQDStructureMember)
        End Get
    End Property

    'added for mixed structures---
    Public ReadOnly Property StrMem2Element() As IQDStructureMember
        Get
            ' Same lookup as StrMem1Element, for the second structure member.
            Dim lStructureMember As IQDStructureMember = Nothing
            If mStructureMember2.Value <> String.Empty Then
                lStructureMember = DirectCast(QDgGlobal.Elements(mStructureMember2.Value), IQDStructureMember)
            End If
            Return CType(lStructureMember, IQDStructureMember)
        End Get
    End Property

    Private ReadOnly Property TextDefault() As String
        Get
            ' The default caption. GetElementNumber(False) is passed as the argument for the &1
            ' placeholder; because the counter is shared, each new exception gets a different
            ' number.
            Return QDgGlobal.TextPool("473", "Exception &1", GetElementNumber(False))
        End Get
    End Property

    Public Shadows ReadOnly Property Active() As QDpBoolean
        Get
            Return mActive
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base member. ToTable(RSZ_X_SELECT) sets Active to True while it is still
    ''' default, which matches this value.
    ''' </summary>
    Public Shadows ReadOnly Property ActiveDefault() As Boolean
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property ExceptionType() As QDpExceptionType
        Get
            Return mExceptionType
        End Get
    End Property

    Public ReadOnly Property ExceptionTypeDefault() As String
        Get
            Return "2"
        End Get
    End Property

    Public ReadOnly Property DisplayOnDataCells() As QDpBoolean
        Get
            Return mDisplayOnDataCells
        End Get
    End Property

    Public ReadOnly Property DisplayOnTuple() As QDpExceptionDisplayOnTuple
        Get
            Return mDisplayOnTuple
        End Get
    End Property

    Public ReadOnly Property EvaluateBeforeListCalculation() As QDpBoolean
        Get
            Return mEvaluateBeforeListCalculation
        End Get
    End Property

    Public ReadOnly Property EvaluateBeforeListCalculationDefault() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' value from the Query Designer
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>depends on the state of <see cref="DisplayOnDataCells">DisplayOnDataCells</see></remarks>
    Public ReadOnly Property PresentationOnTuple() As QDpExceptionPresentationOnTuple
        Get
            Return mPresentationOnTuple
        End Get
    End Property

    ''' <summary>
    ''' blank in the table
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>depends on the state of <see cref="DisplayOnDataCells">DisplayOnDataCells</see></remarks>
    Public ReadOnly Property PresentationOnTupleDefault() As String
        Get
            Return "1"
        End Get
    End Property

    Public ReadOnly Property DisplayOnDataCellsStructure1() As QDpExceptionPresentationOnCells
        Get
            Return mDisplayOnDataCellsStructure1
        End Get
    End Property

    Public ReadOnly Property DisplayOnDataCellsStructure2() As QDpExceptionPresentationOnCells
        Get
            Return mDisplayOnDataCellsStructure2
        End Get
    End Property

    Public ReadOnly Property DisplayOnDataCellsStructureMember1() As QDpStructureMember
        Get
            Return mDisplayOnDataCellsStructureMember1
        End Get
    End Property

    Public ReadOnly Property DisplayOnDataCellsStructureMember2() As QDpStructureMember
        Get
            Return mDisplayOnDataCellsStructureMember2
        End Get
    End Property

    Public ReadOnly Property StructureMember1() As QDpStructureMemberAll
        Get
            Return mStructureMember1
        End Get
    End Property

    Public ReadOnly Property StructureMember1Default() As String
        Get
            Return "ALL"
        End Get
    End Property

    Public ReadOnly Property StructureMember2() As QDpStructureMemberAll
        Get
            Return mStructureMember2
        End Get
    End Property

    Public ReadOnly Property StructureMember2Default() As String
        Get
            Return "ALL"
        End Get
    End Property

    ''' <summary>
    ''' The loaded values. FromTable fills this list from "1VALUE" range rows, keyed by TERM, and
    ''' ToTable writes them after the structure rows.
    ''' </summary>
    Public ReadOnly Property ExceptionValues() As QDcExceptionLine
        Get
            Return mExceptionValues
        End Get
    End Property

    Public ReadOnly Property ExceptionCellRestrictions() As QDcExceptionLine
        Get
            Return mExceptionCellRestrictions
        End Get
    End Property

    Public ReadOnly Property EditedExceptionValues() As QDcExceptionLine
        Get
            Return mEditedExceptionValues
        End Get
    End Property

    Public ReadOnly Property EditedExceptionCellRestrictions() As QDcExceptionLine
        Get
            Return mEditedExceptionCellRestrictions
        End Get
    End Property

    ''' <summary>
    ''' Assigning this changes what AlertLevel, OperatorValue, LowValue and HighValue return. The
    ''' object joins no list until AddExceptionValue is called.
    ''' </summary>
    Public Property EditedExceptionValue() As QDbExceptionValue
        Get
            Return mEditedExceptionValue
        End Get
        Set(ByVal Value As QDbExceptionValue)
            mEditedExceptionValue = Value
        End Set
    End Property

    ''' <summary>
    ''' Forwards to the current edited value, so the result changes after NewExceptionValue,
    ''' SelectExceptionValue or the setter replaces that object.
    ''' </summary>
    Public ReadOnly Property AlertLevel() As QDpAlertLevel
        Get
            Return mEditedExceptionValue.AlertLevel
        End Get
    End Property

    Public ReadOnly Property OperatorValue() As QDpExceptionOperator
        Get
            Return mEditedExceptionValue.OperatorValue
        End Get
    End Property

    Public ReadOnly Property LowValue() As QDpNamedObject
        Get
            Return mEditedExceptionValue.LowValue
        End Get
    End Property

    Public ReadOnly Property HighValue() As QDpNamedObject
        Get
            Return mEditedExceptionValue.HighValue
        End Get
    End Property

    ''' <summary>
    ''' Assigning this changes what Characteristic, OperatorCellRestriction and LowCellRestriction
    ''' return. The object joins the edited list only through AddCellRestriction.
    ''' </summary>
    Public Property EditedCellRestriction() As QDbExceptionCellRestriction
        Get
            Return mEditedExceptionCellRestriction
        End Get
        Set(ByVal Value As QDbExceptionCellRestriction)
            mEditedExceptionCellRestriction = Value
        End Set
    End Property

    ''' <summary>
    ''' Forwards to the current edited restriction; it follows NewCellRestriction and
    ''' SelectCellRestriction in the same way.
    ''' </summary>
    Public ReadOnly Property Characteristic() As QDpCharacteristicQuery
        Get
            Return mEditedExceptionCellRestriction.Characteristic
        End Get
    End Property

    Public ReadOnly Property OperatorCellRestriction() As QDpExceptionCellRestrictionOperator
        Get
            Return mEditedExceptionCellRestriction.OperatorCellRestriction
        End Get
    End Property

    Public ReadOnly Property LowCellRestriction() As QDpNamedObject
        Get
            Return mEditedExceptionCellRestriction.LowCellRestriction
        End Get
    End Property

    ''' <summary>
    ''' available characteristics for the Cell Restriction
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Characteristics() As QDcCharacteristic
        Get
            ' Builds a new collection on every read (see AvailableCharacteristics), so callers
            ' should not expect the same instance twice.
            Return AvailableCharacteristics()
        End Get
    End Property
#Region "Copy-Paste"

    Friend Overrides Sub FromTable(ByVal isEltDir As RSZ_X_ELTDIR, ByVal iElements As QDcElement)
        ' The base call comes first so that mElementNumber holds the loaded number before the
        ' shared counter is compared with it. Example: a counter of 3 and a loaded number of 5
        ' give 5; a later load with number 2 keeps 5.
        MyBase.FromTable(isEltDir, iElements)
        'store global ElementNumber
        sElementNumber = Math.Max(sElementNumber, mElementNumber)
    End Sub

    Protected Overrides Sub FromTable(ByVal isSelect As RSZ_X_SELECT, ByVal iElements As QDcElement)
        ' Marks RSZ_X_SELECT as read; the same bit is in the pRequiredTables mask set in Init.
        pLoadedTables = pLoadedTables Or QueryTableName.RSZ_X_SELECT

        'active 
        mActive.AbapValue = isSelect.ACTIVE
        'exceptionType
        mExceptionType.AbapValue = isSelect.EXCABSREL

        'blank an nodaten ausgeben aus tabelle ist nur an bei leer
        mDisplayOnDataCells.Value = Not QDgEnum.ToBoolean(isSelect.EXC_NO_DISP_CELL)

        'displayOnTuple
        mDisplayOnTuple.AbapValue = isSelect.EXC_DISP_TUPLE
        ' One column feeds both DisplayOnTuple and PresentationOnTuple. On output, ToTable takes
        ' EXC_DISP_TUPLE from PresentationOnTuple only.
        mPresentationOnTuple.AbapValue = isSelect.EXC_DISP_TUPLE
        'evaluate before ListCalculation
        mEvaluateBeforeListCalculation.AbapValue = isSelect.EXC_BEF_LISTCALC
    End Sub

    ''' <summary>
    ''' Routes each range row by FACIOBJNM. "1STRUC" rows set the structure members and display
    ''' choices, selected by FACTOR. "1VALUE" rows go to the exception value keyed by TERM. Every
    ''' other row goes to the cell restriction keyed by FACTOR. Rows with the same key reach the
    ''' same object, so one value or restriction can be built from several rows.
    ''' </summary>
    Protected Overrides Sub FromTable(ByVal isRange As RSZ_X_RANGE, ByVal iElements As QDcElement)
        'dieses Programm interpretiert die Tabellen isData und zerlegt sie in mehrere
        'Range Objekte
        'Diese Range Objekte werden in ausgebaut und in ein QDView gepackt

        Dim mValueUid As String = isRange.TERM
        ' Holds FACTOR. On structure rows, "0001" and "0002" pick the first or second structure.
        ' On cell-restriction rows it becomes the restriction key.
        Dim lEnum As String = isRange.FACTOR

        Dim lExceptionValue As QDbExceptionValue = Nothing
        Dim lExceptionCellRestriction As QDbExceptionCellRestriction = Nothing

        pLoadedTables = pLoadedTables Or QueryTableName.RSZ_X_RANGE

        Select Case isRange.FACIOBJNM
            Case "1STRUC"
                Dim lStructureMember As QDbElement = Nothing
                Dim lStructureBag As ArrayList = Nothing

                Select Case lEnum
                    ' For FACTOR "0001", LOW is the condition member uid and HIGH the display
                    ' choice. HIGH is used twice: once as the choice, and again as the display
                    ' member uid when the property then reports "SELECTED".
                    Case "0001"
                        'ListObjektvariante
                        mStructureMember1.AbapValue = isRange.LOW
                        mDisplayOnDataCellsStructure1.AbapValue = isRange.HIGH

                        'for mixed structures--------------------
                        If mDisplayOnDataCellsStructure1.Value = "SELECTED" Then
                            mDisplayOnDataCellsStructureMember1.AbapValue = isRange.HIGH
                        End If
                    Case "0002"
                        mStructureMember2.AbapValue = isRange.LOW
                        mDisplayOnDataCellsStructure2.AbapValue = isRange.HIGH

                        'for mixed structures--------------------
                        If mDisplayOnDataCellsStructure2.Value = "SELECTED" Then
                            mDisplayOnDataCellsStructureMember2.AbapValue = isRange.HIGH
                        End If
                    ' Any other FACTOR on a structure row only goes to the debug log. The repair
                    ' steps below still run for that row.
                    Case Else
                        Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod & "Unknown LOW", "")
                End Select

                'Build a bag for repair    -------------------------
                If isRange.LOW <> String.Empty Then
                    lStructureMember = iElements(isRange.LOW)
                    If lStructureMember IsNot Nothing AndAlso TypeOf lStructureMember Is IQDStructureMember AndAlso DirectCast(lStructureMember, IQDStructureMember).ParentStructure Is Nothing Then
                        lStructureBag = Nothing
                        ''check if structure exists and reference is found
                        Dim lStructure As QDbElement = iElements(isRange.ATTRINM)
                        If lStructure IsNot Nothing AndAlso TypeOf lStructure Is QDbStructure Then
                            CType(lStructureMember, IQDStructureMember).ParentStructure = DirectCast(lStructure, QDbStructure)
                            If Not lStructureMember.ErrorBag.Contains("AddToStructure") Then
                                lStructureMember.ErrorBag.Add("AddToStructure", lStructure)
                            End If
                            ' Each exception keeps one queue list. The first queued member creates
                            ' the list, and later members are appended to the stored list.
                            If ErrorBag.Contains("AddStructureMember") Then
                                lStructureBag = CType(ErrorBag.Item("AddStructureMember"), ArrayList)
                                lStructureBag.Add(lStructureMember)
                            Else
                                lStructureBag = New ArrayList
                                lStructureBag.Add(lStructureMember)
                                ErrorBag.Add("AddStructureMember", lStructureBag)
                            End If
                        End If
                    End If
                End If

                ' The same repair for the uid in HIGH. When HIGH holds "ALL", the lookup in
                ' iElements decides whether anything happens.
                If isRange.HIGH <> String.Empty Then
                    Dim RSZ_X_RANGE_High As QDbElement = iElements(isRange.HIGH)
                    If RSZ_X_RANGE_High IsNot Nothing AndAlso TypeOf RSZ_X_RANGE_High Is IQDStructureMember AndAlso DirectCast(RSZ_X_RANGE_High, IQDStructureMember).ParentStructure Is Nothing Then
                        lStructureBag = Nothing
                        ''check if structure exists and reference is found
                        Dim lStructure As QDbElement = iElements(isRange.ATTRINM)
                        If lStructure IsNot Nothing AndAlso TypeOf lStructure Is QDbStructure Then
                            CType(RSZ_X_RANGE_High, IQDStructureMember).ParentStructure = DirectCast(lStructure, QDbStructure)
                            If Not RSZ_X_RANGE_High.ErrorBag.Contains("AddToStructure") Then
                                RSZ_X_RANGE_High.ErrorBag.Add("AddToStructure", lStructure)
                            End If
                            If ErrorBag.Contains("AddStructureMember") Then
                                lStructureBag = CType(ErrorBag.Item("AddStructureMember"), ArrayList)
                                lStructureBag.Add(RSZ_X_RANGE_High)
                            Else
                                lStructureBag = New ArrayList
                                lStructureBag.Add(RSZ_X_RANGE_High)
                                ErrorBag.Add("AddStructureMember", lStructureBag)
                            End If
                        End If
                    End If
                End If

            Case "1VALUE"
                'Variante

                If mExceptionValues.Contains(mValueUid) Then
                    ' A value that already has this TERM is reused, so several rows with the same
                    ' TERM all feed one QDbExceptionValue, which reads each row through its own
                    ' FromTable.
                    lExceptionValue = CType(mExceptionValues.Item(mValueUid), QDbExceptionValue)
                Else
                    lExceptionValue = New QDbExceptionValue(mValueUid, Me)
                    mExceptionValues.Add(lExceptionValue)
                End If
                lExceptionValue.FromTable(isRange, iElements)
            ' Every other FACIOBJNM is treated as a cell-restriction row. Its key is FACTOR, not
            ' TERM.
            Case Else
                If mExceptionCellRestrictions.Contains(lEnum) Then
                    lExceptionCellRestriction = CType(mExceptionCellRestrictions.Item(lEnum), QDbExceptionCellRestriction)
                Else
                    lExceptionCellRestriction = New QDbExceptionCellRestriction(lEnum, Me)
                    mExceptionCellRestrictions.Add(lExceptionCellRestriction)
                End If
                lExceptionCellRestriction.FromTable(isRange, iElements)

        End Select
    End Sub

    ''' <summary>
    ''' After the base repair, and only if this element is marked repaired, runs RepairFinish on
    ''' each member queued by FromTable(RSZ_X_RANGE). The queue is removed from ErrorBag before the
    ''' loop, so a second call finds nothing left to do.
    ''' </summary>
    Public Overrides Sub RepairFinish()
        'here the structure members for mixed structures are repaired
        MyBase.RepairFinish()

        'now repair the mixed structures
        '----new for mixed structures ------START
        Dim lStructureMembers As ArrayList
        If IsRepaired AndAlso ErrorBag.Contains("AddStructureMember") Then
            lStructureMembers = CType(ErrorBag.Item("AddStructureMember"), ArrayList)
            ErrorBag.Remove("AddStructureMember")
            Dim lStructureMember As QDbElement
            For Each lStructureMember In lStructureMembers
                lStructureMember.RepairFinish()
            Next lStructureMember
        End If
        '----new for mixed structures ------End
    End Sub


    ''' <summary>
    ''' After loading, links each loaded cell restriction's characteristic to the matching sheet
    ''' drilldown in Using, the same step AddCellRestriction takes for edited restrictions. Without
    ''' a parent query nothing happens. A restriction with an empty characteristic, or one the sheet
    ''' has no drilldown for, is skipped.
    ''' </summary>
    Public Overrides Sub EndInit()
        MyBase.EndInit()

        Dim mFoundCharacteristic As QDbCharacteristic = Nothing
        Dim mDrilldown As QDbDrilldown = Nothing
        Dim eEC As QDbExceptionCellRestriction

        Dim lQuery As QDbQuery = CType(Me.Parent(QDeElementType.Query), QDbQuery)

        ' for DrillDowns
        If Not lQuery Is Nothing Then
            For Each eEC In Me.ExceptionCellRestrictions
                If Not eEC.Characteristic.Value Is Nothing AndAlso eEC.Characteristic.Value <> String.Empty Then
                    mFoundCharacteristic = QDbCharacteristic.Create(eEC.Characteristic.Value)
                    mDrilldown = lQuery.Sheet.FindDrilldown(mFoundCharacteristic)
                    If Not mDrilldown Is Nothing Then
                        ' The drilldown is added unless Using already contains the characteristic
                        ' itself.
                        If Not Me.Using.Contains(mFoundCharacteristic) Then
                            Me.UsingAdd(mDrilldown)
                        End If
                    End If
                End If
            Next eEC
        End If
    End Sub

    ''' <summary>
    ''' Always returns True. The row is added only when the row builder reports success, and the
    ''' builder in this class always does.
    ''' </summary>
    Protected Overrides Function ToTable(ByVal itSelect As RSZ_X_SELECTTable, ByVal iToTableInfo As QDbCopyInfo) As Boolean
        Dim lLine As New Communication.RZX0.RSZ_X_SELECT

        If Me.ToTable(lLine, iToTableInfo) Then
            itSelect.Add(lLine)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Sets the fixed identifiers, then converts each property. Active, PresentationOnTuple and
    ''' EvaluateBeforeListCalculation get their default value assigned first when still default, so
    ''' writing the row also changes those property objects.
    ''' </summary>
    Protected Overloads Function ToTable(ByVal isSelect As Communication.RZX0.RSZ_X_SELECT, ByVal iToTableInfo As QDbCopyInfo) As Boolean
        isSelect.ELTUID = Me.UidGet(iToTableInfo)
        isSelect.IOBJNM = "1EXCEPTION"
        isSelect.SORT = "1"
        isSelect.CONIOBJNM = ""
        isSelect.CONTYPE = "2"

        'active
        If Me.Active.IsDefault Then Me.Active.Value = True
        ' Active is set to True while still default, so ACTIVE is written from a concrete value.
        isSelect.ACTIVE = QDgEnum.ToAbap(mActive.Value)

        'exceptionType
        isSelect.EXCABSREL = mExceptionType.Value

        'blank an nodaten ausgeben aus tabelle ist nur an bei leer
        If mDisplayOnDataCells.IsDefault Then
            ' While DisplayOnDataCells is default, the flag is written as False. That means cells
            ' show the exception, matching the True that Init sets.
            isSelect.EXC_NO_DISP_CELL = QDgEnum.ToAbap(False)
        Else
            isSelect.EXC_NO_DISP_CELL = QDgEnum.ToAbap(Not Me.mDisplayOnDataCells.Value)
        End If


        'displayOnTuple
        If Me.mPresentationOnTuple.IsDefault Then Me.mPresentationOnTuple.Value = "1"
        ' The value "1" assigned here equals PresentationOnTupleDefault.
        isSelect.EXC_DISP_TUPLE = mPresentationOnTuple.AbapValue

        'evaluate before ListCalculation
        If Me.mEvaluateBeforeListCalculation.IsDefault Then Me.mEvaluateBeforeListCalculation.Value = Me.EvaluateBeforeListCalculationDefault
        ' The value assigned while the property is default is
        ' EvaluateBeforeListCalculationDefault, which is True.
        isSelect.EXC_BEF_LISTCALC = QDgEnum.ToAbap(Me.mEvaluateBeforeListCalculation.Value)

        Return True
    End Function

    ''' <summary>
    ''' Writes the range rows in a fixed order: one row for each sheet structure (first, then
    ''' second), then one for each loaded value, then one for each loaded cell restriction. lEnum
    ''' numbers every row and keeps counting across all three groups. lFactor numbers only the
    ''' structure rows and is what FromTable reads back as "0001" or "0002".
    ''' </summary>
    Protected Overrides Function ToTable(ByVal itRange As RSZ_X_RANGETable, ByVal iToTableInfo As QDbCopyInfo) As Boolean
        Dim lRangeLine As Communication.RZX0.RSZ_X_RANGE = Nothing
        ' Example: with both structures, two values and one restriction, the structure rows get
        ' ENUM 1 and 2, the values 3 and 4, and the restriction 5. A skipped row still uses up its
        ' number.
        Dim lEnum As Integer = 1
        ' The factor follows the structures that exist, not the stored slot. If the sheet has only
        ' a second structure, its row gets FACTOR 1 and reads back as StructureMember1.
        Dim lFactor As Integer = 1
        Dim mQuery As QDbQuery = CType(Me.Parent(QDeElementType.Query), QDbQuery)

        Dim mStructure1 As QDbStructure = Nothing
        Dim mStructure2 As QDbStructure = Nothing
        Dim lStructureMember1 As IQDStructureMember = Nothing
        Dim lStructureMember2 As IQDStructureMember = Nothing
        Dim lDisplayStructureMember1 As IQDStructureMember = Nothing
        Dim lDisplayStructureMember2 As IQDStructureMember = Nothing


        'impossible to have this if -  happens normal use
        Log.Debug.Assert(Not mQuery Is Nothing, QDgGlobal.DisplayClassAndMethod & "parent query not found", "")
        'sort structures
        Me.OrderStructures()

        ' Members are resolved only after OrderStructures, which can swap the two stored uids so
        ' that slot one matches FirstStructure.
        mStructure1 = mQuery.Sheet.FirstStructure
        mStructure2 = mQuery.Sheet.SecondStructure

        ' "ALL" and empty both mean the whole structure, so no member is looked up. Any other
        ' value must name an IQDStructureMember in the registry, or CType throws.
        If mStructureMember1.Value IsNot Nothing AndAlso mStructureMember1.Value <> String.Empty AndAlso mStructureMember1.Value <> "ALL" Then lStructureMember1 = CType(QDgGlobal.Elements(mStructureMember1.Value), IQDStructureMember)
        If mStructureMember2.Value IsNot Nothing AndAlso mStructureMember2.Value <> String.Empty AndAlso mStructureMember2.Value <> "ALL" Then lStructureMember2 = CType(QDgGlobal.Elements(mStructureMember2.Value), IQDStructureMember)

        ' The display members are looked up whatever the display choice is; only the "SELECTED"
        ' branches below use them.
        If mDisplayOnDataCellsStructureMember1.Value IsNot Nothing AndAlso mDisplayOnDataCellsStructureMember1.Value <> String.Empty Then lDisplayStructureMember1 = CType(QDgGlobal.Elements(mDisplayOnDataCellsStructureMember1.Value), IQDStructureMember)
        If mDisplayOnDataCellsStructureMember2.Value IsNot Nothing AndAlso mDisplayOnDataCellsStructureMember2.Value <> String.Empty Then lDisplayStructureMember2 = CType(QDgGlobal.Elements(mDisplayOnDataCellsStructureMember2.Value), IQDStructureMember)

        ' For the whole structure: an empty display choice writes a plain structure row; "ALL"
        ' writes the same row with HIGH "ALL" flagged as a constant; "SELECTED" puts the display
        ' member uid in HIGH. When a member is stored, a list-variant row with that member in LOW
        ' is used instead, with the same three HIGH variants. Any other display value writes no
        ' row.
        If mStructure1 IsNot Nothing Then
            lRangeLine = Me.NewRangeLine(iToTableInfo)
            If mStructureMember1.Value = String.Empty OrElse mStructureMember1.Value = "ALL" Then
                If mDisplayOnDataCellsStructure1.Value = String.Empty Then
                    If Me.ToTable(lRangeLine, iToTableInfo, mStructure1, lEnum, lFactor) Then itRange.Add(lRangeLine)
                ElseIf mDisplayOnDataCellsStructure1.Value = "ALL" Then
                    If Me.ToTable(lRangeLine, iToTableInfo, mStructure1, lEnum, lFactor) Then
                        lRangeLine.HIGH = "ALL"
                        lRangeLine.HIGHFLAG = QDgEnum.ToAbap(QDeLowHighFlag.Constant)
                        itRange.Add(lRangeLine)
                    End If
                ElseIf mDisplayOnDataCellsStructure1.Value = "SELECTED" Then
                    If lDisplayStructureMember1 IsNot Nothing Then
                        If Me.ToTable(lRangeLine, iToTableInfo, mStructure1, lDisplayStructureMember1, lEnum, lFactor) Then itRange.Add(lRangeLine)
                    Else
                        Log.Debug.Assert(True, QDgGlobal.DisplayClassAndMethod & "lDisplayStructureMember1 Is Nothing", "")
                    End If
                End If
            Else
                If lStructureMember1 IsNot Nothing Then
                    If mDisplayOnDataCellsStructure1.Value = String.Empty Then
                        If Me.ToTable(lRangeLine, iToTableInfo, lStructureMember1, lEnum, lFactor) Then itRange.Add(lRangeLine)
                    ElseIf mDisplayOnDataCellsStructure1.Value = "ALL" Then
                        If Me.ToTable(lRangeLine, iToTableInfo, lStructureMember1, lEnum, lFactor) Then
                            lRangeLine.HIGH = "ALL"
                            lRangeLine.HIGHFLAG = QDgEnum.ToAbap(QDeLowHighFlag.Constant)
                            itRange.Add(lRangeLine)
                        End If
                    ElseIf mDisplayOnDataCellsStructure1.Value = "SELECTED" Then
                        If lDisplayStructureMember1 IsNot Nothing Then
                            If Me.ToTable(lRangeLine, iToTableInfo, lStructureMember1, lDisplayStructureMember1, lEnum, lFactor) Then itRange.Add(lRangeLine)
                        Else
                            Log.Debug.Assert(True, QDgGlobal.DisplayClassAndMethod & "lDisplayStructureMember1 Is Nothing", "")
                        End If
                    End If
                Else
                    Log.Debug.Assert(True, QDgGlobal.DisplayClassAndMethod & "lStructureMember1 Is Nothing", "")
                End If
            End If
            ' Both counters grow whether or not a row was added, so later rows never reuse the
            ' first structure's numbers.
            lEnum = lEnum + 1
            lFactor = lFactor + 1

        End If

        ' Same choice table as for the first structure, using the second slot's member and display
        ' settings.
        If mStructure2 IsNot Nothing Then
            lRangeLine = Me.NewRangeLine(iToTableInfo)
            If mStructureMember2.Value = String.Empty OrElse mStructureMember2.Value = "ALL" Then
                If mDisplayOnDataCellsStructure2.Value = String.Empty Then
                    If Me.ToTable(lRangeLine, iToTableInfo, mStructure2, lEnum, lFactor) Then itRange.Add(lRangeLine)
                ElseIf mDisplayOnDataCellsStructure2.Value = "ALL" Then
                    If Me.ToTable(lRangeLine, iToTableInfo, mStructure2, lEnum, lFactor) Then
                        lRangeLine.HIGH = "ALL"
                        lRangeLine.HIGHFLAG = QDgEnum.ToAbap(QDeLowHighFlag.Constant)
                        itRange.Add(lRangeLine)
                    End If
                ElseIf mDisplayOnDataCellsStructure2.Value = "SELECTED" Then
                    If lDisplayStructureMember2 IsNot Nothing Then
                        If Me.ToTable(lRangeLine, iToTableInfo, mStructure2, lDisplayStructureMember2, lEnum, lFactor) Then itRange.Add(lRangeLine)
                    Else
                        Log.Debug.Assert(True, QDgGlobal.DisplayClassAndMethod & "lDisplayStructureMember2 Is Nothing", "")
                    End If
                End If
            Else
                If lStructureMember2 IsNot Nothing Then
                    If mDisplayOnDataCellsStructure2.Value = String.Empty Then
                        If Me.ToTable(lRangeLine, iToTableInfo, lStructureMember2, lEnum, lFactor) Then itRange.Add(lRangeLine)
                    ElseIf mDisplayOnDataCellsStructure2.Value = "ALL" Then
                        If Me.ToTable(lRangeLine, iToTableInfo, lStructureMember2, lEnum, lFactor) Then
                            lRangeLine.HIGH = "ALL"
                            lRangeLine.HIGHFLAG = QDgEnum.ToAbap(QDeLowHighFlag.Constant)
                            itRange.Add(lRangeLine)
                        End If
                    ElseIf mDisplayOnDataCellsStructure2.Value = "SELECTED" Then
                        If lDisplayStructureMember2 IsNot Nothing Then
                            If Me.ToTable(lRangeLine, iToTableInfo, lStructureMember2, lDisplayStructureMember2, lEnum, lFactor) Then itRange.Add(lRangeLine)
                        Else
                            Log.Debug.Assert(True, QDgGlobal.DisplayClassAndMethod & "lDisplayStructureMember2 Is Nothing", "")
                        End If
                    End If
                Else
                    Log.Debug.Assert(True, QDgGlobal.DisplayClassAndMethod & "lStructureMember2 Is Nothing", "")
                End If
            End If
            lEnum = lEnum + 1
            lFactor = lFactor + 1
        End If

        ' Each value fills a fresh row carrying the next ENUM. A value that reports failure adds
        ' no row but still uses up its number.
        For Each lExceptionValue As QDbExceptionValue In mExceptionValues
            lRangeLine = Me.NewRangeLine(iToTableInfo)
            If lExceptionValue.ToTable(lRangeLine, lEnum, iToTableInfo) Then
                itRange.Add(lRangeLine)
            End If
            lEnum = lEnum + 1
        Next lExceptionValue

        ' Cell restrictions continue numbering after the last value, so their ENUMs always come
        ' after the value rows.
        For Each qExceptionCellRestriction As QDbExceptionCellRestriction In mExceptionCellRestrictions
            lRangeLine = Me.NewRangeLine(iToTableInfo)
            If qExceptionCellRestriction.ToTable(lRangeLine, lEnum, iToTableInfo) Then
                itRange.Add(lRangeLine)
            End If
            lEnum = lEnum + 1
        Next qExceptionCellRestriction

        Return True
    End Function

    ''' <summary>
    ''' standard query
    ''' </summary>
    ''' <param name="isRange"></param>
    ''' <param name="iToTableInfo"></param>
    ''' <param name="iStrucMemLow"></param>
    ''' <param name="iStrucMemHigh"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Overloads Function ToTable(ByVal isRange As RSZ_X_RANGE, ByVal iToTableInfo As QDbCopyInfo, ByVal iStrucMemLow As IQDStructureMember, ByVal iStrucMemHigh As IQDStructureMember, ByVal iEnum As Integer, ByVal iFactor As Integer) As Boolean
        ' Builds the list-variant row for the condition member, then overwrites HIGH with the
        ' display member's uid and flags it as a uid.
        Dim lOK As Boolean = Me.ToTable(isRange, iToTableInfo, iStrucMemLow, iEnum, iFactor)

        isRange.HIGH = iStrucMemHigh.UidGet(iToTableInfo)
        isRange.HIGHFLAG = QDgEnum.ToAbap(QDeLowHighFlag.UID)

        Return lOK
    End Function

    ''' <summary>
    ''' structure list variant
    ''' </summary>
    ''' <param name="isRange"></param>
    ''' <param name="iToTableInfo"></param>
    ''' <param name="iStrucMem"></param>
    ''' <param name="iEnum"></param>
    ''' <param name="iFactor"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Overloads Function ToTable(ByVal isRange As RSZ_X_RANGE, ByVal iToTableInfo As QDbCopyInfo, ByVal iStrucMem As IQDStructureMember, ByVal iEnum As Integer, ByVal iFactor As Integer) As Boolean
        ' ATTRINM comes from the member's own ParentStructure, not from the sheet structure chosen
        ' by the caller. A member whose ParentStructure is Nothing makes this line throw
        ' NullReferenceException.
        Dim lOK As Boolean = True

        Me.ToTable(isRange, iToTableInfo, iEnum, iFactor)
        isRange.ATTRINM = iStrucMem.ParentStructure.UidGet(iToTableInfo)
        isRange.SELTP = "7"
        ' The row restricts to a single member: OPT is Equal and LOW holds that member's uid,
        ' flagged as a uid.
        isRange.OPT = QDgEnum.ToAbap(QDeOpt.Equal)
        isRange.LOW = iStrucMem.UidGet(iToTableInfo)
        isRange.LOWFLAG = QDgEnum.ToAbap(QDeLowHighFlag.UID)
        Return lOK
    End Function

    ''' <summary>
    ''' standard query
    ''' </summary>
    ''' <param name="isRange"></param>
    ''' <param name="iToTableInfo"></param>
    ''' <param name="iStructure"></param>
    ''' <param name="iEnum"></param>
    ''' <param name="iFactor"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Overloads Function ToTable(ByVal isRange As RSZ_X_RANGE, ByVal iToTableInfo As QDbCopyInfo, ByVal iStructure As QDbStructure, ByVal iEnum As Integer, ByVal iFactor As Integer) As Boolean
        ' The whole-structure row. LOW and LOWFLAG are blank and OPT is All; on load the blank LOW
        ' is handed to the structure member property as it stands.
        Dim lOK As Boolean = True

        Me.ToTable(isRange, iToTableInfo, iEnum, iFactor)
        isRange.ATTRINM = iStructure.UidGet(iToTableInfo)
        isRange.SELTP = "0"
        isRange.OPT = QDgEnum.ToAbap(QDeOpt.All)
        isRange.LOW = ""
        isRange.LOWFLAG = ""

        Return lOK
    End Function

    ''' <summary>
    ''' structure variant
    ''' </summary>
    ''' <param name="isRange"></param>
    ''' <param name="iToTableInfo"></param>
    ''' <param name="iStructure"></param>
    ''' <param name="iStrucMem"></param>
    ''' <param name="iEnum"></param>
    ''' <param name="iFactor"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Overloads Function ToTable(ByVal isRange As RSZ_X_RANGE, ByVal iToTableInfo As QDbCopyInfo, ByVal iStructure As QDbStructure, ByVal iStrucMem As IQDStructureMember, ByVal iEnum As Integer, ByVal iFactor As Integer) As Boolean
        Dim lOK As Boolean = True

        ' The same row as the whole-structure case, with HIGH set to the display member's uid.
        Me.ToTable(isRange, iToTableInfo, iEnum, iFactor)
        isRange.ATTRINM = iStructure.UidGet(iToTableInfo)
        isRange.SELTP = "0"
        isRange.OPT = QDgEnum.ToAbap(QDeOpt.All)
        isRange.LOW = ""
        isRange.LOWFLAG = ""

        isRange.HIGH = iStrucMem.UidGet(iToTableInfo)
        isRange.HIGHFLAG = QDgEnum.ToAbap(QDeLowHighFlag.UID)
        Return lOK
    End Function

    ''' <summary>
    ''' standard query
    ''' </summary>
    ''' <param name="isRange"></param>
    ''' <param name="iToTableInfo"></param>
    ''' <param name="iEnum"></param>
    ''' <param name="iFactor"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Overloads Function ToTable(ByVal isRange As RSZ_X_RANGE, ByVal iToTableInfo As QDbCopyInfo, ByVal iEnum As Integer, ByVal iFactor As Integer) As Boolean
        Dim lOK As Boolean = True

        ' Fields shared by every structure row. FromTable recognises the row by FACIOBJNM "1STRUC"
        ' and routes it by FACTOR; it does not read ENUM, and it ignores TERM on these rows.
        isRange.ENUM = QDgEnum.ToAbap(iEnum, 4)
        isRange.FACIOBJNM = "1STRUC"
        isRange.TERM = cTERM
        isRange.FACTOR = QDgEnum.ToAbap(iFactor, 4)
        isRange.FACTORTYPE = "0"
        isRange.SIGN = "I"

        Return lOK
    End Function

#End Region

    ''' <summary>
    ''' Filters referenced elements into a collection. Structure members, structures, drilldowns and
    ''' variables whose resolved type is "4" or "1" are added; anything else is dropped. Select Case
    ''' True takes the first branch that matches, so the variable test is made before the drilldown
    ''' test.
    ''' </summary>
    Private Overloads Sub UsingRefreshAdd(ByVal iElement As QDbElement, ByVal cElements As QDcElement)
        Dim cVarType As String

        Select Case True
            Case TypeOf iElement Is IQDStructureMember
                cElements.Add(iElement, True)
            Case TypeOf iElement Is QDbStructure
                cElements.Add(iElement, True)
            Case TypeOf iElement Is QDbVariable
                cVarType = DirectCast(iElement, QDbVariable).VariableType.ValueResolved
                If cVarType = "4" OrElse cVarType = "1" Then
                    cElements.Add(iElement, True)
                Else
                    '  rest läuft über Exceptions
                    '  List als Liste und als Drilldown
                End If
            Case QDgGlobal.TypeChecks.IsDrilldown(iElement)
                cElements.Add(iElement, True)
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Rebuilds the reference set from the current state. It collects the condition members, the
    ''' display members (only when their choice is "SELECTED"), elements inside loaded and edited
    ''' restrictions, and elements inside loaded values. The filtered set goes into eElementsNew,
    ''' and the filtered current Using list into eElementsOld.
    ''' </summary>
    Protected Overrides Sub UsingRefreshGet(ByVal eElementsOld As QDcElement, ByVal eElementsNew As QDcElement)
        Dim eElt As QDbElement

        ' The cache is created on first use and emptied on each call, so a removed reference
        ' cannot survive into the next refresh.
        If Me.eElements Is Nothing Then Me.eElements = New QDcElement(QDgGlobal.DisplayClassAndMethod & "- old elements")
        Me.eElements.Clear()

        MyBase.UsingRefreshGet(eElementsOld, eElementsNew)

        '  Using use element in condition members
        eElt = QDgGlobal.Elements(mStructureMember1.Value)
        If Not eElt Is Nothing Then Me.eElements.Add(eElt, True)
        eElt = QDgGlobal.Elements(mStructureMember2.Value)
        If Not eElt Is Nothing Then Me.eElements.Add(eElt, True)

        '  Using use elements for exception display on data cell
        If mDisplayOnDataCellsStructure1.Value = "SELECTED" Then
            eElt = QDgGlobal.Elements(mDisplayOnDataCellsStructureMember1.Value)
            If Not eElt Is Nothing Then Me.eElements.Add(eElt, True)
        End If
        If mDisplayOnDataCellsStructure2.Value = "SELECTED" Then
            eElt = QDgGlobal.Elements(mDisplayOnDataCellsStructureMember2.Value)
            If Not eElt Is Nothing Then Me.eElements.Add(eElt, True)
        End If

        '  Using use elements for exception values
        mExceptionCellRestrictions.ElementsGet(eElements, Nothing)
        mEditedExceptionCellRestrictions.ElementsGet(eElements, Nothing)
        mExceptionValues.ElementsGet(eElements, GetType(QDbElement))

        For Each eElt In eElements
            UsingRefreshAdd(eElt, eElementsNew)
        Next

        '  if condition is exchanged, use elements, which are not used anymore
        '  are automatically deleted
        For Each eElt In Me.Using
            UsingRefreshAdd(eElt, eElementsOld)
        Next eElt
    End Sub

    ''' <summary>
    ''' This element's own uid references are rewritten before the base class runs. They are matched
    ''' by the source's Key and replaced with the target's uid under the given copy info.
    ''' </summary>
    Protected Overrides Sub ExchangeElementDetail(ByVal iElementSource As QDbElement, ByVal iElementTarget As QDbElement, ByVal iCopyInfo As QDbCopyInfo)
        ExchangeElementUID(iElementSource.Key, iElementTarget.UidGet(iCopyInfo))
        MyBase.ExchangeElementDetail(iElementSource, iElementTarget, iCopyInfo)
    End Sub

    ''' <summary>
    ''' Rewrites only the four structure-member uid properties. References held inside exception
    ''' values and cell restrictions are not changed by this method.
    ''' </summary>
    Public Sub ExchangeElementUID(ByVal iSourceUID As String, ByVal iTargetUID As String)

        ' exception restriction
        If mStructureMember1.Value = iSourceUID Then mStructureMember1.Value = iTargetUID
        If mStructureMember2.Value = iSourceUID Then mStructureMember2.Value = iTargetUID

        If mDisplayOnDataCellsStructureMember1.Value = iSourceUID Then mDisplayOnDataCellsStructureMember1.Value = iTargetUID
        If mDisplayOnDataCellsStructureMember2.Value = iSourceUID Then mDisplayOnDataCellsStructureMember2.Value = iTargetUID

    End Sub

    ''' <summary>
    ''' Rule: If Area Then Paste, no Before or After
    ''' </summary>
    ''' <param name="cPasteInfo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PasteAllowed(ByVal cPasteInfo As QDbPasteInfo) As QDeRelativePositions
        ' Only an exception source is considered, and only when a parent area of the target type
        ' exists. The area decides whether pasting is possible at all. Any answer other than Nil
        ' is widened to AboveAndBelow, and NewTargetView is cleared whenever the area was asked.
        Dim cRelativePossibility As QDeRelativePositions = QDeRelativePositions.Nil
        Dim cArea As QDbArea

        cArea = ParentArea(cPasteInfo.TargetAreaType)

        If cPasteInfo.SourceIsException AndAlso Not cArea Is Nothing Then
            cRelativePossibility = cArea.PasteAllowed(cPasteInfo)
            cPasteInfo.NewTargetView = Nothing
            If cRelativePossibility <> QDeRelativePositions.Nil Then
                cRelativePossibility = QDeRelativePositions.AboveAndBelow
            End If
        End If

        Return cRelativePossibility
    End Function


    Public Overrides Function Paste(ByVal iPasteInfo As QDbPasteInfo, ByVal iRelativePosition As QDeRelativePositions, ByRef eUndoBuffer As QDbUndoRedoBuffer) As Boolean
        ' Expects the same parent area that PasteAllowed found. If ParentArea returns Nothing,
        ' this call throws NullReferenceException.
        Return ParentArea(iPasteInfo.TargetAreaType).DoAreaPaste(Me, iRelativePosition, iPasteInfo, eUndoBuffer)
    End Function

    Default Public Overrides ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
        Get
            ' Only the object name is specific to exceptions; every other description type comes
            ' from the base class.
            Select Case iDescriptionType
                Case QDeDescriptionType.ObjectName
                    Description = QDgGlobal.TextPool("169", "Exception")
                Case Else
                    Description = MyBase.Description(iDescriptionType)
            End Select
        End Get
    End Property

    Public Overrides ReadOnly Property IconId() As Integer
        Get
            ' WithSwitch(False) selects the switched icon; otherwise the plain exception icon set
            ' in Init is used.
            If Me.WithSwitch(False) Then
                Return QDgConstants.IconId.ExceptionSwitched
            End If
            Return QDgConstants.IconId.Exception
        End Get
    End Property

    Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext, ByRef cResult As QDeCommandAllowed)
        Select Case iCommand.Name
            Case "EditElement"
                ' EditElement is marked allowed before the base class runs, so the base call can
                ' still change the result.
                QDgGlobal.ToCommandAllowed(True, cResult)

            Case Else
                'nothing to do
        End Select
        MyBase.CommandAllowed(iCommand, iCommandContext, cResult)

    End Sub

    Public Overrides Sub ContextMenu(ByVal iCommandContext As QDbCommandContext, ByRef cPopupMenu As QDePopupMenu)
        ' Adds the EditElement entry to whatever menu flags the caller passed, then lets the base
        ' class add its own.
        cPopupMenu = cPopupMenu Or QDePopupMenu.EditElement
        MyBase.ContextMenu(iCommandContext, cPopupMenu)
    End Sub

#Region "helper functions, properties "

    ''' <summary>
    ''' Puts the stored condition members in sheet order, matching each member to FirstStructure or
    ''' SecondStructure through its ParentStructure. Example: slot one holds a member of the second
    ''' structure and slot two a member of the first. Then Temp1 is member two and Temp2 is member
    ''' one, the first test holds, and the uids swap. Needs a parent query with a sheet, since
    ''' mQuery is used unchecked.
    ''' </summary>
    Private Sub OrderStructures()
        'is only valid for mixed structures

        Dim mQuery As QDbQuery = CType(Me.Parent(QDeElementType.Query), QDbQuery)
        Dim mStructure1 As QDbStructure = mQuery.Sheet.FirstStructure
        Dim mStructure2 As QDbStructure = mQuery.Sheet.SecondStructure
        Dim lStructureMember1 As IQDStructureMember = Nothing
        Dim lStructureMember2 As IQDStructureMember = Nothing
        Dim lStructureMember1Temp As IQDStructureMember = Nothing
        Dim lStructureMember2Temp As IQDStructureMember = Nothing

        If mStructureMember1.Value IsNot Nothing AndAlso mStructureMember1.Value <> String.Empty Then lStructureMember1 = CType(QDgGlobal.Elements(mStructureMember1.Value), IQDStructureMember)
        If mStructureMember2.Value IsNot Nothing AndAlso mStructureMember2.Value <> String.Empty Then lStructureMember2 = CType(QDgGlobal.Elements(mStructureMember2.Value), IQDStructureMember)

        If mStructure1 IsNot Nothing Then
            If lStructureMember1 IsNot Nothing AndAlso mStructure1 Is lStructureMember1.ParentStructure Then lStructureMember1Temp = lStructureMember1
            If lStructureMember2 IsNot Nothing AndAlso mStructure1 Is lStructureMember2.ParentStructure Then lStructureMember1Temp = lStructureMember2
        End If

        If mStructure2 IsNot Nothing Then
            If lStructureMember1 IsNot Nothing AndAlso mStructure2 Is lStructureMember1.ParentStructure Then lStructureMember2Temp = lStructureMember1
            If lStructureMember2 IsNot Nothing AndAlso mStructure2 Is lStructureMember2.ParentStructure Then lStructureMember2Temp = lStructureMember2
        End If

        ' When the members sit in the opposite order to the sheet's structures, the stored
        ' members are swapped so each is written under its own structure.
        If (lStructureMember2 IsNot Nothing AndAlso lStructureMember1Temp Is lStructureMember2 AndAlso lStructureMember2Temp IsNot lStructureMember2) _
            OrElse (lStructureMember1 IsNot Nothing AndAlso lStructureMember2Temp Is lStructureMember1 AndAlso lStructureMember1Temp IsNot lStructureMember1) Then
            Dim lValue As String = mStructureMember1.Value
            mStructureMember1.Value = mStructureMember2.Value
            mStructureMember2.Value = lValue
        End If

        lStructureMember1 = lStructureMember1Temp
        lStructureMember2 = lStructureMember2Temp

    End Sub

    Private Function NewRangeLine(ByVal iToTableInfo As QDbCopyInfo) As RSZ_X_RANGE

        ' Every range row starts with this element's uid and the "1EXCEPTION" object name, the
        ' same pair written on the select row.
        Dim lRangeLine As New Communication.RZX0.RSZ_X_RANGE
        lRangeLine.ELTUID = Me.UidGet(iToTableInfo)
        lRangeLine.IOBJNM = "1EXCEPTION"
        Return lRangeLine
    End Function

    ''' <summary>
    ''' only contains Exception restrictions
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Clear()
        ' After the base clear, a fresh edited value and restriction are created. Their keys come
        ' from the edited lists, so they depend on what those lists still hold.
        MyBase.Clear()
        NewExceptionValue()
        NewCellRestriction()
    End Sub

    ''' <summary>
    ''' not initial, if it contains Exception Restriction
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property IsInitial() As Boolean
        Get
            ' Structure members, display settings and the edited lists do not count here; only
            ' loaded values and restrictions make the element non-initial.
            Return (mExceptionValues.Count = 0 AndAlso mExceptionCellRestrictions.Count = 0)
        End Get
    End Property

#End Region

#Region "Exception Value"

    ''' <summary>
    ''' Adds the edited value to the edited list once; calling again with the same object adds
    ''' nothing. A new edited value with the next free key then replaces it.
    ''' </summary>
    Public Sub AddExceptionValue()
        If Not mEditedExceptionValues.Contains(mEditedExceptionValue) Then
            mEditedExceptionValues.Add(mEditedExceptionValue)
        End If
        NewExceptionValue()
    End Sub

    ''' <summary>
    ''' If the edited value is not in the list, only the edit is discarded. In both cases a new
    ''' edited value replaces it.
    ''' </summary>
    Public Sub RemoveExceptionValue()
        If mEditedExceptionValues.Contains(mEditedExceptionValue) Then
            mEditedExceptionValues.Remove(mEditedExceptionValue)
        End If
        NewExceptionValue()
    End Sub

    ''' <summary>
    ''' The key is computed from the edited list as it is right now. Calling this twice without
    ''' adding anything gives the same key both times.
    ''' </summary>
    Public Sub NewExceptionValue()
        mEditedExceptionValue = New QDbExceptionValue(GetNextKeyExceptionValue, Me)
    End Sub

    ''' <summary>
    ''' A linear scan with no early exit: if keys repeat, the last match wins, and an unknown key
    ''' leaves the current edited value unchanged.
    ''' </summary>
    Public Sub SelectExceptionValue(ByVal iKey As String)
        'select the ExceptionValue
        Dim mExceptionValue As QDbExceptionValue = Nothing
        For Each mExceptionValue In mEditedExceptionValues
            If mExceptionValue.Key = iKey Then
                mEditedExceptionValue = mExceptionValue
            End If
        Next mExceptionValue
    End Sub

#End Region

#Region "Cell Restriction"

    ''' <summary>
    ''' Adds the edited restriction to the edited list. When it names a characteristic that the
    ''' sheet has as a drilldown, that drilldown is added to Using. mQuery is used only inside the
    ''' characteristic branch, so the parent query is needed only in that case.
    ''' </summary>
    Public Sub AddCellRestriction()
        Dim mFoundCharacteristic As QDbCharacteristic = Nothing
        Dim mDrilldown As QDbDrilldown = Nothing

        Dim mQuery As QDbQuery = CType(Me.Parent(QDeElementType.Query), QDbQuery)

        If Not mEditedExceptionCellRestrictions.Contains(mEditedExceptionCellRestriction) Then
            mEditedExceptionCellRestrictions.Add(mEditedExceptionCellRestriction)
        End If

        ' add Drilldown
        If Not mEditedExceptionCellRestriction.Characteristic.Value Is Nothing AndAlso mEditedExceptionCellRestriction.Characteristic.Value <> String.Empty Then
            mFoundCharacteristic = QDbCharacteristic.Create(mEditedExceptionCellRestriction.Characteristic.Value)
            mDrilldown = mQuery.Sheet.FindDrilldown(mFoundCharacteristic)
            If Not mDrilldown Is Nothing Then
                If Not Me.Using.Contains(mFoundCharacteristic) Then
                    Me.UsingAdd(mDrilldown)
                End If
            End If
        End If

        NewCellRestriction()
    End Sub

    ''' <summary>
    ''' Mirror of AddCellRestriction. The drilldown leaves Using only when the restriction was in
    ''' the edited list and names a characteristic; another restriction on the same characteristic
    ''' does not keep it in Using.
    ''' </summary>
    Public Sub RemoveCellRestriction()
        Dim mFoundCharacteristic As QDbCharacteristic = Nothing
        Dim mDrilldown As QDbDrilldown = Nothing

        Dim mQuery As QDbQuery = CType(Me.Parent(QDeElementType.Query), QDbQuery)
        If mEditedExceptionCellRestrictions.Contains(mEditedExceptionCellRestriction) Then
            mEditedExceptionCellRestrictions.Remove(mEditedExceptionCellRestriction)
            If Not mEditedExceptionCellRestriction.Characteristic.Value Is Nothing AndAlso mEditedExceptionCellRestriction.Characteristic.Value <> String.Empty Then
                mFoundCharacteristic = QDbCharacteristic.Create(mEditedExceptionCellRestriction.Characteristic.Value)
                mDrilldown = mQuery.Sheet.FindDrilldown(mFoundCharacteristic)
                If Not mDrilldown Is Nothing Then
                    If Me.Using.Contains(mDrilldown) Then
                        Me.UsingRemove(mDrilldown)
                    End If
                End If
            End If
        End If
        NewCellRestriction()
    End Sub

    ''' <summary>
    ''' The key comes from GetNextKeyCellRestriction, which reads the edited list and the structure
    ''' members.
    ''' </summary>
    Public Sub NewCellRestriction()
        'create a new ExceptionCellRestriction
        mEditedExceptionCellRestriction = New QDbExceptionCellRestriction(GetNextKeyCellRestriction, Me)

    End Sub

    ''' <summary>
    ''' Same scan as SelectExceptionValue: the last match wins, and an unknown key changes nothing.
    ''' </summary>
    Public Sub SelectCellRestriction(ByVal iKey As String)
        'select the ExceptionCellRestriction 
        Dim mExceptionCellRestriction As QDbExceptionCellRestriction = Nothing
        For Each mExceptionCellRestriction In mEditedExceptionCellRestrictions
            If mExceptionCellRestriction.Key = iKey Then
                mEditedExceptionCellRestriction = mExceptionCellRestriction
            End If
        Next mExceptionCellRestriction
    End Sub

#End Region

#Region "internal Helpers"

    ''' <summary>
    ''' The next key is one more than the largest numeric key in the edited list, starting from -1.
    ''' An empty list gives 0; keys "0001" and "0003" give 4. The result is passed to ToAbap with 4.
    ''' Convert.ToInt32 throws FormatException for a key that is not numeric.
    ''' </summary>
    Private Function GetNextKeyExceptionValue() As String
        Dim mMax As Integer = -1
        Dim mCount As Integer = -1
        Dim mExceptionValue As QDbExceptionValue

        For Each mExceptionValue In mEditedExceptionValues
            mCount = Convert.ToInt32(mExceptionValue.Key)
            If mCount > mMax Then
                mMax = mCount
            End If
        Next mExceptionValue

        mMax += 1

        Return QDgEnum.ToAbap(mMax, 4)
    End Function

    ''' <summary>
    ''' Uses the same scheme, but an empty list starts counting after the filled structure members.
    ''' Both members filled gives a first key of 3, one gives 2, none gives 1; any non-empty value,
    ''' "ALL" included, counts as filled. Once the list has entries, only their keys matter: a
    ''' largest key of "0005" gives 6.
    ''' </summary>
    Private Function GetNextKeyCellRestriction() As String
        Dim mMax As Integer = -1
        Dim mCount As Integer = -1
        Dim mExceptionCellRestriction As QDbExceptionCellRestriction

        If mEditedExceptionCellRestrictions.Count = 0 Then
            mMax = 0
            If mStructureMember1.Value IsNot Nothing AndAlso mStructureMember1.Value <> String.Empty Then mMax += 1
            If mStructureMember2.Value IsNot Nothing AndAlso mStructureMember2.Value <> String.Empty Then mMax += 1
        Else
            For Each mExceptionCellRestriction In mEditedExceptionCellRestrictions
                mCount = Convert.ToInt32(mExceptionCellRestriction.Key)
                If mCount > mMax Then
                    mMax = mCount
                End If
            Next mExceptionCellRestriction
        End If

        mMax += 1

        Return QDgEnum.ToAbap(mMax, 4)

    End Function

#End Region

#Region "Common DrillDown part"

    ''' <summary>
    ''' Offers the characteristic of every sheet drilldown this exception does not already use. It
    ''' also adds the edited restriction's own characteristic, so the current choice stays in the
    ''' list even when its drilldown is in Using; Contains prevents it from appearing twice. A
    ''' parent query is required.
    ''' </summary>
    Private Function AvailableCharacteristics() As QDcCharacteristic
        Dim mQuery As QDbQuery = CType(Me.Parent(QDeElementType.Query), QDbQuery)
        Dim mAvailableCharacteristics As New QDcCharacteristic(QDgGlobal.DisplayClassAndMethod)
        Dim mDrilldown As QDbDrilldown
        Dim mFoundCharacteristic As QDbCharacteristic


        'DrillDown

        For Each mDrilldown In mQuery.Sheet.Drilldowns
            If Not Me.Using.Contains(mDrilldown) Then
                ' if the drilldown is not aleady used
                mAvailableCharacteristics.Add(mDrilldown.Characteristic)
            End If
        Next mDrilldown

        'now add the Characteristic, which is availble for the Cell restriction
        If Not mEditedExceptionCellRestriction.Characteristic.Value Is Nothing AndAlso mEditedExceptionCellRestriction.Characteristic.Value <> String.Empty Then
            mFoundCharacteristic = QDbCharacteristic.Create(mEditedExceptionCellRestriction.Characteristic.Value)
            If Not mAvailableCharacteristics.Contains(mFoundCharacteristic) Then
                mAvailableCharacteristics.Add(mFoundCharacteristic)
            End If
        End If

        Return mAvailableCharacteristics
    End Function

#End Region

#Region "exception structure members"

    ''' <summary>
    ''' check wether both structures are visible
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>only if both are visible, then the structure members
    ''' are available for the Exception condition</remarks>
    Public Function CheckStructureMemberVisibility() As Boolean
        ' Starts True and stops at the first hidden element, checking the condition members before
        ' the display members. A uid missing from the registry counts as visible. Lookups use
        ' AbapValue, and an element counts as hidden when its Hidden AbapValue is "X".
        Dim lOK As Boolean = True
        Dim lStructureMember1 As QDbElement = Nothing
        Dim lStructureMember2 As QDbElement = Nothing
        Dim lDisplayStructureMember1 As QDbElement = Nothing
        Dim lDisplayStructureMember2 As QDbElement = Nothing

        lStructureMember1 = QDgGlobal.Elements(mStructureMember1.AbapValue)
        If lStructureMember1 IsNot Nothing Then lOK = Not lStructureMember1.Hidden.AbapValue = "X"
        If lOK Then
            lStructureMember2 = QDgGlobal.Elements(mStructureMember2.AbapValue)
            If lStructureMember2 IsNot Nothing Then lOK = Not lStructureMember2.Hidden.AbapValue = "X"
        End If
        If lOK Then
            lDisplayStructureMember1 = QDgGlobal.Elements(mDisplayOnDataCellsStructureMember1.AbapValue)
            If lDisplayStructureMember1 IsNot Nothing Then lOK = Not lDisplayStructureMember1.Hidden.AbapValue = "X"
        End If
        If lOK Then
            lDisplayStructureMember2 = QDgGlobal.Elements(mDisplayOnDataCellsStructureMember2.AbapValue)
            If lDisplayStructureMember2 IsNot Nothing Then lOK = Not lDisplayStructureMember2.Hidden.AbapValue = "X"
        End If

        Return lOK

    End Function

#End Region

    ''' <summary>
    ''' check if all values are numeric
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>only if all numeric, then nice alert level ranges a valid 
    ''' Exception condition
    ''' </remarks>
    Public Function CheckValues() As Boolean
        ' Returns True without checking anything when no number information is available.
        ' Otherwise each loaded value must have a low object. A low that is neither a variable nor
        ' the key "#" must parse as a number in the backend culture. Only the operators "BT" and
        ' "NB" require and check a high value. The first failure returns False at once.
        Dim mExceptionValue As QDbExceptionValue
        Dim lOK As Boolean = True
        Dim parsedValue As Double
        Dim mCultureInfo As IFormatProvider = Nothing

        If QDgCapabilities.IsNumberInfoAvailable() Then
            mCultureInfo = QDgGlobal.CultureInfoBackend
            For Each mExceptionValue In mExceptionValues
                If mExceptionValue.LowValue Is Nothing OrElse mExceptionValue.LowValue.Value Is Nothing Then
                    lOK = False
                    Return lOK
                End If
                If Not TypeOf mExceptionValue.LowValue.Value Is QDbVariable _
                    AndAlso mExceptionValue.LowValue.Value.Key <> "#" _
                Then
                    ' Example: with a backend culture whose decimal separator is a period, "12.5"
                    ' parses and "abc" fails. NumberStyles.Number also accepts a leading sign and
                    ' group separators.
                    lOK = Double.TryParse(mExceptionValue.LowValue.Value.Key, Globalization.NumberStyles.Number, mCultureInfo, parsedValue)
                    If Not lOK Then
                        Return lOK
                    End If
                End If
                If mExceptionValue.OperatorValue.Value = "BT" OrElse mExceptionValue.OperatorValue.Value = "NB" Then
                    If mExceptionValue.HighValue Is Nothing OrElse mExceptionValue.HighValue.Value Is Nothing Then
                        lOK = False
                        Return lOK
                    End If
                    ' The high value gets the same exemptions as the low one: variables and the
                    ' key "#" are not parsed.
                    If Not TypeOf mExceptionValue.HighValue.Value Is QDbVariable _
                        AndAlso mExceptionValue.HighValue.Value.Key <> "#" _
                    Then
                        lOK = Double.TryParse(mExceptionValue.HighValue.Value.Key, Globalization.NumberStyles.Number, mCultureInfo, parsedValue)
                        If Not lOK Then
                            Return lOK
                        End If
                    End If
                End If
            Next
        End If

        Return lOK

    End Function

End Class
