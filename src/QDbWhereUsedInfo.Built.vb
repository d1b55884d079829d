' Builds the tree of "where used" nodes for a query element and shows it in the where-used area of
' the display. Each node either wraps a loaded QDbElement or holds type, name and text copied from
' a table row by FromTable. AddElementInfo attaches a used-element node and, for internal use, its
' using elements at once. External used nodes start collapsed and fill their children only when
' GetValues runs through IQDLoadOnDemand. ToDisplayHeader picks text and icon by node type,
' handing element nodes to the element's own header first and then binding the view back to this
' node.
Option Explicit On
Option Strict On
Imports com.sap.bi.et.Communication.RZX0
Partial Friend Class QDbWhereUsedInfo
    Inherits QDbModelBase
    Implements IQDLoadOnDemand
    '****************************************************************
    ' Data
    '****************************************************************
#Region "Data"
    ''' <summary>
    ''' Node kind; it picks the header text in ToDisplayHeader, decides whether on-demand loading is
    ''' allowed, and forms part of the key of nodes without an element.
    ''' </summary>
    Private mType As QDeWhereUsedType
    ''' <summary>
    ''' Wrapped element; when set, Key, IconId and the header come from it, and the object fields
    ''' below are ignored.
    ''' </summary>
    Private mElement As QDbElement
    ''' <summary>
    ''' Child nodes, made on first access by mChildren.
    ''' </summary>
    Private gChildren As QDcWhereUsedInfo
    ''' <summary>
    ''' Type code, type text, technical name and text of an object known only from a table row.
    ''' </summary>
    Private mObjectType As String
    Private mObjectTypeText As String
    Private mObjectName As String
    Private mObjectText As String
    ''' <summary>
    ''' Set by GetValues after its first run, whether or not anything was loaded; the header shows
    ''' an expander on external used nodes while this is False.
    ''' </summary>
    Private mLoaded As Boolean
#End Region



    ''' <summary>
    ''' Shared by both constructors so the node kind is set in one place.
    ''' </summary>
    Private Sub Init(ByVal iType As QDeWhereUsedType)
        mType = iType
    End Sub
    ''' <summary>
    ''' Object type defaults to "ELEM"/"Element" until FromTable replaces them, so a node without an
    ''' element still has a type for Key and the header.
    ''' </summary>
    Public Sub New(ByVal iType As QDeWhereUsedType)
        MyBase.New()
        Me.mObjectType = "ELEM"
        Me.mObjectTypeText = "Element"
        Init(iType)
        ' External used nodes start collapsed because their children arrive only later through
        ' GetValues.
        Me.Expanded(QDeAreaType.WhereUsedInfo) = (iType <> QDeWhereUsedType.UsedNodeExternal)
    End Sub
    ''' <summary>
    ''' Sets the element after the base constructor has already fixed the kind and the expanded
    ''' state.
    ''' </summary>
    Public Sub New(ByVal iType As QDeWhereUsedType, ByVal iElement As QDbElement)
        Me.New(iType)
        mElement = iElement
    End Sub

#Region "Key to element"
    ''' <summary>
    ''' With an element, the key is the element's key, so two nodes for one element share a key;
    ''' without one, it joins type code, technical name and node kind, e.g. "REP", "Q1",
    ''' UsingNodeExternal gives "REP_Q1_UsingNodeExternal".
    ''' </summary>
    Public Overrides Property Key() As String
        Get
            If Element Is Nothing Then
                Return String.Format("{0}_{1}_{2}", Me.mObjectType, Me.mObjectName, mType.ToString)
            End If
            Return Element.Key
        End Get
        Set(ByVal Value As String)
            ' do nothing
        End Set
    End Property
#End Region

