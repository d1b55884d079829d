' Holds the structure-member behaviour for an owning element that implements IQDStructureMember,
' which is passed to the constructor and kept in mStructureMember. It maintains a parent/child
' member tree and the owning QDbStructure, and it keeps the owner's where-used links in step
' whenever that structure changes. Access, paste and some command checks are forwarded to that
' structure. Element data moves through ToTable/FromTable, and child links and query priorities
' move through the undo tables. Priorities live on the query reached through
' ParentStructure.Parent, so every priority method does nothing while ParentStructure is Nothing.
Imports System.Collections.Generic
Imports com.sap.bi.et.Communication.RZX0
Imports com.sap.bi.et.QueryDesignerAppl
Imports com.sap.bi.et.Common.Appl

''' <summary>
''' Works as a helper that answers most questions by reading or writing the owning element, so the
''' same owner must be passed in for the helper's whole life.
''' </summary>
Friend Class QDbStructureMember
    Implements QDfDisplay.IQDCollectionEntry, QDfDisplay.IQDDebugSupport
    Implements QDfDisplay.ICopySource, QDfDisplay.IQDDeleteSource, QDfDisplay.IQDPasteTarget, QDfDisplay.IQDDebugging, QDfDisplay.IQDDisplayBase, QDfDisplay.IQDDisplayableBase

    Event RedisplayNecessary As QDfDisplay.IQDDisplayable.RedisplayNecessaryEventHandler
    Event ViewsGet As QDfDisplay.IQDDisplayable.ViewsGetEventHandler
    Event KeyChanged As QDfDisplay.IQDCollectionEntry.KeyChangedEventHandler Implements QDfDisplay.IQDCollectionEntry.KeyChanged
    Event IsDisposing As QDfDisplay.IQDDisposable.IsDisposingEventHandler Implements QDfDisplay.IQDDisposable.IsDisposing

    ''' <summary>
    ''' The owning element, set once in the constructor. Many methods cast it to QDbElement, so the
    ''' owner must also derive from QDbElement.
    ''' </summary>
    Private mStructureMember As QDfDisplay.IQDStructureMember

    ''' <summary>
    ''' Direct parent in the member hierarchy, or Nothing for a top-level member. It is changed only
    ''' through the ParentMember setter, which also keeps the parent's child list in step.
    ''' </summary>
    Private mParentMember As QDfDisplay.IQDStructureMember
    ''' <summary>
    ''' Direct children of the owner. Entries are added and removed by each child's ParentMember
    ''' setter rather than by this class directly.
    ''' </summary>
    Private mChildMembers As New QDcElement("QDbStructureMember-ChildMembers")

    ''' <summary>
    ''' Does nothing, so cViewList comes back unchanged.
    ''' </summary>
    Public Sub OnViewsGet(ByRef cViewList As QDcView)
    End Sub

    Public Sub New(ByVal iStructureMember As QDfDisplay.IQDStructureMember)
        mStructureMember = iStructureMember
        ' The collection's parent is the owner element rather than this helper, so children see
        ' the real element as their collection parent.
        mChildMembers.CollectionParent = mStructureMember
    End Sub

    ''' <summary>
    ''' Liefert die Komponente (falls vorhanden), in der der StrMem enthalten ist.
    ''' </summary>
    Public Function ParentComponent() As QDbElement
        ' A reusable parent structure is itself the component. Otherwise the structure's own
        ' ParentComponent is asked. The result is Nothing when the member has no structure.
        Dim iParentStructure As QDbStructure = ParentStructure
        Dim lParentComponent As QDbElement = Nothing

        If Not iParentStructure Is Nothing Then
            If iParentStructure.Reusable Then
                lParentComponent = iParentStructure
            Else
                lParentComponent = iParentStructure.ParentComponent
            End If
        End If
        Return lParentComponent
    End Function

#Region "ParentStructure"
    ''' <summary>
    ''' The owning structure. Read it through ParentStructure, because its setter also updates the
    ''' owner's where-used list.
    ''' </summary>
    Private WithEvents mParentStructure As QDbStructure

    Public Property ParentStructure() As QDbStructure
        Get
            Return mParentStructure
        End Get
        Set(ByVal Value As QDbStructure)
            ' A Static local in an instance property keeps one flag per instance. It blocks
            ' re-entry while the where-used calls below run, for example if they lead back to this
            ' setter through WhereUsedAdd or WhereUsedRemove.
            Static InProperty As Boolean
            If Not mParentStructure Is Value AndAlso Not Value Is Me _
                   AndAlso Not InProperty Then
                InProperty = True
                ' Implicit conversion of the owner to QDbElement, so that the where-used list of
                ' the element itself is updated.
                Dim lElement As QDbElement = mStructureMember

                If Not mParentStructure Is Nothing Then
                    ' The old link is removed before assigning and the new one is added after, so
                    ' the owner's where-used list moves from the old structure to the new one in a
                    ' single step.
                    lElement.WhereUsedRemove(mParentStructure)
                End If
                mParentStructure = Value
                If Not mParentStructure Is Nothing Then
                    lElement.WhereUsedAdd(Value)
                End If
                InProperty = False
            End If
        End Set
    End Property
#End Region

#Region "IQDStructureMember.Expanded"
    ''' <summary>
    ''' Pure pass-through to the owner, keyed by area type. FromTable and ToTable only use
    ''' QDeAreaType.Nil.
    ''' </summary>
    Property Expanded(ByVal iAreaType As QDeAreaType) As Boolean

        Get
            Return mStructureMember.Expanded(iAreaType)
        End Get
        Set(ByVal Value As Boolean)
            mStructureMember.Expanded(iAreaType) = Value
        End Set
    End Property
#End Region

