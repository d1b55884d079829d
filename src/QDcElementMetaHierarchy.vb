''' <summary>
''' Key-figure metadata collection that can arrange its elements into a folder tree for display.
''' FromTable builds folder nodes under the root KeyfigureFolder and records them by name in
''' mNodeLookup. GetValues then hangs each loaded element as a leaf under its folder, and ToDisplay
''' walks the tree into the view. FromTable must run before GetValues for folder placement to
''' happen. When the root holds no folders, display falls back to the flat base behaviour.
''' </summary>
Friend Class QDcElementMetaHierarchy
    Inherits QDcElementMeta
    ''' <summary>
    ''' Root of the folder tree; Clear replaces it with a fresh empty root rather than emptying it.
    ''' </summary>
    Private mKeyfigureFolder As QDbKeyfigureHierarchy

    '2007-11-28: needed for sorting keyfiguers beneath their folders (flat)
    Private mFolders As QDcElementMetaHierarchy
    Private mNodeLookup As New Hashtable
    Private Sub Init()
        mKeyfigureFolder = New QDbKeyfigureHierarchy("1KYFNM", QDgGlobal.TextPool("068", "Key figures"))
        Me.IsContainingQueryElements = False
    End Sub
    Public Sub New(ByVal iDebugId As String)
        MyBase.New(iDebugId)
        Init()
    End Sub
    Public Sub New(ByVal iCollectionParent As IQDDisplayable, ByVal iDebugId As String)
        MyBase.New(iCollectionParent, iDebugId)
        Init()
    End Sub
    Public Sub New(ByVal iCollectionParent As IQDDisplayable, ByVal iInfoObjectType As QDeInfoObjectType, ByVal iDebugId As String)
        MyBase.New(iCollectionParent, iDebugId)
        Init()
        Me.mInfoObjectType = iInfoObjectType
        '2007-11-28: Folders
        If iInfoObjectType <> QDeInfoObjectType.DataPackage Then
            ' The folders collection is created with type DataPackage, so its own constructor
            ' skips this branch and the nesting stops after one level.
            mFolders = New QDcElementMetaHierarchy(CollectionParent, QDeInfoObjectType.DataPackage, "QDcElementMetaHierarchy-Folders")
        End If
    End Sub

    Private ReadOnly Property NodeType() As String
        Get
            ' Only calculated and restricted key-figure collections get a node-type code; every
            ' other type yields an empty string, which FromTable compares against each row's
            ' NODETYPE.
            Select Case mInfoObjectType
                Case QDeInfoObjectType.CalculatedKeyFigures
                    Return "CKFN"
                Case QDeInfoObjectType.RestrictedKeyFigures
                    Return "SELN"
                Case Else
                    Return ""
            End Select
        End Get
    End Property

    Public Overrides Sub Clear()
        MyBase.Clear()
        mNodeLookup.Clear()
        mKeyfigureFolder = New QDbKeyfigureHierarchy("1KYFNM", QDgGlobal.TextPool("068", "Key figures"))

    End Sub

    Public Sub FromTable(ByVal itHierarchy As com.sap.bi.et.Communication.RZX0.RSZ_X_IOBJ_HIETable)

        Dim vProvider As QDbInfoProvider = CollectionParent
        Dim vHieRow As com.sap.bi.et.Communication.RZX0.RSZ_X_IOBJ_HIE
        Dim vKeyfigure As QDbKeyfigureHierarchy
        Dim vParent As QDbKeyfigureHierarchy
        Dim vNodeType As String
        Dim vLookup As New Hashtable
        mNodeLookup = New Hashtable
        vNodeType = NodeType
        vLookup.Add(0, KeyfigureFolder)
        For Each vHieRow In itHierarchy
            ' Id 0 is the root. Hashtable returns Nothing for an unknown key, so a row whose
            ' parent is not yet seen is skipped along with its subtree. Rows (NODEID 5, PARENTID
            ' 0) then (NODEID 7, PARENTID 5) give root > 5 > 7, but in reversed order row 7 is
            ' dropped.
            vParent = vLookup.Item(CInt(vHieRow.PARENTID))
            If Not vParent Is Nothing Then
                If vHieRow.NODETYPE = vNodeType Then
                    vKeyfigure = New QDbKeyfigureHierarchy(vHieRow.NODENAME, vHieRow.TXTLG)
                    If Not vKeyfigure Is Nothing Then
                        ' Folder nodes are marked DataPackage, which ToDisplay treats as a folder
                        ' rather than a key-figure leaf.
                        vKeyfigure.NodeType = QDeInfoObjectType.DataPackage
                        vParent.Nodes.Add(vKeyfigure, True)
                        ' Hashtable.Add throws on a repeated key, so a repeated NODEID or folder
                        ' name in the table ends the build with an exception.
                        vLookup.Add(CInt(vHieRow.NODEID), vKeyfigure)
                        mNodeLookup.Add(vKeyfigure.Name, vKeyfigure)
                    End If
                End If
            End If
        Next vHieRow

    End Sub

    Public Overrides Function GetValues(Optional ByVal iReload As Boolean = False) As Boolean
        Dim vReturn As Boolean = Loaded
        If Not vReturn OrElse iReload Then
            vReturn = MyBase.GetValues(iReload)
            If vReturn Then
                ' An empty root means FromTable found no folders, so no leaves are built and
                ' ToDisplay shows the flat list.
                If KeyfigureFolder.Nodes.Count > 0 Then
                    If Not mNodeLookup Is Nothing Then
                        Dim vKeyfigure As IQDKeyfigure
                        For Each vKeyfigure In Me
                            With CType(vKeyfigure, QDbElement)
                                Dim vNewKeyfigure As New QDbKeyfigureHierarchy(.Name.Value, .Text.ValueResolved)
                                If Not vNewKeyfigure Is Nothing Then
                                    vNewKeyfigure.NodeType = QDeInfoObjectType.KeyFigure
                                    vNewKeyfigure.Keyfigure = vKeyfigure
                                    ' A key figure whose Folder text matches a name stored by
                                    ' FromTable goes under that folder; one with no Folder, or
                                    ' with an unknown one, goes straight under the root.
                                    If Not vKeyfigure.Folder Is Nothing AndAlso mNodeLookup.Contains(vKeyfigure.Folder.ToString) Then
                                        CType(mNodeLookup.Item(vKeyfigure.Folder.ToString), QDbKeyfigureHierarchy).Nodes.Add(vNewKeyfigure, True)
                                    Else
                                        KeyfigureFolder.Nodes.Add(vNewKeyfigure, True)
                                    End If
                                End If
                            End With
                        Next vKeyfigure
                    End If
                End If
            End If
        End If
        Return vReturn
    End Function

    Public ReadOnly Property KeyfigureFolder() As QDbKeyfigureHierarchy
        Get
            Return mKeyfigureFolder
        End Get
    End Property

    Public Overloads Function ToDisplay(ByVal iHierarchyNode As QDbKeyfigureHierarchy, ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        Dim vToDisplay As IQDDisplayable
        Dim vResult As QDeToDisplayResult
        Dim vReturn As QDeToDisplayResult = QDeToDisplayResult.Display
        Dim vView As IQDView
        Dim vNode As QDbKeyfigureHierarchy
        ' Leaves of type KeyFigure are shown through their own key figure's view and are added
        ' only when both header and detail return Display. Any other node becomes a folder row,
        ' which is filled by recursing into it.
        For Each vNode In iHierarchyNode.Nodes
            If vNode.NodeType = QDeInfoObjectType.KeyFigure Then
                vToDisplay = vNode.Keyfigure
                vView = vToDisplay.ToDisplayViewGet(iDisplayContext)
                vResult = vToDisplay.ToDisplayHeader(vView, iDisplayContext)
                If vResult = QDeToDisplayResult.Display Then
                    vResult = vToDisplay.ToDisplayDetail(vView, iDisplayContext)
                End If
                If vResult = QDeToDisplayResult.Display Then
                    cView.Add(vView, -1)
                End If
            Else
                vView = cView.Add(vNode.Text, -1, False, False, False, iDisplayContext, mFolders, True, vNode.Name)
                vView.Name = vNode.Name
                ToDisplay(vNode, vView, iDisplayContext)  'recursive call
            End If
        Next vNode
        ' Always Display, whatever the children returned.
        Return vReturn
    End Function

    Public Overrides Function ToDisplay(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        Dim vReturn As QDeToDisplayResult = QDeToDisplayResult.Display
        If KeyfigureFolder.Nodes.Count > 0 Then
            cView.BeginInit()
            vReturn = ToDisplay(KeyfigureFolder, cView, iDisplayContext)
            cView.EndInit()
        Else
            vReturn = MyBase.ToDisplay(cView, iDisplayContext)
        End If
        Return vReturn
    End Function

    Public Overrides Sub Insert(ByVal iIndex As Integer, ByVal iValue As QDbElement)
        MyBase.Insert(iIndex, iValue)
        ' The new element is appended as a leaf directly under the root, with no folder lookup in
        ' mNodeLookup. With no folders present, nothing is added to the tree.
        If KeyfigureFolder.Nodes.Count > 0 Then
            Dim vKeyfigure As QDbKeyfigureHierarchy = New QDbKeyfigureHierarchy(iValue.Name.Value, iValue.Text.ValueResolved)
            If Not vKeyfigure Is Nothing Then
                vKeyfigure.NodeType = QDeInfoObjectType.KeyFigure
                vKeyfigure.Keyfigure = iValue
                KeyfigureFolder.Nodes.Add(vKeyfigure, True)
            End If
        End If
    End Sub

End Class
