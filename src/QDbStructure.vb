' Models a query structure: a group element whose Using list holds selection and formula members
' and other elements. Its keyfigure status, save version and cell content are worked out afresh on
' each read by scanning those members. Structures are fetched per info provider through the
' server's ComponentGet call, turned into elements, and read from and written to ELTDIR, ELTXREF,
' ELTPROP and COMPDIR rows, which store zero suppression, hierarchy and variable settings as
' flags. Paste, cut, copy, delete and remove requests are checked and carried out against the
' members and, for a structure on a sheet, against the sheet's external cells. After members are
' pasted, the Using list is rebuilt from its root members before change listeners are told.
Option Strict On
Option Explicit On 

Imports com.sap.bi.et.Communication.RZX0
Imports com.sap.bi.et.Communication.IRZX0
Imports com.sap.bi.et.common.conv
Imports com.sap.bi.et.common.appl.Log
Imports com.sap.bi.et.QueryDesigner.IQDProperty
Imports com.sap.bi.et.Communication
Imports System
Imports System.Collections.Generic


Friend Class QDbStructure
    Inherits QDbGroup
    Implements IQDPropertyProvider

    ''' <summary>
    ''' Shared placeholder instance built once by the shared constructor. EmptyInstance returns it,
    ''' and PropertyParent hands it back as parent for every property that is not a text property.
    ''' </summary>
    Private Shared Empty As QDbStructure

    ''' <summary>
    ''' Runs once, before the type is first used, so the placeholder exists before any instance asks
    ''' for it. It gets a blank name and the text-pool label for a new structure.
    ''' </summary>
    Shared Sub New()
        Empty = New QDbStructure
        Empty.Name.Value = ""
        Empty.Text.Value = QDgGlobal.TextPool("076", "New structure")
    End Sub

    Public Overrides Function EmptyInstance() As QDbElement
        Return Empty
    End Function

    ''' <summary>
    ''' Setup shared by both constructors. It marks the element as a structure of subtype structure,
    ''' requires the cross-reference table, and expands it in the Nil area. It also gives
    ''' LastChanged the same change data as Created, so a fresh structure counts as unchanged since
    ''' creation.
    ''' </summary>
    Private Sub Init()
        pElementType = QDeElementType.Structure
        pElementSubType = QDeElementType.Structure
        pRequiredTables = QueryTableName.XREF_TABLE
        Expanded(QDeAreaType.Nil) = True
        Created = QDsChangeData.Create
        LastChanged = Created
        ' Zero suppression starts switched on. Loading from ELTPROP overwrites it with the inverse
        ' of the NOZERO flag.
        mZeroSuppression.Value = True
    End Sub
    ' assure that the default value constant in RSZ_C_COMMON 
    ' QDS_DEFAULT_STR_NOZERO is set accordingly


    Public Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' The base constructor gets the uid before Init runs, so Init works on an element whose
    ''' identity is already set.
    ''' </summary>
    Public Sub New(ByVal iUid As String)
        MyBase.New(iUid)
        Init()
    End Sub

    ''' <summary>
    ''' Holds only the result of the most recent IsKeyfigure read, because the getter recomputes it
    ''' from scratch every time.
    ''' </summary>
    Private mIsKeyfigure As Boolean

    ''' <summary>
    ''' Keyfigure, if it contains a keyfigure selection
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property IsKeyfigure() As Boolean
        Get
            ' Reset on every read, so a keyfigure selection removed since the last read no longer
            ' counts.
            Me.mIsKeyfigure = False
            Dim lElement As QDbElement
            ' The first selection that reports itself as a keyfigure decides. A structure with no
            ' members, or with only formulas and non-keyfigure selections, is not a keyfigure
            ' structure.
            For Each lElement In Me.Using.ToArray
                If TypeOf lElement Is QDbSelection AndAlso CType(lElement, QDbSelection).IsKeyfigure Then
                    Me.mIsKeyfigure = True
                    Exit For
                End If
            Next
            Return mIsKeyfigure
        End Get
    End Property

    Protected Overrides Sub UsingRefreshGet(ByVal eElementsOld As QDcElement, ByVal eElementsNew As QDcElement)
        MyBase.UsingRefreshGet(eElementsOld, eElementsNew)
    End Sub

    ''' <summary>
    ''' Returns if a keyfigure is allowed in this structure
    ''' used to adjust the context menu
    ''' </summary>
    Overridable ReadOnly Property IsKeyfigureAllowed() As Boolean
        Get
            ' An empty structure allows keyfigures. Otherwise at least one selection member must
            ' allow them: with two formula members and no selection the result is False, and
            ' adding one selection that allows keyfigures makes it True.
            Dim lIsKeyfigureAllowed As Boolean = Me.Using.Count = 0
            For Each lElementMember As QDbElement In Me.Using
                If TypeOf lElementMember Is QDbSelection AndAlso CType(lElementMember, QDbSelection).IsKeyfigureAllowed Then
                    lIsKeyfigureAllowed = True
                    Exit For
                End If
            Next
            Return lIsKeyfigureAllowed
        End Get
    End Property

    ''' <summary>
    ''' The ZeroSuppression value is saved inverted, as the NOZERO flag, by the ELTPROP ToTable and
    ''' read back the same way.
    ''' </summary>
    Protected mZeroSuppression As New QDpBoolean(Me, "ZeroSuppression")
    ''' <summary>
    ''' Filled from the HRY_ACTIVE flag when ELTPROP is loaded.
    ''' </summary>
    Private mHierarchyActive As Boolean
    Public ReadOnly Property ZeroSuppression() As QDpBoolean
        Get
            Return mZeroSuppression
        End Get
    End Property

    Public ReadOnly Property WithVariable() As QDpWithVariable
        Get
            Return mWithVariable
        End Get
    End Property

    ''' <summary>
    ''' Starts from the stored base value, then replaces it with the type of the enclosing
    ''' rows/columns area when one exists. ParentArea with no argument only looks for such areas. A
    ''' structure inside a rows area therefore reports that area's type, not the value last set.
    ''' </summary>
    Public Overrides Property AreaType() As QDeAreaType
        Get
            Dim lArea As QDbArea
            AreaType = MyBase.AreaType
            lArea = CType(ParentArea(), QDbArea)
            If Not lArea Is Nothing Then
                AreaType = lArea.AreaType
            End If
        End Get
        Set(ByVal Value As QDeAreaType)
            ' The setter only stores the base value, so while the structure sits in a rows/columns
            ' area the getter can return something other than what was set.
            MyBase.AreaType = Value
        End Set
    End Property

    ''' <summary>
    ''' The save version is the highest of the structure's own base version and each structure
    ''' member's version. A dynamic variable raises it to at least 130. For example, base 100 with
    ''' members at 110 and 120 gives 120, or 130 once the variable setting is dynamic.
    ''' </summary>
    Public Overrides ReadOnly Property VersionToSave() As Integer
        Get
            Dim lElement As QDbElement
            Dim lVersion As Integer
            VersionToSave = MyBase.VersionToSave
            For Each lElement In [Using]
                If TypeOf lElement Is IQDStructureMember Then
                    lVersion = lElement.VersionToSave
                    VersionToSave = Math.Max(VersionToSave, lVersion)
                End If
            Next
            If IsVariableDynamic() Then
                VersionToSave = Math.Max(VersionToSave, 130)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Default label picked from the current keyfigure status, which is itself rescanned from the
    ''' members.
    ''' </summary>
    Private ReadOnly Property TextDefault() As String
        Get
            If Me.IsKeyfigure Then
                Return QDgGlobal.TextPool("236", "Keyfigures")
            Else
                Return QDgGlobal.TextPool("157", "Structure")
            End If
        End Get
    End Property

    Public ReadOnly Property ZeroSuppressionDefault() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Looks the uid up in the global element registry first, so one uid maps to one structure
    ''' object. A new structure is built only when nothing is registered. If the uid belongs to
    ''' another element type, an exception carrying that uid is thrown instead.
    ''' </summary>
    Friend Shared Shadows Function Create(ByVal iUid As String) As QDbStructure
        Dim lElement As QDbElement

        lElement = QDgGlobal.Elements.item(iUid)
        If lElement Is Nothing Then
            Create = New QDbStructure(iUid)
        Else
            If TypeOf lElement Is QDbStructure Then
                Create = CType(lElement, QDbStructure)
            Else
                Throw New QDxElementException(String.Format("Element {0} ({1}) is of type {2}, requested type is {3}.", lElement.Text.Value, lElement.Uid, lElement.GetType.Name, "QDStrucutre")) With {.Uid = lElement.Uid}
            End If
        End If
    End Function

    ''' <summary>
    ''' Maps the requested structure kind to the selector code sent to ComponentGet: " " for Nil,
    ''' "0" for non-keyfigure, "1" for keyfigure, "R" for recent, and an empty string for any other
    ''' kind. The result is always a new collection, which stays empty when the server reports an
    ''' error.
    ''' </summary>
    Friend Shared Shadows Function Load(ByVal iInfoProvider As QDbInfoProvider, _
                                 ByVal iStructureType As QDeInfoObjectType) As QDcElement
        Dim lHash As Hashtable = Nothing
        Dim lNumRows As Integer
        Dim lStructures As QDcElement
        Dim lStructure As QDbElement
        Dim lSel As String
        Load = New QDcElement("QDbStructure::Load")

        Select Case iStructureType
            Case QDeInfoObjectType.Nil
                lSel = " "
            Case QDeInfoObjectType.StructuresNonKeyfigure
                lSel = "0"
            Case QDeInfoObjectType.StructuresKeyfigure
                lSel = "1"
            Case QDeInfoObjectType.StructuresRecent
                lSel = "R"
            Case Else
                lSel = ""
        End Select
        QDgDebug.WriteTime(QDgGlobal.DisplayClassAndMethod() & "- FunctionModule ComponentGet")

        Dim ApplicationException As com.sap.bi.et.Communication.BExRfcException = Nothing
        Try
            ' Fills lHash with the returned rows and lNumRows with the row count for this info
            ' provider's structures of the selected kind.
            communicationFactory.RZX0.rszxComponentGet(Nothing, Nothing, Nothing, _
                    True, ToAbap(QDeElementType.Structure), iInfoProvider.Name.Value, _
                    Nothing, lSel, Nothing, Nothing, lHash, lNumRows, "")
        Catch ex As com.sap.bi.et.Communication.BExRfcException
            ' The RFC exception is not rethrown. It is kept and passed, with the replaced row
            ' count, to GetServerError below, which decides whether any rows are processed.
            ApplicationException = ex
            lNumRows = 20000
        End Try

        ' Rows are turned into elements only when GetServerError returns True.
        If QDbMessageManager.GetServerError(lNumRows, ApplicationException) Then
            QDgDebug.WriteTime()

            ' The rows may yield elements of several types. Only structures are kept, and each is
            ' shown collapsed in the InfoProvider area.
            lStructures = CreateListElements(lHash)
            For Each lStructure In lStructures
                If TypeOf lStructure Is QDbStructure Then
                    Load.Add(lStructure)
                    lStructure.Expanded(QDeAreaType.InfoProvider) = False
                End If
            Next
            ' The temporary collection is disposed only after the kept structures have been copied
            ' into the result.
            lStructures.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Loads every structure kind by passing Nil, which sends the selector " ".
    ''' </summary>
    Public Shared Shadows Function Load(ByVal iInfoProvider As QDbInfoProvider) As QDcElement
        Load = Load(iInfoProvider, QDeInfoObjectType.Nil)
    End Function

    Friend Overrides Sub FromTable(ByVal isEltDir As com.sap.bi.et.Communication.RZX0.RSZ_X_ELTDIR, ByVal iElements As QDcElement)
        MyBase.FromTable(isEltDir, iElements)
        ' Remembers the map name as loaded, so CheckMapNameChanged can later compare the current
        ' MapName against it.
        mMapNameLoaded = isEltDir.MAPNAME
    End Sub

    Friend Overrides Sub FromTable(ByVal isEltXRef As com.sap.bi.et.Communication.RZX0.RSZ_X_ELTXREF, ByVal iElements As QDcElement)
        Dim lElement As QDbElement

        MyBase.FromTable(isEltXRef, iElements)
        ' After the base has processed the cross-reference row, the target element is looked up by
        ' its uid among the elements being loaded.
        lElement = iElements(isEltXRef.TELTUID)
        ' In case of Hotfix 1 - note 685340 elements could not be added from sheet
        ' to structure when the element was already added to the calculated key figure
        ' now only a second use in the sheet, but not in the structure is possible
        ' note 704199 corrects this behaviour
        If [Using].Contains(lElement) AndAlso lElement.IsRepaired AndAlso lElement.ErrorBag.Item("AddToStructure") Is Me Then
            ' The target is already a member and has been repaired with a pending "AddToStructure"
            ' entry pointing at this structure. The cross-reference shows the link now exists, so
            ' the entry is dropped.
            lElement.ErrorBag.Remove("AddToStructure")
        End If
    End Sub

    Protected Overrides Sub FromTable(ByVal isEltProp As com.sap.bi.et.Communication.RZX0.RSZ_X_ELTPROP, ByVal iElements As QDcElement)
        MyBase.FromTable(isEltProp, iElements)

        ' HRY_ACTIVE is only recorded here. The ELTPROP ToTable recomputes it from the members
        ' instead of reusing this value.
        mHierarchyActive = ToBoolean(isEltProp.HRY_ACTIVE)

        ' NOZERO is stored inverted: a set NOZERO flag means zero suppression is off.
        mZeroSuppression.Value = Not ToBoolean(isEltProp.NOZERO)

        ' Note 951219
        mWithVariable.AbapValue = isEltProp.HIENMFLAG
    End Sub


    ''' <summary>
    ''' Writes the property row. HRY_ACTIVE is set only when the base write succeeds, and only if
    ''' some structure member has child members. NOZERO and the variable fields are written whether
    ''' or not the base succeeds. The method returns the base result.
    ''' </summary>
    Protected Overrides Function ToTable(ByVal isEltProp As RZX0.RSZ_X_ELTPROP, ByVal iToTableInfo As QDbCopyInfo) As Boolean
        Dim lElement As QDbElement
        Dim lCharacteristicbasedStructureExists As Boolean

        ' Aggregation of formulas for characeristics without display members
        For Each lElement In [Using]
            If TypeOf lElement Is IQDStructureMember AndAlso CType(lElement, IQDStructureMember).ChildMembers.Count > 0 Then
                lCharacteristicbasedStructureExists = True
                Exit For
            End If
        Next
        ToTable = MyBase.ToTable(isEltProp, iToTableInfo)
        If ToTable Then
            isEltProp.HRY_ACTIVE = ToAbap(lCharacteristicbasedStructureExists)
        End If

        ' Variable settings: dynamic writes the WithVariable flag with HIENM "X", static writes
        ' the flag with the variable's name, and anything else clears both fields.
        isEltProp.NOZERO = ToAbap(Not mZeroSuppression.Value)
        ' note 951219 - variables
        If Me.IsVariableDynamic() Then
            isEltProp.HIENMFLAG = WithVariable.AbapValue
            isEltProp.HIENM = "X"
        ElseIf IsVariableStatic() Then
            isEltProp.HIENMFLAG = WithVariable.AbapValue
            isEltProp.HIENM = mWithVariable.Variable.Name.AbapValue
        Else
            isEltProp.HIENMFLAG = ""
            isEltProp.HIENM = ""
        End If

        ' The written flag can differ from WithVariable.Value. For example, value "3" with no
        ' variable assigned, or with the capability off, writes "". An attached debugger then
        ' stops here, while the row still goes out with the cleared fields.
        If isEltProp.HIENMFLAG <> Me.WithVariable.Value Then
            If Debugger.IsAttached Then
                Debugger.Break()
            End If
        End If
        ' END note 951219 - variables
    End Function

    ''' <summary>
    ''' Dynamic needs both the capability switch and WithVariable value "5". No variable object is
    ''' required.
    ''' </summary>
    Private Function IsVariableDynamic() As Boolean
        Return QDgCapabilities.IsStructureVariableDynamic AndAlso Me.WithVariable.Value = "5"
    End Function
    ''' <summary>
    ''' Static needs the capability switch, WithVariable value "3" and an assigned variable. The
    ''' variable check is what keeps the ELTPROP ToTable from reading the name of a missing
    ''' variable.
    ''' </summary>
    Private Function IsVariableStatic() As Boolean
        Return QDgCapabilities.IsStructureVariableStatic AndAlso Me.WithVariable.Value = "3" AndAlso Not Me.WithVariable.Variable Is Nothing
    End Function

    ''' <summary>
    ''' When the base write succeeds, COMPDIM marks the component as a keyfigure structure ("1") or
    ''' not ("0"), based on a fresh scan of the members.
    ''' </summary>
    Protected Overrides Function ToTable(ByVal isCompDir As com.sap.bi.et.Communication.RZX0.RSZ_X_COMPDIR, ByVal iToTableInfo As QDbCopyInfo) As Boolean
        ToTable = MyBase.ToTable(isCompDir, iToTableInfo)
        If ToTable Then
            If Me.IsKeyfigure Then
                isCompDir.COMPDIM = "1"
            Else
                isCompDir.COMPDIM = "0" 'RSZ_C_ELTDIR.TEX_COMPDIR_DIM_UNIT
            End If
        End If
    End Function

    Protected Overrides Function ToTable(ByVal isEltDir As com.sap.bi.et.Communication.RZX0.RSZ_X_ELTDIR, ByVal iToTableInfo As QDbCopyInfo) As Boolean
        ToTable = MyBase.ToTable(isEltDir, iToTableInfo)
        ' For a reusable structure, MAPNAME is set to its name whenever iToTableInfo reports False
        ' for it, even if the base write failed.
        If Not iToTableInfo(Me) Then
            If Reusable Then
                isEltDir.MAPNAME = Name.Value
            End If
        End If
        ' A keyfigure structure that was written successfully also gets the InfoObject
        ' default-hint flag with the fixed hint "1KYFNM".
        If ToTable Then
            If Me.IsKeyfigure Then  ' 945228
                isEltDir.DEFAULTHINTFLAG = ToAbap(QDeLowHighFlag.InfoObject)
                isEltDir.DEFAULTHINT = "1KYFNM"
            End If
        End If
    End Function

    Protected Overrides Sub DeleteListGet(ByVal iDeleteInfo As QDbDeleteInfo, ByVal cDeleteList As QDcElement)
        Dim lMember As QDbElement

        ' Flat deletes collect the structure and every direct member, each added with the True
        ' flag, without asking the base. Deep and other modes use the base rules.
        If iDeleteInfo.DeleteType = QDeMode.Flat OrElse _
                iDeleteInfo.DeleteType = QDeMode.FlatWithRoot Then
            cDeleteList.Add(Me, True)
            For Each lMember In Me.Using
                cDeleteList.Add(lMember, True)
            Next
        Else
            MyBase.DeleteListGet(iDeleteInfo, cDeleteList)
        End If
    End Sub


    Protected Overrides Sub DeleteIgnoreListGet(ByVal iDeleteInfo As QDbDeleteInfo, ByVal cIgnoreList As QDcElement)
        Dim lElement As QDbElement

        MyBase.DeleteIgnoreListGet(iDeleteInfo, cIgnoreList)
        ' Each sheet that uses this structure is put on the ignore list once, after whatever the
        ' base added. That way a sheet holding the structure is left out of the blocking
        ' where-used checks.
        For Each lElement In WhereUsed
            If TypeOf lElement Is QDbSheet Then
                If Not cIgnoreList.Contains(lElement) Then
                    cIgnoreList.Add(lElement)
                End If
            End If
        Next
    End Sub

    Protected Overrides Function DeleteCheckFailed(ByVal iElement As QDbElement, _
                                                   ByVal iDeleteInfo As QDbDeleteInfo, _
                                                   ByVal iDeleteList As QDcElement, _
                                                   ByVal iIgnoreList As QDcElement, _
                                                   ByRef cWhereUsed As QDcWhereUsedInfo _
                                   ) As Boolean
        Dim lHierarchySelections As QDcElement
        Dim lHierarchySelection As QDbElement

        ' For a deep delete of a reusable structure the result stays True and the base check is
        ' skipped.
        DeleteCheckFailed = True

        If iDeleteInfo.DeleteType = QDeMode.Deep AndAlso Reusable Then
            ' Standard format of reusable structures has to be taken
            ' into account for delete
            ' pay off part of note 808927 ?

            lHierarchySelections = UsingDeep()
            ' Each structure member found anywhere below this structure is taken off the delete
            ' list, so it is kept when the reusable structure is deleted deeply. Other deep
            ' descendants stay on the list.
            For Each lHierarchySelection In lHierarchySelections
                If TypeOf lHierarchySelection Is IQDStructureMember AndAlso iDeleteList.Contains(lHierarchySelection) Then
                    iDeleteList.Remove(lHierarchySelection)
                End If
            Next
        Else
            ' All other cases, including deep deletes of local structures, use the base check.
            DeleteCheckFailed = MyBase.DeleteCheckFailed(iElement, iDeleteInfo, iDeleteList, iIgnoreList, cWhereUsed)
        End If
    End Function


    Public Overrides Function Remove(ByVal iRemoveInfo As QDbDeleteInfo, Optional ByRef eWhereUsed As QDcWhereUsedInfo = Nothing) As Boolean
        Dim lElement As QDbElement = Nothing
        Dim lSheet As QDbSheet = Nothing
        Dim lIsRemoved As Boolean = False

        ' Priority entries of selection and formula members are cleared first. This happens before
        ' any check, so they are gone even if the removal below is refused.
        For Each lElement In Me.Using
            If TypeOf lElement Is QDbStructureMemberSelection Then
                CType(lElement, QDbStructureMemberSelection).RemovePriorityEntry()
            ElseIf TypeOf lElement Is QDbStructureMemberFormula Then
                CType(lElement, QDbStructureMemberFormula).RemovePriorityEntry()
            End If
        Next

        'detect if this structure is on sheet. In this case: remove all cells for structure members
        Dim lSheetFound As Boolean = True
        Dim lElements As New QDcElement("")
        ' lSheetFound starts as True, so a structure whose parent is not a sheet skips the cell
        ' check and goes straight to the base removal.
        If TypeOf Me.Parent Is QDbSheet Then
            lSheet = CType(Parent, QDbSheet)               'lSheet not equal nothing -> structure is on sheet
            For Each lElement In lSheet.CellsExternal.Using
                ' The first external cell that refuses deletion stops the scan and blocks the
                ' whole removal.
                lSheetFound = lSheetFound AndAlso lElement.DeleteAllowed(iRemoveInfo, lElements, eWhereUsed)
                If Not lSheetFound Then
                    Exit For
                End If
            Next
        End If
        If lSheetFound Then
            lIsRemoved = MyBase.Remove(iRemoveInfo, eWhereUsed)
        End If

        ' Cells are removed only after the structure itself was removed from a sheet.
        If lIsRemoved AndAlso lSheet IsNot Nothing Then    'remove the applies cells
            ' Item 0 is taken on each pass, which relies on each successful Remove shrinking the
            ' cell list. The loop ends at the first failed removal, so it does not keep retrying
            ' the same cell, and the method then returns False.
            While lSheet.CellsExternal.Using.Count > 0
                lElement = lSheet.CellsExternal.Using.Item(0)
                lIsRemoved = lIsRemoved AndAlso lElement.Remove(iRemoveInfo, eWhereUsed)
                If Not lIsRemoved Then
                    Exit While
                End If
            End While
        End If

        Return (lIsRemoved)
    End Function

    ''' <summary>
    ''' Supplies structure-specific texts for the object name and the two save commands. All other
    ''' description types come from the base.
    ''' </summary>
    Default Public Overrides ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
        Get
            Select Case iDescriptionType
                Case QDeDescriptionType.ObjectName
                    Return QDgGlobal.TextPool("157", "Structure")
                Case QDeDescriptionType.SaveCommandText
                    Return QDgGlobal.TextPool("119", "Save structure")
                Case QDeDescriptionType.SaveAsCommandText
                    Return QDgGlobal.TextPool("116", "Save structure as...")
                Case Else
                    Return MyBase.Description(iDescriptionType)
            End Select
        End Get
    End Property

    Public Overrides ReadOnly Property IconId() As Integer
        Get
            ' Reusable structures show the shared icon, local ones the local icon.
            If Me.Reusable Then
                Return com.sap.bi.et.QueryDesigner.QDgConstants.IconId.StructureShared
            Else
                Return com.sap.bi.et.QueryDesigner.QDgConstants.IconId.StructureLocal
            End If
        End Get
    End Property

    Public Overrides Function ToDisplayHeader(ByVal cView As QueryDesigner.IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        Dim lResult As QDeToDisplayResult
        Dim lParentArea As QDbAreaFilterState

        ' In the property selector opened from the sheet view, the structure header is hidden
        ' before any base processing.
        If iDisplayContext.AreaType = QDeAreaType.PropertySelector AndAlso iDisplayContext.ViewKeyExtension = QDeAreaType.Sheet.ToString Then
            Return QDeToDisplayResult.Suppress
        End If
        lResult = MyBase.ToDisplayHeader(cView, iDisplayContext)
        ' With sort-info filters enabled, a structure in the filter state shows without details if
        ' the parent filter area's sorted display resolves to true, and is hidden otherwise.
        ' Without a parent filter area, the base result stands.
        If QDgCapabilities.IsFilterWithSortInfo AndAlso iDisplayContext.AreaType = QDeAreaType.FilterState Then
            lParentArea = CType(ParentArea(QDeAreaType.FilterState), QDbAreaFilterState)
            If Not lParentArea Is Nothing Then
                If lParentArea.SortedDisplay.ValueResolved Then
                    lResult = QDeToDisplayResult.NoDetails
                Else
                    lResult = QDeToDisplayResult.Suppress
                End If
            End If
        End If
        Return lResult
    End Function

    Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext, ByRef cResult As QDeCommandAllowed)
        Dim lCommandAllowed As Boolean = False

        ' Each case passes its verdict to ToCommandAllowed. The base CommandAllowed then runs for
        ' every command, including those not listed here. "Cut" needs a rows/columns area, or the
        ' filter state when sort-info filters are enabled, and in both cases access above
        ' Selection.
        Select Case iCommand.Name
            Case "Cut"
                lCommandAllowed = QDgGlobal.AreaChecks.AreaIsRowsCols(iCommandContext.AreaType)
                ' region CR 551276
                If Not lCommandAllowed AndAlso QDgCapabilities.IsFilterWithSortInfo Then
                    lCommandAllowed = iCommandContext.AreaType = QDeAreaType.FilterState
                End If
                ' region CR 551276
                ' If a command is only conditional, an ACCESS_GRANTED_SELECTION must be set
                lCommandAllowed = lCommandAllowed AndAlso iCommand.CurrentQuery.AccessAchieved > QDeAccess.Selection
                ' The access test is joined with AndAlso, so a rows/columns area alone is not
                ' enough without sufficient query access.
                ToCommandAllowed(lCommandAllowed, cResult)
            Case "Copy"
                lCommandAllowed = QDgGlobal.AreaChecks.AreaIsInfoProvider(iCommandContext.AreaType)
                ToCommandAllowed(lCommandAllowed, cResult)
            Case "Paste", "PasteAsChild"
                ToCommandAllowed(True, cResult)
            Case "RemoveModelObject"
                lCommandAllowed = Not QDgGlobal.AreaChecks.AreaIsInfoProvider(iCommandContext.AreaType) _
                        AndAlso iCommand.CurrentQuery.AccessAchieved > QDeAccess.Selection
                ToCommandAllowed(lCommandAllowed, cResult)

                ' A second ToCommandAllowed call applies the formula-operands restriction on top
                ' of the area and access verdict from the first call.
                If iCommand.name = "RemoveModelObject" Then ' region CR 451676
                    ToCommandAllowed(iCommandContext.AreaType <> QDeAreaType.FormulaOperands, cResult)
                End If

            Case "Delete"
                ToCommandAllowed(QDgGlobal.AreaChecks.AreaIsInfoProvider(iCommandContext.AreaType), cResult)
            Case "NewStructure"
                ' New related commands may only be called if a query is set (lSheet is not nothing).
                If iCommand.CurrentQuery.Sheet IsNot Nothing Then
                    ' New structures are offered only while the sheet holds fewer than two
                    ' structures and access is above Selection. If the query has no sheet, this
                    ' case leaves cResult untouched.
                    lCommandAllowed = iCommand.CurrentQuery.Sheet.StructureCount < 2 AndAlso iCommand.CurrentQuery.AccessAchieved > QDeAccess.Selection   ' region CR 652123
                    ToCommandAllowed(lCommandAllowed, cResult)
                End If
            ' Saving in place needs a reusable structure, change permission, and no formula member
            ' with cells.
            Case "SaveElement"
                'Sichern nicht verfuegbar bei Strukturen, die Zellen enthalten
                ToCommandAllowed(Reusable AndAlso IsChangeGranted AndAlso Not WithCells, cResult)
            Case "SaveAsElement"
                ToCommandAllowed(CheckReusability(), cResult)
            ' Uses this element's own AccessAchieved, whereas the other cases read the current
            ' query's access level.
            Case "NewSelection", "NewFormula"
                ' region CR 652123
                ToCommandAllowed(AccessAchieved > QDeAccess.Selection, cResult)
            ' Only reusable structures can be dereferenced, and only with query access above
            ' Selection.
            Case "Dereference"
                lCommandAllowed = Reusable AndAlso iCommand.CurrentQuery.AccessAchieved > QDeAccess.Selection
                ToCommandAllowed(lCommandAllowed, cResult)
        End Select
        MyBase.CommandAllowed(iCommand, iCommandContext, cResult)
    End Sub


    Public Overrides Sub ContextMenu(ByVal iCommandContext As QDbCommandContext, ByRef cPopupMenu As QDePopupMenu)
        If QDgGlobal.AreaChecks.AreaIsRowsCols(iCommandContext.AreaType) Then
            ' In rows/columns areas the structure and rows/columns menu flags are added before the
            ' base adds its own entries.
            cPopupMenu = cPopupMenu Or QDePopupMenu.Structure Or QDePopupMenu.RowsColsArea
        End If
        MyBase.ContextMenu(iCommandContext, cPopupMenu)
    End Sub


    ''' <summary>
    ''' Decides where a dragged source may drop relative to this structure. The result stays Nil
    ''' unless a case sets it. The target area is looked up first because the rows, columns and
    ''' filter cases delegate to it.
    ''' </summary>
    Public Overrides Function PasteAllowed(ByVal cPasteInfo As QDbPasteInfo) As QDeRelativePositions
        Dim lCharacteristic As QDbCharacteristic = Nothing
        Dim lQuery As QDbQuery = Nothing
        Dim lValueAllowed As Boolean
        Dim lArea As QDbArea
        Dim lRelativePositions As QDeRelativePositions = QDeRelativePositions.Nil
        Dim lIsInverse As Boolean
        lArea = ParentArea(cPasteInfo.TargetAreaType)
        If cPasteInfo.SourceAvailable Then
            Select Case cPasteInfo.SourceAreaType
                Case QDeAreaType.InfoProvider, QDeAreaType.SelectionInfoProvider, QDeAreaType.SelectionInfoProviderKeyfigure
                    ' A value-type source from the info provider is allowed on the item by
                    ' default. For a cell-unique characteristic dropped on selection detail, only
                    ' a single source view passes: two views give False and the result stays Nil.
                    If cPasteInfo.SourceIsValueType Then
                        lCharacteristic = CType(cPasteInfo.Source, IQDValueType).DisplayCharacteristic(cPasteInfo.SourceView)
                        lValueAllowed = True
                        If cPasteInfo.TargetAreaType = QDeAreaType.SelectionDetail Then ' CR 557332
                            If lCharacteristic.SelectionMode = QDeSelectionMode.CellUnique Then
                                lValueAllowed = cPasteInfo.SourceViews.Count = 1
                            End If
                            ' "Keyfigureness" has to be ignored in case of quick selections  - Bug 554818
                        ElseIf cPasteInfo.SourceIsKeyfigure Then
                            ' For keyfigure sources outside selection detail, the drop is allowed
                            ' only when the query's filter is not itself a keyfigure filter.
                            lQuery = cPasteInfo.ApplicationData.Query
                            If Not lQuery Is Nothing Then
                                ' #722521 - Drop target should be displayed even if Keyfigure
                                lValueAllowed = Not lQuery.Filter.IsKeyfigure
                            End If
                        End If
                    End If
                    ' Characteristics from a selection info provider may go on the item. Dropping
                    ' one on the sheet gives above-and-below when the sheet accepts that
                    ' characteristic, and that result stands because lValueAllowed stays False.
                    If cPasteInfo.SourceIsCharacteristic Then
                        lCharacteristic = CType(cPasteInfo.Source, QDbCharacteristic)
                        If cPasteInfo.SourceAreaIsSelectionInfoProvider Then ' CR 557332
                            lValueAllowed = True
                        ElseIf cPasteInfo.TargetAreaIsSheet AndAlso cPasteInfo.ApplicationData.Query.Sheet.IsCharacteristicAllowed(lCharacteristic) Then ' Pull from characteristic tree to sheet
                            lRelativePositions = QDeRelativePositions.AboveAndBelow
                        End If
                    End If
                    ' OnItem needs both the value check above and the sheet's consent for this
                    ' characteristic in this structure. It then overrides an earlier
                    ' above-and-below result.
                    If lValueAllowed AndAlso cPasteInfo.ApplicationData.Query.Sheet.IsCharacteristicAllowed(lCharacteristic, Me) Then
                        lRelativePositions = QDeRelativePositions.OnItem
                        ' #9871208 - removed modification of value selection due to restrictions on reposition charcateristics #
                    End If
                Case QDeAreaType.Row, QDeAreaType.Column, QDeAreaType.Aggregated
                    If cPasteInfo.SourceIsStructureMember Then
                        ' Without access above Selection, structure members cannot be rearranged,
                        ' and the result stays Nil.
                        If AccessAchieved <= QDeAccess.Selection Then
                            ' region CR 652123
                            Exit Select
                        End If
                        If TypeOf cPasteInfo.Source Is IQDFormulaInverse Then
                            lIsInverse = CType(cPasteInfo.Source, IQDFormulaInverse).IsInverse
                        End If
                        ' Only the structure's own members may drop on it, and inverse formulas
                        ' never may. Members of another structure give Nil.
                        If Not lIsInverse AndAlso Me.Using.Contains(CType(cPasteInfo.Source, QDbElement)) Then
                            lRelativePositions = QDeRelativePositions.OnItem
                        End If
                    ElseIf Not lArea Is Nothing Then
                        ' Non-member sources are judged by the enclosing area. Any position it
                        ' allows becomes above-and-below, and its proposed target view is
                        ' discarded.
                        lRelativePositions = lArea.PasteAllowed(cPasteInfo)
                        cPasteInfo.NewTargetView = Nothing
                        If lRelativePositions <> QDeRelativePositions.Nil Then
                            lRelativePositions = QDeRelativePositions.AboveAndBelow
                        End If
                    End If
                Case QDeAreaType.FilterState
                    If Not lArea Is Nothing Then
                        ' Filter-state drops follow the same delegation. Without an enclosing area
                        ' the result stays Nil.
                        lRelativePositions = lArea.PasteAllowed(cPasteInfo)
                        cPasteInfo.NewTargetView = Nothing
                        If lRelativePositions <> QDeRelativePositions.Nil Then
                            lRelativePositions = QDeRelativePositions.AboveAndBelow
                        End If
                    End If
            End Select
        End If
        Return lRelativePositions
    End Function

    Public Overrides Function Paste(ByVal iPasteInfo As QDbPasteInfo, _
                                    ByVal iRelativePosition As QDeRelativePositions, _
                                    ByRef eUndoBuffer As QDbUndoRedoBuffer) As Boolean
        ' Pastes at position 0.
        Return Paste(0, iPasteInfo, iRelativePosition, eUndoBuffer)
    End Function

    ''' <summary>
    ''' Gathers pasteable members from each source view, hands everything else to the area's
    ''' DoAreaPaste, and then inserts the gathered members. The return value comes from the last
    ''' DoAreaPaste call, or from PasteEntries when members were inserted.
    ''' </summary>
    Public Overloads Function Paste(ByVal iPosition As Integer, _
                          ByVal iPasteInfo As QDbPasteInfo, _
                          ByVal iRelativePosition As QDeRelativePositions, _
                          ByRef eUndoBuffer As QDbUndoRedoBuffer) As Boolean
        Dim lSourceView As QDbViewNode
        Dim lModelObject As IQDDisplayable
        Dim lPaste As QDcElement = New QDcElement("QDbStructure::Paste")
        Dim lStructureMember As QDbElement = Nothing
        Dim lIsValueTypeProcessed As Boolean

        Dim lArea As QDbArea = ParentArea(iPasteInfo.TargetAreaType)

        Dim lIsCut As Boolean

        For Each lSourceView In iPasteInfo.SourceViews
            lModelObject = lSourceView.ModelObject
            If TypeOf lModelObject Is QDbElement Then
                lStructureMember = CType(lModelObject, QDbElement)
            End If
            Debug.Assert(Not lModelObject Is Nothing, QDgGlobal.DisplayClassAndMethod() & "- Missing ModelObject!", "")
            Select Case iPasteInfo.SourceAreaType
                ' Value types dragged from the info provider become new selection members built
                ' from their source view. Other info provider objects are handled by the area.
                Case QDeAreaType.InfoProvider
                    If TypeOf lModelObject Is IQDValueType Then
                        lPaste.Add(New QDbStructureMemberSelection(lSourceView))
                    Else
                        lIsValueTypeProcessed = lArea.DoAreaPaste(Me, iRelativePosition, iPasteInfo, eUndoBuffer)
                    End If
                Case QDeAreaType.Row, QDeAreaType.Column, QDeAreaType.Aggregated 'Format Selection Formula to Structure
                    If iPasteInfo.SourceIsStructureMember Then
                        ' Only the structure's own members are taken. A cut moves the member
                        ' itself and marks the paste as a move. A copy is a deep copy that gets a
                        ' new element number, so it differs from the original.
                        If [Using].Contains(lStructureMember) Then
                            If iPasteInfo.IsCut Then
                                lIsCut = True
                                lPaste.Add(lStructureMember)
                            Else
                                Dim lCopy As QDbElement = lStructureMember.Copy(QDeMode.Deep)
                                lCopy.GetElementNumber(True)
                                lPaste.Add(lCopy)
                            End If
                        End If
                    Else
                        lIsValueTypeProcessed = lArea.DoAreaPaste(Me, iRelativePosition, iPasteInfo, eUndoBuffer)
                    End If
                Case QDeAreaType.FilterState
                    lIsValueTypeProcessed = lArea.DoAreaPaste(Me, iRelativePosition, iPasteInfo, eUndoBuffer)
            End Select
        Next lSourceView

        ' Edit access is requested only when there is something to insert, because AndAlso skips
        ' RequestAccessLevel for an empty list.
        If lPaste.Count > 0 AndAlso RequestAccessLevel(QDeAccess.Edit) Then
            ' The undo state is recorded before PasteEntries changes the members, so undo returns
            ' to the pre-paste layout.
            ToUndo(eUndoBuffer, iPasteInfo.TargetContext)
            lIsValueTypeProcessed = PasteEntries(iPasteInfo, lPaste, iPosition, iRelativePosition, lIsCut, iPasteInfo.TargetAreaType)
            If lIsValueTypeProcessed Then
                Changed(False) = True
            End If
            ' The member order is rebuilt before listeners are notified, so they see the new
            ' order.
            UpdateUsingOrder() ' BugFix: Note 926095
            OnElementChanged(QDaChangeDetailEventArgs.UsingOnly)
        End If
        Return lIsValueTypeProcessed
    End Function

    ''' <summary>
    ''' Rebuilds the Using list from its root structure members. Each root lets ChildMembersDeep
    ''' append to lSortedUsing, while elements that are not structure members are added at their
    ''' place in the scan.
    ''' </summary>
    Public Sub UpdateUsingOrder()
        Dim lElement As QDbElement = Nothing
        Dim lStructureMember As IQDStructureMember = Nothing
        Dim lSortedUsing As QDcElement = New QDcElement(QDgGlobal.DisplayClassAndMethod())

        ' generates sorted using list sequence for root members 
        For Each lElement In [Using]
            If TypeOf lElement Is IQDStructureMember Then
                lStructureMember = CType(lElement, IQDStructureMember)
                ' Members that have a parent are skipped here because they arrive through their
                ' root's ChildMembersDeep call. For Using [B child of A, A, K not a member], only
                ' A's walk and then K are appended.
                If lStructureMember.ParentMember Is Nothing Then
                    lStructureMember.ChildMembersDeep(lSortedUsing)
                End If
            Else
                ' A reusable key figure is no structure member, but keeps its place among them.
                lSortedUsing.Add(lElement)
            End If
        Next

        ' update structure member using list
        For Each lElement In lSortedUsing
            ' Every collected element is removed first and then added back in lSortedUsing order.
            UsingRemove(lElement)
        Next
        For Each lElement In lSortedUsing
            UsingAdd(lElement)
        Next
    End Sub


    ''' <summary>
    ''' Text properties report this structure as their parent, and every other property reports the
    ''' shared placeholder instance.
    ''' </summary>
    Public Overridable Function PropertyParent(ByVal iProperty As QDpPropertyBase) As Object Implements IQDPropertyProvider.PropertyParent
        If TypeOf iProperty Is QDpText Then
            Return Me
        Else
            Return Empty
        End If
    End Function

    Public Overrides Sub DebugProtocol(ByVal cProtocol As IQDProtocolOutput)
        cProtocol.WriteLine(_Debug)
    End Sub


    Public Overrides Function ParentArea(Optional ByVal iAreaType As QDeAreaType = QDeAreaType.Nil) As QDbArea
        ' With no area type given, the search looks for the nearest rows/columns area, which the
        ' AreaType getter and ContextMenu rely on. A specific type is passed to the base
        ' unchanged.
        If iAreaType = QDeAreaType.Nil Then
            Return MyBase.ParentArea(AddressOf QDgGlobal.AreaChecks.AreaIsRowsCols)
        Else
            Return MyBase.ParentArea(iAreaType)
        End If
    End Function


