Option Strict On
Option Explicit On 
Option Infer Off 

#Region "Imports statements"

Imports System.Collections.Generic
Imports System.Windows.Forms
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.Command
Imports com.sap.bi.et.common.uitext
Imports com.sap.bi.et.common.uiutility
Imports com.sap.bi.et.Communication.RZX0

#End Region

''' <summary>
''' Sheet. It's owned by Query and using Aggregated, Rows, Columns and Flat Area. It's also using one or two Structures.
''' </summary>
Friend Class QDbSheet
    Inherits QDbGroup

    ' Variables referencing to sub areas 
    ' They are also related to area types and to specific name ids (pChanelId)
    Private WithEvents mAggregated As QDbAreaAggregated
    Private WithEvents mFlat As QDbAreaFlat
    Private WithEvents mRows As QDbAreaRowsCols
    Private WithEvents mColumns As QDbAreaRowsCols
    Private mCellsNormal As QDbAreaCellNormal
    Private mCellsExternal As QDbAreaCellExternal
    ''' <summary>
    ''' The second slot is used only alongside the first. When the first is cleared, the second
    ''' moves up.
    ''' </summary>
    Private WithEvents mFirstStructure As QDbStructure
    Private WithEvents mSecondStructure As QDbStructure
    Private mStructureCount As Integer
    ''' <summary>
    ''' Rebuilt by the Structures property on every read.
    ''' </summary>
    Private mStructures As QDcElement
    Private mRelatedGroups As QDcElement

    'Variables blocking recursions in special cases
    Private mInAreaElementAdd As Boolean
    ''' <summary>
    ''' Each flag is set on entry and cleared on exit of its member, because Using changes raise
    ''' ElementAdd and ElementRemove events that lead back here.
    ''' </summary>
    Private mInSubElementAdd As Boolean
    Private mInSubElementRemove As Boolean
    Private mInFlatElementAdd As Boolean
    Private mInFirstStructureSet As Boolean
    Private mInUsingAdd As Boolean
    Private mInUsingRemove As Boolean
    Private mInSecondStructureSet As Boolean
    Private mInStructureAdd As Boolean

