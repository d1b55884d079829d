' Models a query selection element that keeps two lists of selection lines, one for the filter
' space and one for the filter state, each line tying a characteristic to its ranges. The shared
' Create factory picks the concrete subclass from an element directory row. The FromTable
' overloads then fill the lists from element, layout, select and range rows, and EndInit hides
' values when access is None. Saving merges both lists so that a characteristic present in both
' yields one select row carrying both sort positions, then writes the ranges line by line. Paste,
' display and command handling choose a list through ToType, which maps an area type to Space,
' State or Both.
Option Strict On
Option Explicit On 

Imports System.Collections
Imports System.Diagnostics
Imports System.Windows.Forms

Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.util
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.Communication.RZX0
Imports com.sap.bi.et.common.exceptions
Imports com.sap.bi.et.GlobalResources


''' <summary>
''' Base for every selection element kind that Create can return: condition, drilldown, exception,
''' structure member, cell and restricted keyfigure. It acts as its own property provider, so
''' keyfigure properties resolve against the keyfigure found in the filter space.
''' </summary>
Friend MustInherit Class QDbSelection
    Inherits QDbElement
    Implements IQDPropertiesKeyfigure, IQDPropertyProvider

    ''' <summary>
    ''' Filter-space lines. Keyfigure detection and the single-line name rule look only at this
    ''' list; the state list never counts for them.
    ''' </summary>
    Protected pSelectionLinesSpace As QDcSelectionLine = New QDcSelectionLine(Me, QDeFilterType.Space, "QDbSelection-SelectionSpace", False)
    ''' <summary>
    ''' Filter-state lines. Read alongside the space list by Contains, the save routines, EndInit
    ''' and the debug output.
    ''' </summary>
    Protected pSelectionLinesState As QDcSelectionLine = New QDcSelectionLine(Me, QDeFilterType.State, "QDbSelection-SelectionState", False)
    ''' <summary>
    ''' Which lists the loaded select rows filled (SOTP); FilterOff until a row has set it.
    ''' </summary>
    Protected pFilterType As QDeFilterType

#Region "Properties"

    ''' <summary>
    ''' True only when both lists are empty. RepairFinish uses this to decide whether the parent
    ''' drops this selection from its Using list.
    ''' </summary>
    Public Overrides ReadOnly Property IsInitial() As Boolean
        Get
            Return Not IsSelectionSpace AndAlso Not IsSelectionState
        End Get
    End Property

    Public ReadOnly Property SelectionLinesSpace() As QDcSelectionLine
        Get
            Return pSelectionLinesSpace
        End Get
    End Property

    Public ReadOnly Property SelectionLinesState() As QDcSelectionLine
        Get
            Return pSelectionLinesState
        End Get
    End Property

    ''' <summary>
    ''' Maps a filter type to its list. Both, Nil or any other value trips the trace assertion and
    ''' returns Nothing, so callers must pass exactly Space or State.
    ''' </summary>
    Default Public ReadOnly Property SelectionLines(ByVal iType As QDeFilterType) As QDcSelectionLine
        Get
            Dim cList As QDcSelectionLine = Nothing
            Select Case iType
                Case QDeFilterType.Space
                    cList = SelectionLinesSpace
                Case QDeFilterType.State
                    cList = SelectionLinesState
                Case Else
                    Log.Trace.Fail(QDgGlobal.DisplayClassAndMethod + "- Wrong SelectionObjectType")
            End Select
            Return cList
        End Get
    End Property


    ''' <summary>
    ''' Scans every space line and keeps overwriting the result, so when several lines are keyfigure
    ''' lines the last one wins. The keyfigure is read as the Low value of the line's first range,
    ''' so such a line must hold at least one range. Returns Nothing when the space list is empty or
    ''' has no keyfigure line.
    ''' </summary>
    Public Overridable ReadOnly Property Keyfigure() As com.sap.bi.et.QueryDesigner.IQDPropertiesKeyfigure
        Get
            Dim eKeyfigure As com.sap.bi.et.QueryDesigner.IQDPropertiesKeyfigure = Nothing
            If IsSelectionSpace Then
                Dim lSelLine As QDbSelectionLine
                For Each lSelLine In Me.SelectionLinesSpace
                    If lSelLine.IsKeyfigure Then
                        eKeyfigure = CType(lSelLine.Ranges.Item(0).Low, IQDPropertiesKeyfigure)
                    End If
                Next
            End If
            Return eKeyfigure
        End Get
    End Property

    ''' <summary>
    ''' Every property asks for the same parent, the current keyfigure, whatever iProperty is. It
    ''' returns Nothing when no keyfigure line exists.
    ''' </summary>
    Public Overridable Function _
        PropertyParent(ByVal iProperty As com.sap.bi.et.QueryDesigner.QDpPropertyBase) As Object Implements _
        com.sap.bi.et.QueryDesigner.IQDPropertyProvider.PropertyParent
        Return Keyfigure
    End Function

    ''' <summary>
    ''' Written only by the IsKeyfigure getter, which recomputes it on each read, so it never holds
    ''' a stale answer between reads.
    ''' </summary>
    Private pIsKeyfigure As Boolean

    ''' <summary>
    ''' Stops at the first space line that reports a keyfigure. State lines are ignored, so a
    ''' keyfigure held only in the state list gives False.
    ''' </summary>
    Public Overrides ReadOnly Property IsKeyfigure() As Boolean
        Get
            Dim lSelLine As QDbSelectionLine

            pIsKeyfigure = False

            '** Use Keyfigure possibility of SelectionSpace
            If IsSelectionSpace Then
                For Each lSelLine In Me.SelectionLinesSpace
                    If lSelLine.IsKeyfigure Then
                        pIsKeyfigure = True
                        Exit For
                    End If
                Next
            End If

            Return pIsKeyfigure
        End Get
    End Property

    ''' <summary>
    ''' Nil unless there is a keyfigure and that keyfigure also implements IQDKeyfigure. In that
    ''' case the keyfigure's general aggregation is returned.
    ''' </summary>
    Public Overridable ReadOnly Property AggregationType() As com.sap.bi.et.QueryDesigner.QDeAggregationType
        Get
            Dim aggType As QDeAggregationType = QDeAggregationType.Nil

            If IsKeyfigure Then
                Dim KF As IQDPropertiesKeyfigure = Keyfigure
                If TypeOf KF Is IQDKeyfigure Then
                    aggType = CType(KF, IQDKeyfigure).AggregationGeneral
                End If
            End If
            Return aggType
        End Get
    End Property

    ''' <summary>
    ''' <p>
    ''' Selection may not contain in filterspace elements and keyfigures at the same time
    ''' </p>
    ''' </summary>
    Public Overridable ReadOnly Property IsKeyfigureAllowed() As Boolean
        Get
            ' Example: a selection whose space lines restrict only ordinary characteristics gives
            ' False, while an empty space list or one already holding a keyfigure gives True.
            Return (Not Me.IsSelectionSpace) OrElse Me.IsKeyfigure
        End Get
    End Property

    ''' <summary>
    ''' When the list is Nothing, the getter falls off the end and Visual Basic returns the default
    ''' False.
    ''' </summary>
    Public Overridable ReadOnly Property IsSelectionSpace() As Boolean
        Get
            If Not (Me.SelectionLinesSpace Is Nothing) Then
                Return (Me.SelectionLinesSpace.Count > 0)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same rule as IsSelectionSpace for the state list: False when it is Nothing or empty.
    ''' </summary>
    Public ReadOnly Property IsSelectionState() As Boolean
        Get
            If Not (Me.SelectionLinesState Is Nothing) Then
                Return (Me.SelectionLinesState.Count > 0)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Differs from IsSelectionState: a state list holding only lines without ranges counts as not
    ''' restricted. FromTable creates such an empty state line to show the selection in a sheet.
    ''' </summary>
    Public ReadOnly Property IsSelectionStateRestricted() As Boolean
        Get
            For Each QDbSelection As QDbSelectionLine In Me.SelectionLinesState
                If QDbSelection.Ranges.Count > 0 Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' True as soon as any space line carries at least one range. Lines present without ranges do
    ''' not count.
    ''' </summary>
    Public ReadOnly Property IsSelectionSpaceRestricted() As Boolean
        Get
            For Each QDbSelection As QDbSelectionLine In Me.SelectionLinesSpace
                If QDbSelection.Ranges.Count > 0 Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Shows the keyfigure's name only when the space list holds exactly one line. That name must
    ''' also be available through IQDNamedObject. Otherwise, or when the name is empty, the
    ''' element's own name is used. The setter always writes the element's own name.
    ''' </summary>
    Private Property IQDProperties_Name() As String Implements IQDProperties.Name
        Get
            Dim eName As String = ""
            If IsSelectionSpace AndAlso SelectionLinesSpace.Count = 1 Then
                Dim xNamedObject As IQDNamedObject = CType(Keyfigure, IQDNamedObject)
                If xNamedObject IsNot Nothing Then
                    eName = xNamedObject.Name
                End If
            End If
            If eName = "" Then
                eName = MyBase.Name.Value
            End If
            Return eName
        End Get
        Set(ByVal value As String)
            MyBase.Name.Value = value
        End Set
    End Property

    Public Overrides ReadOnly Property Text() As QDpText
        Get
            Return MyBase.Text
        End Get
    End Property

    ''' <summary>
    ''' No dependency collection for a selection; overriding members return Nothing here.
    ''' </summary>
    Protected Overrides ReadOnly Property Deps() As QDcCollectionBase
        Get
            Return Nothing
        End Get
    End Property

