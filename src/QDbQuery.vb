' Represents one query definition and keeps its filter, sheet, exception area, condition area and
' variable order in step with the query's own using list. Create and Load build or fetch the
' instance from the global element registry. The FromTable overloads then fill properties and
' child areas from server table rows, and the ToTable overloads write them back when saving or
' copying. UsingAdd, UsingRemove and UsingIndexOf send each element type to the child area that
' owns it. The private mFilter and mSheet setters keep the filter and sheet registered with each
' other, and VersionToSave works out the lowest format version that can hold the features in use.
Imports com.sap.bi.et.Communication.RZX0
Imports com.sap.bi.et.Communication
Imports System.ComponentModel
Imports com.sap.bi.et.common.appl

''' <summary>
''' One query element whose state is split between its own property objects and the child areas it
''' owns. The filter and sheet are reached only through the mFilter and mSheet setters, so that the
''' base using list and the mutual registration stay consistent.
''' </summary>
Friend Class QDbQuery
    Inherits QDbElement

#Region "Declarations"
    ''' <summary>
    ''' The query's demo data, read by Save As (its DesignMode). Nothing loads demo data, so it
    ''' stays Nothing.
    ''' </summary>
    Public DemoData As Object
    ''' <summary>
    ''' Identifier received from the server; set on load from the COMPIC row and after a save, and
    ''' blanked in the written row when copying.
    ''' </summary>
    Private mGenUniId As String = ""
    ''' <summary>
    ''' Either a plain value or a variable; UsingRefreshGet adds it to the used elements when it
    ''' holds a QDbVariable.
    ''' </summary>
    Private mKeyDate As New QDpNamedObject(Me, "KeyDate")
    Private mShowStyles As New QDpBoolean(Me, "ShowStyles")
    Private mShowMultipleTexts As New QDpBoolean(Me, "ShowMultipleTexts")
    Private mShowFormats As New QDpBoolean(Me, "ShowFormats")
    Private mShowBorURL As New QDpBoolean(Me, "ShowBorURL")
    Private mShowDocumentLinksInfoProvider As New QDpBoolean(Me, "ShowDocumentLinksInfoProvider")
    Private mShowDocumentLinksMasterData As New QDpBoolean(Me, "ShowDocumentLinksMasterData")
    Private mShowDocumentLinksMetaData As New QDpBoolean(Me, "ShowDocumentLinksMetaData")
    ''' <summary>
    ''' ResultRows and ResultCols are both read from the single SUMPOSIT field, and they are written
    ''' back as one combined value through mResultCols.ToAbap(mResultRows).
    ''' </summary>
    Private mResultRows As New QDpResultRows(Me)
    Private mResultCols As New QDpResultCols(Me)
    ''' <summary>
    ''' ZeroSuppression and ZeroSuppressionUsage share the NOZERO field in the same way as the
    ''' result rows and columns.
    ''' </summary>
    Private mZeroSuppression As New QDpZeroSuppression(Me)
    Private mZeroSuppressionUsage As New QDpZeroSuppressionUsage(Me)
    Private mSignPresentation As New QDpSignPresentation(Me)
    Private mZeroPresentation As New QDpZeroPresentation(Me)
    Private mZeroString As New QDpText(Me, "ZeroString")
    Private mRfcSupport As New QDpBoolean(Me, "RfcSupport")
    ''' <summary>
    ''' Holds IsDefault when the stored flag is Constant, and a value or variable otherwise; AddNLS
    ''' follows the same rule.
    ''' </summary>
    Private mActualData As New QDpNamedObject(Me, "ActualData")
    Private mAddNLS As New QDpNamedObject(Me, "AddNLS")
    Private mEQSupport As New QDpBoolean(Me, "EQSupport")
    Private mODataSupport As New QDpBoolean(Me, "ODataSupport")
    Private mHanaView As New QDpString(Me, "OHanaView")
    Private mInputModeQuery As New QDpBoolean(Me, "InputModeQuery")
    ''' <summary>
    ''' Declared WithEvents so that ValueChangedHandler can create or remove inverse formulas
    ''' whenever this flag changes.
    ''' </summary>
    Private WithEvents mInputModeCalculationHint As New QDpBoolean(Me, "InputModeCalculationHint")
    ''' <summary>
    ''' Priority entries keyed by element Uid; PrioChanged and PrioExchanged_Handler look them up
    ''' that way.
    ''' </summary>
    Private mPriorities As New QDcPriority("QDbElement-Priorities")

    Private mIsFlatMode As Boolean
    ''' <summary>
    ''' Area listing the input-ready variables in their prompt order. It is owned by this query and
    ''' disposed and rebuilt whenever Init runs again.
    ''' </summary>
    Private mVariableOrder As QDbAreaQueryVariable
    ''' <summary>
    ''' Backing fields for the four child parts; assign them only through the mFilter, mSheet,
    ''' mExceptions and mConditions properties so the using list stays in step.
    ''' </summary>
    Private gFilter As QDbFilter
    Private gSheet As QDbSheet
    Private gExceptions As QDbArea
    Private gConditions As QDbArea

    ''' <summary>
    ''' Shared template instance returned by EmptyInstance and passed to LoadCheck. It is built
    ''' through the private parameterless constructor, so Init runs on it too.
    ''' </summary>
    Public Shared ReadOnly Empty As QDbQuery = New QDbQuery()


#End Region

#Region "Methods"

#Region "General"

    ''' <summary>
    ''' The Empty field initializer runs before this body, so Empty is already fully initialized
    ''' when its text, format and style flags are overridden and its access is limited to Display.
    ''' </summary>
    Shared Sub New()
        Empty.Text.Value = QDgGlobal.TextPool("ZZX", "<New query>")
        Empty.ShowFormats.Value = True
        Empty.ShowStyles.Value = True
        Empty.pAccessAllowed = QDeAccess.Display
    End Sub


    ''' <summary>
    ''' Used only for the shared Empty instance; every other instance comes from Create, which
    ''' passes a Uid.
    ''' </summary>
    Private Sub New()
        Init()
    End Sub


    Public Overrides Function EmptyInstance() As QDbElement
        Return Empty
    End Function


    ''' <summary>
    ''' Puts the query into its starting state: a report area with the empty info provider, fresh
    ''' exception, condition and variable-order areas, and a new filter and sheet under virtual
    ''' Uids. It also runs again on an existing instance when Create is called with iInit, which
    ''' resets all child parts.
    ''' </summary>
    Private Sub Init()
        AreaType = QDeAreaType.Report
        InfoProvider = QDbInfoProvider.Empty
        pElementType = QDeElementType.Query
        pElementSubType = QDeElementType.Query
        ' The required-tables value is cast straight from an integer into the QueryTableName
        ' enumeration.
        pRequiredTables = CType(393, Communication.IRZX0.QueryTableName)

        ' All child wiring below happens between RaiseUsingEventsForbid and RaiseUsingEventsAllow.
        RaiseUsingEventsForbid()

        mExceptions = New QDbArea(QDgGlobal.TextPool("013", "Exceptions"), _
         QDgConstants.IconId.Exceptions, QDeAreaType.Exception)
        mConditions = New QDbArea(QDgGlobal.TextPool("008", "Conditions"), _
         QDgConstants.IconId.Conditions, QDeAreaType.Condition)
        ' When Init runs again through Create, the old variable order is disposed, so it no
        ' longer stands in its variables' where-used lists.
        If mVariableOrder IsNot Nothing Then mVariableOrder.Dispose()
        mVariableOrder = New QDbAreaQueryVariable( _
           QDgGlobal.TextPool("274", "Variable order"), _
           QDgConstants.IconId.Variable, QDeAreaType.QueryVariable, Me)

        ' The names have to be set before the areas go through UsingAdd, because the override
        ' recognizes the exception and condition areas by these exact names.
        mExceptions.Name.Value = "1EXCEPTION"
        mConditions.Name.Value = "1CONDITION"
        mVariableOrder.Name.Value = "VARIABLES"

        ' The filter is assigned while the sheet may still be Nothing, so the cross-registration
        ' of the two happens in the mSheet setter on the next line.
        mFilter = QDbFilter.Create(QDgGlobal.NewVirtualUid)
        mSheet = QDbSheet.Create(QDgGlobal.NewVirtualUid)

        'no moving allowed!!!!
        'do not change, especially not for caching issue (B4H-3216)
        UsingAdd(mFilter)
        UsingAdd(mSheet)
        UsingAdd(mExceptions)
        UsingAdd(mConditions)

        ' The property objects are switched on before Changed and Reusable are set, so a fresh
        ' query starts out marked as changed and reusable.
        ShowStyles.Value = True
        ShowMultipleTexts.Value = True
        Changed = True
        Reusable = True

        ' LastChanged is given the same change-data object as Created, so a new query reports no
        ' change after creation.
        Created = QDsChangeData.Create
        LastChanged = Created

        RaiseUsingEventsAllow()
        pParseTextForVariables = True

        'without InitializedClear following prop page set are incorrect: booleane will be always false
        QDuPropPageBase.PropPageInitializedClear()
    End Sub


    ''' <summary>
    ''' Passes the Uid to the base element before Init builds the child parts.
    ''' </summary>
    Private Sub New(ByVal iUid As String)
        MyBase.New(iUid)
        Init()
    End Sub


    ''' <summary>
    ''' Returns the registered element for iUid, or builds a new query when none exists. If the
    ''' registry holds an element of another type it throws QDxElementException with that element's
    ''' text, Uid and type name. With iInit set, even a reused instance is passed through Init,
    ''' which replaces its filter, sheet and areas.
    ''' </summary>
    Friend Shared Function Create(ByVal iUid As String, ByVal iInit As Boolean) As QDbQuery
        Dim result As QDbElement
        result = QDgGlobal.Elements(iUid)
        If result Is Nothing Then
            result = New QDbQuery(iUid)
        Else
            If Not TypeOf result Is QDbQuery Then
                Throw New QDxElementException( _
                  String.Format("Element {0} ({1}) is of type {2}, requested type is {3}.", _
                         result.Text.Value, result.Uid, result.GetType.Name, NameOf(QDbQuery))) _
                With {.Uid = result.Uid}
            End If
        End If

        If iInit Then DirectCast(result, QDbQuery).Init()

        Return DirectCast(result, QDbQuery)
    End Function


    ''' <summary>
    ''' When the calculation hint changes outside initialization, each non-private invertible
    ''' formula reachable from the sheet gets an inverse formula (hint on) or has its inverse
    ''' removed (hint off).
    ''' </summary>
    Private Sub ValueChangedHandler(ByVal source As Object, ByVal e As QDaEventArgs) Handles mInputModeCalculationHint.ValueChanged
        If Not Initializing Then
            Dim els As QDcElement = gSheet.UsingDeep
            For Each el As QDbElement In els
                Dim formula As QDbFormula = TryCast(el, QDbFormula)
                If formula IsNot Nothing Then
                    If Not formula.IsPrivate AndAlso formula.IsInvertable Then
                        If mInputModeCalculationHint.Value Then
                            formula.CreateInverseFormula(QDeAreaType.Nil)
                        Else
                            formula.RemoveInverseFormulaV2()
                        End If
                    End If
                End If
            Next
        End If
    End Sub

#End Region

#Region "Load"


    ''' <summary>
    ''' Loads a query by name, component Uid or GenUniId through the base loader and keeps the
    ''' result only if LoadCheck accepts it against Empty. On success it asks for Display access
    ''' when B4HanaMode is Ignore and Edit access otherwise. It then rebuilds the variable order and
    ''' clears Changed so the refresh does not leave the loaded query marked as changed. Returns
    ''' Nothing when the load fails.
    ''' </summary>
    Public Shared Function Load(Optional ByVal iName As String = "", Optional ByVal iCompUid As String = "", _
                 Optional ByVal iGenUniId As String = "") As QDbQuery
        Dim result As QDbQuery = Nothing

        Dim res As QDbElement = QDbElement.Load(QDeElementType.Query, iName, iCompUid, iGenUniId)
        If LoadCheck(res, Empty) Then
            result = DirectCast(res, QDbQuery)
        End If

        If Not result Is Nothing Then
            Dim access As QDeAccess = CType(IIf(QDgCapabilities.B4HanaMode = BExSAPConnection.B4HanaModeValues.Ignore, QDeAccess.Display, QDeAccess.Edit), QDeAccess)
            result.RequestAccessLevel(access)

            result.VariableOrder.UsingRefresh()

            result.Changed = False
        End If


        Return result
    End Function


    ''' <summary>
    ''' Routes one cross-reference row by its layout type. Row, column and aggregated rows go to
    ''' both filter and sheet, filter-space rows only to the filter, and normal-cell rows only to
    ''' the sheet. Flat rows are skipped here. Any other layout falls through to the base.
    ''' </summary>
    Friend Overrides Sub FromTable(ByVal isEltXRef As Communication.RZX0.RSZ_X_ELTXREF, _
      ByVal iElements As QDcElement)
        Dim el As QDbElement = iElements(isEltXRef.TELTUID)
        Select Case QDgEnum.ToAreaType(isEltXRef.LAYTP)
            Case QDeAreaType.Row, QDeAreaType.Column, QDeAreaType.Aggregated
                mFilter.FromTable(isEltXRef, iElements)
                mSheet.FromTable(isEltXRef, iElements)
            Case QDeAreaType.FilterSpace
                mFilter.FromTable(isEltXRef, iElements)
            Case QDeAreaType.CellNormal
                mSheet.FromTable(isEltXRef, iElements)
            ' A variable row enters the variable order only when the referenced element is an
            ' input-ready variable. QueryVariable rows are also handed to the base so the query
            ' records the variable itself.
            Case QDeAreaType.Variable, QDeAreaType.QueryVariable

                If TypeOf el Is QDbVariable AndAlso _
                   DirectCast(el, QDbVariable).VarInput.Value Then
                    mVariableOrder.FromTable(isEltXRef, iElements)
                End If
                If QDgEnum.ToAreaType(isEltXRef.LAYTP) = QDeAreaType.QueryVariable Then
                    MyBase.FromTable(isEltXRef, iElements)
                End If

            Case QDeAreaType.Flat
                'QDbSheet does the handling
            Case Else
                MyBase.FromTable(isEltXRef, iElements)
        End Select
    End Sub


    Protected Overrides Sub FromTable(ByVal isCompIc As Communication.RZX0.RSZ_X_COMPIC, _
        ByVal iElements As QDcElement)
        MyBase.FromTable(isCompIc, iElements)

        ' The info provider is created from the INFOCUBE column, replacing the empty provider that
        ' Init set.
        InfoProvider = QDbInfoProvider.Create(isCompIc.INFOCUBE, True)
        GenUniId = isCompIc.GENUNIID

    End Sub


    Protected Overrides Sub FromTable(ByVal isEltProp As Communication.RZX0.RSZ_X_ELTPROP, _
         ByVal iElements As QDcElement)
        MyBase.FromTable(isEltProp, iElements)

        KeyDate.Value = QDgGlobal.CreateValue(isEltProp.KEYDATEFLAG, isEltProp.KEYDATE, _
            QDmMetaBase.MetaDate)
        ' The first structure is read from HIENM only for content stored with a version below 100
        ' and only when the field is not empty.
        If VersionLoaded < 100 AndAlso isEltProp.HIENM <> "" Then _
          FirstStructure = CType(QDgGlobal.CreateValue(isEltProp.HIENMFLAG, isEltProp.HIENM, _
             iElements), QDbStructure)


        ' NOMULTTXT and the other flags are copied through QDgEnum.ToBoolean; only NOSTYLES is
        ' inverted to give ShowStyles.
        ShowMultipleTexts.Value = QDgEnum.ToBoolean(isEltProp.NOMULTTXT)
        ShowFormats.Value = QDgEnum.ToBoolean(isEltProp.SHOWFORMATS)
        ShowStyles.Value = Not QDgEnum.ToBoolean(isEltProp.NOSTYLES)
        ShowBorURL.Value = QDgEnum.ToBoolean(isEltProp.BORURL)
        ' Document-link flags come from one coded DOKUURL field; see FromShowDocumentLinks for the
        ' codes.
        FromShowDocumentLinks(isEltProp.DOKUURL)

        ResultCols.AbapValue = isEltProp.SUMPOSIT
        ResultRows.AbapValue = isEltProp.SUMPOSIT

        ZeroSuppression.AbapValue = isEltProp.NOZERO
        ZeroSuppressionUsage.AbapValue = isEltProp.NOZERO

        SignPresentation.AbapValue = isEltProp.SIGNPRSNT
        ZeroPresentation.AbapValue = isEltProp.ZEROPRSNT
        ZeroString.Value = isEltProp.ZEROSTRING

        RfcSupport.AbapValue = isEltProp.RFCSUPPORT
        ' EQSUPPORT and ODATASUPPORT are read only when the matching capability is present;
        ' otherwise the flag is forced to False whatever the row holds.
        If QDgCapabilities.WithEasyQuery Then
            EQSupport.AbapValue = isEltProp.EQSUPPORT
        Else
            EQSupport.Value = False
        End If

        If QDgCapabilities.WithODATA Then
            ODataSupport.AbapValue = isEltProp.ODATASUPPORT
        Else
            ODataSupport.Value = False
        End If
        ' HanaView keeps its current value when the row carries Nothing for HANASUPPORT.
        If isEltProp.HANASUPPORT IsNot Nothing Then
            'changes and follow ups for V4 since S2010SP5
            HanaView.AbapValue = isEltProp.HANASUPPORT
        End If
        IsFlatMode = QDgEnum.ToBoolean(isEltProp.FLAT_LIST)

        ' A Constant flag means no explicit value was stored, so the property is set to its
        ' default instead of creating a value from the row.
        If QDgEnum.ToLowHighFlag(isEltProp.ACTUALDATAFLAG) = QDeLowHighFlag.Constant Then
            ActualData.IsDefault = True
        Else
            ActualData.Value = QDgGlobal.CreateValue(isEltProp.ACTUALDATAFLAG, _
                isEltProp.ACTUALDATA, QDmMetaBase.MetaActualData)
        End If

        If QDgEnum.ToLowHighFlag(isEltProp.ADDNLSFLAG) = QDeLowHighFlag.Constant Then
            AddNLS.IsDefault = True
        Else
            AddNLS.Value = QDgGlobal.CreateValue(isEltProp.ADDNLSFLAG, _
                isEltProp.ADDNLS, QDmMetaBase.MetaAddNLS)
        End If

        ' Only the code "U" turns the input-mode flag on; any other value, including blank, turns
        ' it off.
        Select Case isEltProp.INPUT_MODE
            Case "U"
                InputModeQuery.Value = True
            Case Else
                InputModeQuery.Value = False
        End Select


        ' Rows and columns read their own settings from the same property row after the
        ' query-level fields.
        Sheet.Rows.FromTable(isEltProp)
        Sheet.Columns.FromTable(isEltProp)

    End Sub


    ''' <summary>
    ''' Builds a priority entry for the referenced element and adds it only if an equal entry is not
    ''' already present, so repeated rows do not create duplicates. A row for an unknown element is
    ''' logged through Log.Debug.Fail and skipped.
    ''' </summary>
    Friend Overrides Sub FromTable(ByVal isEltPrio As Communication.RZX0.RSZ_X_ELTPRIO, _
        ByVal iElements As QDcElement)
        Dim element As QDbElement = Nothing
        ElementLookup(isEltPrio.ELTUID, element, iElements)
        If element IsNot Nothing Then
            Dim item As New QDbPriority(Me, element)
            item.FromTable(isEltPrio, iElements)
            If Not mPriorities.Contains(item) Then
                mPriorities.Add(item, False)
            End If
        Else
            Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod & " prio entry element " & isEltPrio.ELTUID & " does not exist")
        End If
    End Sub


    ''' <summary>
    ''' Adds the second-table data to each existing priority whose element is the referenced one.
    ''' Rows for unknown elements, or elements without a priority entry, are skipped silently.
    ''' </summary>
    Friend Overrides Sub FromTable(ByVal isEltPrio_2 As Communication.RZX0.RSZ_X_ELTPRIO_2, ByVal iElements As QDcElement)
        Dim element As QDbElement = Nothing
        ElementLookup(isEltPrio_2.ELTUID, element, iElements)
        If element IsNot Nothing Then
            For Each lPriority As QDbPriority In mPriorities
                If lPriority.Element Is element Then
                    lPriority.FromTable(isEltPrio_2, iElements)
                End If
            Next
        End If
    End Sub


    ''' <summary>
    ''' Turns the 1-based FLAT_POSN into a 0-based position in the sheet's flat area; for example
    ''' FLAT_POSN 3 puts the element at index 2. Zero or negative positions leave the element where
    ''' it is.
    ''' </summary>
    Friend Overrides Sub FromTableFlatPosn(ByVal isEltXRef As Communication.RZX0.RSZ_X_ELTXREF, _
        ByVal iElements As QDcElement)
        'ON query level there is no exact order at the FLATMODE
        Dim element As QDbElement = Nothing
        Dim flat As Integer = CInt(isEltXRef.FLAT_POSN)
        If flat > 0 Then
            ElementLookup(isEltXRef.TELTUID, element, iElements)
            Sheet.Flat.UsingIndexOf(element) = Math.Max(0, flat - 1)
        End If
    End Sub


#End Region

#Region "Save"


    ''' <summary>
    ''' Saves with the given role and node and Nothing for the third argument of the full Save
    ''' overload.
    ''' </summary>
    Public Overloads Function Save(Optional ByVal iRole As String = Nothing, Optional ByVal iNode As String = "0000000000") As Boolean
        Return Save(iRole, iNode, Nothing)
    End Function

    ''' <summary>
    ''' After the base post-processing, the identifier assigned by the server is kept so later saves
    ''' and ToTable(COMPIC) write it back.
    ''' </summary>
    Protected Overrides Sub SavePostProcess(ByVal iGenUniId As String, ByVal itUidServer As RSZ_X_UID_SERVERTable)
        MyBase.SavePostProcess(iGenUniId, itUidServer)
        GenUniId = iGenUniId
    End Sub


    ''' <summary>
    ''' Cross-reference rows for the variable order are appended only when the base rows were
    ''' written successfully; otherwise False is returned and the order is not written.
    ''' </summary>
    Protected Overrides Function ToTable(ByVal itEltXRef As Communication.RZX0.RSZ_X_ELTXREFTable, _
        ByVal iToTableInfo As QDbCopyInfo) As Boolean
        If MyBase.ToTable(itEltXRef, iToTableInfo) Then
            Return VariableOrder.ToTable(Me, 0, itEltXRef, iToTableInfo)
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' COMPDIM is filled after the base call so it always reflects the sheet's current structure
    ''' count.
    ''' </summary>
    Protected Overrides Function ToTable(ByVal isCompDir As Communication.RZX0.RSZ_X_COMPDIR, _
        ByVal iToTableInfo As QDbCopyInfo) As Boolean
        Dim result As Boolean = MyBase.ToTable(isCompDir, iToTableInfo)
        isCompDir.COMPDIM = QDgEnum.ToAbap(Sheet.StructureCount)
        Return result
    End Function


    ''' <summary>
    ''' In copy mode GENUNIID is left blank so the copy does not carry the source query's
    ''' identifier. The return value is Reusable, not the base result.
    ''' </summary>
    Protected Overrides Function ToTable(ByVal isCompIc As Communication.RZX0.RSZ_X_COMPIC, _
        ByVal iToTableInfo As QDbCopyInfo) As Boolean
        MyBase.ToTable(isCompIc, iToTableInfo)
        If iToTableInfo.IsCopyMode Then
            isCompIc.GENUNIID = ""
        Else
            isCompIc.GENUNIID = GenUniId
        End If
        Return Reusable
    End Function


    ''' <summary>
    ''' Writes the query-level fields into the property row, mirroring the reads in FromTable:
    ''' ShowStyles is inverted into NOSTYLES, the document-link flags are packed into DOKUURL, and
    ''' ResultCols/ResultRows and ZeroSuppression/ZeroSuppressionUsage are each packed into one
    ''' field.
    ''' </summary>
    Protected Overrides Function ToTable(ByVal isEltProp As Communication.RZX0.RSZ_X_ELTPROP, _
        ByVal iToTableInfo As QDbCopyInfo) As Boolean
        MyBase.ToTable(isEltProp, iToTableInfo)
        isEltProp.KEYDATE = QDgGlobal.GetValue(mKeyDate.Value, iToTableInfo)
        isEltProp.KEYDATEFLAG = QDgEnum.ToAbap(QDgGlobal.GetValueFlag(mKeyDate.Value))

        isEltProp.NOMULTTXT = QDgEnum.ToAbap(mShowMultipleTexts.Value)
        isEltProp.SHOWFORMATS = QDgEnum.ToAbap(mShowFormats.Value)
        isEltProp.NOSTYLES = QDgEnum.ToAbap(Not mShowStyles.Value)
        isEltProp.BORURL = QDgEnum.ToAbap(mShowBorURL.Value)
        isEltProp.DOKUURL = ToShowDocumentLinks()

        isEltProp.SIGNPRSNT = SignPresentation.AbapValue
        isEltProp.ZEROPRSNT = mZeroPresentation.AbapValue
        isEltProp.ZEROSTRING = mZeroString.Value
        isEltProp.SUMPOSIT = mResultCols.ToAbap(mResultRows)
        isEltProp.NOZERO = mZeroSuppression.ToAbap(mZeroSuppressionUsage)

        isEltProp.RFCSUPPORT = QDgEnum.ToAbap(mRfcSupport.Value)
        isEltProp.EQSUPPORT = QDgEnum.ToAbap(mEQSupport.Value)
        isEltProp.ODATASUPPORT = QDgEnum.ToAbap(mODataSupport.Value)
        isEltProp.HANASUPPORT = mHanaView.Value
        isEltProp.FLAT_LIST = QDgEnum.ToAbap(mIsFlatMode)

        ' A default ActualData is written as the literal "DEFAULT" with a Constant flag, which
        ' FromTable reads back as IsDefault; AddNLS follows the same pattern below.
        If ActualData.IsDefault Then
            isEltProp.ACTUALDATA = "DEFAULT"
            isEltProp.ACTUALDATAFLAG = QDgEnum.ToAbap(QDeLowHighFlag.Constant)
        Else
            isEltProp.ACTUALDATA = QDgGlobal.GetValue(mActualData.Value, iToTableInfo)
            isEltProp.ACTUALDATAFLAG = QDgEnum.ToAbap(QDgGlobal.GetValueFlag(mActualData.Value))
        End If

        If AddNLS.IsDefault Then
            isEltProp.ADDNLS = "DEFAULT"
            isEltProp.ADDNLSFLAG = QDgEnum.ToAbap(QDeLowHighFlag.Constant)
        Else
            isEltProp.ADDNLS = QDgGlobal.GetValue(mAddNLS.Value, iToTableInfo)
            isEltProp.ADDNLSFLAG = QDgEnum.ToAbap(QDgGlobal.GetValueFlag(mAddNLS.Value))
        End If
        ' HIENM is written only for pre-Apollo back ends or when copying, matching the read side,
        ' which uses it only for content below version 100.
        If QDgCapabilities.IsPreApollo OrElse iToTableInfo.IsCopyMode Then
            isEltProp.HIENM = QDgGlobal.GetValue(FirstStructure, iToTableInfo)
            isEltProp.HIENMFLAG = QDgEnum.ToAbap(QDgGlobal.GetValueFlag(FirstStructure))
        End If

        ' An input-mode flag left at its default takes the value computed from the structures and
        ' cells just before it is written.
        If mInputModeQuery.IsDefault Then
            mInputModeQuery.Value = IsPlanningQuery()
        End If

        ' INPUT_MODE is "U" only when the flag is set and the query really has input-ready
        ' members. When the flag is set but no member is input-ready, the flag is reset to False.
        If mInputModeQuery.Value Then
            If IsPlanningQuery() Then
                isEltProp.INPUT_MODE = "U"
            Else
                mInputModeQuery.Value = False

            End If
        Else
            isEltProp.INPUT_MODE = "N"
        End If

        ' Columns and rows add their own fields to the same row after the query-level fields.
        Sheet.Columns.ToTable(isEltProp)
        Sheet.Rows.ToTable(isEltProp)

        Return True

    End Function


    ''' <summary>
    ''' Writes one row for each priority, stamped with this query's Uid as the copy info resolves
    ''' it; priorities whose ToTable returns False are left out.
    ''' </summary>
    Protected Overrides Function ToTable(ByVal itEltPrio As Communication.RZX0.RSZ_X_ELTPRIOTable, _
        ByVal iToTableInfo As QDbCopyInfo) As Boolean
        MyBase.ToTable(itEltPrio, iToTableInfo)
        Dim res As Boolean
        For Each lPriority As QDbPriority In mPriorities
            Dim tItem As New RSZ_X_ELTPRIO
            tItem.COMPUID = UidGet(iToTableInfo)
            If lPriority.ToTable(tItem, iToTableInfo) Then
                itEltPrio.Add(tItem)
            End If
        Next
        Return res
    End Function


    ''' <summary>
    ''' Second priority table: the same per-priority stamping and filtering as the first table.
    ''' </summary>
    Protected Overrides Function ToTable(ByVal itEltPrio_2 As Communication.RZX0.RSZ_X_ELTPRIO_2Table, _
        ByVal iToTableInfo As QDbCopyInfo) As Boolean
        MyBase.ToTable(itEltPrio_2, iToTableInfo)
        Dim res As Boolean
        For Each lPriority As QDbPriority In mPriorities
            Dim tItem As New RSZ_X_ELTPRIO_2
            tItem.COMPUID = UidGet(iToTableInfo)
            If lPriority.ToTable(tItem, iToTableInfo) Then
                itEltPrio_2.Add(tItem)
            End If
        Next
        Return res
    End Function


    ''' <summary>
    ''' Besides the base elements, the variables held by KeyDate, ActualData and AddNLS are added to
    ''' the new using list. The first used variable whose VariableType is "1" is put in the old
    ''' list, and the scan stops there.
    ''' </summary>
    Protected Overrides Sub UsingRefreshGet(ByVal eElementsOld As QDcElement, _
        ByVal eElementsNew As QDcElement)
        MyBase.UsingRefreshGet(eElementsOld, eElementsNew)

        If TypeOf KeyDate.Value Is QDbVariable Then _
           eElementsNew.Add(CType(KeyDate.Value, QDbElement), False)

        If TypeOf ActualData.Value Is QDbVariable Then _
           eElementsNew.Add(CType(ActualData.Value, QDbElement), False)

        If TypeOf AddNLS.Value Is QDbVariable Then _
           eElementsNew.Add(CType(AddNLS.Value, QDbElement), False)

        For Each el As QDbElement In [Using]
            If TypeOf el Is QDbVariable AndAlso _
               DirectCast(el, QDbVariable).VariableType.Value = "1" Then
                eElementsOld.Add(el, False)
                Exit For
            End If
        Next
    End Sub


#End Region

#Region "Using"


    ''' <summary>
    ''' Routes an added element to its owner. Input-ready variables go into the variable order and
    ''' all variables go into the base list. Conditions, exceptions and cells go to their areas. A
    ''' sheet, a filter or an area named "1EXCEPTION" or "1CONDITION" replaces the current one
    ''' through its setter. Any other area is not stored.
    ''' </summary>
    Public Overrides Sub UsingAdd(ByVal iElement As QDbElement)
        If TypeOf iElement Is QDbVariable Then
            If DirectCast(iElement, QDbVariable).VarInput.Value Then _
            mVariableOrder.UsingAdd(iElement)
            MyBase.UsingAdd(iElement)
        ElseIf TypeOf iElement Is QDbCondition Then
            mConditions.UsingAdd(iElement)
        ElseIf TypeOf iElement Is QDbException Then
            mExceptions.UsingAdd(iElement)
        ElseIf TypeOf iElement Is IQDCell Then
            Sheet.Cells.UsingAdd(iElement)
        ElseIf TypeOf iElement Is QDbSheet Then
            mSheet = DirectCast(iElement, QDbSheet)
        ElseIf TypeOf iElement Is QDbFilter Then
            mFilter = DirectCast(iElement, QDbFilter)
        ElseIf TypeOf iElement Is QDbArea Then
            If iElement.Name.Value = "1EXCEPTION" Then
                mExceptions = DirectCast(iElement, QDbArea)
            ElseIf iElement.Name.Value = "1CONDITION" Then
                mConditions = DirectCast(iElement, QDbArea)
            End If
        Else
            MyBase.UsingAdd(iElement)
        End If
    End Sub


    ''' <summary>
    ''' Variables are removed from both the variable order and the base list, whether or not they
    ''' are input-ready. Drilldowns are removed through the filter. Sheet, filter and areas fall
    ''' through to the base.
    ''' </summary>
    Public Overrides Sub UsingRemove(ByVal iElement As QDbElement)
        If TypeOf iElement Is QDbVariable Then
            mVariableOrder.UsingRemove(iElement)
            MyBase.UsingRemove(iElement)
        ElseIf TypeOf iElement Is QDbCondition Then
            mConditions.UsingRemove(iElement)
        ElseIf TypeOf iElement Is QDbException Then
            mExceptions.UsingRemove(iElement)
        ElseIf TypeOf iElement Is IQDCell Then
            Sheet.Cells.UsingRemove(iElement)
        ElseIf TypeOf iElement Is QDbDrilldown Then
            Filter.UsingRemove(iElement)
            ' Query only can handle drilldown elements via filter, but not directly
        Else
            MyBase.UsingRemove(iElement)
        End If
    End Sub


    ''' <summary>
    ''' The index of a variable, condition, exception or cell is its position inside the owning area
    ''' rather than in the query's own list; setting the index moves the element only within that
    ''' area.
    ''' </summary>
    Default Public Overrides Property UsingIndexOf(ByVal iElement _
      As QDbElement) As Integer
        Get
            If TypeOf iElement Is QDbVariable Then
                Return mVariableOrder.UsingIndexOf(iElement)
            ElseIf TypeOf iElement Is QDbCondition Then
                Return mConditions.UsingIndexOf(iElement)
            ElseIf TypeOf iElement Is QDbException Then
                Return mExceptions.UsingIndexOf(iElement)
            ElseIf TypeOf iElement Is IQDCell Then
                Return Sheet.Cells.UsingIndexOf(iElement)
            Else
                Return MyBase.UsingIndexOf(iElement)
            End If
        End Get
        Set(ByVal Value As Integer)
            If TypeOf iElement Is QDbVariable Then
                mVariableOrder.UsingIndexOf(iElement) = Value
            ElseIf TypeOf iElement Is QDbCondition Then
                mConditions.UsingIndexOf(iElement) = Value
            ElseIf TypeOf iElement Is QDbException Then
                mExceptions.UsingIndexOf(iElement) = Value
            ElseIf TypeOf iElement Is IQDCell Then
                Sheet.Cells.UsingIndexOf(iElement) = Value
            Else
                MyBase.UsingIndexOf(iElement) = Value
            End If
        End Set
    End Property


    ''' <summary>
    ''' Resolves the Uid through the global element registry and uses the element-based index.
    ''' </summary>
    Default Public Overrides Property UsingIndexOf(ByVal iUid As String) As Integer
        Get
            Return UsingIndexOf(QDgGlobal.Elements(iUid))
        End Get
        Set(ByVal Value As Integer)
            UsingIndexOf(QDgGlobal.Elements(iUid)) = Value
        End Set
    End Property