#Region "ParentMember"
    Public Property ParentMember() As QDfDisplay.IQDStructureMember
        Get
            Return mParentMember
        End Get
        Set(ByVal Value As QDfDisplay.IQDStructureMember)
            ' Runs when Value differs from the current parent, and also whenever Value is Nothing,
            ' even if there is already no parent.
            If Value Is Nothing OrElse Not mParentMember Is Value Then
                ' Detach from current parent
                If Not mParentMember Is Nothing Then
                    ' The member is detached first, so it leaves the old parent's child list even
                    ' if the new value is rejected below.
                    mParentMember.ChildMembers.Remove(CType(mStructureMember, QDbElement))
                End If

                ' Adjust new parent
                If Not Value Is Nothing AndAlso Value Is mStructureMember Then

                    Value = Nothing  ' Avoid endless loop
                End If
                ' If the new parent is the member itself or one of its direct children, Value
                ' becomes Nothing. Because the detach above has already happened, the member then
                ' ends up with no parent instead of keeping the old one.
                If Not Value Is Nothing AndAlso mChildMembers.Contains(CType(Value, QDbElement)) Then
                    Value = Nothing  ' Avoid endless loop
                End If

                mParentMember = Value
                If Not Value Is Nothing Then
                    ' The owner element, not this helper, is what goes into the new parent's child
                    ' collection.
                    mParentMember.ChildMembers.Add(mStructureMember, True)
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property ChildMembers() As QDcElement
        Get
            Return mChildMembers
        End Get
    End Property

    ''' <summary>
    ''' Recurses into every child that is a structure member. It iterates over a ToArray snapshot,
    ''' so the child collection can change during the walk without breaking the enumeration.
    ''' </summary>
    Public Sub ChildMembersDeep(ByVal cMembers As QDcElement)
        Dim lMember As QDbElement = Nothing

        If Not ChildMembers Is Nothing Then
            For Each lMember In ChildMembers.ToArray
                If TypeOf lMember Is QDfDisplay.IQDStructureMember Then
                    CType(lMember, QDfDisplay.IQDStructureMember).ChildMembersDeep(cMembers)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Always returns an empty string and ignores assignments. Methods in this class read real
    ''' identifiers from mStructureMember.Uid instead.
    ''' </summary>
    Property Uid() As String
        Get
            Return ""
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

#End Region

#Region "IsChangeGranted"
    ReadOnly Property IsChangeGranted() As Boolean
        Get
            ' Delegates to the parent structure, so it requires ParentStructure to be set.
            Return mParentStructure.IsChangeGranted
        End Get
    End Property
#End Region 'IsChangeGranted