#Region "Children"
    ''' <summary>
    ''' Every child access goes through here, so callers never see a missing collection, even before
    ''' anything was added.
    ''' </summary>
    Private Function mChildren() As QDcWhereUsedInfo
        If gChildren Is Nothing Then
            gChildren = New QDcWhereUsedInfo(QDgGlobal.DisplayClassAndMethod)
        End If
        Return gChildren
    End Function
    Public Function Children() As QDcWhereUsedInfo
        Return mChildren()
    End Function
    ''' <summary>
    ''' Appends a node built elsewhere, such as one filled by FromTable.
    ''' </summary>
    Public Sub Add(ByVal iWhereUsedInfo As QDbWhereUsedInfo)
        mChildren().Add(iWhereUsedInfo, False)
    End Sub
    ''' <summary>
    ''' Adds one used-element node under this node. For internal use it also adds the elements that
    ''' use it, plus extra conditions for structures and drilldowns. For external use the node stays
    ''' empty until GetValues loads it.
    ''' </summary>
    Public Sub AddElementInfo(ByVal iUsed As QDbElement, ByVal iIsExternalUse As Boolean)
        '           Use node root node
        '----------------
        '           Where Used On
        '----------------
        '               1. Used
        '----------------
        '               2. Using
        Dim vParent As QDbWhereUsedInfo
        Dim vChild As QDbWhereUsedInfo
        Dim vElement As QDbElement
        Dim vParentUseType As QDeWhereUsedType
        Dim vChildUseType As QDeWhereUsedType
        ' The flag fixes both levels together, so a parent and its children always share the same
        ' internal or external side.
        If iIsExternalUse = True Then
            vParentUseType = QDeWhereUsedType.UsedNodeExternal
            vChildUseType = QDeWhereUsedType.UsingNodeExternal
        Else
            vParentUseType = QDeWhereUsedType.UsedNodeInternal
            vChildUseType = QDeWhereUsedType.UsingNodeInternal
        End If
        vParent = New QDbWhereUsedInfo(vParentUseType)
        vParent.mElement = iUsed
        mChildren().Add(vParent, False)
        ' External nodes get no children here.
        If iIsExternalUse = False Then
            For Each vElement In iUsed.WhereUsed
                vChild = New QDbWhereUsedInfo(vChildUseType)
                vChild.mElement = vElement
                vParent.mChildren().Add(vChild, False)
            Next
            ' Used to be condition for usage, if structure is selected
            If TypeOf iUsed Is QDbStructure Then
                Dim vUsing As QDbElement = Nothing
                For Each vUsing In iUsed.Using
                    For Each vElement In vUsing.WhereUsed
                        If TypeOf vElement Is QDbCondition OrElse TypeOf vElement Is QDbException Then
                            vChild = New QDbWhereUsedInfo(vChildUseType)
                            vChild.mElement = vElement
                            ' Unlike the direct where-used children above, these are added with
                            ' True as the second argument.
                            vParent.mChildren().Add(vChild, True)
                        End If
                    Next
                Next
            ElseIf TypeOf iUsed Is QDbDrilldown Then
                Dim vDrilldown As QDbDrilldown = Nothing
                Dim vFilter As QDbFilter = Nothing
                Dim vQuery As QDbQuery = Nothing
                ' A drilldown reaches its conditions only through a parent filter that is not
                ' reusable and through the query that owns the drilldown; a missing filter or
                ' query adds nothing.
                vDrilldown = DirectCast(iUsed, QDbDrilldown)
                vFilter = vDrilldown.ParentFilter
                If vFilter IsNot Nothing Then
                    If Not vFilter.Reusable Then
                        vQuery = DirectCast(iUsed.Parent(QDeElementType.Query), QDbQuery)
                        If vQuery IsNot Nothing Then
                            ' Goes through the conditions the query's condition collection uses,
                            ' keeping only those that list the drilldown's characteristic.
                            For Each vCondition As QDbCondition In vQuery.Conditions.Using
                                ' condition is only relevant if it contains the same characteristic
                                If vCondition.Characteristics.Contains(vDrilldown.Characteristic) Then
                                    vChild = New QDbWhereUsedInfo(vChildUseType)
                                    vChild.mElement = vCondition
                                    ' A condition the collection already reports as contained is
                                    ' skipped, so it is not listed twice under one parent.
                                    If Not vParent.mChildren().Contains(vChild) Then
                                        vParent.mChildren().Add(vChild, True)
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        End If
    End Sub
#End Region

#Region "IDependency"
    ''' <summary>
    ''' Dependencies are the child nodes, so Deps.Count in ToDisplayHeader tells whether a root
    ''' found any references.
    ''' </summary>
    Protected Overrides ReadOnly Property Deps() As QDcCollectionBase
        Get
            Return mChildren()
        End Get
    End Property
#End Region

#Region "Type"
    Public ReadOnly Property Type() As QDeWhereUsedType
        Get
            Return mType
        End Get
    End Property
#End Region

#Region "Element"
    Public ReadOnly Property Element() As QDbElement
        Get
            Return mElement
        End Get
    End Property
