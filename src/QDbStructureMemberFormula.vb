'****************************************************************************
'*
'*   System : BW Query Designer
'*   Area   : Dialogs - Element Database
'*   Init.  : November 2000
'*
'****************************************************************************
Option Strict On

Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.Communication.RZX0
Imports com.sap.bi.et.Common

'**
'* <pre>
'* This class is used as base of a query structure.
'* It represents a formular that only used in a BEx
'* query structures (no variable and no tinme ref. possible/allowed).
'* 
'* </pre>
Partial Friend Class QDbStructureMemberFormula
  Inherits QDbFormula
  Implements IQDStructureMember, IQDFormulaInverse

  ''' <summary>
  ''' Helper object created in both constructors with Me as its owner. Parent and child links,
  ''' access levels, deletion, undo tables, display, paste and context menus are handed to it. It
  ''' must exist before Init runs, because Init writes ParentStructure through it.
  ''' </summary>
  Private mStructureMember As QDbStructureMember
  ''' <summary>The map name as loaded, compared by CheckMapNameChanged.</summary>
  Private mMapNameLoaded As String
  ''' <summary>
  ''' One counter shared by every instance of this class and read and written through
  ''' psElementNumber. FromTable only ever raises it, and ResetElementNumber sets it back to zero.
  ''' </summary>
  Private Shared sElementNumber As Integer
  ''' <summary>
  ''' Template instance built once in the shared constructor. EmptyInstance returns it as is, and
  ''' PropertyParent falls back to it when the helper yields no parent.
  ''' </summary>
  Public Shared Empty As QDbStructureMemberFormula

#Region "static Create and Init"

  ''' <summary>
  ''' After a reset, loading elements through FromTable raises the counter again to the highest
  ''' element number loaded.
  ''' </summary>
  Public Shared Sub ResetElementNumber()
    sElementNumber = 0
  End Sub
  ''' <summary>
  ''' Routes the base class's numbering to the shared counter, so all instances of this class draw
  ''' on the same number.
  ''' </summary>
  Protected Overrides Property psElementNumber() As Integer
    Get
      Return sElementNumber
    End Get
    Set(ByVal Value As Integer)
      sElementNumber = Value
    End Set
  End Property
  ''' <summary>
  ''' Runs once, before the class is first used. Empty is made through the parameterless
  ''' constructor, so it has also gone through Init before these default values are set.
  ''' </summary>
  Shared Sub New()
    Empty = New QDbStructureMemberFormula()
    Empty.Name.Value = ""
    ' The cast makes the assignment use the Text member as declared on QDbFormula.
    DirectCast(Empty, QDbFormula).Text.Value = QDgGlobal.TextPool("228", "New formula")
    Empty.SignInversion.Value = False
    Empty.ScalingFactor.Value = ""
    Empty.DecimalPlaces.Value = ""
    Empty.TargetCurrency.Value = QDbValue.Empty
    Empty.ConversionTypeCurrency.Value = QDbValue.Empty
    Empty.FormulaCollision.Value = "3"
    Empty.Hidden.Value = ""
    Empty.Highlight.Value = False
    Empty.AggregationException.Value = ""
    Empty.AggregationReference.Value = ""
    Empty.DrillState.Value = "L"
  End Sub

  ''' <summary>
  ''' Returns the shared template itself, not a new copy, so callers must not change it.
  ''' </summary>
  Public Overrides Function EmptyInstance() As QDbElement
    Return QDbStructureMemberFormula.Empty
  End Function


#End Region

  ''' <summary>
  ''' Forwards to the base Uid so that the same value also serves the structure-member interface.
  ''' </summary>
  Public Overloads Property Uid() As String Implements IQDStructureMember.Uid
      Get
          Return MyBase.Uid
      End Get
      Set(ByVal Value As String)
          MyBase.Uid = Value
      End Set
  End Property