#Region "IQDStructureMember.IsKeyfigure"
    ReadOnly Property IsKeyfigure() As Boolean
        Get
            Return False
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Rebuilds the parent link and expansion state from one ELTPROP row. iElements must already
    ''' hold the element whose uid is in PARENT. Each member is appended to its parent through the
    ''' ParentMember setter, so child order follows call order until FromTableChildMembersSort runs.
    ''' </summary>
    Sub FromTable(ByVal isEltProp As RSZ_X_ELTPROP, ByVal iElements As QDcElement)
        ParentMember = CType(iElements.Item(isEltProp.PARENT), QDfDisplay.IQDStructureMember)
        ' Only the Expanded drill state gives True. Compressed and Leaf both collapse the member.
        Expanded(QDeAreaType.Nil) = (QDgEnum.ToDrillstate(isEltProp.DRILLSTATE) = QDeDrillstate.Expanded)
    End Sub

    ''' <summary>
    ''' Sort ChildMember entries corresponding to the order of the value in the StructureTable.
    ''' </summary>
    Friend Sub FromTableChildMembersSort()
        ' The SortedList is keyed by position in the parent structure's Using list, so its Values
        ' come out in structure order.
        Dim lChildList As New SortedList
        Dim lChildMember As QDbElement = Nothing

        If Not mStructureMember Is Nothing Then
            ' Add Child if element in order of structure table
            If Not ParentStructure Is Nothing Then
                ' Only children used by the parent structure are collected. Example: children at
                ' structure indices 5, 2 and 9 are re-appended in the order 2, 5, 9, and any child
                ' the structure does not use keeps its place ahead of them.
                For Each lChildMember In mStructureMember.ChildMembers
                    If ParentStructure.UsingContains(lChildMember) Then
                        lChildList.Add(ParentStructure.UsingIndexOf(lChildMember), lChildMember)
                    End If
                Next
            End If
            ' Re-append members in structure order
            For Each lChildMember In lChildList.Values
                ' Remove followed by Add moves each collected child to the end, so after the loop
                ' the collected children form a tail in structure order.
                If mStructureMember.ChildMembers.Contains(lChildMember) Then
                    mStructureMember.ChildMembers.Remove(lChildMember)
                End If
                mStructureMember.ChildMembers.Add(lChildMember)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Restores one parent/child link from an undo row. SELTUID is the parent and TELTUID is the
    ''' child, matching how ToUndoStrMemTable writes rows. The link is set on the child looked up in
    ''' iElements, not on this member.
    ''' </summary>
    Friend Sub FromUndoStrMemChildTable(ByVal isStrMemChild As RSZ_X_ELTXREF, ByVal iElements As QDcElement)
        Dim lStrMem As QDfDisplay.IQDStructureMember = CType(iElements.Item(isStrMemChild.TELTUID), QDfDisplay.IQDStructureMember)
        Dim lParent As QDfDisplay.IQDStructureMember = CType(iElements.Item(isStrMemChild.SELTUID), QDfDisplay.IQDStructureMember)
        lStrMem.ParentMember = lParent
    End Sub

    ''' <summary>
    ''' Builds a QDbPriority for iStrMem on the parent structure's query and adds it only if the
    ''' query has no priority under iStrMem.Uid. An existing entry is kept unchanged.
    ''' </summary>
    Friend Sub FromUndoStrMemPrioTable(ByVal isStrMemPrio As RSZ_X_ELTPRIO, ByVal iElements As QDcElement, ByVal iStrMem As QDfDisplay.IQDStructureMember)
        Dim lQuery As QDbQuery = Nothing
        Dim lPriority As QDbPriority = Nothing

        If Not ParentStructure Is Nothing Then
            lQuery = CType(ParentStructure.Parent(QDeElementType.Query), QDbQuery)
            If Not lQuery Is Nothing Then
                lPriority = New QDbPriority(lQuery, CType(iStrMem, QDbElement))
                If Not lQuery.Priorities.Contains(iStrMem.Uid) Then
                    lQuery.Priorities.Add(lPriority, False)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' After a repair, an "AddToStructure" entry in the owner's error bag names the structure the
    ''' member must rejoin. The entry is consumed, the member is attached to that structure, and
    ''' message 979 is logged on the member.
    ''' </summary>
    Public Sub RepairFinish()
        Dim lElement As QDbElement = mStructureMember

        If lElement.IsRepaired AndAlso lElement.ErrorBag.Contains("AddToStructure") Then
            Dim iStructure As QDbStructure = CType(lElement.ErrorBag.Item("AddToStructure"), QDbStructure)
            lElement.ErrorBag.Remove("AddToStructure")
            ' The structure gets message 980 only while it still has no messages. After asking for
            ' edit access, this means several repaired members joining the same structure add it
            ' once.
            If Not iStructure.HasMessages Then
                iStructure.RequestAccessLevel(QDeAccess.Edit)
                iStructure.MessageList.Add(iStructure, QDeAreaType.Nil, QDeMessageType.Information, 980, iStructure(QDeDescriptionType.ObjectName), iStructure(QDeDescriptionType.Text), "", "")
            End If
            ' Assigned through the owner's property so that the owner's own ParentStructure
            ' handling also runs.
            CType(lElement, QDfDisplay.IQDStructureMember).ParentStructure = iStructure
            lElement.MessageList.Add(lElement, QDeAreaType.Nil, QDeMessageType.Warning, 979, lElement.Description(QDeDescriptionType.ObjectName), lElement.Description(QDeDescriptionType.Text), "", "")
        End If
    End Sub

    ''' <summary>
    ''' Always returns an empty string, whatever copy info is given.
    ''' </summary>
    Public Function UidGet(ByVal iToTableInfo As QDbCopyInfo) As String
        Return ""
    End Function

    ''' <summary>
    ''' Writes the parent key through QDgGlobal.GetValue, then the drill state. With no children it
    ''' is Leaf. Otherwise it is Expanded or Compressed depending on Expanded(Nil). Example: two
    ''' children and collapsed gives Compressed.
    ''' </summary>
    Public Function ToTable(ByVal isEltProp As RSZ_X_ELTPROP, ByVal iToTableInfo As QDbCopyInfo) As Boolean Implements QDfDisplay.ICopySource.ToTable
        isEltProp.PARENT = QDgGlobal.GetValue(mParentMember, iToTableInfo)
        If mChildMembers.Count > 0 Then
            If Expanded(QDeAreaType.Nil) Then
                isEltProp.DRILLSTATE = QDgEnum.ToAbap(QDeDrillstate.Expanded)
            Else
                isEltProp.DRILLSTATE = QDgEnum.ToAbap(QDeDrillstate.Compressed)
            End If
        Else
            isEltProp.DRILLSTATE = QDgEnum.ToAbap(QDeDrillstate.Leaf)
        End If
        Return True
    End Function

    ''' <summary>
    ''' For a sheet source, the cross-reference row is marked flat and optional. Other sources leave
    ''' the row untouched. Both cases return True.
    ''' </summary>
    Public Function ToTable(ByVal iSource As QDbElement, ByVal isEltXRef As RSZ_X_ELTXREF, ByVal iToTableInfo As QDbCopyInfo) As Boolean Implements QDfDisplay.ICopySource.ToTable
        If TypeOf iSource Is QDbSheet Then
            isEltXRef.LAYTP = QDgEnum.ToAbap(QDeAreaType.Flat)
            isEltXRef.OPTIONAL = QDgEnum.ToAbap(True)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Adds one row per child, with the owner uid in SELTUID and the child uid in TELTUID. Pairs
    ''' already in the table are skipped, so repeated calls do not duplicate rows. Each child scans
    ''' the whole table.
    ''' </summary>
    Public Overridable Function ToUndoStrMemTable(ByVal itStrMemChildMembers As RSZ_X_ELTXREFTable, ByVal iToTableInfo As QDbCopyInfo) As Boolean
        Dim lResult As Boolean = True

        For Each lChildMember As QDbElement In mChildMembers
            Dim lFound As Boolean = False
            For Each lCur As RSZ_X_ELTXREF In itStrMemChildMembers
                If lCur.SELTUID = mStructureMember.Uid AndAlso lCur.TELTUID = lChildMember.Uid Then
                    lFound = True
                    Exit For
                End If
            Next
            If Not lFound Then
                Dim lToXRef As New RSZ_X_ELTXREF
                itStrMemChildMembers.Add(lToXRef)
                lToXRef.SELTUID = mStructureMember.Uid
                lToXRef.TELTUID = lChildMember.Uid
                lToXRef.LAYTP = QDgEnum.ToAbap(QDeAreaType.Nil)
            End If
        Next

        Return lResult
    End Function

    ''' <summary>
    ''' Copies every priority of the query, not only those of iStrMem, into the table. Entries that
    ''' CompareTo reports as equal to an existing row are skipped. A priority whose own ToTable
    ''' returns False is left out.
    ''' </summary>
    Public Overridable Function ToUndoStrMemPrioTable(ByVal itStrMemPrio As RSZ_X_ELTPRIOTable, ByVal iToTableInfo As QDbCopyInfo, ByVal iStrMem As QDfDisplay.IQDStructureMember) As Boolean
        Dim lResult As Boolean = True
        Dim lToStrMemPrio As RSZ_X_ELTPRIO
        Dim lQuery As QDbQuery = Nothing
        Dim lPriority As QDbPriority = Nothing

        If Not ParentStructure Is Nothing Then
            lQuery = CType(ParentStructure.Parent(QDeElementType.Query), QDbQuery)
            If Not lQuery Is Nothing Then
                For Each lPriority In lQuery.Priorities

                    Dim lFound As Boolean = False
                    For Each lCur As RSZ_X_ELTPRIO In itStrMemPrio
                        If lPriority.CompareTo(lCur) = 0 Then
                            lFound = True
                            Exit For
                        End If
                    Next
                    If Not lFound Then
                        lToStrMemPrio = New RSZ_X_ELTPRIO
                        If lPriority.ToTable(lToStrMemPrio, iToTableInfo) Then
                            itStrMemPrio.Add(lToStrMemPrio)
                        End If
                    End If
                Next
            End If
        End If
        Return lResult
    End Function

    ''' <summary>
    ''' Single mode, and the member that the copy starts from, always copy. Other modes copy the
    ''' member only when its parent structure is already in the copy list.
    ''' </summary>
    Public Function CopyListAdd(ByVal iCopyMode As QDeMode, ByVal cCopyList As QDcElement) As Boolean Implements QDfDisplay.ICopySource.CopyListAdd
        ' An empty copy list means this member is where the copy starts. Example: in a non-single
        ' mode, a list that already holds this member's structure gives True, while a list holding
        ' only other elements gives False.
        Dim lResult As Boolean = (iCopyMode = QDeMode.Single) OrElse cCopyList.Count = 0
        If Not lResult AndAlso Not ParentStructure Is Nothing Then
            lResult = cCopyList.Contains(ParentStructure)
        End If
        Return lResult
    End Function