#End Region

#Region "Set from ABAP-table"
    ''' <summary>
    ''' Fills a node from a table row. A GUID found among the loaded elements links the node to that
    ''' element; otherwise the row's type, name and texts are kept. Empty texts fall back to the
    ''' code or name: TYPE "XLWB", TYPE_TEXT "", TECHNAME "WB1", TEXT "" later shows as "XLWB
    ''' 'WB1'".
    ''' </summary>
    Public Function FromTable(ByVal isWhereUsedInfo As RSZ_X_WHERE_USED_INFO) As Boolean
        If isWhereUsedInfo.GUID <> "" Then
            mElement = QDgGlobal.Elements.Item(isWhereUsedInfo.GUID)
        End If
        If mElement Is Nothing Then
            Me.mObjectType = isWhereUsedInfo.TYPE
            Me.mObjectTypeText = isWhereUsedInfo.TYPE_TEXT
            If Me.mObjectTypeText = "" Then
                Me.mObjectTypeText = Me.mObjectType
            End If
            Me.mObjectName = isWhereUsedInfo.TECHNAME
            Me.mObjectText = isWhereUsedInfo.TEXT
            If Me.mObjectText = "" Then
                Me.mObjectText = Me.mObjectName
            End If
        End If
        ' Each row becomes an external using node, whatever its content; the function returns True
        ' in every case.
        Me.mType = QDeWhereUsedType.UsingNodeExternal
        Return True
    End Function
#End Region

#Region "ToDisplay"
    ''' <summary>
    ''' Makes a fresh display context for the given area and passes it on to the context overload.
    ''' </summary>
    Public Overridable Overloads Function ToDisplay(Optional ByVal iAreaType As QDeAreaType = QDeAreaType.WhereUsedInfo) As IQDView
        Dim vContext As New QDbDisplayContext(iAreaType)
        Return Me.ToDisplay(vContext)
    End Function

    ''' <summary>
    ''' Gets a view for this node, fills it through the base ToDisplay, then returns it.
    ''' </summary>
    Public Overridable Overloads Function ToDisplay(ByVal iDisplayContext As QDbDisplayContext) As IQDView
        Dim vView As IQDView = Me.ToDisplayViewGet(iDisplayContext, "")
        Me.ToDisplay(vView, iDisplayContext)
        Return vView
    End Function

#End Region

#Region "Presentation"
    Public Overrides ReadOnly Property IconId() As Integer
        Get
            ' Without an element the icon follows the table's type code, and some kinds also
            ' accept a numeric code, such as "0" for a workbook. A code not listed leaves the
            ' Select and reaches the end of the getter, which in Visual Basic returns 0.
            If Element Is Nothing Then
                Select Case Me.mObjectType
                    Case "REP"
                        Return QDgConstants.IconId.Query
                    Case "SOB"
                        Return QDgConstants.IconId.SelectionObjectShared
                    Case "STR"
                        Return QDgConstants.IconId.StructureShared
                    Case "SEL"
                        Return QDgConstants.IconId.RestrictedKeyfigure
                    Case "CKF"
                        Return QDgConstants.IconId.CalculatedKeyfigure
                    Case "VAR"
                        Return QDgConstants.IconId.VariableShared
                    Case "ERPT"
                        Return QDgConstants.IconId.EnterpriseReport
                    Case "TMPL", "104"
                        Return QDgConstants.IconId.WebTemplate
                    Case "XLWB", "0"
                        Return QDgConstants.IconId.Workbook
                    Case "QVIW", "103"
                        Return QDgConstants.IconId.WebView
                    Case "BTMP"
                        Return QDgConstants.IconId.WebTemplate7X
                    Case "BITM"
                        Return QDgConstants.IconId.WebItem7X
                    Case "RASE", "101"
                        Return QDgConstants.IconId.ReportingAgent
                    Case "RRQA"
                        Return QDgConstants.IconId.ReportReportInterface
                    Case "BRSE"
                        Return QDgConstants.IconId.BroadcastSetting
                    Case "PLSE"
                        Return QDgConstants.IconId.PlanningServiceGUI
                    Case "PLSQ"
                        Return QDgConstants.IconId.PlanningSequenceGUI
                    Case "AGGR"
                        Return QDgConstants.IconId.Aggregates
                    Case "CTRT"
                        Return QDgConstants.IconId.CurrencyTranslation
                    Case "UOMT"
                        Return QDgConstants.IconId.UnitTranslation
                    Case "DTPA"
                        Return QDgConstants.IconId.DataTransferProcess
                    Case "ISIP"
                        Return QDgConstants.IconId.InfoPackage
                    Case "KPDF"
                        Return QDgConstants.IconId.KPIDefinition
                    Case "XCLS"
                        Return QDgConstants.IconId.Xcelsius
                    Case "ANPR"
                        Return QDgConstants.IconId.AnalysisProcess
                    Case "CRWB", "102"
                        Return QDgConstants.IconId.CrystalReport
                    Case "AZEX"
                        Return QDgConstants.IconId.AnalysisOfficeWDComponent
                    Case "AZAP"
                        Return QDgConstants.IconId.AnalysisOfficeWDApplication
                    Case "AAOE"
                        Return QDgConstants.IconId.AnalysisOfficeExcel
                    Case "AAOP"
                        Return QDgConstants.IconId.AnalysisOfficePPT
                End Select
            Else
                Return Element.IconId
            End If
        End Get
    End Property
