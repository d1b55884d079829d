#Region "Imports"
Imports Syncfusion.Windows.Forms.Grid
#End Region


''' <summary>
''' Key figures of an info provider. Besides the flat list it owns a folder tree rooted at
''' KeyfigureFolder, which FromTable fills and ToDisplay prefers over the flat list.
''' </summary>
Friend Class QDcKeyFigure
    Inherits QDcInfoObject

    Private mKeyfigureFolder As QDbKeyfigureHierarchy

#Region "Initialization"
    Private Sub Init()
        ' The root folder is created here, once per instance. FromTable hangs every row with
        ' PARENTID 0 on it, so it must exist before FromTable runs.
        mKeyfigureFolder = New QDbKeyfigureHierarchy("1KYFNM", QDgGlobal.TextPool("068", "Key figures"))
        Bold = True
    End Sub

    ''' <summary>
    ''' Creates a new object of QDcKeyFigure
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal iDebugId As String)
        MyBase.New(iDebugId)

        Init()
    End Sub

    ''' <summary>
    ''' Creates a new object of QDcKeyFigure
    ''' </summary>
    ''' <param name="iCollectionParent"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal iCollectionParent As IQDDisplayable, ByVal iDebugId As String)
        MyBase.New(iCollectionParent, iDebugId)

        Init()
    End Sub
#End Region

#Region "Collection access"
    Public Overloads Function Add(ByVal iValue As QDbKeyFigure) As Integer
        Return Add(iValue, False)
    End Function

    Public Shadows Sub Remove(ByVal iValue As QDbKeyFigure)
        MyBase.Remove(iValue)
    End Sub

    Public Shadows Function Contains(ByVal iValue As QDbKeyFigure) As Boolean
        Return MyBase.Contains(iValue)
    End Function

    Public Shadows Sub Insert(ByVal iIndex As Integer, ByVal iValue As QDbKeyFigure)
        MyBase.Insert(iIndex, iValue)
    End Sub

    Default Public Shadows Property Item(ByVal iIndex As Integer) As QDbKeyFigure
        Get
            Return MyBase.Item(iIndex)
        End Get
        Set(ByVal Value As QDbKeyFigure)
            MyBase.Item(iIndex) = Value
        End Set
    End Property

    Default Public Shadows Property Item(ByVal iKey As String) As QDbKeyFigure
        Get
            Return MyBase.Item(iKey)
        End Get
        Set(ByVal Value As QDbKeyFigure)
            MyBase.Item(iKey) = Value
        End Set
    End Property

    Public Shadows Property IndexOf(ByVal iValue As QDbKeyFigure) As Integer
        Get
            Return MyBase.IndexOf(iValue)
        End Get
        Set(ByVal Value As Integer)
            MyBase.IndexOf(iValue) = Value
        End Set
    End Property
#End Region