#Region "Inherited Code for compatibilty to old model"

    'CC+ special SummarizedZero definition Flag |RSZ_C_ELTDIR.pos103 in COMMON-File
    ' New function for HOTFIX 3 Note 784256

    ''' <summary>
    ''' Checks if a structure contains an item which has the KYF, SZE or QVA, SZE iobjnm - For Query Backup
    ''' </summary>
    ''' <returns>bool: contains KYF, SZE or QUA, SZE info object</returns>
    Public Function Contains(ByVal iCharacteristic As QDbCharacteristic) As Boolean
        ' Returns True at the first selection member that contains the characteristic. Formula and
        ' other members are ignored. With no selection members, the result is False.
        For Each lElement As QDbElement In [Using]
            If TypeOf (lElement) Is QDbSelection Then
                Contains = DirectCast(lElement, QDbSelection).Contains(iCharacteristic)
                If Contains Then
                    Exit For
                End If
            End If
        Next
    End Function

    Public Function CheckStrMemVeryHidden() As Boolean
        ' Returns True for an empty structure or as soon as one member's Hidden value is not "X".
        ' It returns False only when every member is "X": members X, X give False, and X, Y give
        ' True.
        CheckStrMemVeryHidden = [Using].Count = 0
        For Each lStrElem As QDbElement In [Using]
            If lStrElem.Hidden.Value <> "X" Then
                CheckStrMemVeryHidden = True
                Exit For
            End If
        Next
    End Function

    Public Function CheckStrMemHidden() As Boolean
        ' Ranks each member's resolved Hidden value by its index here: "X" 0, "Y" 1, "" 2, and any
        ' other value -1. The highest rank wins.
        Dim lHiddenArr() As String = {"X", "Y", ""}
        Dim lFoundHidden As Integer = -1
        For Each lStrElem As QDbElement In [Using]
            If Array.IndexOf(lHiddenArr, lStrElem.Hidden.ValueResolved) > lFoundHidden Then
                lFoundHidden = Array.IndexOf(lHiddenArr, lStrElem.Hidden.ValueResolved)
            End If
        Next lStrElem
        ' True only when the highest rank is 1, so at least one member is "Y" and none is "". For
        ' example, X, Y gives True, while Y, "" gives False, and so does an empty structure (-1).
        Return lFoundHidden = 1
    End Function


    ''' <summary>
    ''' Checks if the new/old map name equals the initial loaded map name
    ''' necessary for Note 858556 - for info object changes via rename
    ''' </summary>
    ''' <returns>false if the latest mapname is equal the initial loaded one</returns>
    Public Function CheckMapNameChanged() As Boolean
        ' Returns True when no map name was loaded. Otherwise it returns True when the current
        ' MapName equals the loaded one and False when it differs.
        CheckMapNameChanged = True
        If mMapNameLoaded <> "" Then
            CheckMapNameChanged = (Me.MapName.Value = mMapNameLoaded)
        End If
    End Function

    ''' <summary>
    ''' Stays "" until an ELTDIR row has been loaded.
    ''' </summary>
    Private mMapNameLoaded As String = ""
    ''' <summary>
    ''' Filled from HIENMFLAG on load and written back with HIENM by the ELTPROP ToTable.
    ''' </summary>
    Protected mWithVariable As New QDpWithVariable(Me)
    'ENDE CC+


    ''' <summary>
    ''' Adds an element to the Structure's Using list.
    ''' </summary>
    ''' <param name="iElement">Element inserted.</param>
    Public Overrides Sub UsingAdd(ByVal iElement As QueryDesigner.QDbElement)
        MyBase.UsingAdd(iElement)
    End Sub


    Public Overrides Sub UsingRemove(ByVal iElement As QDbElement)
        MyBase.UsingRemove(iElement)
    End Sub


    ''' <summary>
    ''' Reusable only when no formula member has cells and WithSwitch(True) is False.
    ''' </summary>
    Public Function CheckReusability() As Boolean
        ' Note 1191632 Characteristic values in formula must stay local
        ' Note 1555791 Variables must stay local
        Return Not WithCells AndAlso Not WithSwitch(True)
    End Function


    Public ReadOnly Property WithCells() As Boolean
        Get
            Dim lMember As QDbElement = Nothing
            Dim lFormula As QDbStructureMemberFormula = Nothing
            WithCells = False
            ' Only formula members are checked, and the scan stops at the first one with cells.
            ' Without formula members the result is False.
            For Each lMember In [Using]
                If TypeOf lMember Is QDbStructureMemberFormula Then
                    lFormula = CType(lMember, QDbStructureMemberFormula)
                    WithCells = WithCells OrElse lFormula.WithCells
                    If WithCells Then
                        Exit For
                    End If
                End If
            Next
        End Get
    End Property


    Protected Overrides ReadOnly Property ReusableAllowed() As Boolean
        Get
            ' Structures always allow being made reusable.
            Return True
        End Get
    End Property

#End Region

End Class