#End Region

#Region "Other"


    ''' <summary>
    ''' Any change to the using list rebuilds the variable order so it follows the variables
    ''' currently in use.
    ''' </summary>
    Protected Overrides Sub OnElementChanged(ByVal iEventArgs As QDaChangeDetailEventArgs)
        MyBase.OnElementChanged(iEventArgs)
        If iEventArgs.UsingChanged Then VariableOrder.UsingRefresh()
    End Sub


    ''' <summary>
    ''' Copies with no extra copy info and casts the result back to a query.
    ''' </summary>
    Public Overloads Function Copy(ByVal iCopyMode As QDeMode) As QDbQuery
        Return CType(Copy(iCopyMode, Nothing), QDbQuery)
    End Function


    ''' <summary>
    ''' For the Flat and FlatWithRoot delete types, the copy list for that mode doubles as the
    ''' delete list; other types use the base rule.
    ''' </summary>
    Protected Overrides Sub DeleteListGetCore(ByVal iDeleteInfo As QDbDeleteInfo, _
       ByVal cDeleteList As QDcElement)
        If iDeleteInfo.DeleteType = QDeMode.Flat OrElse _
          iDeleteInfo.DeleteType = QDeMode.FlatWithRoot Then
            CopyListGetCore(iDeleteInfo.DeleteType, cDeleteList)
        Else
            MyBase.DeleteListGetCore(iDeleteInfo, cDeleteList)
        End If
    End Sub


    ''' <summary>
    ''' Sends the query to the server check without saving. Server access is signalled on before the
    ''' work and off after it, and in between SavePreProcess and ToTables prepare the tables. A
    ''' BExRfcException from the call is mapped to error code 20000 and passed with the exception to
    ''' GetServerError, whose result becomes the return value. When SavePreProcess fails, False is
    ''' returned without contacting the server.
    ''' </summary>
    Public Function Check() As Boolean
        Dim fromTableTransfer As New Hashtable
        Dim err As Integer
        Dim result As Boolean = True
        Dim elements As QDcElement = ElementsToSave

        OnServerAccess(New QDaServerAccessEventArgs(True))
        result = SavePreProcess(elements, New QDcElement(QDgGlobal.DisplayClassAndMethod))
        Log.Debug.Assert(result, QDgGlobal.DisplayClassAndMethod & "- not checked, SavePreProcess failed")
        If result Then
            If ToTables(fromTableTransfer, elements, Nothing) Then
                QDgDebug.WriteTime("FunctionModule ComponentCheck")
                Dim excep As BExRfcException = Nothing
                Try
                    CommunicationFactory.RZX0.rszxQueryCheck(Uid, False, fromTableTransfer, err)
                Catch excep
                    err = 20000
                End Try
                'GetServerError returns wether the check is ok
                result = QDbMessageManager.GetServerError(err, excep, 1)
            Else
                Log.Trace.Fail(QDgGlobal.DisplayClassAndMethod & "- ToTables failed")
            End If
            QDgDebug.WriteTime()
        End If
        OnServerAccess(New QDaServerAccessEventArgs(False))

        Return result
    End Function