#Region "ParentComponent"

  ''' <summary>
  ''' The helper's parent component wins. The base class is asked only when the helper returns
  ''' Nothing.
  ''' </summary>
  Public Overrides Function ParentComponent() As QueryDesigner.QDbElement
    Dim lParent As QDbElement
    lParent = mStructureMember.ParentComponent()

    If lParent Is Nothing Then
      lParent = MyBase.ParentComponent()
    End If

    Return lParent
  End Function

  Public Property ParentStructure() As QDbStructure Implements IQDStructureMember.ParentStructure
    Get
      Return mStructureMember.ParentStructure
    End Get
    Set(ByVal Value As QDbStructure)
      mStructureMember.ParentStructure = Value
    End Set
  End Property

  Public Property ParentMember() As IQDStructureMember Implements IQDStructureMember.ParentMember
    Get
      Return mStructureMember.ParentMember
    End Get
    Set(ByVal Value As IQDStructureMember)
      mStructureMember.ParentMember = Value
    End Set
  End Property

  Public ReadOnly Property ChildMembers() As QDcElement Implements IQDStructureMember.ChildMembers
    Get
      Return mStructureMember.ChildMembers
    End Get
  End Property

  ''' <summary>
  ''' Only the helper decides whether changes are granted; the base formula's rule is not consulted.
  ''' </summary>
  Public Overrides ReadOnly Property IsChangeGranted() As Boolean
    Get
      Return mStructureMember.IsChangeGranted()
    End Get
  End Property

#End Region
#Region "Internal Functions"


  ''' <summary>
  ''' Text pool entry whose &amp;1 placeholder receives the element number returned by
  ''' GetElementNumber.
  ''' </summary>
  Private ReadOnly Property TextDefault() As String
    Get
      Return QDgGlobal.TextPool("ZWK", "Formula &1", GetElementNumber(False))
    End Get
  End Property

  ''' <summary>
  ''' Called by both constructors and again by Create when iWithInit is set. It resets DrillState
  ''' and clears ParentStructure, so calling it on an already loaded element drops that element's
  ''' parent structure link.
  ''' </summary>
  Private Sub Init()
    If IsInverse Then
      pElementSubType = QDeElementType.FormulaInverse
    Else
      pElementSubType = QDeElementType.StructureMember
    End If
    pIconId = QDgConstants.IconId.StructureMemberFormula
    pRequiredTables = IRZX0.QueryTableName.Structure_Member_Cell_Variables
    DrillState.Value = "L"
    ParentStructure = Nothing

    pParseTextForVariables = True

  End Sub

  ''' <summary>
  ''' Order matters: the base constructor runs first, then the helper is created, then Init runs. If
  ''' Init ran before the helper existed, its ParentStructure assignment would hit Nothing.
  ''' </summary>
  Public Sub New(Optional ByVal iIsInverse As Boolean = False)
    MyBase.New(iIsInverse)
    mStructureMember = New QDbStructureMember(Me)
    mMapNameLoaded = ""
    Init()
  End Sub

  Public Sub New(ByVal iUid As String, Optional ByVal iIsInverse As Boolean = False)
    MyBase.New(iUid, iIsInverse)
    mStructureMember = New QDbStructureMember(Me)
    mMapNameLoaded = ""
    Init()
  End Sub

  ''' <summary>
  ''' Reuses the element already registered under iUid when it is of this class and throws
  ''' QDxElementException carrying the uid when it is of another class. Only a missing uid leads to
  ''' a new instance. A new instance has already run Init in its constructor, so iWithInit = True
  ''' runs Init a second time.
  ''' </summary>
  Friend Shared Function Create(ByVal iUid As String, ByVal iWithInit As Boolean) As QDbStructureMemberFormula
    Dim lResult As QDbElement

    lResult = QDgGlobal.Elements(iUid)
    If lResult Is Nothing Then
      lResult = New QDbStructureMemberFormula(iUid)
    Else
      If TypeOf lResult Is QDbStructureMemberFormula = False Then
        Throw New QDxElementException(String.Format("Element {0} ({1}) is of type {2}, requested type is {3}.", lResult.Text.Value, lResult.Uid, lResult.GetType.Name, "QDbStructureMemberFormula")) With {.Uid = lResult.Uid}
      End If
    End If

    If iWithInit Then
      DirectCast(lResult, QDbStructureMemberFormula).Init()
    End If

    Return DirectCast(lResult, QDbStructureMemberFormula)

  End Function

  ''' <summary>
  ''' After the base load, the shared counter is raised to this element's number, so it never falls
  ''' below any loaded number. For example, a counter of 3 and a loaded number of 7 give 7. The
  ''' loaded map name is kept for CheckMapNameChanged.
  ''' </summary>
  Friend Overrides Sub FromTable(ByVal isEltDir As RSZ_X_ELTDIR, ByVal iElements As QDcElement)

    MyBase.FromTable(isEltDir, iElements)
    sElementNumber = Math.Max(sElementNumber, mElementNumber)

    mMapNameLoaded = isEltDir.MAPNAME

    ' DEFAULTTEXT "E" marks a text that was deliberately left empty. Clearing IsDefault keeps the
    ' empty text instead of a default. ToTable writes the same marker back under the same
    ' conditions.
    If QDgCapabilities.IsEmptyStrMemText AndAlso isEltDir.DEFAULTTEXT = "E" Then
      DirectCast(DirectCast(Me, QDbFormula).Text, QDpString).IsDefault = False
    End If

  End Sub


  ''' <summary>
  ''' The base formula properties are read first, then the helper reads the structure-member part of
  ''' the same row.
  ''' </summary>
  Protected Overloads Overrides Sub FromTable(ByVal isEltProp As RZX0.RSZ_X_ELTPROP, ByVal iElements As QDcElement)

    MyBase.FromTable(isEltProp, iElements)
    mStructureMember.FromTable(isEltProp, iElements)

  End Sub

  ''' <summary>
  ''' Only positive positions are applied. For an inverse formula, the stored value is passed
  ''' unchanged to the group parent's GroupIndexOf, which positions it among that parent's child
  ''' members. Without a group parent, the value is ignored. Non-inverse formulas use the base
  ''' handling.
  ''' </summary>
  Friend Overrides Sub FromTableMaPosit(ByVal isEltProp As RZX0.RSZ_X_ELTPROP, ByVal iElements As QDcElement)

    Dim lChildPosit As Integer
    lChildPosit = CInt(isEltProp.MA_POSIT)
    If lChildPosit > 0 Then
      If Me.IsInverse Then
        If GroupParent IsNot Nothing Then
          GroupParent.GroupIndexOf(Me) = lChildPosit
        End If
      Else
        MyBase.FromTableMaPosit(isEltProp, iElements)
      End If
    End If

  End Sub

  ''' <summary>
  ''' Sorting of child members after loading is done entirely by the helper.
  ''' </summary>
  Protected Overrides Sub FromTableChildMembersSort()
    mStructureMember.FromTableChildMembersSort()
  End Sub

#Region "New Structure"