#Region "FromTable"
    ''' <summary>
    ''' Builds the key figure folder hierarchy from the hierarchy table
    ''' </summary>
    ''' <param name="itHierarchy">Hierarchy table</param>
    ''' <remarks></remarks>
    Public Sub FromTable(ByVal itHierarchy As com.sap.bi.et.Communication.RZX0.RSZ_X_IOBJ_HIETable)

        '($$$) Herachy information is stored in itHierarchy in RSZ_X_IOBJ_HIETable structure with following entries:
        'PARENTNM : ParentName
        'NODENM   : Node Name (only relevant for NODETYPE 'NODE')
        'NODETYPE: NODE (a sub folder) or KYF (a key figure)
        'NODENAME: KYF in NODETYPE: Name of Key figure
        'Attention: This field has two different meanings, depending on NODETYPE
        'TXTLG: Long text of Key figure
        'NODEID,PARENTID: Technical key of structure

        ' Logic:
        '   Read whole hierarchy information to set up logical hierarchy
        '   Grouping happens via setting the property Nodes for QDbKeyFigure objects, which represent folders
        '   Then sort order is uniquely defined by NODEID which has to be remembered for kyf as well as node objects
        '   along with pointer information to the hierarchie

        Dim oDefaultFolder As QDbKeyfigureHierarchy
        Dim oDefaultFolderChild As QDbKeyfigureHierarchy
        ' Maps NODEID to folder. Only folders are registered, so a key figure row can never
        ' act as a parent.
        Dim keyFoldersRemember As New System.Collections.Hashtable
        Dim oKeyFigure As QDbKeyFigure

        ' Rows are read in table order, so a parent row must come before its children. A child
        ' whose PARENTID is not yet in the map gets Nothing from the Hashtable and is skipped
        ' without error.
        For Each oHierarchyEntry As com.sap.bi.et.Communication.RZX0.RSZ_X_IOBJ_HIE In itHierarchy
            ' Every top-level row maps to the same root folder. Hashtable.Add throws on a
            ' repeated NODEID, and CInt throws on a non-numeric ID.
            If CInt(oHierarchyEntry.PARENTID) = 0 Then
                keyFoldersRemember.Add(CInt(oHierarchyEntry.NODEID), KeyfigureFolder)
            Else
                oDefaultFolder = CType(keyFoldersRemember(CInt(oHierarchyEntry.PARENTID)), QDbKeyfigureHierarchy)
                If Not (oDefaultFolder Is Nothing) Then
                    If oHierarchyEntry.NODETYPE = "NODE" Then
                        oDefaultFolderChild = New QDbKeyfigureHierarchy(oHierarchyEntry.NODENAME, oHierarchyEntry.TXTLG)
                        If Not (oDefaultFolderChild Is Nothing) Then
                            oDefaultFolderChild.NodeType = QDeInfoObjectType.DataPackage
                            oDefaultFolder.Nodes.Add(oDefaultFolderChild, True)
                            keyFoldersRemember.Add(CInt(oHierarchyEntry.NODEID), oDefaultFolderChild)
                        End If
                    ElseIf oHierarchyEntry.NODETYPE = "KYF" Then
                        ' Key figure rows are matched by NODENAME against this collection. If
                        ' that yields Nothing, the row is dropped and the tree only shows key
                        ' figures already loaded here.
                        oKeyFigure = Item(oHierarchyEntry.NODENAME)
                        If Not (oKeyFigure Is Nothing) Then
                            oDefaultFolderChild = New QDbKeyfigureHierarchy(oKeyFigure.Name.Value, oKeyFigure.Text.ValueResolved)
                            oDefaultFolderChild.NodeType = QDeInfoObjectType.KeyFigure
                            oDefaultFolderChild.Keyfigure = oKeyFigure
                            oDefaultFolder.Nodes.Add(oDefaultFolderChild, True)
                        End If
                    End If
                End If
            End If
        Next

        ' The map is only needed while the tree is being built.
        keyFoldersRemember.Clear()
    End Sub
#End Region

#Region "Hierarchy Access"

    Public ReadOnly Property KeyfigureFolder() As QDbKeyfigureHierarchy
        Get
            Return mKeyfigureFolder
        End Get
    End Property

    ''' <summary>
    ''' Walks the folder tree depth first. A key figure leaf is appended only if both its header
    ''' and detail return Display. A folder adds its own view and recurses into it. The result
    ''' is always Display, whatever the children return.
    ''' </summary>
    Public Overloads Function ToDisplay(ByVal iHierarchyNode As QDbKeyfigureHierarchy, ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        Dim oHierarchyNode As QDbKeyfigureHierarchy
        Dim oDisplayable As IQDDisplayable
        Dim oView As IQDView
        Dim vToDisplayAction As QDeToDisplayResult = QDeToDisplayResult.Display
        Dim vActionResult As QDeToDisplayResult

        For Each oHierarchyNode In iHierarchyNode.Nodes
            If oHierarchyNode.NodeType = QDeInfoObjectType.KeyFigure Then
                'Context
                oDisplayable = oHierarchyNode.Keyfigure

                'Header
                oView = oDisplayable.ToDisplayViewGet(iDisplayContext, "")

                'Own
                vActionResult = oDisplayable.ToDisplayHeader(oView, iDisplayContext)
                If vActionResult = QDeToDisplayResult.Display Then
                    vActionResult = oDisplayable.ToDisplayDetail(oView, iDisplayContext)
                End If
                If vActionResult = QDeToDisplayResult.Display Then
                    cView.Add(oView, -1)
                End If
            Else
                'Context
                oView = cView.Add(oHierarchyNode.Text, -1, False, False, False, iDisplayContext, Me, True, oHierarchyNode.Name, -1)
                oView.Name = oHierarchyNode.Name
                ToDisplay(oHierarchyNode, oView, iDisplayContext)
            End If
        Next

        Return vToDisplayAction
    End Function

    ''' <summary>
    ''' Little trick to avoid the using of the 'Loaded' property for avoid traversing the entire hierarchy on receive tree data
    ''' </summary>
    ''' <param name="cView"></param>
    ''' <param name="iDisplayContext"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Overrides Function ToDisplay(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        Dim vActionResult As QDeToDisplayResult = QDeToDisplayResult.Display
        Dim oInfoProvider As QDbInfoProvider

        ' Without a parent info provider, the restricted and calculated nodes are skipped.
        oInfoProvider = CollectionParent

        '($$$) hierarchical KeyFigure
        If KeyfigureFolder.Nodes.Count > 0 Then
            cView.BeginInit()
            vActionResult = ToDisplay(KeyfigureFolder, cView, iDisplayContext)
            cView.EndInit()
        ElseIf Count > 0 Then
            'Elementary root only
            vActionResult = MyBase.ToDisplay(cView, iDisplayContext)
        End If

        If Not (oInfoProvider Is Nothing) Then
            Dim oView As IQDView
            If oInfoProvider.RestrictedExist Then
                oView = oInfoProvider.RestrictedKeyfigures.ToDisplay(iDisplayContext)
                ' The view returned here must be a QDbViewNode, or this cast throws. The tags
                ' "1" and "0" tell the two inserted nodes apart.
                CType(oView, QDbViewNode).Tag = "1"
                cView.Add(oView, 0)
            End If

            If oInfoProvider.CalculatedExist Then
                oView = oInfoProvider.CalculatedKeyfigures.ToDisplay(iDisplayContext)
                CType(oView, QDbViewNode).Tag = "0"
                cView.Add(oView, 0)
            End If
        End If

        Return vActionResult
    End Function
#End Region

#Region "Command handling"

    ''' <summary>
    ''' Enables NewCalculated and NewRestricted only in info provider areas. The base call runs
    ''' afterwards on the same ByRef result, so it has the last word.
    ''' </summary>
    Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext, ByRef cResult As QDeCommandAllowed)
        If QDgGlobal.AreaChecks.AreaIsInfoProvider(iCommandContext.AreaType) Then
            Select Case iCommand.Name
                Case "NewCalculated", "NewRestricted"
                    QDgGlobal.ToCommandAllowed(True, cResult)
            End Select
        End If

        MyBase.CommandAllowed(iCommand, iCommandContext, cResult)
    End Sub

    Public Overrides Sub ContextMenu(ByVal iCommandContext As QDbCommandContext, ByRef cPopupMenu As QDePopupMenu)
        If QDgGlobal.AreaChecks.AreaIsInfoProvider(iCommandContext.AreaType) Then
            ' Or adds the two entries to the flags already set; it does not replace them.
            cPopupMenu = cPopupMenu Or QDePopupMenu.CalculatedNew Or QDePopupMenu.RestrictedNew
        End If

        MyBase.ContextMenu(iCommandContext, cPopupMenu)
    End Sub
#End Region

End Class