#End Region 'Properties


#Region "Init"

    ''' <summary>
    ''' Shared by both constructors. It sets the element type and the required-tables value, a fixed
    ''' number cast to IRZX0.QueryTableName.
    ''' </summary>
    Private Sub Init()
        pElementType = QDeElementType.Selection
        pRequiredTables = CType(513, IRZX0.QueryTableName)
    End Sub

    Public Sub New()
        MyBase.New()
        Init()
    End Sub

    Public Sub New(ByVal iUid As String)
        MyBase.New(iUid)
        Init()
    End Sub

#End Region 'Init

#Region "Methods"

#Region "Create"

    ''' <summary>
    ''' Factory used while loading. A subtype stated in SUBDEFTP wins. Otherwise the checks run in
    ''' this order: cell flag, then reusable flag (reusable overrides cell when both are set), then
    ''' a condition select row, then an exception select row. Anything still undetermined becomes a
    ''' drilldown, or a structure member when its UID appears in the element cross-reference table.
    ''' Example: no subtype, not cell or reusable, and select rows keyed ELTUID &amp; "1EXCEPTION"
    ''' only gives an exception.
    ''' </summary>
    Friend Shared Function Create( _
        ByVal isEltDir As RSZ_X_ELTDIR, ByVal iTables As Hashtable, ByVal iWithInit As Boolean) _
        As QDbSelection
        Dim Obj As QDbElement = Nothing
        Dim cDict As Hashtable
        Dim SubElementType As QDeElementType = QDeElementType.Nil

        SubElementType = QDgEnum.ToElementType(isEltDir.SUBDEFTP)
        If SubElementType = QDeElementType.Nil Then
            If isEltDir.ISCELL = QDgEnum.ToAbap(True) Then
                SubElementType = QDeElementType.Cell
            End If

            If isEltDir.REUSABLE = QDgEnum.ToAbap(True) Then
                SubElementType = QDeElementType.RestrictedKeyfigure
            End If

            If SubElementType = QDeElementType.Nil Then
                ' The hashed select table must be present in iTables. Lookups use the element UID
                ' followed by a literal suffix, so a condition row takes precedence over an
                ' exception row.
                cDict = CType(iTables(QDeTableName.HashedSelect), Hashtable)

                If cDict.Item(isEltDir.ELTUID & "1CONDITION") Is Nothing Then
                    If Not cDict.Item(isEltDir.ELTUID & "1EXCEPTION") Is Nothing Then
                        SubElementType = QDeElementType.Exception
                    End If
                Else
                    SubElementType = QDeElementType.Condition
                End If
            End If

            ' Compatibility mode: Drilldowns where created without Subtype
            If SubElementType = QDeElementType.Nil Then
                SubElementType = QDeElementType.Drilldown

                If CType(iTables(QDeTableName.HashedEltXRef), Hashtable) _
                    .ContainsKey(isEltDir.ELTUID) Then
                    SubElementType = QDeElementType.StructureMember
                End If
            End If

            If SubElementType = QDeElementType.Nil Then
                Throw New QDxElementException(String.Format("Unable to detect element type for Element {0} ({1})", _
                                                            isEltDir.TXTLG, isEltDir.ELTUID)) With {.Uid = isEltDir.ELTUID}
            End If
        End If

        ' Only the structure-member subclass receives iWithInit. Any type not listed leaves Obj as
        ' Nothing after the trace failure, and the method then returns Nothing.
        Select Case SubElementType
            Case QDeElementType.Condition
                Obj = QDbCondition.Create(isEltDir.ELTUID)
            Case QDeElementType.Drilldown
                Obj = QDbDrilldown.Create(isEltDir.ELTUID)
            Case QDeElementType.Exception
                Obj = QDbException.Create(isEltDir.ELTUID)
            Case QDeElementType.StructureMember
                Obj = QDbStructureMemberSelection.Create(isEltDir.ELTUID, iWithInit)
            Case QDeElementType.Cell
                Obj = QDbCellSelection.Create(isEltDir.ELTUID)
            Case QDeElementType.RestrictedKeyfigure
                Obj = QDbRestrictedKeyfigure.Create(isEltDir.ELTUID)
            Case Else
                Log.Trace.Fail("Undefined SubElementType")
        End Select

        Return CType(Obj, QDbSelection)
    End Function

    ''' <summary>
    ''' Area-type overload. ToType can yield Both, and the SelectionLines indexer returns Nothing
    ''' for Both, so this only works for areas that map to Space or State.
    ''' </summary>
    Friend Function CreateSelectionLine(ByVal iType As QDeAreaType, ByVal iCharacteristic As QDbCharacteristic) As QDbSelectionLine
        Return Me.CreateSelectionLine(Me.ToType(iType), iCharacteristic)
    End Function

    ''' <summary>
    ''' Returns the existing line for the characteristic in the chosen list, or creates and adds
    ''' one. Repeated calls for the same characteristic therefore never duplicate a line, and
    ''' callers such as the select and range loaders can use it as a get-or-create.
    ''' </summary>
    Friend Function CreateSelectionLine(ByVal iType As QDeFilterType, ByVal iCharacteristic As QDbCharacteristic) As QDbSelectionLine
        Log.Trace.Assert(iType > QDeFilterType.FilterOff, _
                         QDgGlobal.DisplayClassAndMethod + "- Wrong type")

        Dim cList As QDcSelectionLine = Me.SelectionLines(iType)
        Dim xSelection As QDbSelectionLine

        If cList.Contains(iCharacteristic) Then
            xSelection = cList.Item(iCharacteristic)
        Else
            xSelection = New QDbSelectionLine(cList, iCharacteristic)
            cList.Add(xSelection)
        End If

        Return xSelection
    End Function

#End Region 'Create

#Region "General"

    ''' <summary>
    ''' Empties both line lists before the base clear, leaving IsInitial True.
    ''' </summary>
    Public Overrides Sub Clear()
        Me.SelectionLinesSpace.Clear()
        Me.SelectionLinesState.Clear()
        MyBase.Clear()
    End Sub

    Public Sub SendRedisplayNecessary(ByVal iE As QDaChangeDetailEventArgs)
        MyBase.OnRedisplayNecessary(iE)
    End Sub

    ''' <summary>
    ''' Checks the space list first and the state list only when the characteristic was not found
    ''' there.
    ''' </summary>
    Public Function Contains(ByVal iCharacteristic As QDbCharacteristic) As Boolean
        Dim eContains As Boolean = SelectionLinesSpace.Contains(iCharacteristic)
        If Not eContains Then
            eContains = SelectionLinesState.Contains(iCharacteristic)
        End If
        Return eContains
    End Function