#End Region

#End Region

#Region "Properties"

#Region "General"


    ''' <summary>
    ''' Replacing the filter removes the old one from the base using list and unregisters it from
    ''' the sheet in both directions, then adds and registers the new one. Assigning the same
    ''' instance does nothing, and Nothing is accepted on either side.
    ''' </summary>
    Private Property mFilter() As QDbFilter
        Get
            Return gFilter
        End Get
        Set(ByVal value As QDbFilter)
            If gFilter IsNot value Then
                If gFilter IsNot Nothing Then
                    MyBase.UsingRemove(gFilter)
                    If Sheet IsNot Nothing Then
                        Sheet.UnregisterFilter(gFilter)
                        gFilter.UnregisterSheet(Sheet)
                    End If
                End If
                gFilter = value
                If gFilter IsNot Nothing Then
                    MyBase.UsingAdd(gFilter)
                    If Sheet IsNot Nothing Then
                        Sheet.RegisterFilter(gFilter)
                        gFilter.RegisterSheet(Sheet)
                    End If
                End If
            End If
        End Set
    End Property


    ''' <summary>
    ''' Same swap logic as mFilter. In addition the PrioExChanged handler is moved from the old
    ''' sheet to the new one, so only the current sheet's exchanges reach PrioExchanged_Handler.
    ''' </summary>
    Private Property mSheet() As QDbSheet
        Get
            Return gSheet
        End Get
        Set(ByVal value As QDbSheet)
            If gSheet IsNot value Then
                If gSheet IsNot Nothing Then
                    MyBase.UsingRemove(gSheet)
                    If Filter IsNot Nothing Then
                        Filter.UnregisterSheet(gSheet)
                        gSheet.UnregisterFilter(Filter)
                    End If
                    RemoveHandler gSheet.PrioExChanged, AddressOf PrioExchanged_Handler
                End If
                gSheet = value
                If gSheet IsNot Nothing Then
                    MyBase.UsingAdd(gSheet)
                    If Filter IsNot Nothing Then
                        Filter.RegisterSheet(gSheet)
                        gSheet.RegisterFilter(Filter)
                    End If
                    AddHandler gSheet.PrioExChanged, AddressOf PrioExchanged_Handler
                End If
            End If
        End Set
    End Property


    ''' <summary>
    ''' Keeps the exception area in the base using list in step with the field; the condition area
    ''' below works the same way.
    ''' </summary>
    Private Property mExceptions() As QDbArea
        Get
            Return gExceptions
        End Get
        Set(ByVal value As QDbArea)
            If gExceptions IsNot value Then
                If gExceptions IsNot Nothing Then
                    MyBase.UsingRemove(gExceptions)
                End If
                gExceptions = value
                If gExceptions IsNot Nothing Then
                    MyBase.UsingAdd(gExceptions)
                End If
            End If
        End Set
    End Property


    Private Property mConditions() As QDbArea
        Get
            Return gConditions
        End Get
        Set(ByVal value As QDbArea)
            If gConditions IsNot value Then
                If gConditions IsNot Nothing Then
                    MyBase.UsingRemove(gConditions)
                End If
                gConditions = value
                If gConditions IsNot Nothing Then
                    MyBase.UsingAdd(gConditions)
                End If
            End If
        End Set
    End Property


    ''' <summary>
    ''' Returns the lowest save format able to hold what the query uses, taken as the highest of
    ''' several lower bounds. For example, with a base value of 100, EQSupport raises it to 123 and
    ''' ODataSupport to 127, and the currency/unit scan is then skipped because 127 is already above
    ''' 122. Each "result &lt; n" guard skips checks that could not raise the result any further.
    ''' </summary>
    Public Overrides ReadOnly Property VersionToSave() As Integer
        Get
            Dim result As Integer = MyBase.VersionToSave
            Dim el As QDbElement = Nothing

            ' Structures that are not reusable are saved as part of the query, so their own
            ' versions count; reusable ones do not.
            If Sheet.FirstStructure IsNot Nothing AndAlso Not Sheet.FirstStructure.Reusable Then
                result = Math.Max(result, Sheet.FirstStructure.VersionToSave)
            End If
            If Sheet.SecondStructure IsNot Nothing AndAlso Not Sheet.SecondStructure.Reusable Then
                result = Math.Max(result, Sheet.SecondStructure.VersionToSave)
            End If

            If Sheet IsNot Nothing AndAlso Sheet.HasCells Then
                For Each el In Sheet.Cells.Using
                    If TypeOf el Is QDbCellReference Then
                        Dim cellRef As QDbCellReference = DirectCast(el, QDbCellReference)
                        ' A cell reference or selection with NO2 aggregation and disaggregation
                        ' "3" needs at least 124; the scan stops at the first such cell.
                        If cellRef.AggregationType = QDeAggregationType.NO2 AndAlso cellRef.DisaggregationNO2.Value = "3" Then
                            result = Math.Max(result, 124)
                            Exit For
                        End If
                    End If
                    If TypeOf el Is QDbCellSelection Then
                        Dim cellSel As QDbCellSelection = DirectCast(el, QDbCellSelection)
                        If cellSel.AggregationType = QDeAggregationType.NO2 AndAlso cellSel.DisaggregationNO2.Value = "3" Then
                            result = Math.Max(result, 124)
                            Exit For
                        End If
                    End If
                    ' For an inverse-capable cell formula with the calculation hint on and an
                    ' input mode of "U", 131 is needed when the formula appears in its inverse
                    ' group at any position but the first.
                    If TypeOf el Is QDbCellFormula AndAlso InputModeCalculationHint.Value AndAlso _
                       TypeOf el Is IQDFormulaInverse AndAlso QDgCapabilities.IsInverseFormulaV2 Then
                        Dim inverseGroup As QDcElement = DirectCast(el, IQDFormulaInverse).Group()
                        If InputMode.ValueResolved() = "U" Then
                            For i As Integer = 0 To inverseGroup.Count - 1
                                If DirectCast(inverseGroup(i), IQDFormulaInverse).InversionReference Is el Then
                                    If i > 0 Then result = Math.Max(result, 131)
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                Next
            End If

            result = Math.Max(result, Filter.VersionToSave)

            If result < 123 AndAlso EQSupport.Value Then
                result = Math.Max(result, 123)
            End If

            If result < 127 AndAlso ODataSupport.Value Then
                result = Math.Max(result, 127)
            End If

            ' Selections whose currency or unit conversion targets variables need at least 122.
            If result < 122 Then
                Dim els As QDcElement = Sheet.UsingDeep
                For Each el In els
                    If TypeOf el Is QDbSelection Then
                        Dim selection As QDbSelection = DirectCast(el, QDbSelection)
                        If TypeOf selection.ConversionTypeCurrency.Value Is QDbValueTranslationTypeCurrency AndAlso _
                           DirectCast(selection.ConversionTypeCurrency.Value, QDbValueTranslationTypeCurrency).TargetCurrencyVariables.Count > 0 Then
                            result = Math.Max(result, 122)
                        End If
                        If TypeOf selection.ConversionTypeUnit.Value Is QDbValueTranslationTypeUnit AndAlso _
                           DirectCast(selection.ConversionTypeUnit.Value, QDbValueTranslationTypeUnit).TargetUnitVariables.Count > 0 Then
                            result = Math.Max(result, 122)
                        End If
                    End If
                Next
            End If

            If result < 121 AndAlso InputModeCalculationHint.Value AndAlso QDgCapabilities.IsInverseFormulaV2 Then
                result = Math.Max(result, 121)
            End If

            ' Drilldowns in the filter space or filter state with visualization level "01" or "03"
            ' need at least 110.
            If result < 110 Then
                Dim drilldown As QDbDrilldown = Nothing
                For Each el In Filter.FilterSpace.Using
                    If TypeOf el Is QDbDrilldown Then
                        drilldown = DirectCast(el, QDbDrilldown)
                        If drilldown.VisualizationLevel.Value = "01" OrElse drilldown.VisualizationLevel.Value = "03" Then
                            result = Math.Max(result, 110)
                        End If
                    End If
                Next
                For Each el In Filter.FilterState.Using
                    If TypeOf el Is QDbDrilldown Then
                        drilldown = DirectCast(el, QDbDrilldown)
                        If drilldown.VisualizationLevel.Value = "01" OrElse drilldown.VisualizationLevel.Value = "03" Then
                            result = Math.Max(result, 110)
                        End If
                    End If
                Next
            End If

            If result < 102 AndAlso Sheet.HasCells Then
                result = Math.Max(result, 102)
            End If

            ' The capability checks come last and set floors of 101 and 15, which can only raise
            ' the result.
            If QDgCapabilities.IsApolloBeta Then
                result = Math.Max(result, 101)
            ElseIf QDgCapabilities.IsPreApollo Then
                result = Math.Max(result, 15)
            End If

            Return result
        End Get
    End Property


    Public Property GenUniId() As String
        Get
            Return mGenUniId
        End Get
        Set(ByVal value As String)
            mGenUniId = value
        End Set
    End Property


    Public Property KeyDate() As QDpNamedObject
        Get
            Return mKeyDate
        End Get
        Set(ByVal value As QDpNamedObject)
            mKeyDate = value
        End Set
    End Property


    Public ReadOnly Property ActualData() As QDpNamedObject
        Get
            Return mActualData
        End Get
    End Property


    ''' <summary>
    ''' Builds a default value from the constant of the "0ACTUALDATA" characteristic of the current
    ''' info provider, not this query's provider. Returns Nothing when the provider or the
    ''' characteristic is missing, and only asserts when the provider is missing.
    ''' </summary>
    Private ReadOnly Property ActualDataDefault() As QDbValue
        Get
            Dim result As QDbValue = Nothing
            Dim characteristic As QDbCharacteristic = Nothing
            Dim provider As QDbInfoProvider = QDbInfoProvider.CurrentInfoProvider
            If provider Is Nothing Then
                Log.Debug.Assert(False, "Error during reading InfoProvider from server")
            Else
                characteristic = CType(provider.InfoObjects(QDeInfoObjectFilter.All)("0ACTUALDATA"), QDbCharacteristic)
                If characteristic IsNot Nothing Then
                    result = CType(QDgGlobal.CreateValue(QDeLowHighFlag.Value, characteristic.ConstantValue.Name, characteristic), QDbValue)
                End If
            End If
            Return result
        End Get
    End Property


    Public ReadOnly Property AddNLS() As QDpNamedObject
        Get
            Return mAddNLS
        End Get
    End Property


    ''' <summary>
    ''' Like ActualDataDefault, but for the "0NEARLINE" characteristic; a characteristic without a
    ''' constant gives the value " ".
    ''' </summary>
    Private ReadOnly Property AddNLSDefault() As QDbValue
        Get
            Dim result As QDbValue = Nothing
            Dim characteristic As QDbCharacteristic = Nothing
            Dim provider As QDbInfoProvider = QDbInfoProvider.CurrentInfoProvider
            If provider Is Nothing Then
                Log.Debug.Assert(False, "Error during reading InfoProvider from server")
            Else
                characteristic = CType(provider.InfoObjects(QDeInfoObjectFilter.All)("0NEARLINE"), QDbCharacteristic)
                If characteristic IsNot Nothing Then
                    If characteristic.ConstantValue Is Nothing Then
                        result = CType(QDgGlobal.CreateValue(QDeLowHighFlag.Value, " ", characteristic), QDbValue)
                    Else
                        result = CType(QDgGlobal.CreateValue(QDeLowHighFlag.Value, characteristic.ConstantValue.Name, characteristic), QDbValue)
                    End If
                End If
            End If
            Return result
        End Get
    End Property


    ''' <summary>
    ''' Goes through to the sheet, so the first structure is always the current sheet's.
    ''' </summary>
    Public Property FirstStructure() As QDbStructure
        Get
            Return mSheet.FirstStructure
        End Get
        Set(ByVal value As QDbStructure)
            mSheet.FirstStructure = value
        End Set
    End Property


    Public ReadOnly Property ShowMultipleTexts() As QDpBoolean
        Get
            Return mShowMultipleTexts
        End Get
    End Property


    Public ReadOnly Property ShowFormats() As QDpBoolean
        Get
            Return mShowFormats
        End Get
    End Property


    Public ReadOnly Property ShowStyles() As QDpBoolean
        Get
            Return mShowStyles
        End Get
    End Property


    Public ReadOnly Property ShowBorURL() As QDpBoolean
        Get
            Return mShowBorURL
        End Get
    End Property


    Public ReadOnly Property ShowDocumentLinksInfoProvider() As QDpBoolean
        Get
            Return mShowDocumentLinksInfoProvider
        End Get
    End Property


    Public ReadOnly Property ShowDocumentLinksMasterData() As QDpBoolean
        Get
            Return mShowDocumentLinksMasterData
        End Get
    End Property


    Public ReadOnly Property ShowDocumentLinksMetaData() As QDpBoolean
        Get
            Return mShowDocumentLinksMetaData
        End Get
    End Property


    Public ReadOnly Property ResultRows() As QDpResultRows
        Get
            Return mResultRows
        End Get
    End Property


    Public ReadOnly Property ResultRowsDefault() As String
        Get
            Return "1"
        End Get
    End Property


    Public ReadOnly Property ResultCols() As QDpResultCols
        Get
            Return mResultCols
        End Get
    End Property


    Public ReadOnly Property ResultColsDefault() As String
        Get
            Return "1"
        End Get
    End Property


    Public ReadOnly Property ZeroSuppression() As QDpZeroSuppression
        Get
            Return mZeroSuppression
        End Get
    End Property


    Public ReadOnly Property ZeroSuppressionUsage() As QDpZeroSuppressionUsage
        Get
            Return mZeroSuppressionUsage
        End Get
    End Property


    Public ReadOnly Property SignPresentation() As QDpSignPresentation
        Get
            Return mSignPresentation
        End Get
    End Property


    Public ReadOnly Property ZeroPresentation() As QDpZeroPresentation
        Get
            Return mZeroPresentation
        End Get
    End Property


    Public ReadOnly Property ZeroPresentationDefault() As String
        Get
            Return "0"
        End Get
    End Property


    Public ReadOnly Property ZeroString() As QDpText
        Get
            Return mZeroString
        End Get
    End Property


    Public ReadOnly Property RfcSupport() As QDpBoolean
        Get
            Return mRfcSupport
        End Get
    End Property


    Public ReadOnly Property EQSupport() As QDpBoolean
        Get
            Return mEQSupport
        End Get
    End Property


    Public ReadOnly Property ODataSupport() As QDpBoolean
        Get
            Return mODataSupport
        End Get
    End Property


    Public ReadOnly Property HanaView() As QDpString
        Get
            Return mHanaView
        End Get
    End Property


    Public ReadOnly Property InputModeQuery() As QDpBoolean
        Get
            Return mInputModeQuery
        End Get
    End Property


    Public ReadOnly Property InputModeCalculationHint() As QDpBoolean
        Get
            Return mInputModeCalculationHint
        End Get
    End Property


    Public ReadOnly Property InputModeQueryDefault() As Boolean
        Get
            Return IsPlanningQuery()
        End Get
    End Property


    ''' <summary>
    ''' The setter stores into mIsFlatMode, which ToTable writes as FLAT_LIST.
    ''' </summary>
    Public Property IsFlatMode() As Boolean
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
            mIsFlatMode = value
        End Set
    End Property


    Public ReadOnly Property Filter() As QDbFilter
        Get
            Return mFilter
        End Get
    End Property


    Public ReadOnly Property Sheet() As QDbSheet
        Get
            Return mSheet
        End Get
    End Property


    Public ReadOnly Property Exceptions() As QDbArea
        Get
            Return mExceptions
        End Get
    End Property


    Public ReadOnly Property Conditions() As QDbArea
        Get
            Return mConditions
        End Get
    End Property


    ''' <summary>
    ''' These three checks go to the owning areas or the sheet; IsEmptyQuery uses them.
    ''' </summary>
    Public ReadOnly Property HasExceptions() As Boolean
        Get
            Return Exceptions.Using.Count > 0
        End Get
    End Property


    Public ReadOnly Property HasConditions() As Boolean
        Get
            Return Conditions.Using.Count > 0
        End Get
    End Property


    Public ReadOnly Property HasCells() As Boolean
        Get
            Return Sheet.HasCells
        End Get
    End Property


    ''' <summary>
    ''' True when every area, filter and sheet in the using list is initial; elements of other types
    ''' do not count, and an empty list gives True. The loop stops at the first non-initial part.
    ''' </summary>
    Public Overrides ReadOnly Property IsInitial() As Boolean
        Get
            Dim result As Boolean = True
            For Each el As QDbElement In [Using]
                Select Case True
                    Case TypeOf el Is QDbArea
                        result = el.IsInitial
                    Case TypeOf el Is QDbFilter
                        result = el.IsInitial
                    Case TypeOf el Is QDbSheet
                        result = el.IsInitial
                End Select
                If Not result Then Exit For
            Next
            Return result
        End Get
    End Property


    Public ReadOnly Property Priorities() As QDcPriority
        Get
            Return mPriorities
        End Get
    End Property


    Public Overrides ReadOnly Property IconId() As Integer
        Get
            Return QDgConstants.IconId.Query
        End Get
    End Property


    ''' <summary>
    ''' In the variable-order context each ordered variable is shown directly. In the property
    ''' selector a node for the variable order is added after the base display, but only when the
    ''' query is not initial.
    ''' </summary>
    Public Overrides Function ToDisplayDetail(ByVal cView As IQDView, _
        ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        Dim result As QDeToDisplayResult

        If iDisplayContext.AreaType = QDeAreaType.QueryVariable Then
            Dim displayObject As IQDView
            For Each el As QDbElement In mVariableOrder.Using
                displayObject = el.ToDisplay(iDisplayContext)
                cView.Add(displayObject)
            Next
            result = QDeToDisplayResult.Display

        Else
            result = MyBase.ToDisplayDetail(cView, iDisplayContext)

            If iDisplayContext.AreaType = QDeAreaType.PropertySelector AndAlso Not IsInitial Then

                Dim displayObject As IQDView = Nothing

                displayObject = mVariableOrder.ToDisplay(iDisplayContext)
                cView.Add(displayObject)

            End If

        End If
        Return result
    End Function


    Public Overrides ReadOnly Property Description(ByVal iDescriptionType _
      As QDeDescriptionType) As String
        Get
            Select Case iDescriptionType
                Case QDeDescriptionType.ObjectName
                    Return QDgGlobal.TextPool("164", "Query")
                Case QDeDescriptionType.SaveCommandText
                    Return QDgGlobal.TextPool("117", "Save query")
                Case QDeDescriptionType.SaveAsCommandText
                    Return QDgGlobal.TextPool("114", "Save query as...")
                Case Else
                    Return MyBase.Description(iDescriptionType)
            End Select
        End Get
    End Property


    Public Overrides ReadOnly Property IsKeyfigure() As Boolean
        Get
            Return Sheet.IsKeyfigure
        End Get
    End Property


    Public ReadOnly Property VariableOrder() As QDbArea
        Get
            Return mVariableOrder
        End Get
    End Property


    ''' <summary>
    ''' Sets this query's verdict for its own commands before the base runs. Save, check,
    ''' properties, delete and publish need a non-initial, changed query. Save As also needs a
    ''' reusable query whose loaded version is not above VersionMax. Collapse, cut and copy are
    ''' always refused here.
    ''' </summary>
    Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, _
        ByVal iCommandContext As QDbCommandContext, _
        ByRef cResult As QDeCommandAllowed)
        Select Case iCommand.Name
            Case "SaveQuery", "Check", "PropertiesQuery", "DeleteQuery"
                ToCommandAllowed(Not IsInitial AndAlso Changed, cResult)
            Case "SaveAsQuery"
                ToCommandAllowed((VersionLoaded <= VersionMax) AndAlso _
                    Not IsInitial AndAlso Reusable, cResult)
            Case "PublishInRole"
                ToCommandAllowed(Not IsInitial AndAlso Changed, cResult)
            Case "ChangeEditDisplay"
                ToCommandAllowed(Reusable AndAlso IsChangeAllowed, cResult)
            Case "Collapse"
                'Not all Drilldowns has a filter_info
                ToCommandAllowed(False, cResult)
            Case "Cut", "Copy"
                ToCommandAllowed(False, cResult)
        End Select

        MyBase.CommandAllowed(iCommand, iCommandContext, cResult)
    End Sub


    ''' <summary>
    ''' Only events other than the TextOnly instance, which is compared by reference, are passed on
    ''' to the filter, sheet, exceptions and conditions.
    ''' </summary>
    Public Overrides Sub OnRedisplayNecessary(ByVal iEventArgs As QDaChangeDetailEventArgs)
        MyBase.OnRedisplayNecessary(iEventArgs)
        If iEventArgs IsNot QDaChangeDetailEventArgs.TextOnly Then
            Filter.OnRedisplayNecessary(iEventArgs)
            Sheet.OnRedisplayNecessary(iEventArgs)
            Exceptions.OnRedisplayNecessary(iEventArgs)
            Conditions.OnRedisplayNecessary(iEventArgs)
        End If
    End Sub


    ''' <summary>
    ''' Writes only this query's _Debug text; child parts are not listed.
    ''' </summary>
    Public Overrides Sub DebugProtocol(ByVal cProtocol As IQDProtocolOutput)
        cProtocol.WriteLine(_Debug)
    End Sub


    ''' <summary>
    ''' Unpacks the DOKUURL code into the three flags (info provider, master data, metadata). "1",
    ''' "2" and "3" turn on one flag each; "4" turns on info provider and master data, "5" info
    ''' provider and metadata, "6" master data and metadata; "X" turns on all three. Blank, after
    ''' Trim, turns all off. Any other code leaves the flags as they are.
    ''' </summary>
    Private Sub FromShowDocumentLinks(ByVal iDokuUrl As String)
        Select Case iDokuUrl.Trim
            Case "1"
                mShowDocumentLinksInfoProvider.Value = True
                mShowDocumentLinksMasterData.Value = False
                mShowDocumentLinksMetaData.Value = False
            Case "2"
                mShowDocumentLinksInfoProvider.Value = False
                mShowDocumentLinksMasterData.Value = True
                mShowDocumentLinksMetaData.Value = False
            Case "3"
                mShowDocumentLinksInfoProvider.Value = False
                mShowDocumentLinksMasterData.Value = False
                mShowDocumentLinksMetaData.Value = True

            Case "4"
                mShowDocumentLinksInfoProvider.Value = True
                mShowDocumentLinksMasterData.Value = True
                mShowDocumentLinksMetaData.Value = False
            Case "5"
                mShowDocumentLinksInfoProvider.Value = True
                mShowDocumentLinksMasterData.Value = False
                mShowDocumentLinksMetaData.Value = True
            Case "6"
                mShowDocumentLinksInfoProvider.Value = False
                mShowDocumentLinksMasterData.Value = True
                mShowDocumentLinksMetaData.Value = True

            Case "X"
                mShowDocumentLinksInfoProvider.Value = True
                mShowDocumentLinksMasterData.Value = True
                mShowDocumentLinksMetaData.Value = True
            Case ""
                mShowDocumentLinksInfoProvider.Value = False
                mShowDocumentLinksMasterData.Value = False
                mShowDocumentLinksMetaData.Value = False
        End Select
    End Sub


    ''' <summary>
    ''' Inverse of FromShowDocumentLinks; for example info provider plus metadata without master
    ''' data gives "5". No flags gives " ", which FromShowDocumentLinks trims to blank and reads as
    ''' all off.
    ''' </summary>
    Private Function ToShowDocumentLinks() As [String]
        Dim result As String = " "
        If mShowDocumentLinksInfoProvider.Value Then
            If mShowDocumentLinksMasterData.Value Then

                If mShowDocumentLinksMetaData.Value Then
                    result = "X"
                Else
                    result = "4"
                End If

            Else
                If mShowDocumentLinksMetaData.Value Then
                    result = "5"
                Else
                    result = "1"
                End If
            End If
        Else
            If mShowDocumentLinksMasterData.Value Then
                If mShowDocumentLinksMetaData.Value Then
                    result = "6"
                Else
                    result = "2"
                End If
            Else
                If mShowDocumentLinksMetaData.Value Then
                    result = "3"
                Else
                    result = " "
                End If
            End If
        End If
        Return result
    End Function


    ''' <summary>
    ''' A query counts as reusable only while it has a non-empty technical name.
    ''' </summary>
    Private Sub NameChangedHandler(ByVal source As Object, ByVal e As QDaEventArgs) Handles pName.NameChanged
        Reusable = (Name.Value <> "")
    End Sub


    ''' <summary>
    ''' The new condition goes through UsingAdd, which files it in the condition area.
    ''' </summary>
    Public Function ConditionCreate() As QDbCondition
        Dim result As QDbCondition = New QDbCondition
        UsingAdd(result)
        Return result
    End Function


    Public Function ExceptionCreate() As QDbException
        Dim result As QDbException = New QDbException
        ' The flag is set before UsingAdd, so the exception enters the exception area already
        ' showing on data cells.
        result.DisplayOnDataCells.Value = True
        UsingAdd(result)
        Return result
    End Function


    ''' <summary>
    ''' A query counts as a planning query when any structure member or any cell has input mode "F"
    ''' or "U". The cell scan runs only when no structure member matched.
    ''' </summary>
    Public Function IsPlanningQuery() As Boolean
        Dim result As Boolean = False
        Dim struc As QDbStructure = Nothing
        Dim el As QDbElement = Nothing

        For Each struc In Sheet.Structures
            For Each el In struc.Using
                If el.InputMode.Value = "F" OrElse el.InputMode.Value = "U" Then
                    result = True
                    Exit For
                End If
            Next
        Next

        If Not result Then
            For Each el In Sheet.Cells.Using
                If el.InputMode.Value = "F" OrElse el.InputMode.Value = "U" Then
                    result = True
                    Exit For
                End If
            Next
        End If
        Return result
    End Function


    ''' <summary>
    ''' Returns False at the first part found non-empty: filter space, filter state, rows, columns,
    ''' aggregated area, conditions, exceptions, then cells.
    ''' </summary>
    Public Function IsEmptyQuery() As Boolean
        If Filter.FilterSpace.Using.Count > 0 Then
            Return False
        End If

        If Filter.FilterState.Using.Count > 0 Then
            Return False
        End If
        'in contrast to Vitiate method, it also checks for key figure selection (in FilterSpace)

        If Sheet.Rows.Using.Count > 0 Then
            Return False
        End If
        If Sheet.Columns.Using.Count > 0 Then
            Return False
        End If
        If Sheet.Aggregated.Using.Count > 0 Then
            Return False
        End If

        If HasConditions Then
            Return False
        End If

        If HasExceptions Then
            Return False
        End If

        If HasCells Then
            Return False
        End If
        Return True
    End Function