#Region "DeleteListGet"
    ''' <summary>
    ''' Only the Flat and FlatWithRoot delete modes add anything. They add the owner and every cell
    ''' in its Using list that has the owner as a coordinate, and they return True. Other modes
    ''' return False and leave the list unchanged.
    ''' </summary>
    Public Overridable Function DeleteListGet(ByVal iDeleteInfo As QDbDeleteInfo, ByVal cDeleteList As QDcElement) As Boolean Implements QDfDisplay.IQDDeleteSource.DeleteListGet

        Dim lResult As Boolean = False

        If iDeleteInfo.DeleteType = QDeMode.Flat OrElse _
                iDeleteInfo.DeleteType = QDeMode.FlatWithRoot Then
            Dim lElement As QDbElement = mStructureMember
            cDeleteList.Add(lElement, True)
            For Each lCur As QDbElement In lElement.Using
                Dim lContainCell As Boolean = False
                If TypeOf lCur Is QDfDisplay.IQDCell Then
                    With CType(lCur, QDfDisplay.IQDCell)
                        ' A cell is added when either of its two coordinates is this member.
                        lContainCell = (.Coordinate1 Is mStructureMember OrElse .Coordinate2 Is mStructureMember)
                    End With
                End If
                If lContainCell Then
                    cDeleteList.Add(lCur, True)
                End If
            Next
            lResult = True
        End If

        Return lResult
    End Function
#End Region

    ''' <summary>
    ''' Puts every structure in the owner's where-used list, plus its query if any, into the ignore
    ''' list. References from those are therefore not treated as external by DeletePrepare.
    ''' </summary>
    Public Sub DeleteIgnoreListGet(ByVal iDeleteInfo As QDbDeleteInfo, ByVal cIgnoreList As QDcElement) Implements QDfDisplay.IQDDeleteSource.DeleteIgnoreListGet
        For Each lCur As QDbElement In CType(mStructureMember, QDbElement).WhereUsed
            If TypeOf lCur Is QDbStructure Then
                cIgnoreList.Add(lCur, True)
            End If
        Next
        Dim lCur2 As QDbElement
        lCur2 = CType(mStructureMember, QDbElement)
        lCur2 = lCur2.Parent(QDeElementType.Query)
        If Not lCur2 Is Nothing Then
            cIgnoreList.Add(lCur2, True)
        End If
    End Sub

    ''' <summary>
    ''' With a non-reusable parent structure the result is True without any check. With a reusable
    ''' one it is False whenever external references remain, and those references are reported
    ''' through eWhereUsed. ParentStructure must be set.
    ''' </summary>
    Public Function DeletePrepare(ByVal iDeleteInfo As QDbDeleteInfo, ByRef cDeleteList As QDcElement, ByRef eWhereUsed As QDcWhereUsedInfo) As Boolean Implements QDfDisplay.IQDDeleteSource.DeletePrepare
        Dim lResult As Boolean = False
        Dim lIgnoreList As New QDcElement(QDgGlobal.DisplayClassAndMethod)
        lResult = True

        DeleteIgnoreListGet(iDeleteInfo, lIgnoreList)

        If ParentStructure.Reusable Then
            lResult = Not QDbWhereUsedManager.ExternalReferencesGet(mStructureMember, eWhereUsed, lIgnoreList)
        End If
        Return lResult
    End Function

    ''' <summary>
    ''' Only detaches all children through Clear. The member itself is not removed from its
    ''' structure here.
    ''' </summary>
    Public Function DeleteInternalSingle(ByVal iDeleteInfo As QDbDeleteInfo) As Boolean Implements QDfDisplay.IQDDeleteSource.DeletePerform
        Clear()
        Return True
    End Function

#Region "ChangedChildGet"
    ''' <summary>
    ''' Returns the first element in the owner's Using list that is not a cell and reports Changed,
    ''' or Nothing. The order of Using decides which element is returned when several have changed.
    ''' </summary>
    Public Function ChangedChildGet() As QDbElement
        Dim lChanged As QDbElement = Nothing
        For Each lCur As QDbElement In CType(mStructureMember, QDbElement).Using
            If Not TypeOf lCur Is QDfDisplay.IQDCell AndAlso _
                    lCur.Changed() Then
                lChanged = lCur
                Exit For
            End If
        Next
        Return lChanged
    End Function
#End Region

    ''' <summary>
    ''' Resets the changed flag on every non-cell element in Using and passes iResetRepair through.
    ''' Cells keep their flags.
    ''' </summary>
    Sub ChangedClear(ByVal iResetRepair As Boolean)
        For Each lCur As QDbElement In CType(mStructureMember, QDbElement).Using
            If Not (TypeOf lCur Is QDfDisplay.IQDCell) _
                 Then
                lCur.Changed(iResetRepair) = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only structures matter here. If the structure is already the parent, only the leftover
    ''' "AddToStructure" repair marker is cleared. Any other structure becomes the new parent
    ''' through the ParentStructure setter.
    ''' </summary>
    Public Sub WhereUsedAdd(ByVal iElement As QDbElement)
        If TypeOf iElement Is QDbStructure Then
            If ParentStructure Is iElement Then
                Dim lElement As QDbElement = mStructureMember
                If lElement.IsRepaired Then
                    Dim lErrorBag As Hashtable = lElement.ErrorBag
                    If lErrorBag.Contains("AddToStructure") Then
                        lErrorBag.Remove("AddToStructure")
                    End If
                End If
            Else
                ParentStructure = CType(iElement, QDbStructure)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears the parent only when the removed element is the current parent structure. Other
    ''' removals are ignored.
    ''' </summary>
    Public Sub WhereUsedRemove(ByVal iElement As QDbElement)
        If iElement Is ParentStructure Then
            ParentStructure = Nothing
        End If
    End Sub

#Region "Display"
    ''' <summary>
    ''' Default property; always returns an empty string for any display context.
    ''' </summary>
    Default ReadOnly Property ToDisplayText(ByVal iDisplayContext As QDbDisplayContext) As String
        Get
            Return ""
        End Get
    End Property
#End Region

