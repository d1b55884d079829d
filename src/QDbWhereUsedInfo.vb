' Models one node of a where-used tree, which either wraps a model element or, when built from a
' backend table row, carries its own type code, type text, technical name and text. The node type
' chosen at construction or by FromTable decides how ToDisplayHeader labels the node and whether
' GetValues may fetch children. AddElementInfo builds a used node with its using nodes beneath
' this node. External used nodes get their children later through GetValues, which asks
' QDbWhereUsedManager for external references. Children, Add, Deps and AddElementInfo all share
' one lazily created child collection, and the header and detail rendering read its count.
Option Explicit On
Option Strict On

Partial Friend Class QDbWhereUsedInfo
    Inherits com.sap.bi.et.QueryDesigner.QDbModelBase
    Implements com.sap.bi.et.QueryDesigner.IQDLoadOnDemand

    '------------------------------------------------------------------------------
    Private Sub Init(ByVal iType As QDeWhereUsedType)
        ' Shared by every constructor, so the node type is set before the expansion state is
        ' derived from it.
        Me.mType = iType
    End Sub

    '------------------------------------------------------------------------------
    Public Sub New(ByVal iType As QDeWhereUsedType)
        ' Defaults for element-less nodes until FromTable overwrites them; Key and _Debug read
        ' these fields whenever no element is set.
        mObjectType = "ELEM"
        mObjectTypeText = "Element"
        Me.Init(iType)
        ' External used nodes start collapsed, because their children are fetched by GetValues
        ' instead of being added up front; every other node type starts expanded.
        Me.Expanded(QDeAreaType.WhereUsedInfo) = (iType <> QDeWhereUsedType.UsedNodeExternal)
    End Sub

    '------------------------------------------------------------------------------
    Public Sub New(ByVal iType As QDeWhereUsedType, _
                   ByVal iElement As QDbElement)
        ' Chains to the one-argument constructor so the defaults and expansion state are in place
        ' before the element is attached.
        Me.New(iType)
        Me.mElement = iElement
    End Sub

    '------------------------------------------------------------------------------
    Public Overrides Property Key() As String
        Get
            ' Without an element, the key joins type code, technical name and the node-type enum
            ' name, e.g. "REP", "Q1" and UsingNodeExternal give "REP_Q1_UsingNodeExternal". With
            ' an element the node takes the element's key, so two nodes wrapping the same element
            ' share a key. The setter discards any assigned value.
            If Me.Element Is Nothing Then
                Return String.Format("{0}_{1}_{2}", _
                                     Me.mObjectType, _
                                     Me.mObjectName, _
                                     Me.mType.ToString)
            Else
                Return Me.Element.Key
            End If
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    '------------------------------------------------------------------------------
    Private Function mChildren() As QDcWhereUsedInfo
        ' Creates the collection on first access, so Children, Add, Deps and AddElementInfo all
        ' see the same instance and never a Nothing field.
        If Me.gChildren Is Nothing Then
            Me.gChildren = New QDcWhereUsedInfo(QDgGlobal.DisplayClassAndMethod())
        End If
        Return Me.gChildren
    End Function

    '------------------------------------------------------------------------------
    Public Function Children() As QDcWhereUsedInfo
        Return Me.mChildren()
    End Function

    '------------------------------------------------------------------------------
    Public Sub Add(ByVal iWhereUsedInfo As QDbWhereUsedInfo)
        ' Appends with False as the second argument, the same flag AddElementInfo uses for direct
        ' users.
        Me.mChildren.Add(iWhereUsedInfo, False)
    End Sub

    '------------------------------------------------------------------------------
    Public Sub AddElementInfo(ByVal iUsed As QDbElement, _
                              ByVal iIsExternalUse As Boolean)
        Dim cUsingElement As QDbElement
        Dim cUsedNodeType As QDeWhereUsedType
        Dim cUsingNodeType As QDeWhereUsedType
        ' External and internal uses map to matching pairs of used and using node types, so the
        ' children below a used node always share its internal or external kind.
        If iIsExternalUse Then
            cUsedNodeType = QDeWhereUsedType.UsedNodeExternal
            cUsingNodeType = QDeWhereUsedType.UsingNodeExternal
        Else
            cUsedNodeType = QDeWhereUsedType.UsedNodeInternal
            cUsingNodeType = QDeWhereUsedType.UsingNodeInternal
        End If ' If iIsExternalUse
        ' The used node is always added to this node. For external use it gets no children here,
        ' because its children are loaded on demand by GetValues.
        Dim cUsedNode As New QDbWhereUsedInfo(cUsedNodeType)
        cUsedNode.mElement = iUsed
        Me.mChildren.Add(cUsedNode, False)
        If Not iIsExternalUse Then
            Dim cUsingNode As QDbWhereUsedInfo
            ' Every element that directly uses iUsed becomes a using node beneath the used node.
            For Each cUsingElement In iUsed.WhereUsed
                cUsingNode = New QDbWhereUsedInfo(cUsingNodeType)
                cUsingNode.mElement = cUsingElement
                cUsedNode.mChildren.Add(cUsingNode, False)
            Next cUsingElement
            ' for Symbols: expand usage to symbols, that use that symbol via formula variables
            If TypeOf iUsed Is QDbStructure Then
                Dim cSelectionElement As QDbElement = Nothing ' Dim... hier vor Schleife, um Compiler-Warnung zu vermeiden!)
                For Each cSelectionElement In iUsed.Using()
                    For Each cUsingElement In cSelectionElement.WhereUsed
                        If TypeOf cUsingElement Is QDbCondition OrElse
                           TypeOf cUsingElement Is QDbException Then
                            cUsingNode = New QDbWhereUsedInfo(cUsingNodeType)
                            cUsingNode.mElement = cUsingElement
                            ' Wenn wir kein Reusable Component sind, dann brauchen wir es nicht anzuzeigen,
                            ' denn es wird durch die Filter-Verwendung (Drilldown im Reusable-Filter) 
                            ' angezeigt. Wir zeigen es nur an, sofern dort noch ein Drilldown verbleibt.
                            cUsedNode.mChildren.Add(cUsingNode, True) 'nurWennExistiert
                        End If
                    Next cUsingElement
                Next cSelectionElement
            ElseIf TypeOf iUsed Is QDbDrilldown Then
                ' Where Used - in Reusable Filter predefined empty Drilldown
                Dim cDrilldown As QDbDrilldown = Nothing
                Dim cReusableFilter As QDbFilter = Nothing
                Dim cQuery As QDbQuery = Nothing
                ' Drilldown branch: finds the filter that holds the drilldown and, through it, the
                ' owning query.
                cDrilldown = CType(iUsed, QDbDrilldown)
                cReusableFilter = cDrilldown.ParentFilter()
                If cReusableFilter IsNot Nothing Then
                    ' Query conditions are added only when the parent filter exists and is not
                    ' reusable; otherwise nothing beyond the direct users is listed.
                    If cReusableFilter.Reusable = False Then
                        'Where Used - Reusable Filter - predefined Cond by Drilldown Char
                        cQuery = CType(iUsed.Parent(QDeElementType.Query), QDbQuery)
                        ' Parent may yield Nothing, for instance when the drilldown is not inside
                        ' a query, and then no condition is added.
                        If cQuery IsNot Nothing Then
                            Dim cConditionColl As QDcConditions = cQuery.Conditions
                            Dim cCondition As QDbCondition = Nothing
                            For Each cCondition In cConditionColl.Using
                                ' Keeps only conditions whose characteristic list includes the
                                ' drilldown's characteristic.
                                If cCondition.Characteristics.Contains(cDrilldown.Characteristic) Then
                                    cUsingNode = New QDbWhereUsedInfo(cUsingNodeType)
                                    cUsingNode.mElement = cCondition
                                    ' Skips a condition already present under the used node, so
                                    ' one condition is not listed twice.
                                    If cUsedNode.mChildren.Contains(cUsingNode) = False Then
                                        cUsedNode.mChildren.Add(cUsingNode, True)
                                    End If
                                End If
                            Next cCondition
                        End If
                    End If
                End If
            End If
        End If ' If Not iIsExternalUse
    End Sub ' Add

    '------------------------------------------------------------------------------
    Protected Overrides ReadOnly Property Deps() As QDcCollectionBase
        Get
            ' Exposes the child collection as dependencies, which is why the root headers can test
            ' Deps.Count to choose their found or not-found text.
            Return Me.mChildren()
        End Get
    End Property

    '------------------------------------------------------------------------------
    Public ReadOnly Property Type() As QDeWhereUsedType
        Get
            Return Me.mType
        End Get
    End Property

    '------------------------------------------------------------------------------
    Public ReadOnly Property Element() As QDbElement
        Get
            Return Me.mElement
        End Get
    End Property

    '------------------------------------------------------------------------------
    ' Transfer Field Symbols
    Public Function FromTable(ByVal isWhereUsedInfo As com.sap.bi.et.Communication.RZX0.RSZ_X_WHERE_USED_INFO) As Boolean
        ' A non-empty GUID is looked up in the global element registry. If it resolves, the node
        ' behaves as an element wrapper and the table's type and text fields are ignored.
        If isWhereUsedInfo.GUID <> "" Then
            Me.mElement = QDgGlobal.Elements(isWhereUsedInfo.GUID)
        End If
        ' Fallbacks for element-less rows. An empty type text becomes the type code and an empty
        ' text becomes the technical name, e.g. TYPE "REP", TYPE_TEXT "", TECHNAME "Q1", TEXT ""
        ' later displays as "REP 'Q1'".
        If Me.mElement Is Nothing Then
            Me.mObjectType = isWhereUsedInfo.TYPE
            Me.mObjectTypeText = isWhereUsedInfo.TYPE_TEXT
            If Me.mObjectTypeText = String.Empty Then
                Me.mObjectTypeText = Me.mObjectType
            End If
            Me.mObjectName = isWhereUsedInfo.TECHNAME
            Me.mObjectText = isWhereUsedInfo.TEXT
            If Me.mObjectText = String.Empty Then
                Me.mObjectText = Me.mObjectName
            End If
        End If
        ' Whatever type the constructor set, a node filled from a table row always becomes an
        ' external using node, and the function always reports success.
        Me.mType = QDeWhereUsedType.UsingNodeExternal
        Return True
    End Function

    '------------------------------------------------------------------------------
    Public Overridable Overloads Function ToDisplay(Optional ByVal iAreaType As QDeAreaType _
                                          = QDeAreaType.WhereUsedInfo) As IQDView
        ' Get DisplayContext for the current area
        Dim cDisplayContext As New QDbDisplayContext(iAreaType)
        ' Builds a fresh display context for the requested area, which defaults to the where-used
        ' area, and delegates to the context overload.
        Return Me.ToDisplay(cDisplayContext)
    End Function

    '------------------------------------------------------------------------------
    Public Overridable Overloads Function ToDisplay(ByVal iDisplayContext As QDbDisplayContext) _
                      As IQDView
        ' Gets a view with an empty name argument, lets the two-argument ToDisplay fill it, and
        ' returns that same view.
        Dim cView As IQDView = Me.ToDisplayViewGet(iDisplayContext, "")
        Me.ToDisplay(cView, iDisplayContext)
        Return cView
    End Function ' ToDisplay


    '------------------------------------------------------------------------------
    Public Overrides ReadOnly Property IconId() As Integer
        Get
            ' Element-less nodes map their type code to an icon, and some numeric codes share an
            ' icon with a letter code. A code matching no case ends the getter without Return, so
            ' the Integer default of 0 comes back. Element nodes use the element's icon.
            If Me.Element Is Nothing Then
                Select Case Me.mObjectType
                    Case "REP" : Return QDgConstants.IconId.Query
                    Case "SOB" : Return QDgConstants.IconId.SelectionObjectShared
                    Case "STR" : Return QDgConstants.IconId.StructureShared
                    Case "SEL" : Return QDgConstants.IconId.RestrictedKeyfigure
                    Case "CKF" : Return QDgConstants.IconId.CalculatedKeyfigure
                    Case "VAR" : Return QDgConstants.IconId.VariableShared
                    Case "ERPT" : Return QDgConstants.IconId.EnterpriseReport
                    Case "TMPL", "104" : Return QDgConstants.IconId.WebTemplate
                    Case "XLWB", "0" : Return QDgConstants.IconId.Workbook
                    Case "QVIW", "103" : Return QDgConstants.IconId.WebView
                    Case "BTMP" : Return QDgConstants.IconId.WebTemplate7X
                    Case "BITM" : Return QDgConstants.IconId.WebItem7X
                    Case "RASE", "101" : Return QDgConstants.IconId.ReportingAgent
                    Case "RRQA" : Return QDgConstants.IconId.ReportReportInterface
                    Case "BRSE" : Return QDgConstants.IconId.BroadcastSetting
                    Case "PLSE" : Return QDgConstants.IconId.PlanningServiceGUI
                    Case "PLSQ" : Return QDgConstants.IconId.PlanningSequenceGUI
                    Case "AGGR" : Return QDgConstants.IconId.Aggregates
                    Case "CTRT" : Return QDgConstants.IconId.CurrencyTranslation
                    Case "UOMT" : Return QDgConstants.IconId.UnitTranslation
                    Case "DTPA" : Return QDgConstants.IconId.DataTransferProcess
                    Case "ISIP" : Return QDgConstants.IconId.InfoPackage
                    Case "KPDF" : Return QDgConstants.IconId.KPIDefinition
                    Case "XCLS" : Return QDgConstants.IconId.Xcelsius
                    Case "ANPR" : Return QDgConstants.IconId.AnalysisProcess
                    Case "CRWB", "102" : Return QDgConstants.IconId.CrystalReport
                    Case "AZEX" : Return QDgConstants.IconId.AnalysisOfficeWDComponent
                    Case "AZAP" : Return QDgConstants.IconId.AnalysisOfficeWDApplication
                    Case "AAOE" : Return QDgConstants.IconId.AnalysisOfficeExcel
                    Case "AAOP" : Return QDgConstants.IconId.AnalysisOfficePPT
                End Select
            Else
                Return Me.Element.IconId
            End If
        End Get
    End Property ' IconId


    '------------------------------------------------------------------------------
    Public Overrides Function ToDisplayHeader(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        ' Node-specific text and icons are applied only when the base result is Display or
        ' NoDetails. Any other result is returned unchanged.
        Dim cToDisplayResult As QDeToDisplayResult = MyBase.ToDisplayHeader(cView, iDisplayContext)
        If cToDisplayResult = QDeToDisplayResult.Display OrElse _
           cToDisplayResult = QDeToDisplayResult.NoDetails Then
            ' Name is cleared first, and only element-less using nodes set it again, to their
            ' technical name.
            cView.Name = String.Empty
            Dim cObjectName As String
            Select Case Me.Type
                Case QDeWhereUsedType.ProtocolRoot
                    cView.Text = QDgGlobal.TextPool("249", "Usage information", _
                                                    New String() {})  ' CV_SearchWUSED_22
                    cView.IconId = QDgConstants.IconId.WhereUsed
                Case QDeWhereUsedType.RootInternal
                    ' Root headers choose between the found and not-found text by child count.
                    If Me.Deps.Count > 0 Then
                        cView.Text = QDgGlobal.TextPool("ZVR", "References within this query:", _
                                                        New String() {})  ' 943, CV_SearchWUSED
                    Else
                        cView.Text = QDgGlobal.TextPool("ZVK", "Found no references within this query!", _
                                                        New String() {})  ' CV_SearchWUSED
                    End If
                    cView.IconId = QDgConstants.IconId.WhereUsed
                    cView.Bold = True
                Case QDeWhereUsedType.RootExternal
                    If Me.Deps.Count > 0 Then
                        cView.Text = QDgGlobal.TextPool("ZVQ", "References to other queries or reusable components:", _
                                                        New String() {})  ' CV_SearchWUSED
                    Else
                        cView.Text = QDgGlobal.TextPool("ZVJ", "Found no references to other queries or reusable components!", _
                                                        New String() {})  ' CV_SearchWUSED
                    End If
                    cView.IconId = QDgConstants.IconId.WhereUsed
                    cView.Bold = True
                Case QDeWhereUsedType.UsedNodeInternal, _
                     QDeWhereUsedType.UsedNodeExternal
                    ' The object name is read before the element's header overwrites cView.Text.
                    ' Both values then fill the "&1 '&2' is used in..." pattern, with &1 as the
                    ' object name and &2 as the element's header text.
                    cObjectName = Me.Element.Description(QDeDescriptionType.ObjectName)
                    ' Make sure that expanding is possible
                    Me.Element.Expanded(QDeAreaType.WhereUsedInfo) = True
                    ' Need to do real-care, as we want to display the WHOLE subtree
                    ' for elements in the WhereUsedInfo. Therefore we need the cascading
                    ' attributes to be set from the root.
                    cToDisplayResult = Me.Element.ToDisplayHeader(cView, iDisplayContext)
                    ' After the element has drawn the header, the view is rebound to this node, so
                    ' its expansion state comes from the where-used node and not from the element.
                    cView.ChangeModelObject(Me, False)
                    cView.Expanded = Me.Expanded(QDeAreaType.WhereUsedInfo)
                    ' CV_ARSCHBACKEN_950:
                    cView.Text = QDgGlobal.TextPool("ZVP", "&1 '&2' is used in...", _
                                         New String() {cObjectName, cView.Text})


                    ' An external used node not yet loaded still gets an expander, even though its
                    ' children do not exist yet.
                    If Me.Type = QDeWhereUsedType.UsedNodeExternal AndAlso Not Me.Loaded Then
                        CType(cView, QDbViewNode).Expander = True
                    End If

                Case QDeWhereUsedType.UsingNodeInternal, _
                     QDeWhereUsedType.UsingNodeExternal
                    If Me.Element Is Nothing Then
                        ' Element-less using nodes show "type text 'text'", carry the technical
                        ' name as view name, and take the icon from the type-code mapping.
                        cView.Text = String.Format("{0} '{1}'", Me.mObjectTypeText, Me.mObjectText)
                        cView.Name = Me.mObjectName
                        cView.IconId = Me.IconId
                    Else
                        cObjectName = Me.Element.Description(QDeDescriptionType.ObjectName)
                        cToDisplayResult = Me.Element.ToDisplayHeader(cView, iDisplayContext)
                        cView.Text = String.Format("{0} '{1}'", cObjectName, cView.Text)
                    End If
                    cView.ChangeModelObject(Me, False)
                    cView.Expanded = Me.Expanded(QDeAreaType.WhereUsedInfo)
            End Select
        End If
        Return cToDisplayResult
    End Function ' ToDisplayHeader


    '------------------------------------------------------------------------------
    Public Overrides Function ToDisplayDetail(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        Dim cToDisplayResult As QDeToDisplayResult = MyBase.ToDisplayDetail(cView, iDisplayContext)
        ' On expanding the whole model, we might run into an issue:
        ' The WhereUsed object is visually expanded. After ToDisplayHeader and ToDisplayDetail it
        ' can be that no children exist, as we've got no usage info. In this case, the deepest node
        ' will get the expander, but will not display children (as they don't exist).
        ' Therefore, if we do have a node without any children, we add a dummy one, causing
        ' the expander to entirely disappear.
        If cView.Deps.Count = 0 Then
            ' Only used nodes get a dummy child. The dummy is a root of the matching kind with no
            ' children, so its header renders the not-found text, e.g. an internal used node shows
            ' "Found no references within this query!".
            Dim cWUI As QDbWhereUsedInfo = Nothing
            Dim cView2 As IQDView = Nothing
            If Me.Type = QDeWhereUsedType.UsedNodeInternal Then cWUI = New QDbWhereUsedInfo(QDeWhereUsedType.RootInternal)
            If Me.Type = QDeWhereUsedType.UsedNodeExternal Then cWUI = New QDbWhereUsedInfo(QDeWhereUsedType.RootExternal)
            ' We don't need subject-specific infos here - and it IS a dummy... --> Use default parameters
            If cWUI IsNot Nothing Then
                cView2 = cWUI.ToDisplayViewGet(iDisplayContext, "")
                cWUI.ToDisplayHeader(cView2, iDisplayContext)
                cView.Add(cView2, -1)
            End If
        End If

        Return cToDisplayResult
    End Function ' ToDisplayDetail


#Region "   ILoadOnDemand"

    '------------------------------------------------------------------------------
    Public Function GetValues(Optional ByVal iReload As Boolean = False) As Boolean _
        Implements IQDLoadOnDemand.GetValues
        Dim cLoadOK As Boolean = True
        ' Fetches only while not yet loaded and only when IsAllowed holds. After the check,
        ' mLoaded is set to True on every call, whether or not anything was fetched.
        If Me.mLoaded = False AndAlso Me.IsAllowed Then
            ' External references of the wrapped element are added to this node's own children,
            ' and a full redisplay is then requested so the view picks them up.
            QDbWhereUsedManager.ExternalReferencesGet(Me.mElement, Me.Children(), Nothing)
            Me.OnRedisplayNecessary(QDaChangeDetailEventArgs.AllChanged)
        End If
        Me.mLoaded = cLoadOK
        Return Me.mLoaded
    End Function

    '------------------------------------------------------------------------------
    Public ReadOnly Property IsAllowed() As Boolean Implements IQDLoadOnDemand.IsAllowed
        Get
            ' On-demand loading applies only to external used nodes that wrap an element, the same
            ' nodes that start collapsed and receive a forced expander.
            Return Me.Type = QDeWhereUsedType.UsedNodeExternal AndAlso _
                   Me.mElement IsNot Nothing
        End Get
    End Property

    '------------------------------------------------------------------------------
    Public Property Loaded() As Boolean Implements IQDLoadOnDemand.Loaded
        Get
            Return Me.mLoaded
        End Get
        Set(ByVal Value As Boolean)
            ' Setting this back to False makes the next GetValues call fetch again for an allowed
            ' node.
            Me.mLoaded = Value
        End Set
    End Property

#End Region ' ILoadOnDemand


#Region "   Debugging"

    '-------------------------------------------------------------------------------
    Public Overrides ReadOnly Property _Debug() As String
        Get
            Dim cDebugString As String
            cDebugString = MyBase._Debug
            ' Element-less nodes append "type text[type code] text[technical name]". Element nodes
            ' append the element's text description.
            If Me.Element Is Nothing Then
                cDebugString += String.Format(": {0}[{1}] {2}[{3}]", _
                                       Me.mObjectTypeText, _
                                       Me.mObjectType, _
                                       Me.mObjectText, _
                                       Me.mObjectName _
                                       )
            Else
                cDebugString += ": " & Me.Element.Description(QDeDescriptionType.Text)
            End If
            Return cDebugString
        End Get
    End Property
#End Region ' Debugging

End Class