#Region "Undo"

  ''' <summary>
  ''' Child-member cross references from an undo buffer are restored by the helper.
  ''' </summary>
  Protected Overloads Overrides Sub FromUndoStrMemChildTable(ByVal isStrMemChild As RSZ_X_ELTXREF, ByVal iElements As QDcElement)
    mStructureMember.FromUndoStrMemChildTable(isStrMemChild, iElements)
  End Sub

  ''' <summary>
  ''' Me is passed so the helper can attach the priority rows to this element.
  ''' </summary>
  Protected Overrides Sub FromUndoStrMemPrioTable(ByVal isStrMemPrio As RSZ_X_ELTPRIO, ByVal iElements As QDcElement)
    mStructureMember.FromUndoStrMemPrioTable(isStrMemPrio, iElements, Me)
  End Sub

#End Region

#End Region


  ''' <summary>
  ''' Base repair first, then the helper finishes its own repair.
  ''' </summary>
  Public Overrides Sub RepairFinish()
    MyBase.RepairFinish()
    mStructureMember.RepairFinish()
  End Sub

#End Region

  ''' <summary>
  ''' Forwards to the base so the interface member has an implementation.
  ''' </summary>
  Public Overrides Function UidGet(ByVal iToTableInfo As QDbCopyInfo) As String Implements IQDStructureMember.UidGet
    Return MyBase.UidGet(iToTableInfo)
  End Function

#Region "To Table"
  ''' <summary>
  ''' The counterpart of the "E" check in FromTable. When the capability is on and the text is not
  ''' the default but is empty, the marker is written so the empty text survives a save and reload.
  ''' The base result is returned unchanged.
  ''' </summary>
  Protected Overrides Function ToTable(ByVal isEltDir As RZX0.RSZ_X_ELTDIR, ByVal iToTableInfo As QDbCopyInfo) As Boolean

    ToTable = MyBase.ToTable(isEltDir, iToTableInfo)

    If QDgCapabilities.IsEmptyStrMemText AndAlso Not DirectCast(DirectCast(Me, QDbFormula).Text, QDpString).IsDefault AndAlso DirectCast(Me, QDbFormula).Text.Value = "" Then
      isEltDir.DEFAULTTEXT = "E"
    End If

  End Function

  ''' <summary>
  ''' The helper writes its columns only when the base succeeded. For an inverse formula with a
  ''' parent member, MA_POSIT is then replaced by a 1-based position among the inverse siblings. For
  ''' example, with children [plain A, inverse B, inverse Me], the index is 1 and the value written
  ''' is "2".
  ''' </summary>
  Protected Overloads Overrides Function ToTable(ByVal isEltProp As RZX0.RSZ_X_ELTPROP, ByVal iToTableInfo As QDbCopyInfo) As Boolean

    ToTable = MyBase.ToTable(isEltProp, iToTableInfo)
    If ToTable Then
      ToTable = mStructureMember.ToTable(isEltProp, iToTableInfo)
    End If

    If ToTable AndAlso Me.IsInverse AndAlso Me.ParentMember IsNot Nothing Then
      isEltProp.MA_POSIT = (Me.GetInverseChildMembersIndex() + 1).ToString
    End If

  End Function

  ''' <summary>
  ''' Counts the inverse children that come before Me in the parent's child list. If Me is not
  ''' found, the count of all inverse children is returned. If the list is Nothing, the result is 0.
  ''' The caller must ensure ParentMember is set.
  ''' </summary>
  Private Function GetInverseChildMembersIndex() As Integer
    Dim lChildMember As QDbElement
    Dim lResult As Integer

    If Me.ParentMember.ChildMembers IsNot Nothing Then
      For Each lChildMember In Me.ParentMember.ChildMembers
        If TypeOf lChildMember Is IQDFormulaInverse AndAlso DirectCast(lChildMember, IQDFormulaInverse).IsInverse Then
          If lChildMember Is Me Then
            Exit For
          End If
          lResult += 1
        End If
      Next
    End If
    Return lResult
  End Function