#Region "Command"
    ''' <summary>
    ''' Starts from AskArea and then narrows the result per command name. Unknown names leave it at
    ''' that. ChangeEditDisplay is decided by the parent structure. The InfoProvider check runs
    ''' last, so it forbids the command whatever was decided before.
    ''' </summary>
    Public Sub CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext, ByRef cResult As QDeCommandAllowed)
        QDgGlobal.ToCommandAllowed(QDeCommandAllowed.AskArea, cResult)
        Select Case iCommand.Name
            Case "PasteAsChild"
                QDgGlobal.ToCommandAllowed(iCommandContext.AreaType <> QDeAreaType.SelectionDetail, cResult)
            Case "ViewProperties"
                QDgGlobal.ToCommandAllowed(True, cResult)
            Case "EditElement"
                QDgGlobal.ToCommandAllowed(True, cResult)
            Case "NewSelection"
                QDgGlobal.ToCommandAllowed(True, cResult)
            Case "NewFormula"
                QDgGlobal.ToCommandAllowed(True, cResult)
            Case "ChangeEditDisplay"
                mParentStructure.CommandAllowed(iCommand, iCommandContext, cResult)
            Case Else
        End Select
        If iCommandContext.AreaType = QDeAreaType.InfoProvider Then
            QDgGlobal.ToCommandAllowed(False, cResult)
        End If
    End Sub

    ''' <summary>
    ''' Adds flags with Or and never removes any. FormulaEdit gets only EditElement, FormulaOperands
    ''' also gets InsertToken, and every other area also gets StructureMember.
    ''' </summary>
    Public Overridable Sub ContextMenu(ByVal iCommandContext As QDbCommandContext, ByRef cPopupMenu As QDePopupMenu)
        cPopupMenu = cPopupMenu Or QDePopupMenu.EditElement
        Select Case iCommandContext.AreaType
            Case QDeAreaType.FormulaOperands
                cPopupMenu = cPopupMenu Or QDePopupMenu.StructureMember Or QDePopupMenu.InsertToken
            Case QDeAreaType.FormulaEdit
            Case Else
                cPopupMenu = cPopupMenu Or QDePopupMenu.StructureMember
        End Select
    End Sub
#End Region

#Region "Display"
    ''' <summary>
    ''' The default result is Inherited. In SelectionDetail, dependencies are cleared and text plus
    ''' using are marked for redisplay, which feeds the checks below.
    ''' </summary>
    Sub ToDisplayHeader(ByVal cView As QDfDisplay.IQDView, ByVal iDisplayContext As QDbDisplayContext, ByRef eResult As QDeThreeState) Implements QDfDisplay.IQDDisplayBase.ToDisplayHeader
        Dim lAreaType As QDeAreaType = iDisplayContext.AreaType

        eResult = QDeThreeState.Inherited

        If lAreaType = QDeAreaType.SelectionDetail Then
            cView.Deps.Clear()
            iDisplayContext.RedisplayDetails = QDaChangeDetailEventArgs.TextAndUsing
        End If
        If QDgGlobal.AreaChecks.AreaIsSheet(iDisplayContext) OrElse _
            QDgGlobal.AreaChecks.AreaIsInfoProvider(iDisplayContext) OrElse _
            lAreaType = QDeAreaType.FormulaOperands Then

            ' A member with a parent, shown outside a hierarchical structure, answers False only
            ' when Using changed, and refreshes its text when the text changed. Top-level or
            ' hierarchically shown members only clear dependencies on a Using change.
            If Not ParentMember Is Nothing AndAlso Not iDisplayContext.IsHierarchicalStructure Then
                eResult = QDeThreeState.False
                If Not iDisplayContext.RedisplayDetails.UsingChanged Then
                    eResult = QDeThreeState.Inherited
                End If
                If iDisplayContext.RedisplayDetails.TextChanged Then
                    cView.Text = mStructureMember.Text
                End If
            Else
                If iDisplayContext.RedisplayDetails.UsingChanged Then
                    cView.Deps.Clear()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The default result is Inherited. In sheet, InfoProvider and operand areas, a leaf answers
    ''' True. A member with children answers True only if its children display.
    ''' </summary>
    Sub ToDisplayDetail(ByVal cView As QDfDisplay.IQDView, ByVal iDisplayContext As QDbDisplayContext, ByRef eResult As QDeThreeState) Implements QDfDisplay.IQDDisplayBase.ToDisplayDetail
        Dim lAreaType As QDeAreaType = iDisplayContext.AreaType

        eResult = QDeThreeState.Inherited
        If QDgGlobal.AreaChecks.AreaIsSheet(iDisplayContext) OrElse _
            QDgGlobal.AreaChecks.AreaIsInfoProvider(iDisplayContext) OrElse _
            lAreaType = QDeAreaType.FormulaOperands Then
            If ChildMembers.Count() = 0 Then
                eResult = QDeThreeState.True
            Else
                ' The hierarchical flag is set while the children render, so their ToDisplayHeader
                ' sees IsHierarchicalStructure. It must be reset afterwards, or sibling members
                ' rendered later would also be treated as hierarchical.
                iDisplayContext.HierarchicalStructure(True)
                If ChildMembers.ToDisplay(cView, iDisplayContext) = QDeToDisplayResult.Display Then
                    eResult = QDeThreeState.True
                End If
                iDisplayContext.HierarchicalStructure(False)
                cView.Expanded = Expanded(QDeAreaType.Nil)
            End If
        ElseIf lAreaType = QDeAreaType.FormulaEdit Then
            eResult = QDeThreeState.True
        ElseIf iDisplayContext.AreaType = QDeAreaType.CellNormal Then
            ' Cell models come from the member's position in its structure. Example: index 2 in
            ' the column structure gives row 0 and column 3, while index 2 in the other structure
            ' gives row 3 and column 0. Without a column structure the models stay unchanged.
            With CType(cView, QDbViewCell)
                Dim lStructure As QDbStructure = ParentStructure
                Dim lIndex As Integer = lStructure.UsingIndexOf(CType(mStructureMember, QDbElement))
                If lStructure Is iDisplayContext.ColumnStructure Then
                    .RowModel = 0
                    .ColumnModel = lIndex + 1
                ElseIf Not iDisplayContext.ColumnStructure Is Nothing Then
                    .RowModel = lIndex + 1
                    .ColumnModel = 0
                End If
            End With
            eResult = QDeThreeState.True
        End If
    End Sub

    ''' <summary>
    ''' Always returns Nothing, so no view of its own is offered.
    ''' </summary>
    Public Overridable Function ToDisplayViewGet(ByVal iDisplayContext As QDbDisplayContext, Optional ByVal iKeyExtension As String = "") As QDfDisplay.IQDView

        Return Nothing
    End Function
#End Region

#Region "Don't use"
    ''' <summary>
    ''' The members in this region return fixed neutral values, and their setters ignore
    ''' assignments.
    ''' </summary>
    Property IsReloaded() As Boolean
        Get
            Return False
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property
    Property ExpandOnNextRefresh() As Boolean
        Get
            Return False
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property
    Property FocusOnNextRefresh() As QDeAreaType
        Get
            Return QDeAreaType.Nil
        End Get
        Set(ByVal Value As QDeAreaType)
        End Set
    End Property
    Property EditOnNextRefresh() As QDeAreaType
        Get
            Return QDeAreaType.Nil
        End Get
        Set(ByVal Value As QDeAreaType)
        End Set
    End Property
    ReadOnly Property ActionSource() As QDfDisplay.IQDDisplayable
        Get
            Return Nothing
        End Get
    End Property
    ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
        Get
            Return ""
        End Get
    End Property
    ReadOnly Property IconId() As Integer
        Get
            Return -1
        End Get
    End Property
    ReadOnly Property DisplayKey() As String
        Get
            Return ""
        End Get
    End Property
    ReadOnly Property Text() As String
        Get
            Return ""
        End Get
    End Property
    ''' <summary>
    ''' Each ToDisplay variant in this region answers Dispose.
    ''' </summary>
    Function ToDisplay(ByVal cView As QDfDisplay.IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        Return QDeToDisplayResult.Dispose
    End Function
    Function ToDisplayHeader(ByVal cView As QDfDisplay.IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        Return QDeToDisplayResult.Dispose
    End Function
    Function ToDisplayDetail(ByVal cView As QDfDisplay.IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult Implements QDfDisplay.IQDDisplayableBase.ToDisplayDetail
        Return QDeToDisplayResult.Dispose
    End Function
    ''' <summary>
    ''' Multi-selection is allowed only when the other displayable is also a structure member.
    ''' </summary>
    Public Function IsMultiSelectAllowed(ByVal iIQDDisplayable As QDfDisplay.IQDDisplayable, Optional ByVal iAreaType As QDeAreaType = QDeAreaType.Nil) As Boolean Implements QDfDisplay.IQDDisplayableBase.IsMultiSelectAllowed
        Return TypeOf iIQDDisplayable Is QDfDisplay.IQDStructureMember
    End Function