#End Region 'General

#Region "From"

    ''' <summary>
    ''' Runs the base element load first, then clears the lines so that select and range rows read
    ''' afterwards start from empty lists.
    ''' </summary>
    Friend Overloads Overrides Sub FromTable(ByVal isEltDir As RSZ_X_ELTDIR, ByVal iElements As QDcElement)
        MyBase.FromTable(isEltDir, iElements)
        ' Need to clear selection because they could be written by last query
        Me.Clear()
    End Sub

    ''' <summary>
    ''' Decides the final filter type from the layout type, but only while pFilterType is still
    ''' FilterOff. A select row with an SOTP value has already fixed it otherwise.
    ''' </summary>
    Protected Friend Overridable Overloads Sub FromTable(ByVal iLaytp As String, ByVal iElements As QDcElement)
        AreaType = QDgEnum.ToAreaType(iLaytp)
        If Me.pFilterType = QDeFilterType.FilterOff Then
            If AreaType = QDeAreaType.FilterSpace Then
                pFilterType = QDeFilterType.Space
            ElseIf QDgGlobal.AreaChecks.AreaIsSheet(AreaType) Then
                If Me.SelectionLinesSpace.Count > 0 Then
                    Dim Characteristic As QDbCharacteristic

                    Characteristic = Me.SelectionLinesSpace(0).Characteristic

                    ' show empty selection in state
                    CreateSelectionLine(QDeFilterType.State, Characteristic)
                    If Me.pSelectionLinesSpace(0).Ranges.Count > 0 Then
                        pFilterType = QDeFilterType.Both
                    Else
                        pFilterType = QDeFilterType.State
                        Me.pSelectionLinesSpace.Clear()
                    End If
                Else
                    ' A sheet selection with no select row at all is recorded once under the
                    ' "MissingSelect" key. RepairFinish later consumes that entry.
                    If Not (ErrorBag.ContainsKey("MissingSelect")) Then
                        ErrorBag.Add("MissingSelect", Me)
                    End If
                End If
            End If
        End If


    End Sub

    ''' <summary>
    ''' Set message of the parent element
    ''' </summary>
    Public Overrides Sub RepairFinish()
        ' Acts only after a successful repair of a selection flagged "MissingSelect", and only
        ' when the parent has no messages yet. An empty selection is reported on the parent and
        ' removed from the parent's Using list. A non-empty one gets its own warning. The parent
        ' always receives an additional information message.
        MyBase.RepairFinish()
        If Me.IsRepaired AndAlso ErrorBag.Contains("MissingSelect") Then
            ErrorBag.Remove("MissingSelect")

            Dim xParElement As QDbElement = Me.ParentComponent

            If Not xParElement Is Nothing AndAlso Not xParElement.HasMessages Then
                If Me.IsInitial Then
                    xParElement.MessageList.Add(Me, QDeAreaType.Nil, QDeMessageType.Warning, 52, Me.Description(QDeDescriptionType.ObjectName), Me.Uid, xParElement.Description(QDeDescriptionType.ObjectName), xParElement.Description(QDeDescriptionType.Text))
                    xParElement.UsingRemove(Me)
                Else
                    Me.MessageList.Add(Me, QDeAreaType.Nil, QDeMessageType.Warning, 53, Me.Description(QDeDescriptionType.ObjectName), Me.Description(QDeDescriptionType.Text), String.Empty, String.Empty)
                End If
                xParElement.MessageList.Add(xParElement, QDeAreaType.Nil, QDeMessageType.Information, 980, xParElement.Description(QDeDescriptionType.ObjectName), xParElement.Description(QDeDescriptionType.Text), String.Empty, String.Empty)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads one select row. SOTP gives the filter type, and a Nil value is treated as Space for
    ''' storing but is kept as Nil in pFilterType. Because the type is tested bit by bit, one row
    ''' can fill a space line, a state line or both. Existing ranges are cleared first so that
    ''' rereading a row does not duplicate them.
    ''' </summary>
    Protected Overloads Overrides Sub FromTable(ByVal isSelect As RSZ_X_SELECT, ByVal iElements As QDcElement)

        Dim cFilterCharacteristic As QDbCharacteristic
        Dim iFilterType As QDeFilterType = QDeFilterType.As30

        MyBase.FromTable(isSelect, iElements)

        cFilterCharacteristic = QDbCharacteristic.Create(isSelect.IOBJNM)

        pFilterType = QDgEnum.ToSelectionObjectType(isSelect.SOTP)
        iFilterType = pFilterType

        If pFilterType = QDeFilterType.Nil Then
            iFilterType = QDeFilterType.Space
        End If

        If (iFilterType And QDeFilterType.Space) = QDeFilterType.Space Then
            Dim xSelection As QDbSelectionLine = CreateSelectionLine(QDeFilterType.Space, cFilterCharacteristic)
            xSelection.Ranges.Clear()
            xSelection.FromTable(isSelect, iElements)
        End If

        If (iFilterType And QDeFilterType.State) = QDeFilterType.State Then
            Dim xSelection As QDbSelectionLine = CreateSelectionLine(QDeFilterType.State, cFilterCharacteristic)
            xSelection.Ranges.Clear()
            xSelection.FromTable(isSelect, iElements)
        End If

    End Sub

    ''' <summary>
    ''' Adds one range row to the line for its characteristic, using the same Nil-to-Space rule as
    ''' the select loader. The characteristic is looked up in the global info-object table rather
    ''' than created, so the line made by the select row is normally the one reused.
    ''' </summary>
    Protected Overloads Overrides Sub FromTable(ByVal isRange As RSZ_X_RANGE, ByVal iElements As QDcElement)
        Dim cFilterCharacteristic As QDbCharacteristic
        Dim iFilterType As QDeFilterType = QDeFilterType.As30
        Dim xSelection As QDbSelectionLine

        iFilterType = QDgEnum.ToSelectionObjectType(isRange.SOTP)
        If iFilterType = QDeFilterType.Nil Then
            iFilterType = QDeFilterType.Space
        End If

        cFilterCharacteristic = CType(QDgGlobal.InfoObjects(isRange.IOBJNM), QDbCharacteristic)
        xSelection = Me.CreateSelectionLine(iFilterType, cFilterCharacteristic)

        xSelection.FromTable(isRange, iElements)
    End Sub


    ''' <summary>
    ''' After base initialisation, decides whether values must be hidden. A reusable selection
    ''' checks its own access. Any other selection checks its parent's access, and with no parent
    ''' nothing is hidden. When access is None, every Low and High that is a QDbValue in both lists
    ''' is marked Hidden; other bound types are left as they are.
    ''' </summary>
    Public Overrides Sub EndInit()
        Dim xElementAccess As Boolean
        Dim xSelectionLine As QDbSelectionLine
        Dim xRange As QDbRange

        MyBase.EndInit()

        '#200895 also consider the accessible cells
        If Me.Reusable Then
            xElementAccess = Me.AccessAllowed() = QDeAccess.None
        Else
            If Not Me.ParentComponent Is Nothing Then
                xElementAccess = Me.ParentComponent.AccessAllowed() = QDeAccess.None
            End If
        End If

        If xElementAccess Then
            '#220460 hide values which are not accessible 
            For Each xSelectionLine In Me.SelectionLinesSpace
                For Each xRange In xSelectionLine.Ranges
                    If TypeOf (xRange.Low) Is QDbValue Then
                        CType(xRange.Low, QDbValue).IsValueVisibile = QDeValueVisibilityFromAuthority.Hidden
                    End If
                    If TypeOf (xRange.High) Is QDbValue Then
                        CType(xRange.High, QDbValue).IsValueVisibile = QDeValueVisibilityFromAuthority.Hidden
                    End If
                Next
            Next

            For Each xSelectionLine In Me.SelectionLinesState
                For Each xRange In xSelectionLine.Ranges
                    If TypeOf (xRange.Low) Is QDbValue Then
                        CType(xRange.Low, QDbValue).IsValueVisibile = QDeValueVisibilityFromAuthority.Hidden
                    End If
                    If TypeOf (xRange.High) Is QDbValue Then
                        CType(xRange.High, QDbValue).IsValueVisibile = QDeValueVisibilityFromAuthority.Hidden
                    End If
                Next
            Next
        End If
    End Sub