#Region "Formula Text"

  ''' <summary>
  ''' For a cell target, a reference is written only when that cell appears among the elements of
  ''' the formula lines. Otherwise nothing is written and the function still returns True. Targets
  ''' that are not cells always go to the base.
  ''' </summary>
  Protected Friend Overrides Function ToTable(ByVal iSource As QDbElement, ByVal iTarget As QDbElement, ByRef cPosition As Integer, ByVal itEltXRef As RZX0.RSZ_X_ELTXREFTable, ByVal iToTableInfo As QDbCopyInfo) As Boolean

    ToTable = True
    If TypeOf iTarget Is IQDCell Then
      ' Collects every QDbElement found in the formula lines, so cells that are not part of the
      ' formula text can be filtered out.
      Dim lGroup As New QDcElement(QDgGlobal.DisplayClassAndMethod)
      If Me.FormulaLines IsNot Nothing Then
        Me.FormulaLines.ElementsGet(lGroup, GetType(QDbElement))
      End If
      If lGroup.Contains(iTarget) Then
        ToTable = MyBase.ToTable(iSource, iTarget, cPosition, itEltXRef, iToTableInfo)
      End If
    Else
      ToTable = MyBase.ToTable(iSource, iTarget, cPosition, itEltXRef, iToTableInfo)
    End If

  End Function

#End Region

#End Region

  ''' <summary>
  ''' Base and helper both write their parts, and their results are ignored; the call always reports
  ''' success.
  ''' </summary>
  Protected Friend Overrides Function ToTable(ByVal iSource As QDbElement, ByVal isEltXRef As RSZ_X_ELTXREF, ByVal iToTableInfo As QDbCopyInfo) As Boolean

    MyBase.ToTable(iSource, isEltXRef, iToTableInfo)
    mStructureMember.ToTable(iSource, isEltXRef, iToTableInfo)
    Return True

  End Function

#Region "New Structure"

#Region "Undo"

  ''' <summary>
  ''' Undo rows for child members come entirely from the helper.
  ''' </summary>
  Protected Overrides Function ToUndoStrMemTable(ByVal itStrMemChildMembers As RZX0.RSZ_X_ELTXREFTable, ByVal iToTableInfo As QDbCopyInfo) As Boolean

    ToUndoStrMemTable = mStructureMember.ToUndoStrMemTable(itStrMemChildMembers, iToTableInfo)

  End Function

  ''' <summary>
  ''' Undo rows for priorities come from the helper, with Me as the owning element.
  ''' </summary>
  Protected Overrides Function ToUndoStrMemPrioTable(ByVal itStrMemPrio As RSZ_X_ELTPRIOTable, ByVal iToTableInfo As QDbCopyInfo) As Boolean

    ToUndoStrMemPrioTable = mStructureMember.ToUndoStrMemPrioTable(itStrMemPrio, iToTableInfo, Me)

  End Function

#End Region

#End Region

  ''' <summary>
  ''' The base adds the formula only when the helper agrees. If the helper returns False, nothing is
  ''' assigned, so the function returns False.
  ''' </summary>
  Protected Overrides Function CopyListAdd(ByVal iCopyMode As QDeMode, ByVal cCopyList As QDcElement) As Boolean

    If mStructureMember.CopyListAdd(iCopyMode, cCopyList) Then
      Return MyBase.CopyListAdd(iCopyMode, cCopyList)
    End If

  End Function


#Region "Remove"

  ''' <summary>
  ''' The priority entry is removed before the base removal, while this element is still in place.
  ''' </summary>
  Public Overrides Function Remove(ByVal iRemoveInfo As QDbDeleteInfo, Optional ByRef eWhereUsedInfo As QDcWhereUsedInfo = Nothing) As Boolean

    mStructureMember.RemovePriorityEntry(Me)
    Return MyBase.Remove(iRemoveInfo, eWhereUsedInfo)

  End Function

  ''' <summary>
  ''' Returns True when there is no helper; otherwise returns the helper's result.
  ''' </summary>
  Public Function RemovePriorityEntry() As Boolean Implements IQDStructureMember.RemovePriorityEntry

    RemovePriorityEntry = True
    If Me.mStructureMember IsNot Nothing Then
      RemovePriorityEntry = Me.mStructureMember.RemovePriorityEntry(Me)
    End If

  End Function

#End Region

#Region "Delete"

  ''' <summary>
  ''' The helper either fills the delete list itself and returns True, or returns False and leaves
  ''' the task to the base.
  ''' </summary>
  Protected Overrides Sub DeleteListGet(ByVal iDeleteInfo As QueryDesigner.QDbDeleteInfo, ByVal cDeleteList As QueryDesigner.QDcElement)

    If mStructureMember.DeleteListGet(iDeleteInfo, cDeleteList) = False Then
      MyBase.DeleteListGet(iDeleteInfo, cDeleteList)
    End If

  End Sub

  ''' <summary>
  ''' Both add entries: base first, then helper, to the same ignore list.
  ''' </summary>
  Protected Overrides Sub DeleteIgnoreListGet(ByVal iDeleteInfo As QueryDesigner.QDbDeleteInfo, ByVal cIgnoreList As QueryDesigner.QDcElement)
    MyBase.DeleteIgnoreListGet(iDeleteInfo, cIgnoreList)

    mStructureMember.DeleteIgnoreListGet(iDeleteInfo, cIgnoreList)
  End Sub

  ''' <summary>
  ''' The helper's checks run only after the base preparation succeeded. A base failure returns
  ''' False without asking the helper.
  ''' </summary>
  Protected Overrides Function DeletePrepare(ByVal iDeleteInfo As QDbDeleteInfo, ByRef cDeleteList As QDcElement, ByRef eWhereUsed As QDcWhereUsedInfo) As Boolean
    DeletePrepare = MyBase.DeletePrepare(iDeleteInfo, cDeleteList, eWhereUsed)

    If DeletePrepare Then
      DeletePrepare = mStructureMember.DeletePrepare(iDeleteInfo, cDeleteList, eWhereUsed)
    End If

  End Function

  ''' <summary>
  ''' The helper detaches the member first, while the base state it reads is still intact; then the
  ''' base deletes the formula.
  ''' </summary>
  Protected Overrides Sub DeleteInternalSingle(ByVal iDeleteInfo As QDbDeleteInfo)

    mStructureMember.DeleteInternalSingle(iDeleteInfo)
    MyBase.DeleteInternalSingle(iDeleteInfo)

  End Sub

#End Region

  ''' <summary>
  ''' The changed child is found by the helper alone.
  ''' </summary>
  Protected Overrides Function ChangedChildGet() As QDbElement
    Return mStructureMember.ChangedChildGet()
  End Function

  ''' <summary>
  ''' Only the helper's changed state is cleared; the base ChangedClear is not called.
  ''' </summary>
  Protected Overrides Sub ChangedClear(ByVal iResetRepair As Boolean)
    mStructureMember.ChangedClear(iResetRepair)
  End Sub

  ''' <summary>
  ''' Base values are cleared before the helper's member data.
  ''' </summary>
  Public Overrides Sub Clear()

    MyBase.Clear()
    mStructureMember.Clear()

  End Sub

#Region "Changeable"

  ''' <summary>
  ''' The static flag belongs to this instance and blocks re-entry. A nested call on the same object
  ''' returns False while the outer call is still running. A formula with a selection reference uses
  ''' the base rule. Otherwise the answer comes from the parent structure, and it is False when
  ''' there is none.
  ''' </summary>
  Public Overrides ReadOnly Property IsKeyfigure() As Boolean Implements IQDStructureMember.IsKeyfigure
    Get
      Static lRecursive As Boolean
      If lRecursive Then
        ' stop here
      Else
        lRecursive = True
        If ContainsSelectionReference() Then
          IsKeyfigure = MyBase.IsKeyfigure
        Else
          If ParentStructure IsNot Nothing Then
            IsKeyfigure = (ParentStructure.IsKeyfigure())
          End If
        End If
        lRecursive = False
      End If
    End Get
  End Property

  ''' <summary>
  ''' Access level, request and release are all decided by the helper, not by the formula base.
  ''' </summary>
  Public Overrides Function AccessAchieved() As QDeAccess
    Return mStructureMember.AccessAchieved()
  End Function

  Public Overloads Overrides Function AccessAllowed() As QDeAccess
    Return mStructureMember.AccessAllowed()
  End Function

  Public Overloads Overrides Function RequestAccessLevel(ByVal iLevel As QDeAccess) As Boolean
    Return mStructureMember.RequestAccessLevel(iLevel)
  End Function

  Public Overrides Function ReleaseAccessLevel(ByVal iLevel As QDeAccess) As Boolean
    Return mStructureMember.ReleaseAccessLevel(iLevel)
  End Function