#Region "Create instance"

    Private Sub Init()
        pElementType = QDeElementType.Sheet
        pElementSubType = QDeElementType.Sheet
        pRequiredTables = com.sap.bi.et.Communication.IRZX0.QueryTableName.RSZ_S_SHEET_TAB

        AreaType = QDeAreaType.Sheet
        pIconId = QDgConstants.IconId.Sheet
        mAggregated = New QDbAreaAggregated(Me)
        mRows = New QDbAreaRowsCols(Me, QDgGlobal.TextPool("057", "Rows"), QDeAreaType.Row, QDgConstants.IconId.Rows)
        mColumns = New QDbAreaRowsCols(Me, QDgGlobal.TextPool("056", "Columns"), QDeAreaType.Column, QDgConstants.IconId.Columns)
        mFlat = New QDbAreaFlat(Me)
        mCellsNormal = New QDbAreaCellNormal(Me)
        mCellsExternal = New QDbAreaCellExternal(Me)

        mStructures = New QDcElement("QDbSheet::Structures")
        'AssociatedGroups are set up dynamically in Sheet 
        mRelatedGroups = New QDcElement("QDbSheet::RelatedGroups")

        Me.Name.Value = "SHEET"
        mAggregated.Name.Value = "AGGREGATED"
        mRows.Name.Value = "ROWS"
        mColumns.Name.Value = "COLUMNS"
        mFlat.Name.Value = "FLAT"
        mCellsNormal.Name.Value = "NORMAL_CELLS"
        mCellsExternal.Name.Value = "EXTERNAL_CELLS"
        ' Areas are created and named before they are added. The UsingAdd override passes only
        ' structures on to StructureAdd.
        UsingAdd(mAggregated)
        UsingAdd(mRows)
        UsingAdd(mColumns)
        UsingAdd(mFlat)
        UsingAdd(mCellsNormal)
        UsingAdd(mCellsExternal)
    End Sub

    ''' <summary>
    ''' Constructor for a new sheet.
    ''' </summary>
    Private Sub New()
        ' Used only for the shared Empty instance, which skips Init and so has no areas, names
        ' or structure collection.
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Constructor for a sheet coming from Backend.
    ''' </summary>
    Public Sub New(ByVal iUid As String)
        ' Init runs after the base constructor has set the Uid.
        MyBase.New(iUid)
        Init()
    End Sub

    ''' <summary>
    ''' Create a sheet
    ''' </summary>
    ''' <param name="iUid">Uid of sheet</param>
    ''' <returns>Returns the existing sheet with this Uid or a new one</returns>
    ''' <remarks></remarks>
    Friend Shared Shadows Function Create(ByVal iUid As String) As QDbSheet
        Dim lElement As QDbElement

        ' An existing element with this Uid is reused. An element of another type throws
        ' QDxElementException carrying that Uid.
        lElement = QDgGlobal.Elements(iUid)
        If lElement Is Nothing Then
            lElement = New QDbSheet(iUid)
        ElseIf TypeOf lElement Is QDbSheet Then
            'ok
        Else
            Throw New QDxElementException(String.Format("Element {0} ({1}) is of type {2}, requested type is {3}.", _
                lElement.Text.Value, lElement.Uid, lElement.GetType().Name, "QDbSheet")) With {.Uid = lElement.Uid}
        End If
        Return CType(lElement, QDbSheet)
    End Function

    ''' <summary>
    ''' Adds an element to the area that is adequate to elements area type. 
    ''' This method is called from areas RegisterFilter.
    ''' </summary>
    Private Sub ElementAddHandler(ByVal iSender As QDbElement, _
                                ByVal iEventArgs As QDaElementEventArgs)
        Dim lElement As QDbElement

        lElement = iEventArgs.Element
        ' Elements with an AreaType other than Row or Column go to Aggregated.
        If Not UsingContains(lElement) Then
            Select Case lElement.AreaType
                Case QDeAreaType.Row
                    Rows.UsingAdd(lElement)
                Case QDeAreaType.Column
                    Columns.UsingAdd(lElement)
                Case Else
                    Aggregated.UsingAdd(lElement)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Removes an element from the area. 
    ''' This method is called from areas UnregisterFilter.
    ''' </summary>
    Private Sub ElementRemoveHandler(ByVal iSender As QDbElement, _
                                ByVal iEventArgs As QDaElementEventArgs)
        Dim lElement As QDbElement

        lElement = iEventArgs.Element
        ' The element is removed from every one of the three areas that holds it.
        If Aggregated.UsingContains(lElement) Then
            Aggregated.UsingRemove(lElement)
        End If
        If Rows.UsingContains(lElement) Then
            Rows.UsingRemove(lElement)
        End If
        If Columns.UsingContains(lElement) Then
            Columns.UsingRemove(lElement)
        End If
    End Sub

    ''' <summary>
    ''' Everybody adds itself to the needed areas, this is managed by this method. If a drilldown is added to an area it is removed from other areas.
    ''' </summary>
    Private Sub AreaElementAddHandler(ByVal iSender As QDbElement, _
                                            ByVal iEventArgs As QDaElementEventArgs) _
                                            Handles mAggregated.ElementAdd, mRows.ElementAdd, mColumns.ElementAdd
        Dim lElement As QDbElement
        Dim lArea As QDbArea
        Dim lUsingElement As QDbElement

        'Prevent recursion
        If mInAreaElementAdd Then
            Return
        End If
        mInAreaElementAdd = True

        lElement = iEventArgs.Element
        lArea = CType(iSender, QDbArea)
        ' An element lives in only one of the areas, so it is taken out of every other area in
        ' Using. Flat is skipped because it mirrors the drilldowns of Rows and Columns.
        ' Example: when a drilldown moves from Rows to Columns, the Rows removal runs
        ' SubElementRemoveHandler, which keeps it in Flat because Columns already holds it.
        For Each lUsingElement In [Using]
            If TypeOf lUsingElement Is QDbArea Then
                If lUsingElement IsNot lArea AndAlso lUsingElement IsNot mFlat Then
                    If lUsingElement.UsingContains(lElement) Then
                        lUsingElement.UsingRemove(lElement)
                    End If
                End If
            End If
        Next
        If QDgGlobal.AreaChecks.AreaIsRowsCols(lArea.AreaType) Then
            If TypeOf lElement Is QDbStructure Then
                StructureAdd(CType(lElement, QDbStructure), lArea.AreaType)
                If lElement Is mFirstStructure Then
                    AddStructureMembers()
                End If
            ElseIf TypeOf lElement Is QDbDrilldown AndAlso Not Flat.UsingContains(lElement) Then
                Dim lPartner As QDbElement
                Flat.UsingAdd(lElement)
                AddHandler lElement.ElementAdd, AddressOf SubElementAddHandler
                AddHandler lElement.ElementRemove, AddressOf SubElementRemoveHandler
                ' Standard attributes of relevant characteristic are inserted in Flat
                For Each lPartner In lElement.Using
                    If TypeOf lPartner Is QDbAttribute AndAlso _
                                                Not Flat.UsingContains(lPartner) Then
                        Flat.UsingAdd(lPartner)
                    End If
                Next
            End If
        End If

        'Reset flag
        mInAreaElementAdd = False
    End Sub

    ''' <summary>
    ''' Every structure member of the first structure is added to Flat; a reusable key figure in it
    ''' is no member and stays out, as in SubElementAddHandler. Nothing happens when there is no
    ''' first structure.
    ''' </summary>
    Private Sub AddStructureMembers()
        Dim lUsingElement As QDbElement

        If mFirstStructure IsNot Nothing Then
            For Each lUsingElement In mFirstStructure.Using
                If TypeOf lUsingElement Is IQDStructureMember Then mFlat.UsingAdd(lUsingElement)
            Next
        End If
    End Sub

    ''' <summary>
    ''' If Structures are destroyed from outside, they must be reset here.
    ''' </summary>
    Private Sub mFirstStructure_IsDisposing(ByVal iSender As IQDCollectionEntry, _
                                  ByVal iEventArgs As QDaDisposeEventArgs) _
                                  Handles mFirstStructure.IsDisposing
        ' Setting Nothing promotes the second structure into the first slot.
        FirstStructure = Nothing
    End Sub

    ''' <summary>
    ''' If Structures are destroyed from outside, they must be reset here.
    ''' </summary>
    Private Sub mSecondStructure_IsDisposing(ByVal iSender As IQDCollectionEntry, _
                                  ByVal iEventArgs As QDaDisposeEventArgs) _
                                  Handles mSecondStructure.IsDisposing
        SecondStructure = Nothing
    End Sub

    Private Sub SubElementAddHandler(ByVal iSender As QDbElement, _
                                            ByVal iEventArgs As QDaElementEventArgs) _
                                            Handles mFirstStructure.ElementAdd
        Dim lElement As QDbElement

        'Prevent recursion
        If mInSubElementAdd Then
            Return
        End If
        mInSubElementAdd = True

        lElement = iEventArgs.Element
        ' Attributes come from drilldowns and members come from the first structure. Both are
        ' mirrored into Flat.
        Select Case True
            Case TypeOf lElement Is QDbAttribute
                If Not Flat.UsingContains(lElement) Then
                    Flat.UsingAdd(lElement)
                End If
            Case TypeOf lElement Is IQDStructureMember
                If Not Flat.UsingContains(lElement) Then
                    mFlat.UsingAdd(lElement)
                End If
        End Select

        'Reset flag
        mInSubElementAdd = False
    End Sub

    ''' <summary>
    ''' Also attached at run time to each drilldown in Rows or Columns. Here attributes and
    ''' structure members leave Flat when they leave their owner.
    ''' </summary>
    Private Sub SubElementRemoveHandler(ByVal iSender As QDbElement, _
                                                ByVal iEventArgs As QDaElementEventArgs) _
                                                Handles mRows.ElementRemove, mColumns.ElementRemove, mFirstStructure.ElementRemove
        Dim lElement As QDbElement
        Dim lUsingElement As QDbElement

        'Prevent recursion
        If mInSubElementRemove Then
            Return
        End If
        mInSubElementRemove = True

        lElement = iEventArgs.Element
        Select Case True
            Case TypeOf lElement Is QDbDrilldown
                ' The drilldown leaves Flat only when neither Rows nor Columns still holds it.
                ' Moving it between the two keeps it in Flat, while moving it to Aggregated
                ' drops it from Flat.
                If Not Rows.UsingContains(lElement) AndAlso _
                                            Not Columns.UsingContains(lElement) Then
                    Flat.UsingRemove(lElement)
                    RemoveHandler lElement.ElementAdd, AddressOf SubElementAddHandler
                    RemoveHandler lElement.ElementRemove, AddressOf SubElementRemoveHandler
                    For Each lUsingElement In lElement.Using
                        'relevant standard attributes of characteristic are removed from Flat
                        If TypeOf lUsingElement Is QDbAttribute Then
                            Flat.UsingRemove(lUsingElement)
                        End If
                    Next
                End If
            Case TypeOf lElement Is IQDStructureMember
                ' A member stays in Flat while the first structure still holds it. Only the
                ' first structure's members are mirrored into Flat.
                If Not mFirstStructure.UsingContains(lElement) Then
                    Flat.UsingRemove(lElement)
                End If
            Case TypeOf lElement Is QDbAttribute
                Dim lAttribute As QDbAttribute
                lAttribute = CType(lElement, QDbAttribute)
                Flat.UsingRemove(lElement)
            ' When a structure leaves Rows or Columns, all its members leave Flat.
            Case TypeOf lElement Is QDbStructure
                For Each lUsingElement In lElement.Using
                    Flat.UsingRemove(lUsingElement)
                Next
        End Select

        'Reset flag
        mInSubElementRemove = False
    End Sub

    ''' <summary>
    ''' This is the reverse direction: an element dropped into Flat is pushed into the model. It
    ''' is skipped while Initializing, so Flat entries read from the backend do not move
    ''' elements around.
    ''' </summary>
    Private Sub FlatElementAddHandler(ByVal iSender As QDbElement, _
                            ByVal iEventArgs As QDaElementEventArgs) _
                            Handles mFlat.ElementAdd
        Dim lAttribute As QDbAttribute
        Dim lElement As QDbElement

        'Prevent recursion
        If mInFlatElementAdd OrElse Initializing Then
            Return
        End If
        mInFlatElementAdd = True

        lElement = iEventArgs.Element
        Select Case True
            Case TypeOf lElement Is QDbDrilldown
                If Not UsingContains(lElement) Then
                    ' This raises AreaElementAddHandler for Rows. That handler finds the
                    ' drilldown already in Flat and does not add it again.
                    Rows.UsingAdd(lElement)
                End If
            Case TypeOf lElement Is IQDStructureMember
                ' Without a first structure, the member stays in Flat only.
                If mFirstStructure IsNot Nothing AndAlso _
                                            Not mFirstStructure.UsingContains(lElement) Then
                    mFirstStructure.UsingAdd(lElement)
                End If
            Case TypeOf lElement Is QDbAttribute
                lAttribute = CType(lElement, QDbAttribute)
                ' An attribute is attached to the drilldown of its display characteristic. If
                ' there is no such drilldown, it stays in Flat only.
                lElement = FindDrilldown(lAttribute.DisplayCharacteristic)
                If lElement IsNot Nothing AndAlso Not lElement.UsingContains(lAttribute) Then
                    lElement.UsingAdd(lAttribute)
                End If
        End Select

        'Reset flag
        mInFlatElementAdd = False
    End Sub
#End Region

    ''' <summary>
    ''' Empty Sheet
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function EmptyInstance() As QDbElement
        Return Empty
    End Function
    Public Shared Empty As QDbSheet
    Shared Sub New()
        Empty = New QDbSheet
        Empty.Text.Value = QDgGlobal.TextPool("ZZT", "<New sheet>")
        Empty.AreaType = QDeAreaType.Sheet
    End Sub

    Public ReadOnly Property Aggregated() As QDbAreaAggregated
        Get
            Return mAggregated
        End Get
    End Property
    Public ReadOnly Property Rows() As QDbAreaRowsCols
        Get
            Return mRows
        End Get
    End Property
    Public ReadOnly Property Columns() As QDbAreaRowsCols
        Get
            Return mColumns
        End Get
    End Property
    Public ReadOnly Property Flat() As QDbArea
        Get
            Return mFlat
        End Get
    End Property
    Public ReadOnly Property Cells() As QDbAreaCell
        Get
            Return mCellsNormal
        End Get
    End Property
    Public ReadOnly Property CellsExternal() As QDbAreaCellExternal
        Get
            Return mCellsExternal
        End Get
    End Property

    ''' <summary>
    ''' Current number of Structure added to the Sheet 
    ''' </summary>
    Public ReadOnly Property StructureCount() As Integer
        Get
            ' Counts are 0 whenever the first structure is Nothing, regardless of the second.
            ' The cached mStructureCount is refreshed on each read.
            If mFirstStructure Is Nothing Then
                mStructureCount = 0
            ElseIf mSecondStructure Is Nothing Then
                mStructureCount = 1
            Else
                mStructureCount = 2
            End If
            Return mStructureCount
        End Get
    End Property

    Public Property FirstStructure() As QDbStructure
        Get
            Return mFirstStructure
        End Get

        ''' <summary>
        ''' Attach a Structures to sheet. When the Structure is dettached the second 
        ''' Structure takes it place and it's attached to the sheet. If there isn't a second 
        ''' it's not replaced. 
        ''' </summary>
        Set(ByVal iStructure As QDbStructure)

            ' Prevent recursion
            If mInFirstStructureSet Then
                Return
            End If
            mInFirstStructureSet = True

            ' UsingRemove calls this setter again with Nothing, and the flag makes that nested
            ' call return. A second structure is then promoted into the first slot.
            If iStructure Is Nothing Then
                If mFirstStructure IsNot Nothing Then
                    UsingRemove(mFirstStructure)
                End If
                If (StructureCount = 2) Then
                    mFirstStructure = mSecondStructure
                    mSecondStructure = Nothing
                Else
                    mFirstStructure = Nothing
                End If
            Else
                UsingAdd(iStructure)
                ' Example: first A, second B, then FirstStructure = B gives first B and second
                ' A.
                If (StructureCount = 2) AndAlso (mSecondStructure Is iStructure) Then
                    mSecondStructure = mFirstStructure
                End If
                mFirstStructure = iStructure
            End If
            mStructureCount = StructureCount
            mInFirstStructureSet = False
        End Set
    End Property
    Public Overrides Sub UsingAdd(ByVal iElement As QDbElement)

        ' Prevent recursion
        If mInUsingAdd Then
            Return
        End If
        mInUsingAdd = True

        'Add element to collection
        [Using].Contains(iElement)
        MyBase.UsingAdd(iElement)

        ' Structures are passed to StructureAdd, with the column area as the default
        ' placement.
        If TypeOf iElement Is QDbStructure Then
            StructureAdd(CType(iElement, QDbStructure), QDeAreaType.Column)
        End If

        'Reset flag
        mInUsingAdd = False
    End Sub
    Public Overrides Sub UsingRemove(ByVal iElement As QDbElement)

        ' Prevent recursion
        If mInUsingRemove Then
            Return
        End If
        mInUsingRemove = True

        MyBase.UsingRemove(iElement)
        If TypeOf iElement Is QDbStructure Then
            ' The first check promotes the second structure, so the second check finds Nothing
            ' when the element was the first. SecondStructure = Nothing calls UsingRemove
            ' again, which mInUsingRemove turns into a no-op.
            If FirstStructure Is iElement Then
                FirstStructure = Nothing
            End If
            If SecondStructure Is iElement Then
                SecondStructure = Nothing
            End If
            Dim lStructure As QDbStructure
            lStructure = CType(iElement, QDbStructure)
        End If

        mInUsingRemove = False
    End Sub


    Public Property SecondStructure() As QDbStructure
        Get
            Return mSecondStructure
        End Get

        ''' <summary>
        ''' Attach a Structures to sheet. Second property takes the Structures 
        ''' when there is already as one attached to the sheet. 
        ''' </summary>
        Set(ByVal iStructure As QDbStructure)

            'Prevent recursion
            If mInSecondStructureSet Then
                Return
            End If
            mInSecondStructureSet = True

            ' Nothing removes the current second structure from Using; any other value is
            ' added to Using before the field is set.
            If iStructure Is Nothing Then
                UsingRemove(mSecondStructure)
            Else
                UsingAdd(iStructure)
            End If
            mSecondStructure = iStructure
            mStructureCount = StructureCount

            'Reset flag
            mInSecondStructureSet = False
        End Set
    End Property

    ''' <summary>
    ''' Structure of the row-area
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property StructureRow() As QDbStructure
        Get
            ' If the sheet is empty, no active structure is found 
            Dim lStructure As QDbStructure
            lStructure = SecondStructure
            If lStructure Is Nothing OrElse lStructure.AreaType <> QDeAreaType.Row Then
                lStructure = FirstStructure
            End If
            'Both structures areas are in the same area
            ' on must go to the other area
            If lStructure IsNot Nothing AndAlso lStructure.AreaType <> QDeAreaType.Row Then
                lStructure = StructureKeyfigure
                If lStructure Is Nothing Then
                    'one of to structures on must be Keyfigure 
                    lStructure = SecondStructure
                Else
                    lStructure = OtherStructure(lStructure)
                End If
            End If
            Return lStructure
        End Get
    End Property

    ''' <summary>
    ''' Structure of the column-area
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property StructureColumn() As QDbStructure
        Get
            'UltraGrid-Metadata
            'Be carefull with changes
            'Substituting counterparts pls.
            Dim lStructure As QDbStructure
            ' Takes the first structure if it is on columns, otherwise the second. If neither
            ' is on columns, the keyfigure structure is used, falling back to the first. With
            ' both on rows and the first as keyfigure, this returns the first while
            ' StructureRow returns the second.
            lStructure = FirstStructure
            If lStructure IsNot Nothing AndAlso _
                        lStructure.AreaType <> QDeAreaType.Column Then
                lStructure = SecondStructure
            End If
            'Both structures areas are in the same area
            ' on must go to the other area
            If lStructure IsNot Nothing AndAlso _
                        lStructure.AreaType <> QDeAreaType.Column Then
                lStructure = StructureKeyfigure()
                If lStructure Is Nothing Then
                    lStructure = FirstStructure
                End If
            End If
            Return lStructure
        End Get
    End Property

    Public ReadOnly Property StructureKeyfigure() As QDbStructure
        Get
            Dim lStructure As QDbStructure = Nothing
            ' If both structures are keyfigures, the first one is returned.
            If mFirstStructure IsNot Nothing AndAlso FirstStructure.IsKeyfigure Then
                lStructure = FirstStructure
            ElseIf mSecondStructure IsNot Nothing AndAlso SecondStructure.IsKeyfigure Then
                lStructure = SecondStructure
            End If
            Return lStructure
        End Get
    End Property

    Public ReadOnly Property Structures() As QDcElement
        Get
            ' The same collection is cleared and refilled on every read, first structure
            ' before second. A collection returned earlier changes when this property is read
            ' again. The check thread reads it too, so one read refills it at a time.
            SyncLock mStructures
            mStructures.Clear()
            If mFirstStructure IsNot Nothing Then
                mStructures.Add(mFirstStructure, False)
            End If
            If mSecondStructure IsNot Nothing Then
                mStructures.Add(mSecondStructure, False)
            End If
            mStructureCount = mStructures.Count()
            Return mStructures
            End SyncLock
        End Get
    End Property


    ''' <summary>
    ''' Gets the other structure (that is being used in the sheet)
    ''' </summary>
    ''' <param name="iStructure">Given structure</param>
    ''' <returns>Other structure used in the sheet if exists and given one is among them. Otherwise nothing </returns>
    ''' <remarks></remarks>
    Public Function OtherStructure(ByVal iStructure As QDbStructure) As QDbStructure
        ' With two structures, any argument other than the first structure, including one not
        ' in the sheet, returns the first structure.
        If StructureCount < 2 Then
            Return Nothing
        ElseIf iStructure Is FirstStructure Then
            Return SecondStructure
        Else
            Return FirstStructure
        End If
    End Function

    Public ReadOnly Property HasCells() As Boolean
        ' Is true when this sheet has cells.
        Get
            Return HasCellsNormal OrElse HasCellsExternal
        End Get
    End Property

    Public ReadOnly Property HasCellsNormal() As Boolean
        Get
            Return Cells.Using.Count > 0
        End Get
    End Property

    Public ReadOnly Property HasCellsExternal() As Boolean
        Get
            Return CellsExternal.Using.Count > 0
        End Get
    End Property

    Private ReadOnly Property CharacteristicsRow() As QDcCharacteristic
        Get
            Dim lElement As QDbElement = Nothing
            Dim lCharacteristics As New QDcCharacteristic(QDgGlobal.DisplayClassAndMethod)

            For Each lElement In Rows.Using
                If TypeOf lElement Is QDbDrilldown Then
                    lCharacteristics.Add(CType(lElement, QDbDrilldown).Characteristic)
                End If
            Next
            Return lCharacteristics
        End Get
    End Property

    Private ReadOnly Property CharacteristicsColumn() As QDcCharacteristic
        Get
            Dim lElement As QDbElement = Nothing
            Dim lCharacteristics As New QDcCharacteristic(QDgGlobal.DisplayClassAndMethod)

            For Each lElement In Columns.Using
                If TypeOf lElement Is QDbDrilldown Then
                    lCharacteristics.Add(CType(lElement, QDbDrilldown).Characteristic)
                End If
            Next
            Return lCharacteristics
        End Get
    End Property

    Private ReadOnly Property CharacteristicsAggregated() As QDcCharacteristic
        Get
            Dim lElement As QDbElement = Nothing
            Dim lCharacteristics As New QDcCharacteristic(QDgGlobal.DisplayClassAndMethod)

            For Each lElement In Aggregated.Using
                If TypeOf lElement Is QDbDrilldown Then
                    lCharacteristics.Add(CType(lElement, QDbDrilldown).Characteristic)
                End If
            Next
            Return lCharacteristics
        End Get
    End Property

    Public ReadOnly Property Characteristics() As QDcCharacteristic
        Get
            Dim lCharacteristics As QDcCharacteristic

            ' Each call builds new collections, so AddRange does not change the area
            ' collections. The order is rows, columns, aggregated.
            lCharacteristics = CharacteristicsRow
            lCharacteristics.AddRange(CharacteristicsColumn, False)
            lCharacteristics.AddRange(CharacteristicsAggregated, False)
            Return lCharacteristics
        End Get
    End Property

    Private ReadOnly Property DrilldownsRow() As QDcElement
        Get
            Dim lElement As QDbElement = Nothing
            Dim lDrilldowns As New QDcElement(QDgGlobal.DisplayClassAndMethod)
            For Each lElement In Rows.Using
                If TypeOf lElement Is QDbDrilldown Then
                    lDrilldowns.Add(lElement, False)
                End If
            Next
            Return lDrilldowns
        End Get
    End Property

    Private ReadOnly Property DrilldownsColumn() As QDcElement
        Get
            Dim lElement As QDbElement = Nothing
            Dim lDrilldowns As New QDcElement(QDgGlobal.DisplayClassAndMethod)
            For Each lElement In Columns.Using
                If TypeOf lElement Is QDbDrilldown Then
                    lDrilldowns.Add(lElement, False)
                End If
            Next
            Return lDrilldowns
        End Get
    End Property

    Private ReadOnly Property DrilldownsAggregated() As QDcElement
        Get
            Dim lElement As QDbElement = Nothing
            Dim lDrilldowns As New QDcElement(QDgGlobal.DisplayClassAndMethod)
            For Each lElement In Aggregated.Using
                If TypeOf lElement Is QDbDrilldown Then
                    lDrilldowns.Add(lElement, False)
                End If
            Next
            Return lDrilldowns
        End Get
    End Property

    Public ReadOnly Property Drilldowns() As QDcElement
        Get
            Dim lDrilldowns As QDcElement
            ' The order is rows, columns, aggregated. FindDrilldown returns the first match in
            ' that order.
            lDrilldowns = DrilldownsRow
            lDrilldowns.AddRange(DrilldownsColumn())
            lDrilldowns.AddRange(DrilldownsAggregated())
            Return lDrilldowns
        End Get
    End Property

    Friend Overrides Sub FromTable(ByVal isEltPrio As RSZ_X_ELTPRIO, _
                                   ByVal iElements As QDcElement)
        CType( _
            Parent(QDeElementType.Query), _
            QDbQuery).FromTable(isEltPrio, iElements)
    End Sub

    Friend Overrides Sub FromTable(ByVal isEltXRef As RSZ_X_ELTXREF, _
                                        ByVal iElements As QDcElement)
        Dim lElement As QDbElement

        ' LAYTP selects the area that reads the entry. Flat entries are handled below through
        ' FLAT_POSN. Unknown layout types are ignored for structure members and logged for
        ' anything else.
        lElement = iElements(isEltXRef.TELTUID)
        Select Case QDgEnum.ToAreaType(isEltXRef.LAYTP)
            'element allowed only in following areas
            'Set the sorting
            Case QDeAreaType.Aggregated
                mAggregated.FromTable(isEltXRef, iElements)
            Case QDeAreaType.Row
                mRows.FromTable(isEltXRef, iElements)
            Case QDeAreaType.Column
                mColumns.FromTable(isEltXRef, iElements)
            Case QDeAreaType.CellNormal
                mCellsNormal.FromTable(isEltXRef, iElements)
                ' Cell entries are passed to both cell areas.
                mCellsExternal.FromTable(isEltXRef, iElements)
            Case QDeAreaType.Flat
                'Flat is set up with its entries on every node
                'Nothing special to do here
            Case QDeAreaType.Attribute
                'Nothing special to do here
            Case Else
                If Not TypeOf lElement Is IQDStructureMember Then
                    com.sap.bi.et.common.appl.Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod & _
                        "- possible deserialization error in Sheet!", "")
                    'Workaround
                    MyBase.FromTable(isEltXRef, iElements)
                End If
        End Select
        'used also for sheets with only one structure
        If TypeOf lElement Is QDbStructure AndAlso _
                lElement IsNot FirstStructure AndAlso _
                lElement IsNot SecondStructure Then
            If FirstStructure Is Nothing Then
                FirstStructure = CType(lElement, QDbStructure)
            Else
                SecondStructure = CType(lElement, QDbStructure)
            End If
        End If
        If QDgEnum.ToInteger(isEltXRef.FLAT_POSN) > 0 AndAlso _
                    QDgGlobal.TypeChecks.IsAllowedInFlat(lElement) Then
            mFlat.UsingAdd(lElement)
        End If
    End Sub

    Friend Overrides Sub FromTablePosn(ByVal isEltXRef As RSZ_X_ELTXREF, _
                         ByVal iElements As QDcElement)
        If isEltXRef.LAYTP = "COL" Then
            Columns.FromTablePosn(isEltXRef, iElements)
        ElseIf isEltXRef.LAYTP = "ROW" Then
            Rows.FromTablePosn(isEltXRef, iElements)
        Else
            MyBase.FromTablePosn(isEltXRef, iElements)
        End If
    End Sub

    Friend Overrides Sub FromTableFlatPosn(ByVal isEltXRef As RSZ_X_ELTXREF, _
                                ByVal iElements As QDcElement)
        Dim lElement As QDbElement = Nothing
        Dim lPosition As Integer

        ' FLAT_POSN is 1-based and the index is 0-based, clamped at 0. Example: FLAT_POSN 3
        ' gives index 2. Values of 0 or below leave the order unchanged.
        lPosition = CInt(isEltXRef.FLAT_POSN)
        If lPosition > 0 Then
            QDbElement.ElementLookup(isEltXRef.TELTUID, lElement, iElements)
            ' Any IQDCell is ordered in CellsExternal, whatever its cell type.
            If TypeOf lElement Is IQDCell Then
                CellsExternal.UsingIndexOf(lElement) = Math.Max(0, lPosition - 1)
            Else
                Flat.UsingIndexOf(lElement) = Math.Max(0, lPosition - 1)
            End If
        End If
    End Sub

    Protected Overrides Sub FromTable(ByVal isEltProp As RSZ_X_ELTPROP, _
                                       ByVal iElements As QDcElement)
        MyBase.FromTable(isEltProp, iElements)
        ' An empty HIENM leaves the first structure unchanged. AddStructureMembers runs in
        ' every case, so the current first structure's members reach Flat.
        If isEltProp.HIENM <> "" Then
            FirstStructure = CType( _
                QDgGlobal.CreateValue(isEltProp.HIENMFLAG, isEltProp.HIENM, iElements), _
                QDbStructure)
        End If
        AddStructureMembers()
    End Sub

    Public Overloads Sub FromTable(ByVal iElement As QDbElement, _
                        ByVal iElements As QDcElement)
        Dim lCell As IQDCell
        ' Callers must pass an IQDCell; any other element makes CType throw
        ' InvalidCastException.
        lCell = CType(iElement, IQDCell)
        If lCell.CellType = QDeCellType.External Then
            mCellsExternal.UsingAdd(iElement)
        Else
            mCellsNormal.UsingAdd(iElement)
        End If
    End Sub

    Protected Overrides Function ToTable(ByVal isEltDir As RSZ_X_ELTDIR, _
                                        ByVal iToTableInfo As QDbCopyInfo) As Boolean
        ' Outside IsApolloBeta and copy mode, the sheet writes no directory entry and returns
        ' False.
        If QDgCapabilities.IsApolloBeta OrElse iToTableInfo.IsCopyMode Then
            Return MyBase.ToTable(isEltDir, iToTableInfo)
        Else
            Return False
        End If
    End Function

    Protected Overrides Function ToTable(ByVal itEltXRef As RSZ_X_ELTXREFTable, _
                                         ByVal iToTableInfo As QDbCopyInfo) As Boolean
        If QDgCapabilities.IsApolloBeta OrElse iToTableInfo.IsCopyMode Then
            Return MyBase.ToTable(itEltXRef, iToTableInfo)
        Else
            Return False
        End If
    End Function

    Protected Friend Overrides Function ToTable(ByVal iSource As QDbElement, _
                                        ByRef cPosition As Integer, _
                                         ByVal itEltXRef As RSZ_X_ELTXREFTable, _
                                         ByVal iToTableInfo As QDbCopyInfo) As Boolean
        If QDgCapabilities.IsApolloBeta OrElse iToTableInfo.IsCopyMode Then
            Call MyBase.ToTable(iSource, cPosition, itEltXRef, iToTableInfo)
        Else
            ' Rows, Columns and Aggregated write their own entries. All other elements share
            ' cPosition through the five-argument overload.
            For Each lElement As QDbElement In [Using]
                If lElement Is mAggregated Or lElement Is mRows Or lElement Is mColumns Then
                    'If possible a sorting is produced one time for every sub area
                    'Position 0 means: automatic sorting
                    lElement.ToTable(Me, 0, itEltXRef, iToTableInfo)
                Else
                    MyBase.ToTable(iSource, lElement, cPosition, itEltXRef, iToTableInfo)
                End If
            Next
        End If
        Return True
    End Function

    Protected Friend Overrides Function ToTable( _
                                        ByVal iSource As QDbElement, _
                                        ByVal isEltXRef As RSZ_X_ELTXREF, _
                                        ByVal iToTableInfo As QDbCopyInfo) As Boolean
        If QDgCapabilities.IsApolloBeta OrElse iToTableInfo.IsCopyMode Then
            Return MyBase.ToTable(iSource, isEltXRef, iToTableInfo)
        End If
    End Function

    Protected Friend Overrides Function ToTable(ByVal iSource As QDbElement, _
                    ByVal iTarget As QDbElement, _
                    ByRef cPosition As Integer, _
                    ByVal itEltXRef As RSZ_X_ELTXREFTable, _
                    ByVal iToTableInfo As QDbCopyInfo) As Boolean
        Dim lWasWritten As Boolean = True

        ' Structures never get a list entry. Flat gets none while a second structure exists.
        If TypeOf iTarget Is QDbStructure Then
            'No list entry is generated
            lWasWritten = False
        ElseIf TypeOf iTarget Is QDbAreaFlat Then
            If SecondStructure IsNot Nothing Then
                lWasWritten = False
            End If
        End If
        If lWasWritten Then
            Call MyBase.ToTable(iSource, iTarget, cPosition, itEltXRef, _
                                iToTableInfo)
        End If
        Return lWasWritten
    End Function

    Protected Overrides Function ToTable(ByVal isEltProp As RSZ_X_ELTPROP, _
                                         ByVal iToTableInfo As QDbCopyInfo) As Boolean
        Dim lCompleted As Boolean

        If QDgCapabilities.IsApolloBeta OrElse iToTableInfo.IsCopyMode Then
            lCompleted = MyBase.ToTable(isEltProp, iToTableInfo)
            ' HIENM and HIENMFLAG carry the first structure. FromTable(RSZ_X_ELTPROP) reads
            ' them back.
            isEltProp.HIENM = QDgGlobal.GetValue(FirstStructure, iToTableInfo)
            'eingefügt für die Abgrenzung zwischen zeilen-und spaltensummen
            'korrigieren bei Auswertung, falls leer oder unbedingt besser 13.02.2000
            isEltProp.HIENMFLAG = QDgEnum.ToAbap(QDgGlobal.GetValueFlag(FirstStructure))
            Return lCompleted
        Else
            Return False
        End If
    End Function

    Public Overloads Function Copy(ByVal iCopyMode As QDeMode) As QDbSheet
        Dim lCopyInfo As QDbCopyInfo = Nothing

        Return CType(Copy(iCopyMode, lCopyInfo), QDbSheet)
    End Function

    Protected Overrides Sub ExchangeElementDetail( _
                                        ByVal iElementSource As QDbElement, _
                                        ByVal iElementTarget As QDbElement, _
                                        ByVal iCopyInfo As QDbCopyInfo)
        Dim lStructure As QDbStructure = Nothing

        If TypeOf iElementSource Is QDbStructure Then
            lStructure = CType(iElementTarget, QDbStructure)
            If FirstStructure Is iElementSource Then
                ' The target is put into the source's slot before the source is removed. If
                ' the source were removed first while it was the first structure,
                ' FirstStructure = Nothing would promote the second structure and the target
                ' would end up in the wrong slot.
                FirstStructure = lStructure
            ElseIf SecondStructure Is iElementSource Then
                SecondStructure = lStructure
            End If
            'At least the sorting must be carried out by action/posn_...
            OnPrioExChanged(iCopyInfo)
            UsingRemove(iElementSource)
        Else
            MyBase.ExchangeElementDetail(iElementSource, iElementTarget, iCopyInfo)
        End If
    End Sub

    ''' <summary>
    ''' Adds to the collection elements of filter state. Also Adds element event handler to filter
    ''' </summary>
    ''' <param name="iFilter">Filter to add to collection</param>
    Public Sub RegisterFilter(ByVal iFilter As QDbFilter)
        ' The same AddressOf targets are used in UnregisterFilter, so RemoveHandler can detach
        ' them. Registering a filter twice attaches the handlers twice.
        AddHandler iFilter.FilterState.ElementAdd, AddressOf ElementAddHandler
        AddHandler iFilter.FilterState.ElementRemove, AddressOf ElementRemoveHandler
        RelatedGroups().Add(iFilter, False)
    End Sub

    ''' <summary>
    ''' Removes from collection elements of filterState and filters 
    ''' </summary>
    ''' <param name="iFilter">Filter to remove.</param>
    Public Sub UnregisterFilter(ByVal iFilter As QDbFilter)
        RemoveHandler iFilter.FilterState.ElementAdd, AddressOf ElementAddHandler
        RemoveHandler iFilter.FilterState.ElementRemove, AddressOf ElementRemoveHandler
        RelatedGroups().Remove(iFilter)
    End Sub

    Public Overrides Function RelatedGroups() As QDcElement
        Return mRelatedGroups
    End Function

    ''' <summary>
    '''   Describes the index of an element in a sheet
    '''   that is the sequence number of rows, columns and aggregations.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overloads Overrides Property UsingIndexOf(ByVal iElement As QDbElement) As Integer
        Get
            ' Only Rows, Columns and Aggregated are searched. For other elements the getter
            ' yields 0, the Integer default, and the setter does nothing.
            If Rows.UsingContains(iElement) Then
                Return mRows.UsingIndexOf(iElement)
            ElseIf Columns.UsingContains(iElement) Then
                Return mColumns.UsingIndexOf(iElement)
            ElseIf Aggregated.UsingContains(iElement) Then
                Return mAggregated.UsingIndexOf(iElement)
            End If
        End Get
        Set(ByVal iValue As Integer)
            If Rows.UsingContains(iElement) Then
                mRows.UsingIndexOf(iElement) = iValue
            ElseIf Columns.UsingContains(iElement) Then
                mColumns.UsingIndexOf(iElement) = iValue
            ElseIf Aggregated.UsingContains(iElement) Then
                mAggregated.UsingIndexOf(iElement) = iValue
            End If
        End Set
    End Property

    Public Overrides Function UsingContains(ByVal iElement As QDbElement) As Boolean
        ' Only the two structures and Rows, Columns and Aggregated count; Flat and the cell
        ' areas do not. Nothing gives False.
        If iElement IsNot Nothing Then
            If iElement Is FirstStructure Then Return True
            If iElement Is SecondStructure Then Return True
            Return ( _
                Aggregated.UsingContains(iElement) OrElse _
                Columns.UsingContains(iElement) OrElse _
                Rows.UsingContains(iElement))
        End If
    End Function

    ''' <summary>
    ''' Creates a new structure, if possible, at the designated position 
    ''' and the designated area and returns it. If the sheet holds already two structures,
    ''' one of them is taken.
    ''' </summary>
    ''' <param name="iAreaType">Destination area of a new structure</param>
    ''' <param name="iPosition">Postion in the area where structure is created</param>
    ''' <returns>Newly created structure, if the area was avaliable to take. 
    ''' Otherwise Returns nothing</returns>
    ''' <remarks></remarks>
    Public Function StructureCreate(ByVal iAreaType As QDeAreaType, ByVal iPosition As Integer) As QDbStructure
        Dim lStructure As QDbStructure = Nothing
        Dim lArea As QDbArea

        ' get area reference
        If iAreaType = QDeAreaType.Row Then
            lArea = mRows
        Else
            lArea = mColumns
        End If

        ' With two structures, no new structure is made and the existing one for the requested
        ' area is returned. Area types other than Row or Column then return Nothing.
        If StructureCount < 2 Then
            lStructure = New QDbStructure
            ' First structure is chosen if no structure is present in the sheet
            If StructureCount = 0 Then
                FirstStructure = lStructure
            Else
                SecondStructure = lStructure
            End If

            ' add to the area 
            lArea.UsingAdd(lStructure)
            ' The position is set after the add, because the area raises its own ElementAdd
            ' handling first.
            lArea.UsingIndexOf(lStructure) = iPosition
        Else
            'Take the other structure if the sheet holds already two
            If iAreaType = QDeAreaType.Row Then
                lStructure = StructureRow()
            ElseIf iAreaType = QDeAreaType.Column Then
                lStructure = StructureColumn()
            End If
        End If
        Return lStructure
    End Function

    ''' <summary>
    ''' Adds existing structure to the given area and sheet 
    ''' if it exists and has space to hold the designated srtucture
    ''' </summary>
    ''' <param name="iStructure">Structure to be attached</param>
    ''' <param name="iAreaType">Designated Area</param>
    ''' <remarks></remarks>
    Public Sub StructureAdd(ByVal iStructure As QDbStructure, _
      ByVal iAreaType As QDeAreaType)
        Dim lStructureAdded As Boolean       ' flag to indicate whether designated structure has been added to the sheet

        ' prevent recursion
        If mInStructureAdd Then
            Return
        End If
        mInStructureAdd = True

        ' Only a structure not yet in Using is placed, and only while a slot is free. With two
        ' structures nothing happens.
        If Not [Using].Contains(iStructure) Then
            If StructureCount = 0 Then
                FirstStructure = iStructure
                lStructureAdded = True
            ElseIf StructureCount = 1 Then
                SecondStructure = iStructure
                lStructureAdded = True
            End If
        End If

        ' add streucture in the designated area (from xml-definition)
        If lStructureAdded Then
            ' Area types other than Row and Column fill a slot but put the structure in no
            ' area.
            If iAreaType = QDeAreaType.Row Then
                mRows.UsingAdd(iStructure)
            ElseIf iAreaType = QDeAreaType.Column Then
                mColumns.UsingAdd(iStructure)
            End If
        End If

        'Reset flag
        mInStructureAdd = False
    End Sub

    ''' <summary>
    ''' Replaces a structure in a sheet with the given structure
    ''' </summary>
    ''' <param name="iStructureOld">Structure to be replaced</param>
    ''' <param name="iStructureNew">Structure to be added</param>
    ''' <returns>"True" if the structure replacement performed successfully; 
    ''' "False" if failed</returns>
    ''' <remarks></remarks>
    Public Function StructureReplace(ByVal iStructureOld As QDbStructure, _
                                     ByVal iStructureNew As QDbStructure) As Boolean
        Dim lStatus As Boolean

        If iStructureOld Is FirstStructure Then
            UsingReplace(iStructureOld, iStructureNew)
            ' Fields are set directly, not through the FirstStructure and SecondStructure
            ' setters, so the slot is kept and no promotion or UsingAdd takes place. Assigning
            ' a WithEvents field moves the Handles clauses from the old structure to the new
            ' one.
            mFirstStructure = iStructureNew
            'Structures are also substituted in rows or cols
            If Columns.Using.Contains(iStructureOld) Then
                Columns.UsingReplace(iStructureOld, iStructureNew)
            ElseIf Rows.Using.Contains(iStructureOld) Then
                Rows.UsingReplace(iStructureOld, iStructureNew)
            End If
            lStatus = True
        ElseIf iStructureOld Is SecondStructure Then
            UsingReplace(iStructureOld, iStructureNew)
            mSecondStructure = iStructureNew
            'Structures are also substituted in rows or cols
            If Columns.Using.Contains(iStructureOld) Then
                Columns.UsingReplace(iStructureOld, iStructureNew)
            ElseIf Rows.Using.Contains(iStructureOld) Then
                Rows.UsingReplace(iStructureOld, iStructureNew)
            End If
            lStatus = True
        End If

        Return lStatus
    End Function

    ''' <summary>
    ''' Checks whether the given structure is allowed to be added to the sheet
    ''' </summary>
    ''' <param name="iStructure">Structure to be checked</param>
    ''' <returns>"True" if allowed, otherwise "False"</returns>
    ''' <remarks></remarks>
    Public Function IsStructureAllowed(ByVal iStructure As QDbStructure) As Boolean
        Dim lLoopExit As Boolean                            'Flag to exit the loop     
        Dim lElement As QDbElement
        Dim lSelection As QDbSelection
        Dim lSelectionLine As QDbSelectionLine
        Dim lIsAllowed As Boolean = True

        ' checks whether the given structure is allowed to be added to the sheet
        If Me.StructureCount = 2 Then
            lIsAllowed = False
        ElseIf StructureCount = 1 Then
            ' indicates query has a Structure with its selection characteristic Member equivalent to the charactreistic present in structure
            For Each lElement In iStructure.Using
                If TypeOf lElement Is QDbSelection Then
                    lSelection = CType(lElement, QDbSelection)
                    For Each lSelectionLine In lSelection.SelectionLinesSpace
                        If FirstStructure.Contains(lSelectionLine.Characteristic) Then
                            lIsAllowed = False
                            lLoopExit = True
                            Exit For
                        End If
                    Next
                End If
                If lLoopExit Then
                    Exit For
                End If
            Next
        End If
        Return lIsAllowed
    End Function

    ''' <summary>
    ''' Find the row, column or aggregated drilldown that inserted the current characteristic.
    ''' </summary>
    ''' <param name="iCharacteristic">Characteristic to search for.</param>
    ''' <returns>Element or NOTHING, if the characteristic is not represented in Sheet and Query.</returns>
    ''' <remarks></remarks>
    Public Overridable Function FindDrilldown(ByVal iCharacteristic As QDbCharacteristic) As QDbDrilldown
        Dim lDrilldown As QDbDrilldown = Nothing

        For Each lDrilldown In Drilldowns
            If lDrilldown.Characteristic IsNot Nothing AndAlso lDrilldown.Characteristic.Equals(iCharacteristic) Then
                Return lDrilldown
            End If
        Next
        Return Nothing
    End Function


    Public Overridable Function FindDrilldown(ByVal iCharacteristicName As String) As QDbDrilldown
        Dim lDrilldown As QDbDrilldown
        lDrilldown = Nothing
        For Each lDrilldown In Drilldowns
            ' String.Equals compares ordinally and is case-sensitive.
            If lDrilldown.Characteristic IsNot Nothing _
                AndAlso lDrilldown.Characteristic.Name.Value.Equals(iCharacteristicName) Then _
                Return lDrilldown
        Next
        'No drilldown found => Caller must act accordingly
        Return Nothing
    End Function

    Public Function IsCharacteristicAllowed(ByVal iCharacteristic As QDbCharacteristic) As Boolean
        Dim lDrilldown As QDbDrilldown

        ' A characteristic may have only one drilldown across Aggregated, Rows and Columns.
        ' Flat is not checked.
        lDrilldown = Aggregated.FindDrilldown(iCharacteristic)
        If lDrilldown Is Nothing Then
            lDrilldown = Rows.FindDrilldown(iCharacteristic)
        End If
        If lDrilldown Is Nothing Then
            lDrilldown = Columns.FindDrilldown(iCharacteristic)
        End If
        Return lDrilldown Is Nothing
    End Function

    ''' <summary>
    ''' Checks if a characteristic is alloed in a given structure
    ''' </summary>
    ''' <param name="iCharacteristic">Characteristic to be checked</param>
    ''' <param name="iStructure">Given structure</param>
    ''' <returns>True if the characteristic is allowed in he given Structure</returns>
    ''' <remarks></remarks>
    Public Function IsCharacteristicAllowed(ByVal iCharacteristic As QDbCharacteristic, ByVal iStructure As QDbStructure) As Boolean
        Dim lIsCharacteristicAvailable As Boolean
        Dim lIsKeyfigure As Boolean

        ' Check if given characteristic is in the structure
        lIsCharacteristicAvailable = iStructure.Contains(iCharacteristic)

        ' Check if the characteristic is the measures and if there is another structure
        ' Hack: there is not really a keyfigure object, the sheet acts as the keyfigure
        ' hence a keyfigure is allowed in both structure and such characteristics are store in the sheet
        If Not lIsCharacteristicAvailable AndAlso StructureCount = 2 Then
            lIsKeyfigure = OtherStructure(iStructure).Contains(iCharacteristic)
        End If

        ' if a measure is not in a structure, check it in the sheet
        If Not lIsCharacteristicAvailable AndAlso Not lIsKeyfigure AndAlso iCharacteristic Is QDmMetaBase.MetaKeyfigure Then
            lIsKeyfigure = Parent.IsKeyfigure
        End If

        Return lIsCharacteristicAvailable OrElse Not lIsKeyfigure
    End Function

    ''' <summary>
    ''' Checks if a keyfigure is present in the given structure
    ''' </summary>
    ''' <param name="iStructure">Given structure</param>
    ''' <returns>True if a keyfigure is allowed in the given structure</returns>
    ''' <remarks></remarks>
    Public Function IsKeyfigureAllowed(ByVal iStructure As QDbStructure) As Boolean
        Return IsCharacteristicAllowed(CType(QDmMetaBase.MetaKeyfigure, QDbCharacteristic), iStructure)
    End Function