#End Region 'From

#Region "To"

    ''' <summary>
    ''' Save source element with parameter instead event
    ''' </summary>
    Protected Friend Overloads Overrides Function ToTable(ByVal iSource As QDbElement, ByVal isEltXRef As RSZ_X_ELTXREF, ByVal iToTableInfo As QDbCopyInfo) As Boolean
        ' Delegates to the base and always reports success, whatever the base call returned.
        MyBase.ToTable(iSource, isEltXRef, iToTableInfo)
        Return True
    End Function

    ''' <summary>
    ''' Merges both lists into one collection keyed by characteristic, so a characteristic in both
    ''' lists yields a single select row. Example: space [A, B] and state [B, C] give A with
    ''' SortSpace 1, B with SortSpace 2 and SortState 1, and C with SortState 2. For B, the state
    ''' position is written onto the space line's object. The sort values are cleared after each row
    ''' is produced.
    ''' </summary>
    Protected Overloads Overrides Function ToTable(ByVal itSelect As RSZ_X_SELECTTable, ByVal iToTableInfo As QDbCopyInfo) As Boolean
        Dim cSortedSelection As New QDcSelectionLine(Me, QDeFilterType.Both, _
                                                     QDgGlobal.DisplayClassAndMethod + "- SaveSelectionLines", True)
        Dim xSelection As QDbSelectionLine
        Dim Index As Integer = 0
        For Each xSelection In Me.SelectionLinesSpace
            Index += 1
            xSelection.SortSpace = Index

            cSortedSelection.Add(xSelection)
        Next

        Index = 0
        For Each xSelection In Me.SelectionLinesState
            Index += 1

            If cSortedSelection.Contains(xSelection.Characteristic) Then
                xSelection = cSortedSelection.Item(xSelection.Characteristic)
            Else
                cSortedSelection.Add(xSelection)
            End If

            xSelection.SortState = Index
        Next

        For Each xSelection In cSortedSelection
            Dim sSelect As RSZ_X_SELECT = New RSZ_X_SELECT

            ' Each row gets the UID chosen for this copy operation through UidGet, not necessarily
            ' Uid. A row is added only when the line reports that it wrote something.
            sSelect.ELTUID = Me.UidGet(iToTableInfo)
            If Me.ToTable(sSelect, iToTableInfo, xSelection) Then
                itSelect.Add(sSelect)
            End If

            xSelection.ClearSort()
        Next

        Return True
    End Function

    ''' <summary>
    ''' Overridable hook for one select row; subclasses can change how a single line is written.
    ''' </summary>
    Protected Overridable Overloads Function ToTable(ByVal isSelect As RSZ_X_SELECT, ByVal iToTableInfo As QDbCopyInfo, ByVal iSelectionLine As QDbSelectionLine) As Boolean
        Return iSelectionLine.ToTable(isSelect, iToTableInfo)
    End Function


    ''' <summary>
    ''' Writes the ranges of space lines, then of state lines, passing the same Index variable to
    ''' every line call.
    ''' </summary>
    Protected Overloads Overrides Function ToTable(ByVal itRange As RSZ_X_RANGETable, ByVal iToTableInfo As QDbCopyInfo) As Boolean
        Dim Index As Integer
        Dim xSelection As QDbSelectionLine

        For Each xSelection In Me.pSelectionLinesSpace
            xSelection.ToTable(Index, itRange, iToTableInfo)
        Next

        For Each xSelection In Me.pSelectionLinesState
            xSelection.ToTable(Index, itRange, iToTableInfo)
        Next

        Return True
    End Function

#End Region 'To

#Region "UsingRefresh"

    ''' <summary>
    ''' Only restricted keyfigures, calculated keyfigures and variables whose resolved type is one
    ''' of the four listed codes are tracked. Any other element is ignored. Select Case True takes
    ''' the first matching TypeOf branch.
    ''' </summary>
    Private Sub UsingRefreshAdd(ByVal iElement As QDbElement, ByVal cElements As QDcElement)
        Select Case True
            Case TypeOf iElement Is QDbRestrictedKeyfigure
                cElements.Add(iElement, True)
            Case TypeOf iElement Is QDbCalculatedKeyfigure
                cElements.Add(iElement, True)
            Case TypeOf iElement Is QDbVariable
                Select Case CType(iElement, QDbVariable).VariableType.ValueResolved()
                    Case "1", "5", "4", "2"
                        cElements.Add(iElement, True)
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Scratch collection kept between calls to UsingRefreshGet; it is created on first use and
    ''' cleared at the start of each call.
    ''' </summary>
    Private ee As QDcElement

    ''' <summary>
    ''' The base fills the lists first. Then elements referenced by both selection lists go to
    ''' eElementsNew and the current Using entries go to eElementsOld, each through the same filter.
    ''' The caller can compare the two lists to see which references were added or dropped.
    ''' </summary>
    Protected Overrides Sub UsingRefreshGet(ByVal eElementsOld As QDcElement, _
                                       ByVal eElementsNew As QDcElement)
        Dim e As QDbElement

        If ee Is Nothing Then
            ee = New QDcElement(QDgGlobal.DisplayClassAndMethod() + "- old elements")
        End If

        ee.Clear()
        MyBase.UsingRefreshGet(eElementsOld, eElementsNew)

        Me.SelectionLinesSpace.ElementsGet(ee, GetType(QDbElement))
        Me.SelectionLinesState.ElementsGet(ee, GetType(QDbElement))

        For Each e In ee
            UsingRefreshAdd(e, eElementsNew)
        Next
        For Each e In [Using]
            UsingRefreshAdd(e, eElementsOld)
        Next
    End Sub

#End Region 'UsingRefresh

#Region "Delete"

    ''' <summary>
    ''' A selection contributes only itself to the delete list, with no dependent elements.
    ''' </summary>
    Protected Overrides Sub DeleteListGet(ByVal iDeleteInfo As QDbDeleteInfo, ByVal cDeleteList As QDcElement)
        cDeleteList.Add(Me, True)
    End Sub