#End Region

  ''' <summary>
  ''' Whether this member lies under iParent is decided by the helper's links.
  ''' </summary>
  Public Overridable Function IsChild(ByVal iParent As IQDStructureMember) As Boolean Implements IQDStructureMember.IsChild
    Return mStructureMember.IsChild(iParent)
  End Function

  ''' <summary>
  ''' Adds Me at most once, then lets the helper add the descendants.
  ''' </summary>
  Public Sub ChildMembersDeep(ByVal cMembers As QDcElement) Implements IQDStructureMember.ChildMembersDeep

    If Not cMembers.Contains(Me) Then
      cMembers.Add(Me)
    End If
    mStructureMember.ChildMembersDeep(cMembers)

  End Sub

  ''' <summary>
  ''' Forwards to the base, whose collection is filled through the protected overload below.
  ''' </summary>
  Public Overloads Overrides Function GetSwitchDependencies() As QDcElement
    Return MyBase.GetSwitchDependencies()
  End Function

  ''' <summary>
  ''' The base dependencies are gathered first, then the helper adds the structure-member ones to
  ''' the same collection.
  ''' </summary>
  Protected Overloads Overrides Sub GetSwitchDependencies(ByVal cElements As QDcElement)
    MyBase.GetSwitchDependencies(cElements)
    mStructureMember.GetSwitchDependencies(cElements)
  End Sub

#Region "IQDStructureMember"

  ''' <summary>
  ''' Forwards the priority increase to the helper.
  ''' </summary>
  Private Sub IQDStructureMember_IncreasePrioForAllNonDefalutProperties() Implements IQDStructureMember.IncreasePrioForAllNonDefalutProperties
    mStructureMember.IncreasePrioForAllNonDefalutProperties()
  End Sub

#End Region

#Region "Display"

  ''' <summary>
  ''' Hidden "X" picks the VeryHidden icons, "Y" picks the Hidden icons, and any other value picks
  ''' the visible ones. Within each group, a key figure that is inverse takes the inverse icon, then
  ''' a switch takes the switched icon, and otherwise the plain icon is used. A non-key-figure
  ''' formula ignores inversion. For example, "Y" with a key figure, not inverse and with a switch
  ''' gives StructureMemberKeyfigFormulaHiddenSwitched.
  ''' </summary>
  Public Overrides ReadOnly Property IconId() As Integer
    Get
      Select Case Me.Hidden.ValueResolved
        Case "X"
          If IsKeyfigure() Then
            If IsInverse Then
              Return QDgConstants.IconId.StructureMemberKeyfigFormulaVeryHiddenInverse
            ElseIf WithSwitch() Then
              Return QDgConstants.IconId.StructureMemberKeyfigFormulaVeryHiddenSwitched
            Else
              Return QDgConstants.IconId.StructureMemberKeyfigFormulaVeryHidden
            End If
          Else
            If WithSwitch() Then
              Return QDgConstants.IconId.StructureMemberFormulaVeryHiddenSwitched
            Else
              Return QDgConstants.IconId.StructureMemberFormulaVeryHidden
            End If
          End If
        Case "Y"
          If IsKeyfigure() Then
            If IsInverse Then
              Return QDgConstants.IconId.StructureMemberKeyfigFormulaHiddenInverse
            ElseIf WithSwitch() Then
              Return QDgConstants.IconId.StructureMemberKeyfigFormulaHiddenSwitched
            Else
              Return QDgConstants.IconId.StructureMemberKeyfigFormulaHidden
            End If
          Else
            If WithSwitch() Then
              Return QDgConstants.IconId.StructureMemberFormulaHiddenSwitched
            Else
              Return QDgConstants.IconId.StructureMemberFormulaHidden
            End If
          End If
        Case Else
          If IsKeyfigure() Then
            If IsInverse Then
              Return QDgConstants.IconId.StructureMemberKeyfigFormulaInverse
            ElseIf WithSwitch() Then
              Return QDgConstants.IconId.StructureMemberKeyfigFormulaSwitched
            Else
              Return QDgConstants.IconId.StructureMemberKeyfigFormula
            End If
          Else
            If WithSwitch() Then
              Return QDgConstants.IconId.StructureMemberFormulaSwitched
            Else
              Return QDgConstants.IconId.StructureMemberFormula
            End If
          End If
      End Select
    End Get
  End Property

  ''' <summary>
  ''' The Select has only Case Else, so the helper is always asked. Inherited defers to the base,
  ''' True displays, False suppresses, and any other state leaves the initial Dispose.
  ''' </summary>
  Public Overrides Function ToDisplayHeader(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
    Dim lDisplayed As QDeThreeState

    ToDisplayHeader = QDeToDisplayResult.Dispose

    Select Case iDisplayContext.AreaType
      Case Else
        mStructureMember.ToDisplayHeader(cView, iDisplayContext, lDisplayed)
    End Select

    If lDisplayed = QDeThreeState.Inherited Then
      ToDisplayHeader = MyBase.ToDisplayHeader(cView, iDisplayContext)
    ElseIf lDisplayed = QDeThreeState.True Then
      ToDisplayHeader = QDeToDisplayResult.Display
    ElseIf lDisplayed = QDeThreeState.False Then
      ToDisplayHeader = QDeToDisplayResult.Suppress
    End If
  End Function

  ''' <summary>
  ''' Unlike the header, a False state is not mapped to Suppress here; it keeps the initial Dispose.
  ''' </summary>
  Public Overrides Function ToDisplayDetail(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
    Dim lDisplayed As QDeThreeState

    ToDisplayDetail = QDeToDisplayResult.Dispose

    mStructureMember.ToDisplayDetail(cView, iDisplayContext, lDisplayed)

    If lDisplayed = QDeThreeState.Inherited Then
      ToDisplayDetail = MyBase.ToDisplayDetail(cView, iDisplayContext)
    ElseIf lDisplayed = QDeThreeState.True Then
      ToDisplayDetail = QDeToDisplayResult.Display
    End If

  End Function

#End Region

  ''' <summary>
  ''' The helper's verdict comes first. For change-edit-display commands the base is skipped, so the
  ''' helper's result stands alone.
  ''' </summary>
  Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext, ByRef cResult As QDeCommandAllowed)

    mStructureMember.CommandAllowed(iCommand, iCommandContext, cResult)
    If TypeOf iCommand IsNot QDbCommandChangeEditDisplay Then
      MyBase.CommandAllowed(iCommand, iCommandContext, cResult)
    End If

  End Sub

