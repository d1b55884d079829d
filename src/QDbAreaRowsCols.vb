' Models a rows or columns area of a sheet: it adds the rows/columns context menu flag, decides
' which drag-and-drop sources may land here and performs the drop, and carries the area's
' hierarchy display settings to and from a transfer record. Both constructors funnel into Init,
' which sets area type, icon, text and parent sheet between BeginInit and EndInit. PasteAllowed
' and Paste follow the same shape: handle specific source area types first, then fall back to the
' base class only when nothing was decided here. FromTable and ToTable choose the column or row
' fields of the record by AreaType.
Imports com.sap.bi.et.common.appl

Friend Class QDbAreaRowsCols
    Inherits QDbArea

#Region " Members"
    Private mParentSheet As QDbSheet
    Private mDisplayAsHierarchy As New QDpBoolean(Me, "DisplayAsHierarchy")
    ''' <summary>
    ''' Field initializers run in declaration order, so mDisplayAsHierarchy already exists when it
    ''' is passed here; moving this line above it would hand over Nothing.
    ''' </summary>
    Private mUniversalPresentationHierarchyExpandLevel As New QDpUniversalPresentationHierarchyExpandLevel(Me, mDisplayAsHierarchy)
#End Region

#Region " Init"
    ''' <summary>
    ''' The settings are applied between BeginInit and EndInit, so whatever those bracket in the
    ''' base class covers all four assignments together.
    ''' </summary>
    Private Sub Init(ByVal iParentSheet As QDbSheet, ByVal iText As String, ByVal iAreaType As QDeAreaType, ByVal iIconId As Integer)
        Me.BeginInit()
        Me.AreaType = iAreaType
        pIconId = iIconId
        Me.Text.Value = iText
        mParentSheet = iParentSheet
        Me.EndInit()
    End Sub

    Public Sub New(ByVal iParentSheet As QDbSheet, ByVal iText As String, ByVal iAreaType As QDeAreaType, ByVal iIconId As Integer)
        MyBase.new()
        Me.Init(iParentSheet, iText, iAreaType, iIconId)
    End Sub
    Public Sub New(ByVal iParentSheet As QDbSheet, ByVal iUid As String, ByVal iText As String, ByVal iAreaType As QDeAreaType, ByVal iIconId As Integer)
        MyBase.new(iUid)
        Me.Init(iParentSheet, iText, iAreaType, iIconId)
    End Sub
#End Region 'Init

#Region " Property"
    Public ReadOnly Property ParentSheet() As QDbSheet
        Get
            ParentSheet = mParentSheet
        End Get
    End Property
#End Region 'Property

#Region " Property"
    Public ReadOnly Property DisplayAsHierarchy() As QDpBoolean
        Get
            DisplayAsHierarchy = mDisplayAsHierarchy
        End Get
    End Property
    Public ReadOnly Property UniversalPresentationHierarchyExpandLevel() As QDpUniversalPresentationHierarchyExpandLevel
        Get
            UniversalPresentationHierarchyExpandLevel = mUniversalPresentationHierarchyExpandLevel
        End Get
    End Property
#End Region 'Property

#Region "Context Menu"
    Public Overrides Sub ContextMenu(ByVal iCommandContext As QDbCommandContext, ByRef cPopupMenu As QDePopupMenu)
        ' The rows/columns bit is OR-ed into the existing flags before the base call, so the base
        ' class and its ancestors see it and can add their own bits.
        cPopupMenu = cPopupMenu Or QDePopupMenu.RowsColsArea
        MyBase.ContextMenu(iCommandContext, cPopupMenu)
    End Sub
#End Region

#Region "Commands"
    Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext, ByRef cResult As QDeCommandAllowed)

        ' Only NewStructure is decided here; any other command name goes straight to the base
        ' class with cResult unchanged.
        Select Case iCommand.Name
            Case "NewStructure"
                'allowed for rows and columns
                Dim lResult As QDeCommandAllowed = QDeCommandAllowed.No
                ' A new structure needs a loaded info provider and a current sheet with fewer than
                ' two structures: with 0 or 1 the result is Yes, with 2 it stays No.
                If iCommand.ApplicationData.InfoProvider.IsLoaded AndAlso iCommand.CurrentQuery.Sheet IsNot Nothing AndAlso iCommand.CurrentQuery.Sheet.StructureCount < 2 Then
                    lResult = QDeCommandAllowed.Yes
                End If
                ToCommandAllowed(lResult, cResult)

        End Select
        ' The base class is called for every command, including NewStructure, so it sees the
        ' result already merged by ToCommandAllowed.
        MyBase.CommandAllowed(iCommand, iCommandContext, cResult)

    End Sub
