' Models a query condition that is read from and written to backend SELECT and RANGE rows,
' together with a small dimension group element. On load, FromTable turns SELECT rows into the
' characteristic assignment and its characteristics, and groups RANGE rows by term into condition
' lines. ToTable writes those same fields back out. A separate editing workspace (an edited line
' plus an edited-line collection) is driven by the element commands, and the Check functions
' validate the persisted lines against the parent query's sheet and backend number formats. A
' shared element counter is kept in step with loaded elements through FromTable and
' ResetElementNumber.
Imports System.Globalization
Imports System.Windows.Forms
Imports com.sap.bi.et.Communication.IRZX0
Imports com.sap.bi.et.Communication.RZX0
Imports com.sap.bi.et.common.appl


' ********************************************************************************
' *** Condition
' *** 

Friend Class QDbCondition
    Inherits QDbSelection

    ' ================================================================================
    ' === Static attributes
    ' ================================================================================

    Public Shared ReadOnly Empty As QDbCondition
    ''' <summary>
    ''' Shared by every QDbCondition instance and reached by the base class only through
    ''' psElementNumber, so condition numbering is one sequence across all conditions, not one per
    ''' query.
    ''' </summary>
    Private Shared sElementNumber As Integer

    ' ================================================================================
    ' === Instance attributes
    ' ================================================================================

    Private mActive As New QDpBoolean(Me, "Active")
    ''' <summary>
    ''' Holds "", "1ROW", "1COLUMN" or "CHARACTERISTIC_COMBINATION"; mCharacteristics is only
    ''' filled, and only written out, in the last mode.
    ''' </summary>
    Private mCharacteristicAssignment As New QDpCharacteristicAssignment(CType(Me, IQDNamedObject))
    ''' <summary>
    ''' Working line that StructureMember1/2, Operator, Low and High delegate to; NewConditionLine,
    ''' SelectConditionLine and the setter replace it.
    ''' </summary>
    Private mEditedConditionLine As New QDbConditionLine("Edited Condition Line")
    ''' <summary>
    ''' Editing collection used by the element commands and GetNextKey; mConditionLines below is the
    ''' one loaded from RANGE rows, written by ToTable and validated, and nothing shown here copies
    ''' between the two.
    ''' </summary>
    Private mEditedConditionLines As New QDcConditionLine(QDgGlobal.DisplayClassAndMethod())
    Private mConditionLines As New QDcConditionLine(QDgGlobal.DisplayClassAndMethod())
    Private mCharacteristics As New QDcCharacteristic(QDgGlobal.DisplayClassAndMethod() & "- Characteristics")
    Private mEditedCharacteristics As New QDcCharacteristic(QDgGlobal.DisplayClassAndMethod() & "- Characteristics")
    ''' <summary>
    ''' Scratch collection kept across calls of UsingRefreshGet and cleared at the start of each
    ''' call, so elements from an earlier refresh never leak into a later one.
    ''' </summary>
    Private di As QDcElement

    ' ================================================================================
    ' === Static methods
    ' ================================================================================

    Shared Sub New()
        ' Built once by the shared constructor and handed out by EmptyInstance, so every caller
        ' gets the same empty condition object.
        Empty = New QDbCondition
    End Sub

    Public Overrides Function EmptyInstance() As QDbElement
        Return Empty
    End Function

    ' ================================================================================
    ' === Constructors etc.
    ' ================================================================================

    Private Sub Init()
        ' Only the subtype is set here, unlike QDbDimension.Init. COND is declared as the required
        ' table, while FromTable marks SELECT and RANGE as loaded when their rows arrive.
        pElementSubType = QDeElementType.Condition
        pIconId = QDgConstants.IconId.Condition
        pRequiredTables = QueryTableName.COND
    End Sub

    ''' <summary>
    ''' Both constructors run Init after the base constructor, so the base cannot overwrite these
    ''' fields afterwards.
    ''' </summary>
    Public Sub New()
        Init()
    End Sub

    Public Sub New(ByVal iUid As String)
        MyBase.New(iUid)
        Init()
    End Sub


    ''' <summary>
    ''' Looks up the uid in the global element registry. An existing condition is reused, an unknown
    ''' uid yields a new QDbCondition, and a uid that belongs to another element type raises
    ''' QDxElementException carrying that uid.
    ''' </summary>
    Friend Shared Function Create(ByVal iUid As String) As QDbCondition
        ' copied and modified QDbElement.Create
        Dim element As QDbElement
        element = QDgGlobal.Elements(iUid)
        If element Is Nothing Then
            element = New QDbCondition(iUid)
        ElseIf TypeOf element Is QDbCondition Then
            ' do nothing, that's ok
        Else
            ' For example, a uid registered as a structure gives a message naming its text, uid
            ' and actual type name, with "QDbCondition" as the requested type.
            Throw New QDxElementException(String.Format( _
                "Element {0} ({1}) is of type {2}, requested type is {3}.", _
                element.Text.Value, element.Uid, element.GetType().Name, _
                "QDbCondition")) With {.Uid = element.Uid}
        End If
        Return CType(element, QDbCondition)
    End Function

    ''' <summary>
    ''' Zeroes the shared counter for all conditions at once; FromTable then raises it again as
    ''' elements are loaded.
    ''' </summary>
    Public Shared Sub ResetElementNumber()
        sElementNumber = 0
    End Sub


    Protected Overrides Property psElementNumber() As Integer
        Get
            Return sElementNumber
        End Get
        Set(ByVal iValue As Integer)
            sElementNumber = iValue
        End Set
    End Property


    Friend Overrides Sub FromTable(ByVal isEltDir As com.sap.bi.et.Communication.RZX0.RSZ_X_ELTDIR, ByVal iElements As QueryDesigner.QDcElement)
        MyBase.FromTable(isEltDir, iElements)
        ' The shared counter is only ever raised here. With a counter of 3, loading a condition
        ' numbered 5 gives 5, and loading one numbered 2 afterwards leaves it at 5.
        sElementNumber = Math.Max(sElementNumber, Me.mElementNumber)
    End Sub

    Protected Overrides Sub FromTable(ByVal isSelect As com.sap.bi.et.Communication.RZX0.RSZ_X_SELECT, ByVal iElements As QueryDesigner.QDcElement)
        Dim characteristic As QDbCharacteristic = Nothing
        ' Records with a bitwise Or that SELECT data has arrived, without clearing flags set by
        ' other loads.
        pLoadedTables = pLoadedTables Or QueryTableName.SELECT

        mActive.AbapValue = isSelect.ACTIVE

        ' Empty, "1ROW" and "1COLUMN" are fixed modes that discard any characteristics. Any other
        ' value is taken as a characteristic name, and because each such SELECT row adds one name,
        ' several rows build up the combination list with duplicates skipped.
        Select Case isSelect.CONIOBJNM
            Case ""
                mCharacteristicAssignment.AbapValue = ""
                mCharacteristics.Clear()
            Case "1ROW"
                mCharacteristicAssignment.AbapValue = "1ROW"
                mCharacteristics.Clear()
            Case "1COLUMN"
                mCharacteristicAssignment.AbapValue = "1COLUMN"
                mCharacteristics.Clear()
            Case Else
                mCharacteristicAssignment.AbapValue = "CHARACTERISTIC_COMBINATION"
                characteristic = QDbCharacteristic.Create(isSelect.CONIOBJNM)
                If Not mCharacteristics.Contains(characteristic) Then
                    mCharacteristics.Add(characteristic)
                End If
        End Select

    End Sub

    Protected Overrides Sub FromTable(ByVal isRange As com.sap.bi.et.Communication.RZX0.RSZ_X_RANGE, ByVal iElements As QueryDesigner.QDcElement)
        ' RANGE rows are grouped by TERM. The first row with a term creates the condition line,
        ' and later rows with the same term are fed to that same line.
        Dim key As String = isRange.TERM
        Dim conditionLine As QDbConditionLine = Nothing
        pLoadedTables = pLoadedTables Or QueryTableName.RANGE

        If mConditionLines.Contains(key) Then
            conditionLine = mConditionLines(key)
        Else
            conditionLine = New QDbConditionLine(key)
            mConditionLines.Add(conditionLine)
        End If
        conditionLine.FromTable(isRange, iElements)

    End Sub

    ''' <summary>
    ''' Writes one SELECT row for the three fixed modes. In combination mode it writes one row per
    ''' assigned characteristic that is still on the query sheet, numbering SORT 1, 2, … and
    ''' skipping missing ones without using up a number. An unknown mode only logs a debug failure
    ''' and writes no row. Every path returns True.
    ''' </summary>
    Protected Overrides Function ToTable(ByVal itSelect As com.sap.bi.et.Communication.RZX0.RSZ_X_SELECTTable, ByVal iToTableInfo As QueryDesigner.QDbCopyInfo) As Boolean
        Dim isSelect As RSZ_X_SELECT = Nothing
        Dim characteristic As QDbCharacteristic
        Dim sort As Integer = 1

        Select Case mCharacteristicAssignment.Value
            Case ""
                isSelect = New RSZ_X_SELECT
                If ToTable(isSelect, iToTableInfo, sort, "") Then
                    itSelect.Add(isSelect)
                End If
            Case "1COLUMN"
                isSelect = New RSZ_X_SELECT
                If ToTable(isSelect, iToTableInfo, sort, "1COLUMN") Then
                    itSelect.Add(isSelect)
                End If
            Case "1ROW"
                isSelect = New RSZ_X_SELECT
                If ToTable(isSelect, iToTableInfo, sort, "1ROW") Then
                    itSelect.Add(isSelect)
                End If
            Case "CHARACTERISTIC_COMBINATION"
                For Each characteristic In mCharacteristics
                    If CharacteristicsAll.Contains(characteristic) Then
                        isSelect = New RSZ_X_SELECT
                        If ToTable(isSelect, iToTableInfo, sort, characteristic.Name.Value) Then
                            itSelect.Add(isSelect)
                        End If
                        sort += 1
                    End If
                Next characteristic
                ' If no assigned characteristic survived, sort is still 1 and one row with an
                ' empty CONIOBJNM is written. For example, with A and B assigned and only B on the
                ' sheet, one row (SORT 1, B) is written and this fallback is skipped; with neither
                ' on the sheet, only the empty row is written.
                If sort = 1 Then
                    isSelect = New RSZ_X_SELECT
                    If ToTable(isSelect, iToTableInfo, sort, "") Then
                        itSelect.Add(isSelect)
                    End If
                End If
            Case Else
                Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod & "unknown characteristic assignment", "")
        End Select
        Return True

    End Function

    ''' <summary>
    ''' Fills one SELECT row for this condition. IOBJNM is fixed to "1CONDITION" and CONTYPE to "1",
    ''' and CONIOBJNM carries the mode or characteristic name that FromTable maps back on load.
    ''' </summary>
    Private Overloads Function ToTable(ByVal isSelect As com.sap.bi.et.Communication.RZX0.RSZ_X_SELECT, ByVal iToTableInfo As QueryDesigner.QDbCopyInfo, ByVal iSort As Integer, ByVal iCONIOBJNM As String) As Boolean

        isSelect.ELTUID = UidGet(iToTableInfo)
        isSelect.IOBJNM = "1CONDITION"
        isSelect.SORT = iSort.ToString
        isSelect.CONIOBJNM = iCONIOBJNM
        isSelect.CONTYPE = "1"
        ' Saving has a side effect: an Active flag still at its default is set to True on the
        ' object before it is serialized, which matches ActiveDefault.
        If Active.IsDefault Then Active.Value = True
        isSelect.ACTIVE = QDgEnum.ToAbap(mActive.Value)

        Return True
    End Function


    ''' <summary>
    ''' Each condition line becomes up to three RANGE rows: structure member 1 (if set), structure
    ''' member 2 (if set), then the value row. ENUM counts on across all lines, while FACTOR
    ''' restarts at 1 per line. For example, a first line with both members gives ENUM 1–3 with
    ''' FACTOR 1–3, and a second line with only a value gives ENUM 4 with FACTOR 1.
    ''' </summary>
    Protected Overrides Function ToTable(ByVal itRange As com.sap.bi.et.Communication.RZX0.RSZ_X_RANGETable, ByVal iToTableInfo As QueryDesigner.QDbCopyInfo) As Boolean
        Dim conditionLine As QDbConditionLine = Nothing
        Dim isRange As RSZ_X_RANGE = Nothing
        Dim lineCounter As Integer = 1
        Dim termCounter As Integer = 1

        For Each conditionLine In mConditionLines
            lineCounter = 1
            If conditionLine.StructureMember1.Value IsNot Nothing AndAlso conditionLine.StructureMember1.Value <> "" Then
                isRange = New RSZ_X_RANGE
                isRange.ELTUID = UidGet(iToTableInfo)
                isRange.ENUM = QDgEnum.ToAbap(termCounter, 4)
                isRange.FACTOR = QDgEnum.ToAbap(lineCounter, 4)
                ' The counters advance even when the line declines to fill the row, so ENUM and
                ' FACTOR stay tied to each line's position rather than to the rows actually added.
                If conditionLine.ToTable(isRange, QDbConditionLine.RangeLineType.Struct1, iToTableInfo) Then
                    itRange.Add(isRange)
                End If
                lineCounter += 1
                termCounter += 1
            End If
            If conditionLine.StructureMember2.Value IsNot Nothing AndAlso conditionLine.StructureMember2.Value <> "" Then
                isRange = New RSZ_X_RANGE
                isRange.ELTUID = UidGet(iToTableInfo)
                isRange.ENUM = QDgEnum.ToAbap(termCounter, 4)
                isRange.FACTOR = QDgEnum.ToAbap(lineCounter, 4)
                If conditionLine.ToTable(isRange, QDbConditionLine.RangeLineType.Struct2, iToTableInfo) Then
                    itRange.Add(isRange)
                End If
                lineCounter += 1
                termCounter += 1
            End If
            isRange = New RSZ_X_RANGE
            isRange.ELTUID = UidGet(iToTableInfo)
            isRange.ENUM = QDgEnum.ToAbap(termCounter, 4)
            isRange.FACTOR = QDgEnum.ToAbap(lineCounter, 4)
            If conditionLine.ToTable(isRange, QDbConditionLine.RangeLineType.Value, iToTableInfo) Then
                itRange.Add(isRange)
            End If
            termCounter += 1
        Next conditionLine
        Return True
    End Function

    ''' <summary>
    ''' Pasting is considered only when the source is a condition and the target area type has a
    ''' parent area. That area decides, and any answer other than Nil is widened to AboveAndBelow;
    ''' otherwise the result is Nil.
    ''' </summary>
    Public Overrides Function PasteAllowed(ByVal cPasteInfo As QueryDesigner.QDbPasteInfo) As QueryDesigner.QDeRelativePositions
        Dim area As QDbArea = ParentArea(cPasteInfo.TargetAreaType)
        Dim result As QDeRelativePositions = QDeRelativePositions.Nil

        If cPasteInfo.SourceIsCondition AndAlso area IsNot Nothing Then
            result = area.PasteAllowed(cPasteInfo)
            ' The target view chosen during the area's check is cleared after every delegated
            ' check, whatever the area answered.
            cPasteInfo.NewTargetView = Nothing
            If result <> QDeRelativePositions.Nil Then
                result = QDeRelativePositions.AboveAndBelow
            End If
        End If

        Return result
    End Function

    Public Overrides Function Paste(ByVal iPasteInfo As QueryDesigner.QDbPasteInfo, ByVal iRelativePosition As QueryDesigner.QDeRelativePositions, ByRef eUndoBuffer As QueryDesigner.QDbUndoRedoBuffer) As Boolean
        Dim retVal As Boolean

        ' The actual insertion is left to the parent area of the target type, with this condition
        ' passed as the anchor for the relative position.
        retVal = ParentArea(iPasteInfo.TargetAreaType).DoAreaPaste(Me, iRelativePosition, iPasteInfo, eUndoBuffer)

        Return retVal
    End Function

    ' ================================================================================
    ' === IQDHeader
    ' ================================================================================

    Public Overrides ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
        Get
            ' Only the object-name description is overridden, using text pool entry 171 with
            ' "Condition" as its default; every other description type falls through to the base.
            Select Case iDescriptionType
                Case QDeDescriptionType.ObjectName
                    Return QDgGlobal.TextPool("171", "Condition", New String() {})
            End Select
            Return MyBase.Description(iDescriptionType)
        End Get
    End Property

    Public Overrides ReadOnly Property IconId As Integer
        Get
            ' Shows the switched icon variant whenever WithSwitch(False) reports true, and the
            ' plain condition icon otherwise.
            If WithSwitch(False) Then
                Return QDgConstants.IconId.ConditionSwitched
            Else
                Return QDgConstants.IconId.Condition
            End If
        End Get
    End Property

    ' ================================================================================
    ' === IQDCommandProcessor
    ' ================================================================================

    Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QueryDesigner.QDbCommandContext, ByRef cResult As QueryDesigner.QDeCommandAllowed)

        ' EditElement is marked allowed before the base runs, and the base is still called for
        ' every command, so it can adjust cResult afterwards.
        Select Case iCommand.Name
            Case "EditElement"
                QDgGlobal.ToCommandAllowed(True, cResult)
        End Select
        MyBase.CommandAllowed(iCommand, iCommandContext, cResult)

    End Sub

    Public Overrides Sub ContextMenu(ByVal iCommandContext As QueryDesigner.QDbCommandContext, ByRef cPopupMenu As QueryDesigner.QDePopupMenu)
        ' Adds the EditElement entry with a bitwise Or so that flags already set by the caller are
        ' kept, then lets the base add its own entries.
        cPopupMenu = cPopupMenu Or QDePopupMenu.EditElement
        MyBase.ContextMenu(iCommandContext, cPopupMenu)
    End Sub

    ' ================================================================================
    ' ================================================================================
    ' === Instance methods
    ' ================================================================================

    ' --- Some default values --------------------------------------------------------

    Private ReadOnly Property TextDefault() As String
        Get
            ' Default caption built from text pool entry 468, with the element number as its only
            ' argument.
            Return QDgGlobal.TextPool("468", "Condition &1", New String() {GetElementNumber(False)})
        End Get
    End Property

    ' --- Active ---------------------------------------------------------------------

    Public ReadOnly Property Active As QDpBoolean
        Get
            Return mActive
        End Get
    End Property

    ''' <summary>
    ''' Matches what ToTable writes for an Active flag left at its default.
    ''' </summary>
    Public ReadOnly Property ActiveDefault As Boolean
        Get
            Return True
        End Get
    End Property

    ' --- Characteristics
    Public ReadOnly Property CharacteristicAssignment As QDpCharacteristicAssignment
        Get
            Return mCharacteristicAssignment
        End Get
    End Property

    Public ReadOnly Property Characteristics As QDcCharacteristic
        Get
            Return mCharacteristics
        End Get
    End Property

    Public ReadOnly Property EditedCharacteristics As QDcCharacteristic
        Get
            Return mEditedCharacteristics
        End Get
    End Property

    ''' <summary>
    ''' Builds a new collection on every read from the parent query's sheet. It is empty when there
    ''' is no query or sheet, in which case every combination characteristic counts as missing in
    ''' ToTable and CheckCharacteristicAssignment.
    ''' </summary>
    Public ReadOnly Property CharacteristicsAll As QDcCharacteristic
        Get
            Dim query As QDbQuery = Nothing
            Dim allCharacteristics As New QDcCharacteristic(QDgGlobal.DisplayClassAndMethod())
            query = CType(Parent(QDeElementType.Query), QDbQuery)
            If query IsNot Nothing AndAlso query.Sheet IsNot Nothing Then
                allCharacteristics.AddRange(query.Sheet.Characteristics, False)
            End If
            Return allCharacteristics
        End Get
    End Property

    ' --- ConditionLines
    Public ReadOnly Property ConditionLines As QDcConditionLine
        Get
            Return Me.mConditionLines
        End Get
    End Property

    Public Property EditedConditionLine As QDbConditionLine
        Get
            Return mEditedConditionLine
        End Get
        Set(ByVal iValue As QDbConditionLine)
            mEditedConditionLine = iValue
        End Set
    End Property

    Public ReadOnly Property EditedConditionLines As QDcConditionLine
        Get
            Return mEditedConditionLines
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when there is no edited line, which can happen because the
    ''' EditedConditionLine setter accepts Nothing.
    ''' </summary>
    Public ReadOnly Property StructureMember1 As QDpStructureMember
        Get
            If mEditedConditionLine Is Nothing Then
                Return Nothing
            Else
                Return mEditedConditionLine.StructureMember1
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same rule as StructureMember1: Nothing when no line is being edited.
    ''' </summary>
    Public ReadOnly Property StructureMember2 As QDpStructureMember
        Get
            If mEditedConditionLine Is Nothing Then
                Return Nothing
            Else
                Return mEditedConditionLine.StructureMember2
            End If
        End Get
    End Property

    ' --- Operator 
    Public ReadOnly Property [Operator] As QDpConditionOperator
        Get
            Return mEditedConditionLine.Operator
        End Get
    End Property

    ' --- Value ----------------------------------------------------------------------

    Public ReadOnly Property Low As QDpNamedObject
        Get
            Return mEditedConditionLine.Low
        End Get
    End Property

    Public ReadOnly Property High As QDpNamedObject
        Get
            Return mEditedConditionLine.High
        End Get
    End Property


    ' --- IsInitial and Clear ------------------------------------------------

    Public Overrides ReadOnly Property IsInitial() As Boolean
        Get
            ' Looks only at the persisted lines; edited lines that have not been carried over do
            ' not count.
            Return mConditionLines.Count = 0
        End Get
    End Property


    ' --- Using --------------------------------------------------------------

    Private Sub UsingRefreshAdd(ByVal iElement As QDbElement, ByVal cElements As QDcElement)
        ' Select Case True takes the first type that matches. Structure members and structures are
        ' added with False, a variable is added with True only when its resolved variable type is
        ' "4", and any other element is ignored.
        Select Case True
            Case TypeOf (iElement) Is IQDStructureMember
                cElements.Add(iElement, False)

            Case TypeOf (iElement) Is QDbStructure
                cElements.Add(iElement, False)

            Case TypeOf (iElement) Is QDbVariable
                Dim variable As QDbVariable = CType(iElement, QDbVariable)
                If variable.VariableType.ValueResolved = "4" Then
                    cElements.Add(iElement, True)
                End If

        End Select

    End Sub

    ''' <summary>
    ''' The base fills both lists first. Elements referenced by the condition lines are then
    ''' filtered into the new list, and the current Using elements are filtered by the same rules
    ''' into the old list, so both sides are compared on the same element kinds.
    ''' </summary>
    Protected Overrides Sub UsingRefreshGet(ByVal eElementsOld As QueryDesigner.QDcElement, ByVal eElementsNew As QueryDesigner.QDcElement)
        Dim diff As QDbElement
        If di Is Nothing Then
            di = New QDcElement(QDgGlobal.DisplayClassAndMethod() & "- old elements")
        End If
        di.Clear()

        MyBase.UsingRefreshGet(eElementsOld, eElementsNew)
        ConditionLines.ElementsGet(di, GetType(QDbElement))

        For Each diff In di
            UsingRefreshAdd(diff, eElementsNew)
        Next

        For Each diff In [Using]
            UsingRefreshAdd(diff, eElementsOld)
        Next

    End Sub

    Protected Overrides Sub ExchangeElementDetail(ByVal iElementSource As QDbElement, ByVal iElementTarget As QDbElement, ByVal iCopyInfo As QDbCopyInfo)
        ' Condition lines swap their own references before the base handles the rest of the
        ' element.
        ConditionLines.ExchangeElementDetail(iElementSource, iElementTarget, iCopyInfo)
        MyBase.ExchangeElementDetail(iElementSource, iElementTarget, iCopyInfo)
    End Sub

    ' *** ElementCommands ************************************************************

    Public Sub NewConditionLine()
        ' The new line takes the next free key from the edited collection, but it is not added to
        ' any collection until AddConditionLine runs.
        mEditedConditionLine = New QDbConditionLine(GetNextKey)
    End Sub

    ''' <summary>
    ''' Keeps the current line (no duplicates) and then starts a fresh one. Because GetNextKey runs
    ''' after the add, the fresh key is one higher than the line just stored.
    ''' </summary>
    Public Sub AddConditionLine()
        If Not mEditedConditionLines.Contains(mEditedConditionLine) Then
            mEditedConditionLines.Add(mEditedConditionLine)
        End If
        NewConditionLine()
    End Sub

    ''' <summary>
    ''' After removal a fresh line is started, even if the current line was not in the collection.
    ''' </summary>
    Public Sub RemoveConditionLine()
        If mEditedConditionLines.Contains(mEditedConditionLine) Then
            mEditedConditionLines.Remove(mEditedConditionLine)
        End If
        NewConditionLine()
    End Sub

    ''' <summary>
    ''' Compares keys across the whole collection, so the last match wins; if nothing matches, the
    ''' edited line stays unchanged.
    ''' </summary>
    Public Sub SelectConditionLine(ByVal iKey As String)

        Dim conditionline As QDbConditionLine = Nothing

        For Each conditionline In mEditedConditionLines
            If conditionline.Key = iKey Then
                mEditedConditionLine = conditionline
            End If
        Next

    End Sub

    ' --- Characteristics
    Public Sub AssignCharacteristic(ByVal iCharacteristic As QDbCharacteristic, ByVal iChecked As System.Windows.Forms.CheckState)
        ' Checking a box adds the characteristic and switches to combination mode. Unchecking
        ' removes it but leaves the mode alone, so an empty combination can remain; ToTable writes
        ' that as one empty row and CheckCharacteristicAssignment reports it invalid. The
        ' indeterminate state changes nothing.
        Select Case iChecked
            Case CheckState.Checked
                If Not Me.Characteristics.Contains(iCharacteristic) Then
                    Me.Characteristics.Add(iCharacteristic)
                    Me.CharacteristicAssignment.Value = "CHARACTERISTIC_COMBINATION"
                End If
            Case CheckState.Unchecked
                If Me.Characteristics.Contains(iCharacteristic) Then
                    Me.Characteristics.Remove(iCharacteristic)
                End If
        End Select
    End Sub


    ''' <summary>
    ''' AND over all persisted lines, so it is true when there are no lines. AndAlso stops querying
    ''' lines once one has returned false.
    ''' </summary>
    Public Function CheckStructureMemberVisibility() As Boolean
        Dim conditionline As QDbConditionLine = Nothing
        Dim visible As Boolean = True

        For Each conditionline In mConditionLines
            visible = visible AndAlso conditionline.CheckStructureMemberVisibility
        Next

        Return visible
    End Function

    ''' <summary>
    ''' Combination mode is valid only if at least one assigned characteristic is still on the query
    ''' sheet, so an empty list fails. All other modes pass without further checks.
    ''' </summary>
    Public Function CheckCharacteristicAssignment() As Boolean
        Dim valid As Boolean = False
        Dim characteristic As QDbCharacteristic = Nothing

        If mCharacteristicAssignment.Value = "CHARACTERISTIC_COMBINATION" Then
            For Each characteristic In Characteristics
                If CharacteristicsAll.Contains(characteristic) Then
                    valid = True
                    Exit For
                End If
            Next
        Else
            valid = True
        End If

        Return valid
    End Function

    ''' <summary>
    ''' Only when the query sheet has a second structure must every line have a non-empty
    ''' StructureMember2. Without a query, sheet or second structure the check passes.
    ''' </summary>
    Public Function CheckSecondStructure() As Boolean
        Dim query As QDbQuery = Nothing
        Dim conditionline As QDbConditionLine = Nothing
        Dim valid As Boolean = True

        query = CType(Parent(QDeElementType.Query), QDbQuery)

        If query IsNot Nothing AndAlso query.Sheet IsNot Nothing AndAlso query.Sheet.SecondStructure IsNot Nothing Then
            For Each conditionline In mConditionLines
                If conditionline.StructureMember2.Value Is Nothing Then
                    valid = False
                Else
                    If conditionline.StructureMember2.Value = "" Then
                        valid = False
                    End If
                End If
            Next
        End If

        Return valid
    End Function

    ''' <summary>
    ''' Validation runs only when backend number info is available; otherwise the result is True.
    ''' Each line needs a Low value, and literal keys must parse as numbers under the backend
    ''' culture. High is required and checked only for operators BT and NB, and the first failure
    ''' stops the loop.
    ''' </summary>
    Public Function CheckValues() As Boolean
        Dim valid As Boolean = True
        Dim conditionline As QDbConditionLine = Nothing
        Dim probeValue As Double
        Dim provider As IFormatProvider = Nothing

        If QDgCapabilities.IsNumberInfoAvailable Then
            provider = QDgGlobal.CultureInfoBackend
            For Each conditionline In mConditionLines
                If conditionline.Low Is Nothing OrElse conditionline.Low.Value Is Nothing Then
                    valid = False
                    Exit For
                End If
                ' variables and "#" values aren't validated
                If Not TypeOf (conditionline.Low.Value) Is QDbVariable AndAlso conditionline.Low.Value.Key <> "#" Then
                    ' NumberStyles.Number allows sign, group separators and a decimal point as
                    ' defined by the provider, so "1,234.5" parses under a culture with comma
                    ' grouping and a dot decimal separator, while "abc" fails.
                    valid = Double.TryParse(conditionline.Low.Value.Key, NumberStyles.Number, provider, probeValue)
                    If Not valid Then
                        Exit For
                    End If
                End If
                ' Value High nur notwendig, falls BT oder NB als Bedingung
                If conditionline.Operator.Value = "BT" OrElse conditionline.Operator.Value = "NB" Then
                    ' With BT or NB, a missing High is invalid just like a missing Low.
                    If conditionline.High Is Nothing OrElse conditionline.High.Value Is Nothing Then
                        valid = False
                        Exit For
                    End If
                    If Not TypeOf (conditionline.High.Value) Is QDbVariable AndAlso conditionline.High.Value.Key <> "#" Then
                        valid = Double.TryParse(conditionline.High.Value.Key, NumberStyles.Number, provider, probeValue)
                        If Not valid Then
                            Exit For
                        End If
                    End If
                End If
            Next
        End If
        Return valid
    End Function

    ''' <summary>
    ''' Parses every edited key as an integer and returns the largest plus one, or 0 for an empty
    ''' collection; for example, keys 0 and 3 give 4. A key that is not an integer makes
    ''' Convert.ToInt32 throw FormatException.
    ''' </summary>
    Private Function GetNextKey() As String
        Dim largestKey As Integer = -1
        Dim currentKey As Integer = -1
        Dim conditionline As QDbConditionLine = Nothing

        For Each conditionline In mEditedConditionLines
            currentKey = Convert.ToInt32(conditionline.Key)
            If currentKey > largestKey Then largestKey = currentKey
        Next
        largestKey += 1

        ' The number is handed to QDgEnum.ToAbap with a length of 4, the same helper and length
        ' used for ENUM and FACTOR in the RANGE output.
        Return QDgEnum.ToAbap(largestKey, 4)
    End Function


End Class

' ********************************************************************************
' *** Dimension
' ***

Friend Class QDbDimension
    Inherits QDbGroup

    ' ================================================================================
    ' === Static attributes
    ' ================================================================================

    Public Shared ReadOnly Empty As QDbDimension

    ' ================================================================================
    ' === Static methods
    ' ================================================================================

    Shared Sub New()
        ' Single shared empty dimension returned by EmptyInstance, created once when the type is
        ' first used.
        Empty = New QDbDimension
    End Sub

    Public Overrides Function EmptyInstance() As QDbElement
        Return Empty
    End Function

    ' ================================================================================
    ' === Constructors etc.
    ' ================================================================================

    Private Sub Init()
        ' Unlike QDbCondition.Init, both the element type and the subtype are set here, and no
        ' required tables are declared.
        pElementType = QDeElementType.Dimension
        pElementSubType = QDeElementType.Dimension
        pIconId = QDgConstants.IconId.Dimension
    End Sub

    ''' <summary>
    ''' Both constructors call Init after the base constructor, as in QDbCondition.
    ''' </summary>
    Public Sub New()
        Init()
    End Sub

    Public Sub New(ByVal iUid As String)
        MyBase.New(iUid)
        Init()
    End Sub

End Class
