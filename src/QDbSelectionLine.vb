' A selection line ties one characteristic to a collection of ranges that restrict it, and it
' belongs to a selection-line collection through which it reaches its Selection. The FromTable
' overloads fill it from transfer rows: the select row sets only the constant-selection flag, and
' each range or variable row adds a new range. The ToTable overloads write it back out as one
' select row carrying sort positions and filter type, one range row per range numbered by a shared
' counter, and variable data taken from the first range only. Display, menu, command and paste
' checks lean mostly on the owning Selection and its AccessAchieved level. Clone detaches the copy
' and gives it its own range collection.
Option Explicit On
Option Strict On

Friend Class QDbSelectionLine
    Inherits QDbModelBase

    '------------------------------------------------------------------
    '   M E M B E R   V A R I A B L E S 
    '------------------------------------------------------------------
    Private WithEvents mRanges As New QDcRange(Me, "QDbSelectionLine-Ranges", False)
    ''' <summary>
    ''' Set once in the constructor and never replaced; CharacteristicName, Key, IconId, Text and
    ''' ToTable dereference it without a check.
    ''' </summary>
    Private mCharacteristic As QDbCharacteristic

    '------------------------------------------------------------------
    '   P R O P E R T I E S 
    '------------------------------------------------------------------

    Public ReadOnly Property Selection() As QDbSelection
        Get
            Dim iSelectionLines As QDcSelectionLine = Me.SelectionLines
            ' Nothing when the line is detached from any collection, as a fresh clone is.
            Selection = Nothing
            If iSelectionLines IsNot Nothing Then
                Selection = iSelectionLines.Selection
            End If
        End Get
    End Property


    Public ReadOnly Property CharacteristicName() As String
        Get
            CharacteristicName = mCharacteristic.Name.Value
        End Get
    End Property


    Public ReadOnly Property Characteristic() As QDbCharacteristic
        Get
            Characteristic = mCharacteristic
        End Get
    End Property

    Private mSelectionLines As QDcSelectionLine

    Public Property SelectionLines() As QDcSelectionLine
        Get
            SelectionLines = mSelectionLines
        End Get
        Set(ByVal Value As QDcSelectionLine)
            mSelectionLines = Value
        End Set
    End Property


    Public ReadOnly Property Ranges() As QDcRange
        Get
            Ranges = mRanges
        End Get
    End Property


    Public ReadOnly Property SelectionObjectType() As QDeFilterType
        Get
            ' Unlike Selection, this dereferences SelectionLines directly, so it fails on a
            ' detached line.
            SelectionObjectType = Me.SelectionLines.SelectionObjectType
        End Get
    End Property


    ''' <summary>
    ''' The line's filter stays in place when the user navigates (written as CONSTSEL).
    ''' </summary>
    Public Property LocalConstantSelection As Boolean
    ''' <summary>
    ''' Positions of the line among the filter space and the filter state lines; 0 where it is
    ''' in neither (written as SORT and SORT_SELSTATE).
    ''' </summary>
    Public Property SortSpace As Integer
    Public Property SortState As Integer


    Public ReadOnly Property IsKeyfigure() As Boolean
        Get
            IsKeyfigure = False

            ' Only a line with exactly one range can count as a key figure; the characteristic
            ' must be the shared MetaKeyfigure instance and that range must itself report
            ' IsKeyfigure.
            If Ranges.Count = 1 Then
                IsKeyfigure = mCharacteristic Is QDmMetaBase.MetaKeyfigure AndAlso Ranges(0).IsKeyfigure
            End If
        End Get
    End Property

    Private eh As QDpText
    Public ReadOnly Property Text() As QDpText
        Get
            ' The text object is created once and reused, so each call overwrites the Value seen
            ' by callers holding an earlier result.
            If eh Is Nothing Then eh = New QDpText("Text")
            ' With no ranges the characteristic's own text object is returned. With two or more
            ' ranges the first range's text is followed by ", ..." only when the capability check
            ' allows it; otherwise the text looks the same as for one range.
            If Ranges.Count = 0 Then
                Text = mCharacteristic.Text
            ElseIf Ranges.Count = 1 Then
                eh.Value = String.Format("{0}", Ranges(0).Text(False))
                Text = eh
            Else

                If QDgCapabilities.IsSelectionDefaultTextNew() Then
                    eh.Value = String.Format("{0}, ...", Ranges(0).Text(False))
                Else
                    eh.Value = String.Format("{0}", Ranges(0).Text(False))
                End If

                Text = eh
            End If
        End Get
    End Property

    '------------------------------------------------------------------
    '   C O N S T R U C T O R 
    '------------------------------------------------------------------
    Public Sub New(ByVal iSelectionLines As QDcSelectionLine, ByVal iCharacteristic As QDbCharacteristic)
        MyBase.New()
        mSelectionLines = iSelectionLines
        mCharacteristic = iCharacteristic
        ' The Key getter returns CharacteristicName rather than this stored base key.
        MyBase.Key = iCharacteristic.Name.Value
    End Sub

    '------------------------------------------------------------------
    '   M E T H O D S 
    '------------------------------------------------------------------

    Friend Function CreateRange(ByVal iValue As QDbValue) As QDbRange
        Dim iRanges As QDcRange = Me.Ranges
        ' An existing range keyed by the value's name is reused; otherwise a new range is built
        ' over the same collection.
        If iRanges.Contains(iValue.Name) Then
            CreateRange = iRanges.Item(iValue.Name)
        Else
            CreateRange = New QDbRange(iRanges)
        End If
    End Function


    Public Sub Clear()
        Me.Ranges.Clear()
    End Sub

    Protected Overrides ReadOnly Property Deps() As QDcCollectionBase
        Get
            Deps = Me.Ranges
        End Get
    End Property

    ''' <summary>
    ''' Only CONSTSEL is read here; the characteristic and sort positions are not restored from the
    ''' row.
    ''' </summary>
    Friend Sub FromTable(ByVal isSelect As com.sap.bi.et.Communication.RZX0.RSZ_X_SELECT, ByVal iElements As QDcElement)
        Me.LocalConstantSelection = QDgEnum.ToBoolean(isSelect.CONSTSEL)
    End Sub


    Friend Sub FromTable(ByVal isRange As com.sap.bi.et.Communication.RZX0.RSZ_X_RANGE, ByVal iElements As QDcElement)
        ' Unlike CreateRange, each row builds a new range without checking for an existing one.
        Dim eh As New QDbRange(mRanges)
        eh.FromTable(isRange, iElements)
    End Sub

    Friend Sub FromTable(ByVal isVar As com.sap.bi.et.Communication.RZX0.RSZ_X_VAR, ByVal iElements As QDcElement)
        Dim eh As New QDbRange(mRanges)
        eh.FromTable(isVar, iElements)
    End Sub

    Public Sub ClearSort()
        SortSpace = 0
        SortState = 0
    End Sub

    Friend Function ToTable(ByVal isSelect As com.sap.bi.et.Communication.RZX0.RSZ_X_SELECT, ByVal iToTableInfo As QDbCopyInfo) As Boolean
        isSelect.IOBJNM = Me.Characteristic.Name.Value
        isSelect.SORT = QDgEnum.ToAbap(SortSpace)
        isSelect.SORT_SELSTATE = QDgEnum.ToAbap(SortState)
        ' The connection type is written as "0" for every line.
        isSelect.CONTYPE = "0"

        Dim eFilterType As QDeFilterType
        ' A positive space position counts only if the line has ranges, or has none but belongs to
        ' a drilldown with a PropertyProvider. Example: SortSpace 3, no ranges, not a drilldown
        ' gives eSpace False, so with SortState 2 the type becomes State.
        Dim eSpace As Boolean = Me.SortSpace > 0
        If eSpace AndAlso Me.Ranges.Count <= 0 Then
            If TypeOf Selection Is QDbDrilldown Then
                eSpace = DirectCast(Selection, QDbDrilldown).PropertyProvider IsNot Nothing
            Else
                eSpace = False
            End If
        End If

        Dim eState As Boolean = Me.SortState > 0

        ' Both positive gives Both, only space gives Space, only state gives State, neither gives
        ' As30.
        If eSpace AndAlso eState Then
            eFilterType = QDeFilterType.Both
        ElseIf eSpace AndAlso Not eState Then
            eFilterType = QDeFilterType.Space
        ElseIf eState AndAlso Not eSpace Then
            eFilterType = QDeFilterType.State
        Else
            eFilterType = QDeFilterType.As30
        End If

        isSelect.SOTP = QDgEnum.ToAbap(eFilterType)
        isSelect.CONSTSEL = QDgEnum.ToAbap(Me.LocalConstantSelection)

        Return True
    End Function

    Friend Function ToTable(ByRef cCounter As Integer, ByVal itRange As com.sap.bi.et.Communication.RZX0.RSZ_X_RANGETable, ByVal iToTableInfo As QDbCopyInfo) As Boolean
        ' cCounter is ByRef and rises before each range, even when its row is skipped, so
        ' numbering runs on across lines. Example: entering with 5 and two ranges writes ENUM 6
        ' and 7 and leaves the counter at 7.
        For Each eh As QDbRange In Me.mRanges
            cCounter += 1
            Dim eItem As New com.sap.bi.et.Communication.RZX0.RSZ_X_RANGE
            ' Reaches the selection through mSelectionLines, so a detached line cannot be written.
            eItem.ELTUID = mSelectionLines.Selection.UidGet(iToTableInfo)
            eItem.IOBJNM = Me.Characteristic.Name.Value
            eItem.ENUM = QDgEnum.ToAbap(cCounter, 4)

            If eh.ToTable(eItem, iToTableInfo) Then

                itRange.Add(eItem)
            End If
        Next
        Return True
    End Function

    Friend Function ToTable(ByVal isVar As com.sap.bi.et.Communication.RZX0.RSZ_X_VAR, ByVal iToTableInfo As QDbCopyInfo) As Boolean
        ' Only the first range supplies variable data; with no ranges just DATETO is set and the
        ' call succeeds.
        If Me.Ranges.Count > 0 Then
            ToTable = Me.Ranges(0).ToTable(isVar, iToTableInfo)
        Else
            isVar.DATETO = "00000000"
            Return True
        End If
    End Function

    'Overrides  QDbModelBase 

    Public Overrides Property Key() As String
        Get
            Key = CharacteristicName
        End Get
        Set(ByVal Value As String)
            MyBase.Key = Value
        End Set
    End Property

    Public Overrides ReadOnly Property IconId() As Integer
        Get
            IconId = Characteristic.IconId
        End Get
    End Property

    Public Overrides Function ToDisplayHeader(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        Dim eAreaType As QDeAreaType = iDisplayContext.AreaType

        ToDisplayHeader = MyBase.ToDisplayHeader(cView, iDisplayContext)

        cView.Text = mCharacteristic.Text.ValueResolved
        ' The header is read-only below access level 8; Selection is used without a Nothing check.
        cView.ReadOnly = Me.Selection.AccessAchieved() < 8

        If eAreaType = QDeAreaType.SelectionDetail Then
            cView.Expanded = True
        End If
        ' Debug builds append the view key to tell instances apart.
        If QDgConstants.InstanceDebug Then cView.Text &= "-" & cView.Key
    End Function

    Public Overrides Sub ContextMenu(ByVal iCommandContext As QDbCommandContext, ByRef cPopupMenu As QDePopupMenu)
        ' Value areas offer the clipboard entry, and the range entry too unless the characteristic
        ' is the key figure; the base then sees the combined flags.
        If QDgGlobal.AreaChecks.AreaIsWithValues(iCommandContext.AreaType) Then
            cPopupMenu = cPopupMenu Or QDePopupMenu.Clipboard
            If mCharacteristic IsNot QDmMetaBase.MetaKeyfigure Then
                cPopupMenu = cPopupMenu Or QDePopupMenu.Range
            End If
        End If
        MyBase.ContextMenu(iCommandContext, cPopupMenu)
    End Sub

    Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext, ByRef cResult As QDeCommandAllowed)
        ' Copy is always refused; the other named commands need access above 2. Any other command
        ' asks the parent area only while cResult is still NoReason, and the base check runs last
        ' in every case.
        Select Case iCommand.Name
            Case "ConstantSelection"
                ToCommandAllowed(Me.Selection.AccessAchieved() > 2, cResult)
            Case "Cut"
                ToCommandAllowed(Me.Selection.AccessAchieved() > 2, cResult)
            Case "Copy"
                ToCommandAllowed(False, cResult)
            Case "Paste"
                ToCommandAllowed(Me.Selection.AccessAchieved() > 2, cResult)
            Case "RemoveModelObject"
                ToCommandAllowed(Me.Selection.AccessAchieved() > 2, cResult)
            Case "SelectValues"
                ToCommandAllowed(Me.Selection.AccessAchieved() > 2, cResult)
            Case Else
                If cResult = QDeCommandAllowed.NoReason Then
                    Dim ePa As QDbArea = Me.Selection.ParentArea(iCommandContext.AreaType)
                    If ePa IsNot Nothing Then ePa.CommandAllowed(iCommand, iCommandContext, cResult)
                End If
        End Select
        MyBase.CommandAllowed(iCommand, iCommandContext, cResult)
    End Sub

    Public Overrides Function PasteAllowed(ByVal cPasteInfo As QDbPasteInfo) As QDeRelativePositions
        Dim iSelection As QDbSelection = Me.Selection
        PasteAllowed = QDeRelativePositions.Nil
        Dim eDelete As Boolean

        ' The first matching source kind wins. A value type or range must refer to this line's
        ' characteristic, while any characteristic is accepted; the selection then decides, and
        ' any non-Nil answer is widened to AboveAndBelow.
        Select Case True
            Case cPasteInfo.SourceIsValueType
                eDelete = DirectCast(cPasteInfo.Source, IQDValueType).DisplayCharacteristic(cPasteInfo.SourceView) Is mCharacteristic
            Case cPasteInfo.SourceIsRange
                eDelete = DirectCast(cPasteInfo.Source, QDbRange).SelectionLine.Characteristic Is mCharacteristic
            Case cPasteInfo.SourceIsCharacteristic
                eDelete = True
        End Select
        If eDelete AndAlso iSelection IsNot Nothing Then
            PasteAllowed = iSelection.PasteAllowed(cPasteInfo)
            If PasteAllowed <> QDeRelativePositions.Nil Then
                PasteAllowed = QDeRelativePositions.AboveAndBelow
            End If
        End If
    End Function

    Public Overrides Function Paste(ByVal iPasteInfo As QDbPasteInfo, ByVal iRelativePosition As QDeRelativePositions, ByRef eUndoBuffer As QDbUndoRedoBuffer) As Boolean
        MyBase.Paste(iPasteInfo, iRelativePosition, eUndoBuffer)
        ' The base result is discarded; the selection's paste result is returned.
        Paste = Me.Selection.Paste(iPasteInfo, iRelativePosition, eUndoBuffer)
    End Function

    '-------------------------------------------------------------
    '            I n t e r f a c e    ICloneable
    '-------------------------------------------------------------

    Public Overrides Function Clone() As Object
        Clone = MyBase.Clone
        With DirectCast(Clone, QDbSelectionLine)
            ' The copy has no collection, so its Selection is Nothing until SelectionLines is set,
            ' and it gets a new range collection owned by the copy.
            .mSelectionLines = Nothing
            .mRanges = New QDcRange(DirectCast(Clone, QDbSelectionLine), "QDbSelectionLine-Ranges", False)
        End With
    End Function

    '---------------------------------------------------------------------
    '         D A T A  (overridable members)
    '---------------------------------------------------------------------


    Public Overrides ReadOnly Property _Debug() As String
        Get
            Return String.Format("{0} for {1}", MyBase._Debug, mCharacteristic._Debug)
        End Get
    End Property

    Public Overrides Sub DebugProtocol(ByVal cProtocol As IQDProtocolOutput)
        ' The line's text is indented one level and each range one further; both levels are undone
        ' at the end.
        cProtocol.Indent()
        cProtocol.WriteLine(Me._Debug)
        cProtocol.Indent()
        For Each eh As QDbRange In Ranges
            eh.DebugProtocol(cProtocol)
        Next
        cProtocol.Unindent()
        cProtocol.Unindent()
    End Sub

    '---------------------------------------------------------------------
    '         E L E M E N T S 
    '---------------------------------------------------------------------

    Public Sub ElementsGet(ByVal cElements As QDcElement, Optional ByVal iType As Type = Nothing)
        Ranges.ElementsGet(cElements, iType)

    End Sub


    Public Function Delete() As Boolean
        Delete = True
        ' The selection is fetched before Dispose so the redisplay goes to the selection the line
        ' belonged to; the function returns True in every case.
        Dim iSelection As QDbSelection = Me.Selection
        Me.Dispose()
        iSelection.SendRedisplayNecessary(QDaChangeDetailEventArgs.TextAndUsing)
    End Function
End Class