#Region "Paste"


  ''' <summary>
  ''' Paste positions are decided only by the helper.
  ''' </summary>
  Public Overrides Function PasteAllowed(ByVal cPasteInfo As QDbPasteInfo) As QDeRelativePositions
    Return mStructureMember.PasteAllowed(cPasteInfo)
  End Function

#End Region

#Region "ContextMenu"

  ''' <summary>
  ''' Helper entries come first, then the base entries. In info provider areas the menu is replaced
  ''' by Nil afterwards, whatever both added.
  ''' </summary>
  Public Overrides Sub ContextMenu(ByVal iCommandContext As QDbCommandContext, ByRef cPopupMenu As QDePopupMenu)
    mStructureMember.ContextMenu(iCommandContext, cPopupMenu)
    MyBase.ContextMenu(iCommandContext, cPopupMenu)

    If QDgGlobal.AreaChecks.AreaIsInfoProvider(iCommandContext.AreaType) Then
      cPopupMenu = QDePopupMenu.Nil
    End If

  End Sub

#End Region

  ''' <summary>
  ''' Multi-selection rules come only from the helper.
  ''' </summary>
  Public Overrides Function IsMultiSelectAllowed(ByVal iIQDDisplayable As IQDDisplayable, Optional ByVal iAreaType As QDeAreaType = QDeAreaType.Nil) As Boolean
    Return mStructureMember.IsMultiSelectAllowed(iIQDDisplayable, iAreaType)
  End Function

  ''' <summary>
  ''' Falls back to the shared Empty template when the helper has no parent for the property.
  ''' </summary>
  Public Overloads Overrides Function PropertyParent(ByVal iProperty As QDpPropertyBase) As Object
    PropertyParent = mStructureMember.PropertyParent(iProperty)
    If PropertyParent Is Nothing Then
      PropertyParent = QDbStructureMemberFormula.Empty
    End If
  End Function

#Region "Undo and Changed"

  ''' <summary>
  ''' The type test always holds for this class. Every group member is added to the undo elements
  ''' except parent position indicators.
  ''' </summary>
  Protected Overrides Sub ElementsToUndo(ByVal lElements As QDcElement)

    Dim lGroupMember As IQDFormulaInverse

    MyBase.ElementsToUndo(lElements)

    If TypeOf Me Is IQDFormulaInverse Then
      For Each lGroupMember In DirectCast(Me, IQDFormulaInverse).Group
        If lGroupMember.IsParentPositionIndicator = False Then
          lElements.Add(DirectCast(lGroupMember, QDbElement))
        End If
      Next
    End If

  End Sub

#Region "Paste"

  ''' <summary>
  ''' Pasting is carried out by the helper, which also fills the undo buffer.
  ''' </summary>
  Public Overrides Function Paste(ByVal iPasteInfo As QDbPasteInfo, ByVal iRelativePosition As QDeRelativePositions, ByRef eUndoBuffer As QDbUndoRedoBuffer) As Boolean
    Return mStructureMember.Paste(iPasteInfo, iRelativePosition, eUndoBuffer)
  End Function

#End Region