#Region "Priorities"

    ''' <summary>
    ''' Priorities are keyed by the element's Uid, so each element has at most one entry; it is
    ''' created the first time a priority property changes, and the change is then applied to it.
    ''' Properties without an element are ignored.
    ''' </summary>
    Public Sub PrioChanged(ByVal iProperty As IQDPropertyPrio)
        If iProperty.Element Is Nothing Then Exit Sub
        Dim prio As QDbPriority = mPriorities(iProperty.Element.Uid)

        If prio Is Nothing Then
            prio = New QDbPriority(Me, iProperty)
            mPriorities.Add(prio, False)
        End If
        prio.PropChange(iProperty)
    End Sub


    ''' <summary>
    ''' For each copy-map entry, a priority attached to the old element is pointed at the new
    ''' element, which is looked up by treating the entry value as a Uid. Entries without a priority
    ''' or without a matching new element are skipped.
    ''' </summary>
    Private Sub PrioExchanged_Handler(ByVal iSender As Object, ByVal iCopyList As QDbCopyInfo)

        Dim lCopyEntry As DictionaryEntry = New DictionaryEntry
        Dim oldEl As QDbElement = Nothing
        Dim newEl As QDbElement = Nothing
        Dim prio As QDbPriority = Nothing

        For Each lCopyEntry In iCopyList.CopyHash

            ' DetailElement and MasterElement can already be exchanged in Aggregated
            oldEl = (CType(lCopyEntry.Key, QDbElement))
            If oldEl IsNot Nothing Then
                prio = mPriorities(oldEl.Uid)
                If prio IsNot Nothing Then
                    newEl = QDgGlobal.Elements(lCopyEntry.Value.ToString)
                    If newEl IsNot Nothing Then prio.ExchangeElement(newEl)
                End If
            End If
        Next
    End Sub

#End Region

#End Region

#Region "Debug"

    ''' <summary>
    ''' Queries may always be reusable here; the actual Reusable flag follows the name in
    ''' NameChangedHandler.
    ''' </summary>
    Protected Overrides ReadOnly Property ReusableAllowed() As Boolean
        Get
            Return True
        End Get
    End Property


    ''' <summary>
    ''' Joins the query's _Debug text with those of the first and second structures, separated by
    ''' "&lt;br&gt;", for example "Q&lt;br&gt;1. S1&lt;br&gt;2. S2". Missing structures are left
    ''' out.
    ''' </summary>
    Public ReadOnly Property HtmlHeader() As String
        Get
            Dim result As String
            result = _Debug
            If Sheet.FirstStructure IsNot Nothing Then
                If result <> "" Then result += "<br>"
                result = result & "1. " & Sheet.FirstStructure._Debug
            End If
            If Sheet.SecondStructure IsNot Nothing Then
                If result <> "" Then result += "<br>"
                result = result & "2. " & Sheet.SecondStructure._Debug
            End If
            Return result
        End Get
    End Property

#End Region

#End Region


End Class