#End Region 'Don't use

#Region "IQDPasteTarget"

    ''' <summary>
    ''' Does nothing; nothing is recorded for undo before a paste.
    ''' </summary>
    Public Sub PrepareUndo(ByVal iView As QDfDisplay.IQDView) Implements QDfDisplay.IQDPasteTarget.PrepareUndo

    End Sub

    ''' <summary>
    ''' lResult starts at zero, meaning no position, and stays zero when no rule below decides. Flat
    ''' targets are forwarded to the owner's flat area, and the info is marked as forwarded.
    ''' </summary>
    Public Function PasteAllowed(ByVal cPasteInfo As QDbPasteInfo) As QDeRelativePositions Implements QDfDisplay.IQDPasteTarget.PasteAllowed
        Dim lResult As QDeRelativePositions

        If cPasteInfo.SourceAvailable Then
            If cPasteInfo.TargetAreaIsFlat Then
                ' Weiterleiten an entsprechendes Bereichselement
                Dim lArea As QDbArea = CType(mStructureMember, QDbElement).ParentArea(QDeAreaType.Flat)
                cPasteInfo.IsForwarded = True
                lResult = lArea.PasteAllowed(cPasteInfo)
            Else
                ' Value-type sources are always checked. Drilldown and structure sources are
                ' checked only if they are value types.
                Dim DoCheck As Boolean = cPasteInfo.SourceIsValueType() OrElse _
                            (Not cPasteInfo.SourceIsDrilldown() AndAlso Not cPasteInfo.SourceIsStructure())
                ' A characteristic dropped onto a sheet is never checked, so it gets zero here.
                If cPasteInfo.SourceIsCharacteristic() AndAlso cPasteInfo.TargetAreaIsSheet() Then
                    DoCheck = False
                End If
                ' For member onto member, a copy is always checked. A cut is refused when the
                ' target is the source or lies below it. Example: cutting A onto its child B gives
                ' B.IsChild(A) = True, so the drop is refused.
                If cPasteInfo.SourceIsStructureMember() AndAlso cPasteInfo.TargetIsStructureMember() Then
                    If cPasteInfo.IsCut Then
                        DoCheck = Not CType(cPasteInfo.Target, QDfDisplay.IQDStructureMember).IsChild(CType(cPasteInfo.Source, QDfDisplay.IQDStructureMember)) _
                            AndAlso Not (cPasteInfo.Target Is cPasteInfo.Source)
                    Else
                        DoCheck = True
                    End If
                End If
                If DoCheck Then
                    ' Inverse formula rules. An inverse source over an inverse target may go only
                    ' above or below. Over its own parent it is allowed only on the item itself.
                    If TypeOf cPasteInfo.Source Is QDfDisplay.IQDFormulaInverse AndAlso TypeOf cPasteInfo.Target Is QDfDisplay.IQDFormulaInverse Then
                        Dim lSourceFormula As QDfDisplay.IQDFormulaInverse
                        Dim lTargetFormula As QDfDisplay.IQDFormulaInverse
                        lSourceFormula = CType(cPasteInfo.Source, QDfDisplay.IQDFormulaInverse)
                        lTargetFormula = CType(cPasteInfo.Target, QDfDisplay.IQDFormulaInverse)
                        If lSourceFormula.IsInverse Then
                            If lTargetFormula.IsInverse Then
                                'If source is inverse, then not paste strmem to inverse formula except inverse formula
                                lResult = QDeRelativePositions.AboveAndBelow
                                DoCheck = False
                            Else
                                If mChildMembers.Contains(CType(cPasteInfo.Source, QDbElement)) Then
                                    lResult = QDeRelativePositions.OnItem
                                    DoCheck = False
                                End If
                            End If
                        End If
                    End If
                    If DoCheck Then
                        ' Otherwise the parent structure decides. Any nonzero answer is widened to
                        ' All.
                        lResult = ParentStructure.PasteAllowed(cPasteInfo)
                        If lResult <> 0 Then 'solve the confusion that fomula can drop on the first element so far
                            lResult = QDeRelativePositions.All
                        End If
                    End If
                End If
            End If
        End If

        Return lResult
    End Function

    ''' <summary>
    ''' For sheets, the insert index is the owner's position in its structure, plus one unless the
    ''' Above bit is set. Example: index 3 pasted Below gives 4. Flat targets are handled by the
    ''' flat area.
    ''' </summary>
    Public Function Paste(ByVal iPasteInfo As QDbPasteInfo, ByVal iRelativePosition As QDeRelativePositions, ByRef eUndoBuffer As QDbUndoRedoBuffer) As Boolean Implements QDfDisplay.IQDPasteTarget.Paste
        Dim lResult As Boolean
        If iPasteInfo.TargetAreaIsSheet Then
            Dim lIndex As Integer = mStructureMember.ParentStructure.UsingIndexOf(CType(mStructureMember, QDbElement))
            If (iRelativePosition And QDeRelativePositions.Above) <> QDeRelativePositions.Above Then
                lIndex += 1
            End If
            lResult = mStructureMember.ParentStructure.Paste(lIndex, iPasteInfo, iRelativePosition, eUndoBuffer)
        ElseIf iPasteInfo.TargetAreaIsFlat() Then
            Dim lElement As QDbElement = CType(mStructureMember, QDbElement)
            lElement.ParentArea(QDeAreaType.Flat).DoAreaPaste(lElement, iRelativePosition, iPasteInfo, eUndoBuffer)
        End If
        Return lResult
    End Function

#End Region