#End Region

  ''' <summary>
  ''' The base where-used list is updated first, then the helper's.
  ''' </summary>
  Public Overrides Sub WhereUsedAdd(ByVal iElement As QDbElement)

    MyBase.WhereUsedAdd(iElement)
    mStructureMember.WhereUsedAdd(iElement)

  End Sub

  ''' <summary>
  ''' Same order as in WhereUsedAdd: base first, then helper.
  ''' </summary>
  Public Overrides Sub WhereUsedRemove(ByVal iElement As QDbElement)

    MyBase.WhereUsedRemove(iElement)
    mStructureMember.WhereUsedRemove(iElement)


  End Sub

  ''' <summary>
  ''' Changes reported by cells are not passed on, so they never reach the base formula handling.
  ''' </summary>
  Protected Overrides Sub UsingChanged(ByVal iElement As QDbElement)
    If TypeOf iElement Is IQDCell Then
      ' ignore changes from cells
    Else
      MyBase.UsingChanged(iElement)
    End If

  End Sub

#Region "LoadSave"

  ''' <summary>
  ''' Takes the highest of the base version, the helper version, 103 for a deliberately empty text,
  ''' and 112 for InputMode "U". For example, base 100 and helper 101 with an empty non-default text
  ''' give 103.
  ''' </summary>
  Public Overrides ReadOnly Property VersionToSave() As Integer
    Get
      VersionToSave = MyBase.VersionToSave
      VersionToSave = Math.Max(VersionToSave, mStructureMember.VersionToSave(Me))

      If Not DirectCast(DirectCast(Me, QDbFormula).Text, QDpString).IsDefault AndAlso DirectCast(Me, QDbFormula).Text.Value = "" Then
        VersionToSave = Math.Max(VersionToSave, 103)
      End If

      If Me.InputMode.Value = "U" Then
        ' Customerexit
        VersionToSave = Math.Max(VersionToSave, 112)
      End If
    End Get
  End Property

#End Region

#Region "Changes and MapName"

  ''' <summary>
  ''' Returns True when no map name was loaded. Otherwise it returns whether the current map name
  ''' equals the loaded one, so identical names yield True.
  ''' </summary>
  Public Function CheckMapNameChanged() As Boolean Implements IQDStructureMember.CheckMapNameChanged

    Dim lChanged As Boolean = True

    If mMapNameLoaded <> "" Then
      lChanged = (Me.MapName.Value = mMapNameLoaded)
    End If
    Return lChanged

  End Function

#End Region

#Region "Cells"

  ''' <summary>
  ''' True as soon as any using element is a cell that has this formula as neither of its
  ''' coordinates. A cell whose Coordinate1 is Me is not counted.
  ''' </summary>
  Public ReadOnly Property WithCells() As Boolean
    Get
      Dim lCellCandidate As IQDCell = Nothing
      Dim lCandidate As QDbElement = Nothing
      WithCells = False
      For Each lCandidate In [Using]
        If TypeOf lCandidate Is IQDCell Then
          lCellCandidate = DirectCast(lCandidate, IQDCell)
          If lCellCandidate.Coordinate1 IsNot Me AndAlso lCellCandidate.Coordinate2 IsNot Me Then
            WithCells = True
            Exit For
          End If
        End If
      Next
    End Get
  End Property

#End Region

#Region "IQDFormulaInverse"

  ''' <summary>
  ''' Makes a new inverse-mode formula in the same parent structure. It is not placed in the group
  ''' here; GroupAdd does that.
  ''' </summary>
  Private Function CreateInverse() As IQDFormulaInverse Implements IQDFormulaInverse.CreateInverse
    Return New QDbStructureMemberFormula(True) With {.ParentStructure = Me.ParentStructure}
  End Function

#End Region

#Region "Inversion"

  ''' <summary>
  ''' Keeps the model objects of tokens that are structure members and whose resolved InputMode is
  ''' "U".
  ''' </summary>
  Public Function GetInvertableTokens() As QDcElement Implements IQDFormulaInverse.GetInvertableTokens
    Dim lToken As QDbFormulaToken
    Dim lModelObject As QDbElement
    Dim lResult As New QDcElement(QDgGlobal.DisplayClassAndMethod)

    For Each lToken In Tokens
      If TypeOf lToken.ModelObject Is IQDStructureMember Then
        lModelObject = DirectCast(lToken.ModelObject, QDbElement)
        If lModelObject.InputMode.ValueResolved = "U" Then
          lResult.Add(lModelObject, True)
        End If
      End If
    Next
    Return lResult
  End Function

#End Region