#End Region 'Delete

#Region "Property"

    ''' <summary>
    ''' Only the object name is overridden, taken from the text pool entry "158". Every other
    ''' description type comes from the base.
    ''' </summary>
    Public Overrides ReadOnly Property Description( _
        ByVal iDescriptionType As com.sap.bi.et.QueryDesigner.QDeDescriptionType) As String
        Get
            Dim sDescription As String
            Select Case iDescriptionType
                Case QDeDescriptionType.ObjectName
                    sDescription = QDgGlobal.TextPool("158", "Selection")
                Case Else
                    sDescription = MyBase.Description(iDescriptionType)
            End Select

            Return sDescription
        End Get
    End Property

#End Region 'Property

    ''' <summary>
    ''' Filter-space, variable, exception, condition, info-provider and selection-detail areas edit
    ''' the space list. Row, column, aggregated, flat and filter-state areas edit the state list.
    ''' Any other area gives Both.
    ''' </summary>
    Public Overloads Function ToType(ByVal iDisplayArea As QDeAreaType) As QDeFilterType
        Select Case iDisplayArea
            Case QDeAreaType.FilterSpace, QDeAreaType.Variable, QDeAreaType.Exception, _
                QDeAreaType.Condition, QDeAreaType.InfoProvider, QDeAreaType.SelectionInfoProvider, _
                QDeAreaType.SelectionInfoProviderKeyfigure, QDeAreaType.SelectionDetail
                Return QDeFilterType.Space
            Case QDeAreaType.Row, QDeAreaType.Column, QDeAreaType.Aggregated, QDeAreaType.Flat, _
                QDeAreaType.FilterState
                Return QDeFilterType.State
            Case Else
                Return QDeFilterType.Both
        End Select
    End Function

#Region "Display"

    ''' <summary>
    ''' In the selection-detail area, a change of Using first clears the view's dependent views. The
    ''' header is drawn there always, and in other areas only when this element is not in the
    ''' context's skip list.
    ''' </summary>
    Public Overrides Function ToDisplayHeader(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        If iDisplayContext.AreaType = QDeAreaType.SelectionDetail AndAlso iDisplayContext.RedisplayDetails.UsingChanged Then
            cView.Deps().Clear()
        End If

        Dim eResult As QDeToDisplayResult
        If iDisplayContext.AreaType = QDeAreaType.SelectionDetail OrElse Not iDisplayContext.SkipElements(False).Contains(Me) Then
            eResult = MyBase.ToDisplayHeader(cView, iDisplayContext)
        End If
        Return eResult
    End Function

    ''' <summary>
    ''' After the base detail, picks the list for the area and removes the bit of any empty list.
    ''' Only a pure Space or State result draws lines, and only when the base said Display and the
    ''' area is not the property selector. If both lists have lines in an area mapped to Both,
    ''' neither list is drawn here.
    ''' </summary>
    Public Overrides Function ToDisplayDetail(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        Dim eResult As QDeToDisplayResult = QDeToDisplayResult.Display
        Dim xAreaType As QDeAreaType = iDisplayContext.AreaType

        eResult = MyBase.ToDisplayDetail(cView, iDisplayContext)

        Dim xFilterType As QDeFilterType = ToType(xAreaType)
        If CInt(xFilterType) > -1 Then
            Log.Trace.Assert(xFilterType > QDeFilterType.FilterOff, _
                             QDgGlobal.DisplayClassAndMethod + "- Wrong type")

            If SelectionLinesSpace.Count = 0 Then
                xFilterType = xFilterType And Not QDeFilterType.Space
            End If
            If SelectionLinesState.Count = 0 Then
                xFilterType = xFilterType And Not QDeFilterType.State
            End If

            If eResult = QDeToDisplayResult.Display AndAlso xAreaType <> QDeAreaType.PropertySelector Then
                If xFilterType = QDeFilterType.Space Then
                    eResult = SelectionLinesSpace.ToDisplay(cView, iDisplayContext)
                ElseIf xFilterType = QDeFilterType.State Then
                    eResult = SelectionLinesState.ToDisplay(cView, iDisplayContext)
                End If
            End If
        End If

        Return eResult
    End Function

#End Region 'Display

#Region "Commands"

    ''' <summary>
    ''' Paste always inserts below and is allowed when the integer value of the achieved access
    ''' exceeds 2. Remove, cut and copy are refused in selection-detail areas, and removal is also
    ''' refused among formula operands. Other commands are left to the area. The base check runs
    ''' afterwards on the same result.
    ''' </summary>
    Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext, ByRef cResult As QDeCommandAllowed)
        Select Case iCommand.Name
            Case "Paste"
                CType(iCommand, QDbCommandPaste).RelativePosition = QDeRelativePositions.Below
                ToCommandAllowed(CInt(AccessAchieved()) > 2, cResult)
            Case "RemoveModelObject", "Cut", "Copy"
                ToCommandAllowed(Not QDgGlobal.AreaChecks.AreaIsSelectionDetail(iCommandContext.AreaType), cResult)
                If iCommand.Name = "RemoveModelObject" Then
                    ToCommandAllowed(Not (iCommandContext.AreaType = QDeAreaType.FormulaOperands), cResult)
                End If
            Case Else
                ToCommandAllowed(QDeCommandAllowed.AskArea, cResult)
        End Select

        MyBase.CommandAllowed(iCommand, iCommandContext, cResult)
    End Sub

    ''' <summary>
    ''' Hides the structure-member entries of the context menu inside selection details, then lets
    ''' the base adjust the menu further.
    ''' </summary>
    Public Overrides Sub ContextMenu(ByVal iCommandContext As QDbCommandContext, ByRef cPopupMenu As QDePopupMenu)
        If iCommandContext.AreaType = QDeAreaType.SelectionDetail Then
            cPopupMenu = cPopupMenu And Not QDePopupMenu.StructureMember
        End If
        MyBase.ContextMenu(iCommandContext, cPopupMenu)
    End Sub

#End Region 'Commands

#Region "Paste"

    ''' <summary>
    ''' With a source in the clipboard and a selection-detail target, each source view that is a
    ''' value type or a characteristic is pasted as a characteristic at position 0 through the
    ''' overload below. Without a source, the base paste handles the operation.
    ''' </summary>
    Public Overloads Overrides Function Paste(ByVal iPasteInfo As QDbPasteInfo, ByVal iRelativePosition As QDeRelativePositions, ByRef eUndoBuffer As QDbUndoRedoBuffer) As Boolean
        Dim ePasted As Boolean
        Dim xCharacteristic As QDbCharacteristic = Nothing
        Dim xFound As Boolean
        Dim xView As IQDView

        If iPasteInfo.SourceAvailable Then
            If iPasteInfo.TargetAreaType = QDeAreaType.SelectionDetail Then
                For Each xView In iPasteInfo.SourceViews
                    If TypeOf xView.ModelObject Is IQDValueType Then
                        xCharacteristic = CType(xView.ModelObject, IQDValueType).DisplayCharacteristic(xView)
                        xFound = True
                    ElseIf TypeOf xView.ModelObject Is QDbCharacteristic Then
                        xCharacteristic = CType(xView.ModelObject, QDbCharacteristic)
                        xFound = True
                    End If

                    If xFound Then
                        Paste(xCharacteristic, 0, iPasteInfo, eUndoBuffer)
                    End If
                Next
            End If
        Else
            ePasted = MyBase.Paste(iPasteInfo, iRelativePosition, eUndoBuffer)
        End If

        Return ePasted
    End Function

    ''' <summary>
    ''' sSearchRange is Static, so one instance is shared by every call on every selection. It
    ''' serves only to build the key of a candidate range for the duplicate lookup. Nothing happens
    ''' without a source and edit access. When both are present, an undo entry is recorded before
    ''' any change.
    ''' </summary>
    Public Overridable Overloads Function Paste(ByVal iCharacteristic As QDbCharacteristic, ByVal iPosition As Integer, ByVal iPasteInfo As QDbPasteInfo, ByRef eUndoBuffer As QDbUndoRedoBuffer) As Boolean
        Static sSearchRange As New QDbRange
        Dim ePasted As Boolean
        Dim xRecursive As Boolean
        Dim xView As IQDView
        Dim xRange As QDbRange

        If iPasteInfo.SourceAvailable AndAlso RequestAccessLevel(QDeAccess.Edit) Then
            ToUndo(eUndoBuffer, iPasteInfo.TargetContext)

            Dim xFilterType As QDeFilterType = ToType(iPasteInfo.TargetAreaType)
            Dim cCharacteristics As New QDcCharacteristic(QDgGlobal.DisplayClassAndMethod())
            Dim xCharacteristic As QDbCharacteristic = Nothing
            Dim xQuery As QDbQuery = CType(Parent(QDeElementType.Query), QDbQuery)

            cCharacteristics.Add(iCharacteristic)

            ' Compound characteristics missing from the query's filter space get a new
            ' filter-space drilldown, except in selection details. There they are pasted as extra
            ' lines alongside the main characteristic.
            For Each xCharacteristic In iCharacteristic.Compounds
                If xQuery IsNot Nothing AndAlso xQuery.Filter.FilterSpace.FindDrilldown(xCharacteristic) Is Nothing Then
                    If iPasteInfo.TargetAreaType <> QDeAreaType.SelectionDetail Then
                        Dim xDrilldown As QDbDrilldown = Nothing
                        xDrilldown = xQuery.Filter.FilterSpace.CreateDrilldown(xCharacteristic, QDeAreaType.FilterSpace)
                        CType(xQuery.Filter.FilterSpace, QDbArea).UsingAdd(xDrilldown)
                    Else
                        cCharacteristics.Add(xCharacteristic)
                    End If
                End If
            Next

            For Each xCharacteristic In cCharacteristics
                Dim xSelectionLine As QDbSelectionLine = CreateSelectionLine(xFilterType, xCharacteristic)
                Dim cRanges As QDcRange = xSelectionLine.Ranges

                Select Case iPasteInfo.SourceAreaType
                    ' Source area equal to target area means a move within this element:
                    ' attributes are reordered in Using, otherwise ranges are reordered within the
                    ' line.
                    Case iPasteInfo.TargetAreaType
                        If iPasteInfo.SourceIsAttribute() Then
                            Dim xElement As QDbElement
                            Dim xAttributeAt As QDbAttribute = Nothing
                            Dim cAttributes As New QDcElement(QDgGlobal.DisplayClassAndMethod() + "- Attributes to Move")
                            Dim xCount As Integer

                            ' Attributes are first numbered 0..n-1 at the front of Using. The
                            ' moved ones go to the end, then are placed starting at the index of
                            ' the attribute that was at iPosition, or at the end when iPosition
                            ' was past the last attribute.
                            For Each xElement In [Using]
                                If TypeOf xElement Is QDbAttribute Then
                                    cAttributes.Add(xElement, False)
                                End If
                            Next

                            xCount = 0
                            For Each xElement In cAttributes
                                UsingIndexOf(xElement) = xCount
                                xCount += 1
                            Next

                            If iPosition < xCount Then
                                xAttributeAt = CType(cAttributes(iPosition), QDbAttribute)
                            End If

                            cAttributes.Clear()
                            For Each xView In iPasteInfo.SourceViews
                                xElement = CType(xView.ModelObject, QDbElement)
                                xElement.FocusOnNextRefresh = iPasteInfo.TargetAreaType
                                cAttributes.Add(xElement, False)
                                UsingIndexOf(xElement) = [Using].Count
                            Next

                            If xAttributeAt Is Nothing Then
                                iPosition = [Using].Count
                            Else
                                iPosition = [Using].IndexOf(xAttributeAt)
                            End If
                            If iPosition < 0 Then
                                iPosition = 0
                            End If

                            For Each xElement In cAttributes
                                [Using].IndexOf(xElement) = iPosition
                                iPosition += 1
                            Next
                        Else
                            ' Example: ranges [r0, r1, r2, r3], r0 dropped at position 2. The
                            ' anchor is r2. Removing r0 gives [r1, r2, r3], the anchor's index
                            ' becomes 1, and inserting gives [r1, r0, r2, r3]. So the moved ranges
                            ' land before the range that was at the target position.
                            Dim xRangeAt As QDbRange = Nothing
                            Dim cMoveRanges As New QDcRange(QDgGlobal.DisplayClassAndMethod() + "- Ranges to Move")

                            If iPosition < cRanges.Count Then
                                xRangeAt = cRanges(iPosition)
                            End If

                            For Each xView In iPasteInfo.SourceViews
                                xRange = CType(xView.ModelObject, QDbRange)
                                xRange.FocusOnNextRefresh = iPasteInfo.TargetAreaType
                                cMoveRanges.Add(xRange)
                                cRanges.Remove(xRange)
                            Next

                            If xRangeAt Is Nothing Then
                                iPosition = cRanges.Count
                            Else
                                iPosition = cRanges.IndexOf(xRangeAt)
                            End If
                            If iPosition < 0 Then
                                iPosition = 0
                            End If

                            For Each xRange In cMoveRanges
                                cRanges.Insert(iPosition, xRange)
                                iPosition += 1
                            Next
                        End If
                        ePasted = True

                    Case QDeAreaType.InfoProvider, QDeAreaType.SelectionInfoProvider, QDeAreaType.SelectionInfoProviderKeyfigure
                        ' Only sources whose display characteristic is this line's characteristic
                        ' are taken. If any source element already uses this selection, directly
                        ' or deeply, an error message is shown and nothing is added, so a
                        ' selection cannot come to contain itself.
                        If iPasteInfo.SourceIsValueType() Then
                            Dim xObject As IQDNamedObject
                            Dim cObjects As New ArrayList

                            For Each xView In iPasteInfo.SourceViews
                                xObject = CType(xView.ModelObject, IQDNamedObject)
                                If CType(xObject, IQDValueType).DisplayCharacteristic(xView) Is xCharacteristic Then
                                    cObjects.Add(xObject)
                                End If
                            Next

                            If cObjects.Count > 0 Then
                                For Each xObject In cObjects
                                    If TypeOf xObject Is QDbElement AndAlso CType(xObject, QDbElement).UsingDeep().Contains(Me) Then
                                        xRecursive = True
                                        QDbMessageManager.Message(QDeAreaType.Nil, QDeMessageType.Error, 14, "R9E", xObject.Text.Value, "", "", "", False)
                                        Exit For
                                    End If
                                Next
                            End If

                            If xRecursive Then
                                cObjects.Clear()
                            ElseIf cObjects.Count > 0 Then
                                ' For a characteristic in CellUnique mode, existing ranges are
                                ' dropped and insertion restarts at 0, so only the pasted values
                                ' remain.
                                If xCharacteristic.SelectionMode = QDeSelectionMode.CellUnique Then
                                    cRanges.Clear()
                                    iPosition = 0
                                End If

                                ' A value whose range key is already present is reused and only
                                ' refocused. New values become Include/Equal ranges inserted at
                                ' consecutive positions, and variables are also added to Using so
                                ' the reference is tracked.
                                For Each xObject In cObjects
                                    sSearchRange.Low = xObject
                                    If CType(cRanges, QDcCollectionBase).Contains(sSearchRange.Key) Then
                                        xRange = cRanges(sSearchRange.Key)
                                    Else
                                        xRange = New QDbRange(cRanges, iPosition)
                                        xRange.Low = xObject
                                        xRange.Sign = QDeSign.Include
                                        xRange.[Operator] = QDeOpt.Equal
                                        iPosition += 1
                                        If TypeOf xObject Is QDbVariable Then
                                            UsingAdd(CType(xObject, QDbVariable))
                                        End If
                                    End If
                                    xRange.FocusOnNextRefresh = iPasteInfo.TargetAreaType
                                Next

                                xSelectionLine.ExpandOnNextRefresh = True
                                xSelectionLine.Expanded(iPasteInfo.TargetAreaType) = True
                                ExpandOnNextRefresh = False
                            End If
                        ElseIf iPasteInfo.SourceIsAttribute() Then
                            ' Attribute sources are bound to the characteristic of this element
                            ' taken as a drilldown. New attributes are placed from iPosition
                            ' onward while that index is still inside Using; otherwise they stay
                            ' where UsingAdd put them.
                            For Each xView In iPasteInfo.SourceViews
                                Dim xAttribute As QDbAttribute = QDbAttribute.Create(CType(xView.ModelObject, QDbAttributeMeta), CType(Me, QDbDrilldown).Characteristic)
                                UsingAdd(xAttribute)
                                If iPosition < [Using].Count Then
                                    UsingIndexOf(xAttribute) = iPosition
                                    iPosition += 1
                                End If
                                xAttribute.FocusOnNextRefresh = iPasteInfo.TargetAreaType
                            Next
                            ExpandOnNextRefresh = True
                            Expanded(iPasteInfo.TargetAreaType) = True
                        End If
                        ePasted = True
                        Expanded(iPasteInfo.TargetAreaType) = True

                    ' Ranges from filter areas or selection details are cloned into this line at
                    ' consecutive positions. A range whose key is already present is reused
                    ' instead of cloned, so repeated pastes do not duplicate it.
                    Case QDeAreaType.FilterSpace, QDeAreaType.FilterState, QDeAreaType.SelectionDetail
                        For Each xView In iPasteInfo.SourceViews
                            Dim xSourceRange As QDbRange = CType(xView.ModelObject, QDbRange)
                            If CType(cRanges, QDcCollectionBase).Contains(xSourceRange.Key) Then
                                xRange = cRanges(xSourceRange.Key)
                            Else
                                xRange = CType(xSourceRange.Clone(), QDbRange)
                                cRanges.Insert(iPosition, xRange)
                                iPosition += 1
                            End If
                            xRange.FocusOnNextRefresh = iPasteInfo.TargetAreaType
                        Next
                        xSelectionLine.ExpandOnNextRefresh = True
                        Expanded(iPasteInfo.TargetAreaType) = True
                        ExpandOnNextRefresh = False
                        ePasted = True
                End Select

                ' Marks the element changed once pasting succeeded. ePasted is not reset between
                ' characteristics, so later characteristics in the loop are marked as well.
                If ePasted Then
                    Changed(False) = True
                End If
            Next
        End If

        Return ePasted
    End Function

#End Region 'Paste

#Region "Debug"

    ''' <summary>
    ''' Writes each non-empty list under its own heading, indented one level below the base output.
    ''' </summary>
    Public Overrides Sub DebugProtocol(ByVal cProtocol As IQDProtocolOutput)
        MyBase.DebugProtocol(cProtocol)

        If IsSelectionSpace Then
            cProtocol.Indent()
            cProtocol.WriteLine("SelectionSpace")
            For Each xSelectionLine As QDbSelectionLine In SelectionLinesSpace
                xSelectionLine.DebugProtocol(cProtocol)
            Next
            cProtocol.Unindent()
        End If

        If IsSelectionState Then
            cProtocol.Indent()
            cProtocol.WriteLine("SelectionState")
            For Each xSelectionLine As QDbSelectionLine In SelectionLinesState
                xSelectionLine.DebugProtocol(cProtocol)
            Next
            cProtocol.Unindent()
        End If
    End Sub

    ''' <summary>
    ''' Adds one node per non-empty list, with a child node for each selection line, after the base
    ''' nodes.
    ''' </summary>
    Protected Overrides Sub DebugTreeNode(ByVal iParent As QDbProtocolNode)
        MyBase.DebugTreeNode(iParent)

        Dim xNode As QDbProtocolNode
        Dim xChildNode As QDbProtocolNode

        If IsSelectionSpace Then
            xNode = New QDbProtocolNode("SelectionSpace")
            iParent.Nodes.Add(xNode)
            For Each xDebug As IQDDebugSupport In SelectionLinesSpace
                xChildNode = New QDbProtocolNode()
                xDebug.DebugTreeNode(xChildNode)
                xNode.Nodes.Add(xChildNode)
            Next
        End If

        If IsSelectionState Then
            xNode = New QDbProtocolNode("SelectionState")
            iParent.Nodes.Add(xNode)
            For Each xDebug As IQDDebugSupport In SelectionLinesState
                xChildNode = New QDbProtocolNode()
                xDebug.DebugTreeNode(xChildNode)
                xNode.Nodes.Add(xChildNode)
            Next
        End If
    End Sub

#End Region 'Debug

#End Region 'Methods

End Class