#Region "Undo/Redo"
    ''' <summary>
    ''' Undo and Redo do nothing and report success.
    ''' </summary>
    Public Function Undo(ByVal cUndoBuffer As QDbUndoRedoBuffer, ByRef cRedoBuffer As QDbUndoRedoBuffer) As Boolean
        Return True
    End Function

    Public Function Redo(ByVal cRedoBuffer As QDbUndoRedoBuffer) As Boolean
        Return True
    End Function
#End Region

#Region "Dispose"

    ''' <summary>
    ''' Standard dispose pattern. Derived classes override Dispose(Boolean), and finalization is
    ''' suppressed afterwards.
    ''' </summary>
    Public Sub Dispose() Implements QDfDisplay.IQDDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Give derived classes a chance to do cleanup
    End Sub
#End Region

#Region "DebugViews"
    Public Overridable Sub DebugViews() Implements QDfDisplay.IQDDebugging.DebugViews
    End Sub
#End Region

#Region "DebugOutput"
    Public ReadOnly Property _Debug() As String Implements QDfDisplay.IQDDebugSupport._Debug
        Get
            ' Requires ParentStructure to be set, because its debug text is embedded in the
            ' result.
            Return String.Format("- ParentStr: {0}", CType(ParentStructure, QDbElement)._Debug)
        End Get
    End Property

    Public Sub DebugOutput() Implements QDfDisplay.IQDDebugSupport.DebugOutput
        QDgDebug.DebugOutput(Me)
    End Sub

    Public Sub DebugOutputToFile() Implements QDfDisplay.IQDDebugSupport.DebugOutputToFile
        QDgDebug.DebugOutput(Me, "")
    End Sub

    Public Sub DebugProtocol(ByVal cProtocol As QDfDisplay.IQDProtocolOutput) Implements QDfDisplay.IQDDebugSupport.DebugProtocol
        cProtocol.WriteLine(_Debug)
    End Sub

    Public Sub DebugTree() Implements QDfDisplay.IQDDebugSupport.DebugTree
        QDgDebug.DebugTree(Me)
    End Sub

    Public Sub DebugTreeNode(ByVal iParent As QDbProtocolNode) Implements QDfDisplay.IQDDebugSupport.DebugTreeNode
        iParent.WriteLine(_Debug)
    End Sub
#End Region

#Region "PropertyParent"
    ''' <summary>
    ''' Text and input-mode properties belong to the owner element. Any other property type gives
    ''' Nothing.
    ''' </summary>
    Public Function PropertyParent(ByVal iProperty As QDpPropertyBase) As Object
        Dim LPropertyParent As Object = Nothing

        Select Case True
            Case TypeOf iProperty Is QDpText
                LPropertyParent = mStructureMember
            Case TypeOf iProperty Is QDpInputMode
                LPropertyParent = mStructureMember
        End Select
        Return LPropertyParent
    End Function
#End Region

#Region "IQDCollectionEntry members"
    ''' <summary>
    ''' Always returns an empty string and ignores assignments.
    ''' </summary>
    Property Key() As String Implements QDfDisplay.IQDCollectionEntry.Key
        Get

            Return ""

        End Get
        Set(ByVal Value As String)
        End Set
    End Property
#End Region

#Region "Priorities"
    ''' <summary>
    ''' Entfernt die iStrMem aus der Priority-Liste
    ''' </summary>
    ''' <returns>true, wenn entfernt.</returns>
    Public Function RemovePriorityEntry(ByVal iStrMem As QDfDisplay.IQDStructureMember) As Boolean

        ' Looks up the priority by iStrMem.Uid on the query of this member's parent structure. The
        ' result is True only when an entry existed and was removed.
        Dim lResult As Boolean = False

        Dim lStruct As QDbStructure = Nothing
        Dim lQuery As QDbQuery = Nothing

        If Not (iStrMem Is Nothing) Then
            lStruct = ParentStructure
            If Not lStruct Is Nothing Then
                lQuery = CType(lStruct.Parent(QDeElementType.Query), QDbQuery)
                If Not lQuery Is Nothing AndAlso lQuery.Priorities.Contains(iStrMem.Uid) Then
                    lQuery.Priorities.Remove(iStrMem.Uid)
                    lResult = True
                End If
            End If
        End If

        Return lResult

    End Function

    ''' <summary>
    ''' Ändert die Properties der iStrMem in der Priority-Liste
    ''' </summary>
    Public Function ChangePriorityEntry(ByVal iStrMem As QDfDisplay.IQDStructureMember, ByVal iEventArgs As QDaPrioChangedEventArgs) As Boolean

        ' The entry is looked up by iStrMem.Uid but, if missing, created for iEventArgs.Element.
        ' The requested property change is then applied to it.
        Dim lResult As Boolean = False

        Dim lStruct As QDbStructure
        Dim lQuery As QDbQuery
        Dim lPriority As QDbPriority

        If Not (iStrMem Is Nothing) Then
            lStruct = ParentStructure
            If Not lStruct Is Nothing Then
                lQuery = CType(lStruct.Parent(QDeElementType.Query), QDbQuery)
                If Not lQuery Is Nothing Then
                    lPriority = lQuery.Priorities.Item(iStrMem.Uid)
                    If lPriority Is Nothing Then
                        lPriority = New QDbPriority(lQuery, iEventArgs.Element)
                        lQuery.Priorities.Add(lPriority, False)
                    End If
                    lPriority.PropChange(iEventArgs.PrioProperty)
                End If
            End If
        End If
        Return lResult

    End Function

    ''' <summary>
    ''' Ändert die Element-Referenz der iStrMem-Priority
    ''' </summary>
    Public Function ExChangePriorityEntry(ByVal iStrMem As QDfDisplay.IQDStructureMember, ByVal iTarget As QDbElement) As Boolean

        ' Swaps the element that an existing priority points to. Nothing happens when there is no
        ' priority for iStrMem.Uid or iTarget is Nothing.
        Dim lResult As Boolean = False

        Dim lStruct As QDbStructure
        Dim lQuery As QDbQuery
        Dim lPriority As QDbPriority

        If Not (iStrMem Is Nothing) Then
            lStruct = ParentStructure
            If Not lStruct Is Nothing Then
                lQuery = CType(lStruct.Parent(QDeElementType.Query), QDbQuery)
                If Not lQuery Is Nothing Then
                    lPriority = lQuery.Priorities.Item(iStrMem.Uid)
                    If Not lPriority Is Nothing AndAlso Not (iTarget Is Nothing) Then
                        lPriority.ExchangeElement(iTarget)
                    End If
                End If
            End If
        End If
        Return lResult

    End Function


    ''' <summary>
    ''' Walks enum values 0 through 12 of QDePrioProperties. Value 8 is included only when
    ''' QDgCapabilities.IsNewPropertyDefaultValue is set. Each non-default property goes through
    ''' ChangePriorityEntry, so the first one creates the query's priority entry for this member.
    ''' </summary>
    Public Sub IncreasePrioForAllNonDefalutProperties()
        For i As Integer = 0 To 12
            Dim lProperty As QDpPropertyBase
            lProperty = CType(mStructureMember, QDbElement)(CType(i, QDePrioProperties))
            If i <> 8 OrElse QDgCapabilities.IsNewPropertyDefaultValue Then
                If Not lProperty.IsDefault Then
                    Me.ChangePriorityEntry(mStructureMember, New QDaPrioChangedEventArgs(CType(mStructureMember, QDbElement), CType(i, QDePrioProperties)))
                End If
            End If
        Next

    End Sub

#End Region

#Region "Clear"
    ''' <summary>
    ''' Each pass detaches Item(0). The loop relies on the child's ParentMember setter removing it
    ''' from this collection, otherwise Count would never fall. The final Clear empties anything
    ''' left.
    ''' </summary>
    Public Sub Clear()
        While ChildMembers.Count > 0
            CType(ChildMembers.Item(0), QDfDisplay.IQDStructureMember).ParentMember = Nothing
        End While
        ChildMembers.Clear()
    End Sub