#End Region ' handle commands

#Region "Display"
    Public Overrides Function ToDisplayDetail(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        ' For the property selector a fresh context replaces the caller's. It keeps both
        ' skip-element lists and adds the area type as view key extension ("Row" or "Column" from
        ' the enum's ToString), so the row and column areas produce distinct view keys.
        If iDisplayContext.AreaType = QDeAreaType.PropertySelector Then
            Dim lContext As New QDbDisplayContext(QDeAreaType.PropertySelector)
            ' remember area type in view key extension
            lContext.ViewKeyExtension = AreaType.ToString
            lContext.SkipElementAddRange(iDisplayContext.SkipElements(True), True)
            lContext.SkipElementAddRange(iDisplayContext.SkipElements(False), False)
            iDisplayContext = lContext
        End If

        Return MyBase.ToDisplayDetail(cView, iDisplayContext)
    End Function ' ToDisplayDetail

    Public Overrides Function ToDisplayHeader(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        Return MyBase.ToDisplayHeader(cView, iDisplayContext)
    End Function
#End Region ' Display

#Region " Drag & Drop"
    Public Overrides Function PasteAllowed(ByVal cPasteInfo As QDbPasteInfo) As QDeRelativePositions
        Dim lFound As Boolean
        Dim lResult As QDeRelativePositions = QDeRelativePositions.Nil
        Dim lView As IQDView
        Dim lStructure As QDbStructure
        Dim lQuery As QDbQuery
        Dim lElement As QDbElement
        Dim lChar As QDbCharacteristic = Nothing ' used for init with Nothing
        ' lPaintView controls the fallback at the end: when it is False and nothing was decided
        ' here, the base PasteAllowed is not consulted and Nil is returned.
        Dim lPaintView As Boolean = True
        Dim lDrilldown As QDbDrilldown
        If cPasteInfo.SourceAvailable = True Then
            Select Case cPasteInfo.SourceAreaType
                Case QDeAreaType.Column, QDeAreaType.Row
                    ' A structure may only be moved by cut from the other rows/columns area, not
                    ' copied and not dropped back into its own area.
                    If cPasteInfo.IsCut AndAlso cPasteInfo.SourceIsStructure AndAlso cPasteInfo.SourceAreaType <> Me.AreaType Then
                        lResult = QDeRelativePositions.Below
                    End If
                Case QDeAreaType.FilterSpace
                    ' Key figures coming from the filter space as a drilldown or a range are
                    ' refused outright, and the base class is bypassed as well.
                    If cPasteInfo.SourceIsDrilldown AndAlso (TypeOf CType(cPasteInfo.Source, QDbDrilldown).Characteristic Is QDmKeyfigure) OrElse (cPasteInfo.SourceIsRange AndAlso (TypeOf CType(cPasteInfo.Source, QDbRange).Characteristic Is QDmKeyfigure)) Then
                        lPaintView = False
                        lResult = QDeRelativePositions.Nil

                    End If
                Case QDeAreaType.InfoProvider
                    lView = FindMyView(Me.AreaType)
                    ' Each structure already used in this area is asked first. Once one accepts,
                    ' the drop is retargeted to that structure's dependent view under this area's
                    ' view, and the loop stops at the first non-Nil result.
                    If cPasteInfo.SourceIsValueType() OrElse cPasteInfo.SourceIsCharacteristic Then
                        For Each lElement In [Using]
                            If TypeOf lElement Is QDbStructure Then
                                lStructure = CType(lElement, QDbStructure)
                                lResult = lStructure.PasteAllowed(cPasteInfo)
                                If lResult > QDeRelativePositions.Nil Then
                                    For Each lDepView As IQDView In lView.Deps
                                        If lDepView.ModelObject Is lStructure Then
                                            lResult = Me.DoDefaultPasteAllowed(lDepView, cPasteInfo, QDeRelativePositions.SameObject, cPasteInfo.NewTargetView)
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                            If lResult > QDeRelativePositions.Nil Then
                                Exit For
                            End If
                        Next
                        ' When no existing structure accepted, decide whether a new one may be
                        ' created. A key figure is allowed only if neither the query filter nor
                        ' the query itself is marked as key figure.
                        If lResult = QDeRelativePositions.Nil Then
                            If cPasteInfo.SourceIsKeyfigure Then
                                lQuery = cPasteInfo.ApplicationData.Query
                                If lQuery IsNot Nothing Then
                                    If lQuery.Filter.IsKeyfigure = False Then
                                        lFound = Not lQuery.IsKeyfigure
                                    End If
                                End If
                            Else
                                If cPasteInfo.SourceIsValuetype Then
                                    ' Worked cases for a value type: with 0 structures it is
                                    ' allowed; with 1 only if the first structure does not already
                                    ' contain the value's display characteristic; with 2 or more
                                    ' it is refused.
                                    Select Case cPasteInfo.ApplicationData.Query.Sheet.StructureCount
                                        Case 0
                                            lFound = True
                                        Case 1
                                            lChar = (CType(cPasteInfo.Source, IQDValueType).DisplayCharacteristic(cPasteInfo.SourceView))
                                            lFound = Not cPasteInfo.ApplicationData.Query.FirstStructure.Contains(lChar)
                                        Case Else
                                            lFound = False
                                    End Select
                                End If
                            End If
                        End If
                        ' For a characteristic, lFound is recomputed from the sheet's rule,
                        ' replacing anything set above. If the sheet refuses it but a drilldown
                        ' for it already exists, the target view is redirected to that drilldown's
                        ' view and the result becomes SameObject.
                        If cPasteInfo.SourceIsCharacteristic Then
                            lChar = CType(cPasteInfo.Source, QDbCharacteristic)
                            Log.Debug.Assert(lChar IsNot Nothing, QDgGlobal.DisplayClassAndMethod & "- Characteristic not found!", "")
                            lFound = cPasteInfo.ApplicationData.Query.Sheet.IsCharacteristicAllowed(lChar)
                            If lFound = False Then
                                lDrilldown = FindDrilldown(lChar)
                                If lDrilldown IsNot Nothing Then
                                    cPasteInfo.NewTargetView = lDrilldown.FindMyView(cPasteInfo.TargetAreaType)
                                    lResult = QDeRelativePositions.SameObject
                                End If
                            End If
                        End If
                        ' Value types and characteristics never fall back to the base class;
                        ' attributes do, and structures do not.
                        lPaintView = False
                    ElseIf cPasteInfo.SourceIsAttribute Then
                        lPaintView = True
                    ElseIf cPasteInfo.SourceIsStructure Then
                        lPaintView = False
                        lFound = cPasteInfo.ApplicationData.Query.Sheet.IsStructureAllowed(CType(cPasteInfo.Source, QDbStructure))
                    End If
                    ' An accepted source is offered to the area's own view with
                    ' SameObjectAttribute, using whatever NewTargetView was set above.
                    If lFound Then
                        lResult = Me.DoDefaultPasteAllowed(lView, cPasteInfo, QDeRelativePositions.SameObjectAttribute, cPasteInfo.NewTargetView)
                    End If
            End Select
        End If
        ' Any source area type not handled above, or a handled one left at Nil with painting
        ' allowed, is decided by the base class.
        If lResult = QDeRelativePositions.Nil Then 'drop on query
            If lPaintView = True Then
                lResult = MyBase.PasteAllowed(cPasteInfo)
            End If
        End If
        Return lResult
    End Function ' PasteAllowed

    Public Overrides Function Paste(ByVal iPosition As Integer, ByVal iRelativePosition As QDeRelativePositions, ByVal iPasteInfo As QDbPasteInfo, ByRef eUndoBuffer As QDbUndoRedoBuffer) As Boolean

        If iPasteInfo.SourceAvailable = True Then
            Select Case iPasteInfo.SourceAreaType
                Case QDeAreaType.InfoProvider
                    If iPasteInfo.SourceIsValueType() Then
                        ' An undo entry is recorded before the sheet is changed, so the drop can
                        ' be reverted.
                        Me.ToUndo(eUndoBuffer, iPasteInfo.TargetContext)
                        ' A value type creates a new expanded structure at the drop position in
                        ' this area, and the value is then pasted below inside it; that result
                        ' becomes this method's result.
                        Dim lStructure As QDbStructure = iPasteInfo.ApplicationData.Query.Sheet.StructureCreate(Me.AreaType, iPosition)
                        lStructure.Expanded(QDeAreaType.Nil) = True
                        Paste = lStructure.Paste(iPasteInfo, QDeRelativePositions.Below, eUndoBuffer)
                    ElseIf iPasteInfo.SourceIsStructure Then
                        ' An existing structure is expanded and added to the sheet under this
                        ' area's type. This branch leaves the return value False, so the base
                        ' Paste runs afterwards as well.
                        Me.ToUndo(eUndoBuffer, iPasteInfo.TargetContext)
                        Dim lCurrentStructure As QDbStructure = CType(iPasteInfo.Source, QDbStructure)
                        lCurrentStructure.Expanded(QDeAreaType.Nil) = True
                        iPasteInfo.ApplicationData.Query.Sheet.StructureAdd(CType(iPasteInfo.Source, QDbStructure), Me.AreaType)

                        'Increase Prio for all TransientProperties (Attributes), which are different then Defaultproperty,  should be first one (prio =1) after drop into ROWS, COL or StrucSpace
                        'This rule must not apply if structures are copied inside to columns/rows area
                        If iPasteInfo.SourceAreaIsInfoProvider Then
                            For Each lIThing As QDbElement In lCurrentStructure.Using
                                If TypeOf lIThing Is IQDStructureMember Then
                                    CType(lIThing, IQDStructureMember).IncreasePrioForAllNonDefalutProperties()
                                End If
                            Next
                        End If

                    End If
            End Select
        End If
        ' Paste is still False when no branch handled the source or the handling branch reported
        ' failure, so the base class gets a chance.
        If Not Paste Then
            Paste = MyBase.Paste(iPosition, iRelativePosition, iPasteInfo, eUndoBuffer)
        End If

    End Function ' Paste

#End Region ' Drag & Drop

#Region " to/from table"
    ''' <summary>
    ''' General reactions needed after loading info provider is loaded
    '''     </summary>
    ''' <remarks>
    ''' documented in QDbApplicationData.(RepairStart,InfoProviderLoadFinish,RepairFinish
    ''' </remarks>
    Friend Overloads Sub FromTable(ByVal isEltProp As Communication.RZX0.RSZ_X_ELTPROP)
        ' Only column and row areas map to record fields; for any other area type the record and
        ' properties are left untouched.
        If Me.AreaType = QDeAreaType.Column Then
            mDisplayAsHierarchy.AbapValue = isEltProp.HIERCOLS
            mUniversalPresentationHierarchyExpandLevel.AbapValue = isEltProp.HIERCOLSLEVEL
        ElseIf Me.AreaType = QDeAreaType.Row Then
            mDisplayAsHierarchy.AbapValue = isEltProp.HIERROWS
            mUniversalPresentationHierarchyExpandLevel.AbapValue = isEltProp.HIERROWSLEVEL
        End If
    End Sub

    ''' <summary>
    ''' The write mirrors FromTable field by field, so a record filled here reads back into the same
    ''' properties; the result is always True.
    ''' </summary>
    Friend Overloads Function ToTable(ByVal isEltProp As Communication.RZX0.RSZ_X_ELTPROP) As Boolean
        If Me.AreaType = QDeAreaType.Column Then
            isEltProp.HIERCOLS = mDisplayAsHierarchy.AbapValue
            isEltProp.HIERCOLSLEVEL = mUniversalPresentationHierarchyExpandLevel.AbapValue
        ElseIf Me.AreaType = QDeAreaType.Row Then
            isEltProp.HIERROWS = mDisplayAsHierarchy.AbapValue
            isEltProp.HIERROWSLEVEL = mUniversalPresentationHierarchyExpandLevel.AbapValue
        End If

        Return True
    End Function
#End Region

#Region "properties for errorhandling"
    ''' <summary>
    ''' This area always reports False.
    ''' </summary>
    Public Overrides ReadOnly Property ReDisplayOnError() As Boolean
        Get
            Return False
        End Get
    End Property
#End Region

End Class ' QDbAreaRowsCols