#Region "Commands, DisplayContext, ..."

    ''' <summary>
    ''' Description frequently used to detect structural errors and as window header
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
        Get
            Select Case iDescriptionType
                Case QDeDescriptionType.ObjectName
                    Return QDgGlobal.TextPool("160", "Sheet")
                Case Else
                    Return MyBase.Description(iDescriptionType)
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Determines whether a command is allowed. Is ONLY called in view mode.
    ''' </summary>
    ''' <param name="iCommand">Command to be checked. (Name of command or name of its class</param>
    ''' <param name="iCommandContext">Detailed information about the command: e.g. is it a copy/move operation, which message triggered it etc.</param>
    ''' <param name="cResult">"True" if command is allowed. "False" if command is not allowed.</param>
    ''' <remarks></remarks>
    Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, _
                                        ByVal iCommandContext As QDbCommandContext, _
                                        ByRef cResult As QDeCommandAllowed)
        Dim lQuery As QDbElement
        Dim lCommandName As String
        lCommandName = iCommand.Name
        ' AskArea is reset to Nil and handed to the query to decide. The base check runs
        ' afterwards in every case.
        If cResult = QDeCommandAllowed.AskArea Then
            cResult = QDeCommandAllowed.Nil
            lQuery = Parent(QDeElementType.Query)
            If lQuery IsNot Nothing Then
                lQuery.CommandAllowed(iCommand, iCommandContext, cResult)
            End If
        End If
        MyBase.CommandAllowed(iCommand, iCommandContext, cResult)
    End Sub

    ''' <summary>
    ''' Evaluate if one of the Structures used in sheet Is KF
    ''' </summary>        
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property IsKeyfigure() As Boolean
        Get
            Dim lStructure As QDbStructure
            ' Returns False when no structure is a keyfigure, or when there is none.
            For Each lStructure In Structures
                If lStructure.IsKeyfigure Then
                    Return True
                End If
            Next
        End Get
    End Property

#Region "display"
    ''' <summary>
    ''' Do not display the header line as long as no characteristic or keyfigure was selected
    ''' Do not generate new lines
    ''' </summary>
    ''' <param name="cView"></param>
    ''' <param name="iDisplayContext"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ToDisplayHeader(ByVal cView As IQDView, _
                                      ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        ' The sheet is not shown in where-used lists.
        If iDisplayContext.AreaType = QDeAreaType.WhereUsedInfo Then
            Return QDeToDisplayResult.Dispose
        Else
            Return MyBase.ToDisplayHeader(cView, iDisplayContext)
        End If
    End Function
    ''' <summary>
    ''' Do not display subelements as long as no characteristic or keyfigure was selected
    ''' This is a hack, but to keep us safer, it only impacts the PropertyTree
    ''' </summary>
    ''' <param name="cView"></param>
    ''' <param name="iDisplayContext"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ToDisplayDetail(ByVal cView As IQDView, _
                                       ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult

        ' A fresh context keeps only both skip lists and is tagged with the Sheet area type
        ' name. Other settings of the incoming context are dropped.
        If iDisplayContext.AreaType = QDeAreaType.PropertySelector Then
            Dim lDisplayContext As QDbDisplayContext
            lDisplayContext = New QDbDisplayContext(QDeAreaType.PropertySelector)
            lDisplayContext.SkipElementAddRange(iDisplayContext.SkipElements(True), True)
            lDisplayContext.SkipElementAddRange(iDisplayContext.SkipElements(False), False)
            lDisplayContext.ViewKeyExtension = QDeAreaType.Sheet.ToString
            iDisplayContext = lDisplayContext
        End If
        Return MyBase.ToDisplayDetail(cView, iDisplayContext)
    End Function
    Public Overrides Sub OnRedisplayNecessary(ByVal iEventArgs As QDaChangeDetailEventArgs)
        Call MyBase.OnRedisplayNecessary(iEventArgs)

        'Contents of subareas not covered by DisplayContext.AreaType

        If iEventArgs IsNot QDaChangeDetailEventArgs.TextOnly Then
            Rows.OnRedisplayNecessary(iEventArgs)
            Columns.OnRedisplayNecessary(iEventArgs)
            Aggregated.OnRedisplayNecessary(iEventArgs)
            Flat.OnRedisplayNecessary(iEventArgs)
            Cells.OnRedisplayNecessary(iEventArgs)
            CellsExternal.OnRedisplayNecessary(iEventArgs)
        End If
    End Sub
#End Region

    Public Overrides ReadOnly Property IsInitial() As Boolean
        Get
            ' True only while every area in Using is initial, and non-area elements are
            ' ignored. The loop stops at the first area that is not initial. An empty Using
            ' gives True.
            IsInitial = True
            For Each lElement As QDbElement In [Using]
                If TypeOf lElement Is QDbArea Then
                    IsInitial = lElement.IsInitial
                End If
                If Not IsInitial Then
                    Exit For
                End If
            Next
        End Get
    End Property

    Public Event PrioExChanged(ByVal iSender As QDbSheet, ByVal iCopyList As QDbCopyInfo)
    ''' <summary>
    ''' Raised by ExchangeElementDetail before the replaced structure is removed.
    ''' </summary>
    Protected Overridable Sub OnPrioExChanged(ByVal iCopyList As QDbCopyInfo)
        RaiseEvent PrioExChanged(Me, iCopyList)
    End Sub

#End Region
    Public Overrides ReadOnly Property IsPrivate() As Boolean
        Get
            ' Follows the IsPreApollo capability.
            Return QDgCapabilities.IsPreApollo
        End Get
    End Property
End Class