#End Region

#Region "IQDAccess members"
    ''' <summary>
    ''' Access is always the parent structure's. Without one, the result is Nil and a debug failure
    ''' is logged.
    ''' </summary>
    Function AccessAchieved() As QDeAccess
        Dim lMode As QDeAccess = QDeAccess.Nil

        If Not mParentStructure Is Nothing Then
            lMode = mParentStructure.AccessAchieved()
        Else
            Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod() & "mParentStructure is nothing")
        End If

        Return lMode

    End Function

    ''' <summary>
    ''' Unlike the other access members, a missing parent structure gives Nil silently.
    ''' </summary>
    Function AccessAllowed() As QDeAccess
        Dim lMode As QDeAccess = QDeAccess.Nil

        If Not mParentStructure Is Nothing Then
            lMode = mParentStructure.AccessAllowed()
        End If

        Return lMode

    End Function

    ''' <summary>
    ''' Access requests go to the parent structure. Without one, the result is False and a debug
    ''' failure is logged.
    ''' </summary>
    Function RequestAccessLevel(ByVal iLevel As QDeAccess) As Boolean
        Dim lResult As Boolean = False

        If Not mParentStructure Is Nothing Then
            lResult = mParentStructure.RequestAccessLevel(iLevel)
        Else
            Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod() & "mParentStructure is nothing")
        End If

        Return lResult
    End Function

    ''' <summary>
    ''' Release follows the same rule as RequestAccessLevel: False and a logged debug failure when
    ''' there is no parent structure.
    ''' </summary>
    Function ReleaseAccessLevel(ByVal iLevel As QDeAccess) As Boolean
        Dim lResult As Boolean = False

        If Not mParentStructure Is Nothing Then
            lResult = mParentStructure.ReleaseAccessLevel(iLevel)
        Else
            Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod() & "mParentStructure is nothing")
        End If

        Return lResult
    End Function
#End Region

#Region "IsChild"
    ''' <summary>
    ''' Walks up the ParentMember chain and returns True if iParent is any ancestor. Example: with C
    ''' under B under A, C.IsChild(A) is True and A.IsChild(C) is False.
    ''' </summary>
    Function IsChild(ByVal iParent As QDfDisplay.IQDStructureMember) As Boolean
        If ParentMember Is Nothing Then
            Return False
        End If
        If (ParentMember Is iParent) Then
            Return True
        End If
        Return ParentMember.IsChild(iParent)
    End Function
#End Region

#Region "Get elements whose syntax may change by new switch state"
    ''' <summary>
    ''' 判断强制的REST是否影响Formula|Condition|Exception，即WhereUsed
    ''' Selection和Formula中有IQDCell引用此member，即Using
    ''' (keyfigureで設定している attribute: WHEREUSED,条件、例外、数式.)
    '''(keyfigure setteing with attribute:WHEREUSED,Condition、Exception、Formula.)
    ''' </summary>
    ''' <returns>依存対象.</returns>
    ''' <remarks>Dependencies</remarks>
    Public Function GetSwitchDependencies() As QDcElement

        ' Returns a new empty collection. The Sub overload below is the one that fills a caller's
        ' collection.
        Return New QDcElement("QDbElement::GetSwitchDependencies")

    End Function

    ''' <summary>
    ''' Collects formulas, conditions and exceptions that use this member, then every cell in Using
    ''' that has the member as either coordinate. The caller's collection is appended to, not
    ''' cleared.
    ''' </summary>
    Public Sub GetSwitchDependencies(ByVal cElements As QDcElement)


        For Each lCur As QDbElement In CType(mStructureMember, QDbElement).WhereUsed
            Select Case True
                Case TypeOf lCur Is QDbFormula
                    cElements.Add(lCur)
                Case TypeOf lCur Is QDbCondition
                    cElements.Add(lCur)
                Case TypeOf lCur Is QDbException
                    cElements.Add(lCur)
            End Select
        Next
        For Each lCur As QDbElement In CType(mStructureMember, QDbElement).Using
            If TypeOf lCur Is QDfDisplay.IQDCell Then
                Dim iCell As QDfDisplay.IQDCell = CType(lCur, QDfDisplay.IQDCell)
                If iCell.Coordinate1 Is mStructureMember OrElse iCell.Coordinate2 Is mStructureMember Then
                    cElements.Add(lCur)
                End If
            End If
        Next
    End Sub
#End Region

#Region "Increase Version Number after add/remove Calculation Rule Switch"
    ''' <summary>
    ''' Returns the version number to save, according to the current element
    ''' </summary>
    Public ReadOnly Property VersionToSave(ByVal iStrMem As QDbElement) As Integer
        Get
            ' Works on iStrMem rather than the owner. The checks run in rising version order and a
            ' later match replaces the value. Example: disaggregation set and DisaggregationNO2 =
            ' "3" gives 124, and a non-default input mode other than "N" alone gives 100.
            Dim lResult As Integer = 0
            If Not CType(iStrMem.InputMode, QDpString).IsDefault AndAlso iStrMem.InputMode.Value <> "N" Then
                'has Calculation Rule Switch -> 100
                lResult = Math.Max(lResult, 100)
            End If


            If Not CType(iStrMem.ConversionTypeUnit, QDpNamedObject).IsDefault Then
                'has Unit conversion -> version 100
                lResult = Math.Max(lResult, 100)
            End If

            If Not CType(iStrMem.Disaggregation, QDpString).IsDefault Then
                'has Disaggregation Mode -> 102
                lResult = Math.Max(102, 100)

            End If

            If iStrMem.DisaggregationNO2.Value = "3" Then
                'has TOTAL MODE -> 124
                lResult = Math.Max(124, 100)
            End If

            Return lResult
        End Get
    End Property
#End Region

End Class