#End Region

#Region "Display"
    Public Overrides Function ToDisplayHeader(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        ' Starts from the base result; labels are set only when it is Display or NoDetails.
        ToDisplayHeader = MyBase.ToDisplayHeader(cView, iDisplayContext)
        If ToDisplayHeader = QDeToDisplayResult.Display OrElse ToDisplayHeader = QDeToDisplayResult.NoDetails Then
            ' Cleared first so that only the external using node without an element shows a name.
            cView.Name = ""
            Select Case Me.Type
                Case QDeWhereUsedType.ProtocolRoot
                    cView.Text = (QDgGlobal.TextPool("249", "Usage information"))
                    cView.IconId = QDgConstants.IconId.WhereUsed
                Case QDeWhereUsedType.RootInternal
                    ' The root text reports whether any children exist.
                    If Deps.Count > 0 Then
                        cView.Text = (QDgGlobal.TextPool("ZVR", "References within this query:"))
                    Else
                        cView.Text = (QDgGlobal.TextPool("ZVK", "Found no references within this query!"))
                    End If
                    cView.IconId = QDgConstants.IconId.WhereUsed
                    cView.Bold = True
                Case QDeWhereUsedType.RootExternal
                    If Deps.Count > 0 Then
                        cView.Text = (QDgGlobal.TextPool("ZVQ", "References to other queries or reusable components:"))
                    Else
                        cView.Text = (QDgGlobal.TextPool("ZVJ", "Found no references to other queries or reusable components!"))
                    End If
                    cView.IconId = QDgConstants.IconId.WhereUsed
                    cView.Bold = True
                Case QDeWhereUsedType.UsedNodeInternal, QDeWhereUsedType.UsedNodeExternal
                    ' Read before the element's header runs, because that header rewrites
                    ' cView.Text, which then becomes the second fill value.
                    Dim vElementDescriptionEquals As String = Element.Description(QDeDescriptionType.ObjectName)
                    ' The element is expanded in the where-used area before its header is drawn,
                    ' so that header does not collapse this node.
                    Element.Expanded(QDeAreaType.WhereUsedInfo) = True
                    ToDisplayHeader = Element.ToDisplayHeader(cView, iDisplayContext)
                    ' After the element has filled the view, the view is bound back to this node,
                    ' so later events and loading reach the where-used node rather than the
                    ' element.
                    cView.ChangeModelObject(Me, False)
                    cView.Text = QDgGlobal.TextPool("ZVP", "&1 '&2' is used in...", New String() {vElementDescriptionEquals, cView.Text})
                    ' An expander appears before loading, so the user can open the node and so
                    ' start GetValues.
                    If Me.Type = QDeWhereUsedType.UsedNodeExternal AndAlso Me.Loaded = False Then
                        DirectCast(cView, QDbViewNode).Expander = True
                    End If
                    ' Set once the node has its children: a node without children (the element's header expanded it)
                    ' does not collapse, and would show its "Loading..." expanded.
                    cView.Expanded = Expanded(QDeAreaType.WhereUsedInfo)
                Case QDeWhereUsedType.UsingNodeInternal, QDeWhereUsedType.UsingNodeExternal
                    If Element Is Nothing Then
                        ' A node known only from a table row shows its stored type text and object
                        ' text, with the technical name as the view name.
                        cView.Text = String.Format("{0} '{1}'", Me.mObjectTypeText, Me.mObjectText)
                        cView.Name = Me.mObjectName
                        cView.IconId = Me.IconId
                    Else
                        ' Read before the element's header overwrites the view text, then put in
                        ' front of it.
                        Dim vElementDescriptionText As String = Element.Description(QDeDescriptionType.ObjectName)
                        ToDisplayHeader = Element.ToDisplayHeader(cView, iDisplayContext)
                        cView.Text = String.Format("{0} '{1}'", vElementDescriptionText, cView.Text)
                    End If
                    cView.ChangeModelObject(Me, False)
                    cView.Expanded = Expanded(QDeAreaType.WhereUsedInfo)
            End Select
        End If
    End Function
    ''' <summary>
    ''' Only used nodes whose view has no dependencies get the hidden root view; other nodes keep
    ''' the base result unchanged.
    ''' </summary>
    Public Overrides Function ToDisplayDetail(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        ' it is always opened
        ToDisplayDetail = QDeToDisplayResult.Dispose
        ToDisplayDetail = MyBase.ToDisplayDetail(cView, iDisplayContext)
        If cView.Deps.Count = 0 Then
            ' create a hidden dependency, so that the opened view retains the open state
            Dim vWhereUsed As QDbWhereUsedInfo = Nothing
            Dim vHiddenView As IQDView = Nothing
            Select Case mType
                Case QDeWhereUsedType.UsedNodeInternal
                    ' The hidden node's kind matches this node's side: internal nodes get an
                    ' internal root and external nodes an external one.
                    vWhereUsed = New QDbWhereUsedInfo(QDeWhereUsedType.RootInternal)
                Case QDeWhereUsedType.UsedNodeExternal
                    vWhereUsed = New QDbWhereUsedInfo(QDeWhereUsedType.RootExternal)
            End Select
            If vWhereUsed IsNot Nothing Then
                ' The header is drawn with no children, so the hidden view carries the "found no
                ' references" text.
                vHiddenView = vWhereUsed.ToDisplayViewGet(iDisplayContext, "")
                vWhereUsed.ToDisplayHeader(vHiddenView, iDisplayContext)
                'do not add the hidden dependency but insert it to enable open state (to avoid restriction of no-empty view)
                cView.Add(vHiddenView, -1)
            End If
        End If
    End Function
#End Region

#Region "Loading"
    ''' <summary>
    ''' Loads external references into the children only once, and only when IsAllowed. A redisplay
    ''' follows so the new children appear. The flag is set even when loading was not allowed, and
    ''' the function always returns True.
    ''' </summary>
    Public Function GetValues(Optional ByVal iReload As Boolean = False) As Boolean Implements IQDLoadOnDemand.GetValues
        If mLoaded = False AndAlso IsAllowed Then
            QDbWhereUsedManager.ExternalReferencesGet(mElement, Me.Children, Nothing)
            OnRedisplayNecessary(QDaChangeDetailEventArgs.AllChanged)
        End If
        mLoaded = True
        Return mLoaded
    End Function
    Public ReadOnly Property IsAllowed() As Boolean Implements IQDLoadOnDemand.IsAllowed
        Get
            ' Only an external used node that wraps an element can load, because the element is
            ' what the external reference lookup is given.
            If mType = QDeWhereUsedType.UsedNodeExternal AndAlso mElement IsNot Nothing Then
                Return True
            End If
            Return False
        End Get
    End Property
#End Region

#Region "Debug"
    ''' <summary>
    ''' Adds either the element's text or the stored type, code, text and name to the base debug
    ''' string.
    ''' </summary>
    Public Overrides ReadOnly Property _Debug() As String
        Get
            Dim vDebugText As String = MyBase._Debug
            If mElement Is Nothing Then
                vDebugText &= String.Format(": {0}[{1}] {2}[{3}]", mObjectTypeText, Me.mObjectType, Me.mObjectText, Me.mObjectName)
            Else
                vDebugText &= ": " & mElement.Description(QDeDescriptionType.Text)
            End If
            Return vDebugText
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Setting this to False lets the next GetValues load again; setting True stops any load.
    ''' </summary>
    Public Property Loaded() As Boolean Implements IQDLoadOnDemand.Loaded
        Get
            Return mLoaded
        End Get
        Set(ByVal value As Boolean)
            mLoaded = value
        End Set
    End Property

End Class