#Region "Group"

  ''' <summary>
  ''' Collects the child members that are inverse formulas and whose ParentMember is this formula.
  ''' </summary>
  Public Function Group() As QDcElement Implements IQDFormulaInverse.Group
    Dim lResult As New QDcElement("QDbStructureMemberFormula::Group")
    Dim lChild As IQDStructureMember
    For Each lChild In Me.ChildMembers
      If TypeOf lChild Is IQDFormulaInverse AndAlso lChild.ParentMember Is Me AndAlso DirectCast(lChild, IQDFormulaInverse).IsInverse Then
        lResult.Add(DirectCast(lChild, QDbElement))
      End If
    Next
    Return lResult
  End Function

  ''' <summary>
  ''' Requires ParentStructure. Without it, a debugger break happens when a debugger is attached,
  ''' and the next call on Nothing throws. The formula is registered in the structure's using list
  ''' before it is added as a child.
  ''' </summary>
  Public Sub GroupAdd(ByVal iFormulaInverse As IQDFormulaInverse) Implements IQDFormulaInverse.GroupAdd
    If Me.ParentStructure Is Nothing AndAlso Debugger.IsAttached Then
      Debugger.Break()
    End If
    Me.ParentStructure.UsingAdd(DirectCast(iFormulaInverse, QDbElement))
    Me.ChildMembers.Add(DirectCast(iFormulaInverse, QDbElement))
  End Sub

  ''' <summary>
  ''' Undoes both registrations made by GroupAdd and has the same need for ParentStructure.
  ''' </summary>
  Public Sub GroupRemove(ByVal iFormulaInverse As IQDFormulaInverse) Implements IQDFormulaInverse.GroupRemove
    Me.ParentStructure.UsingRemove(DirectCast(iFormulaInverse, QDbElement))
    Me.ChildMembers.Remove(DirectCast(iFormulaInverse, QDbElement))
  End Sub

  ''' <summary>
  ''' This member also implements IQDFormulaInverse.Formula. The getter returns the index among the
  ''' child members.
  ''' </summary>
  Public Property GroupIndexOf(ByVal iFormulaInverse As IQDFormulaInverse) As Integer Implements IQDFormulaInverse.GroupIndexOf, IQDFormulaInverse.Formula
    Get
      Return Me.ChildMembers.IndexOf(DirectCast(iFormulaInverse, QDbElement))
    End Get
    Set(ByVal Value As Integer)
      ' Moves the formula in the child members to Value and shifts it in the parent structure's
      ' using list by the same offset. For example, child index 2, using index 5 and Value 4 give
      ' a difference of 2 and a new using index of 7.
      Dim lOldIndex As Integer
      Dim lUsingIndex As Integer
      Dim lOldIndexDiff As Integer

      lOldIndex = Me.ChildMembers.IndexOf(DirectCast(iFormulaInverse, QDbElement))
      lUsingIndex = Me.ParentStructure.Using.IndexOf(DirectCast(iFormulaInverse, QDbElement))
      lOldIndexDiff = Value - lOldIndex

      Me.ChildMembers.IndexOf(DirectCast(iFormulaInverse, QDbElement)) = Value
      Me.ParentStructure.Using.IndexOf(DirectCast(iFormulaInverse, QDbElement)) = lUsingIndex + lOldIndexDiff

    End Set
  End Property

  ''' <summary>
  ''' The parent member is cast to the inverse interface. A parent of another type makes DirectCast
  ''' throw.
  ''' </summary>
  Public Property GroupParent As IQDFormulaInverse Implements IQDFormulaInverse.GroupParent
    Get
      Return DirectCast(Me.ParentMember, IQDFormulaInverse)
    End Get
    Set(value As IQDFormulaInverse)
      Me.ParentMember = DirectCast(value, IQDStructureMember)
    End Set
  End Property

  ''' <summary>
  ''' The formula at the top of the inverse group: the last parent member upwards that is a
  ''' formula of the group (GroupParent is the parent member).
  ''' </summary>
  Public ReadOnly Property Root() As QDbElement Implements IQDFormulaInverse.Root
    Get
      ' The loop also stops at a Nothing parent, because TypeOf Nothing is False. Without any
      ' formula parent, Root is Me.
      Dim lRoot As IQDStructureMember = Me
      Do While TypeOf lRoot.ParentMember Is IQDFormulaInverse
        lRoot = lRoot.ParentMember
      Loop
      Return CType(lRoot, QDbElement)
    End Get
  End Property

  ''' <summary>
  ''' The hint is kept as a string. Val reads its leading numeric part, so "12abc" gives 12 and a
  ''' non-numeric text gives 0.
  ''' </summary>
  Public Property GroupParentCalculationHint As Integer Implements IQDFormulaInverse.GroupParentCalculationHint
    Get
      Return CInt(Val(Me.mInverseFormulaCalculationHint.Value))
    End Get
    Set(value As Integer)
      Me.mInverseFormulaCalculationHint.Value = value.ToString
    End Set
  End Property

  ''' <summary>
  ''' Setting Nothing breaks into an attached debugger. The subtype is switched to FormulaInverse
  ''' when the formula is now inverse, but it is never switched back.
  ''' </summary>
  Public Overrides Property InversionReference() As QueryDesigner.QDbElement Implements IQDFormulaInverse.InversionReference
    Get
      Return MyBase.InversionReference()
    End Get
    Set(Value As QDbElement)
      If Debugger.IsAttached AndAlso Value Is Nothing Then
        Debugger.Break()
      End If
      MyBase.InversionReference() = Value
      If Me.IsInverse Then
        pElementSubType = QDeElementType.FormulaInverse
      End If
    End Set
  End Property

  ''' <summary>
  ''' Forwards to the base to satisfy the interface.
  ''' </summary>
  Protected Overrides ReadOnly Property IsParentPositionIndicator As Boolean Implements IQDFormulaInverse.IsParentPositionIndicator
    Get
      Return MyBase.IsParentPositionIndicator
    End Get
  End Property

#End Region

  ''' <summary>
  ''' Forwards to the base to satisfy the interface.
  ''' </summary>
  Public Overrides ReadOnly Property IsInverse As Boolean Implements IQDFormulaInverse.IsInverse
    Get
      Return MyBase.IsInverse
    End Get
  End Property

  ''' <summary>
  ''' Only formulas in a key-figure structure can be inverted; otherwise the result stays False.
  ''' ParentStructure must be set.
  ''' </summary>
  Public Overrides Function IsInvertable() As Boolean Implements IQDFormulaInverse.IsInvertable
    If Me.ParentStructure.IsKeyfigure() Then
      IsInvertable = MyBase.IsInvertable
    End If
  End Function

  ''' <summary>
  ''' Cells are never invertible tokens; every other element is.
  ''' </summary>
  Protected Overrides Function IsInvertableToken(ByVal iElement As QDbElement) As Boolean
    Return Not TypeOf iElement Is IQDCell
  End Function


  ''' <summary>
  ''' Exposes the base AutoInversionPossible through the interface.
  ''' </summary>
  Private Function IQDFormulaInverse_AutoInversionPossible() As Boolean Implements IQDFormulaInverse.AutoInversionPossible
    Return AutoInversionPossible()
  End Function

End Class
