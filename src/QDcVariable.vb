' Typed collections over the project's collection base classes: QDcVariable holds QDbVariable
' entries and also serves them to the selector API through ISelVariables, while QDcView holds
' IQDView entries. Each typed member casts its argument or result and delegates to the base, so
' ordering, key lookup and duplicate handling come from there. Both Clone methods build a new
' collection and add the same entry objects, not copies. QDcVariable also adds the Variable
' context-menu flag and enables the NewVariable command before handing on to the base.
Imports com.sap.bi.et.selector.api

Friend Class QDcVariable
    Inherits QDcElementMeta
    Implements ISelVariables

#Region "Constructors"
    Public Sub New(ByVal iDebugId As String)
        MyBase.New(iDebugId)
    End Sub

    Public Sub New(ByVal iCollectionParent As IQDDisplayable, ByVal iDebugId As String)
        MyBase.New(iCollectionParent, iDebugId)
    End Sub

    ''' <summary>
    ''' Stores the info-object type in the inherited field after the base constructor has run.
    ''' </summary>
    Public Sub New(ByVal iCollectionParent As IQDDisplayable, ByVal iInfoObjectType As QDeInfoObjectType, ByVal iDebugId As String)
        MyBase.New(iCollectionParent, iDebugId)
        mInfoObjectType = iInfoObjectType
    End Sub
#End Region

    ''' <summary>
    ''' Duplicates are refused unless asked for; the returned index is what the selector Add wrapper
    ''' tests for success.
    ''' </summary>
    Public Overridable Overloads Function Add(ByVal iValue As QDbVariable, Optional ByVal iWithDuplicates As Boolean = False) As Integer
        Return MyBase.Add(iValue, iWithDuplicates)
    End Function

    Public Overridable Overloads Sub AddRange(ByVal iEntries As QDcVariable, Optional ByVal iWithDuplicates As Boolean = False)
        MyBase.AddRange(CType(iEntries, QDcElement), iWithDuplicates)
    End Sub

    Public Overridable Overloads Sub Remove(ByVal iValue As QDbVariable)
        MyBase.Remove(iValue)
    End Sub

    Public Overridable Overloads Function Contains(ByVal iValue As QDbVariable) As Boolean
        Return MyBase.Contains(CType(iValue, QDbElement))
    End Function

    Public Overridable Overloads Sub Insert(ByVal iIndex As Integer, ByVal iValue As QDbVariable, Optional ByVal iWithDuplicates As Boolean = False)
        MyBase.Insert(iIndex, CType(iValue, IQDCollectionEntry), iWithDuplicates)
    End Sub

    Default Public Overridable Overloads Property Item(ByVal iIndex As Integer) As QDbVariable
        Get
            Return CType(MyBase.Item(iIndex), QDbVariable)
        End Get
        Set(ByVal value As QDbVariable)
            MyBase.Item(iIndex) = CType(value, QDbElement)
        End Set
    End Property

    Public Overloads Property IndexOf(ByVal iValue As QDbVariable) As Integer
        Get
            Return MyBase.IndexOf(iValue)
        End Get

        Set(ByVal Value As Integer)
            MyBase.IndexOf(iValue) = Value
        End Set
    End Property

    Default Public Overridable Overloads Property Item(ByVal iKey As String) As QDbVariable
        Get
            Return CType(MyBase.Item(iKey), QDbVariable)
        End Get
        Set(ByVal value As QDbVariable)
            MyBase.Item(iKey) = CType(value, QDbElement)
        End Set
    End Property

    ''' <summary>
    ''' The result keeps this collection's parent and receives each entry through Add with
    ''' duplicates off, so the entry objects are shared with the original.
    ''' </summary>
    Public Overloads Function Clone() As QDcVariable
        Dim lVar As QDbVariable
        Dim lResult As New QDcVariable(pCollectionParent, "QDcVariable::Clone")

        For Each lVar In Me
            lResult.Add(lVar)
        Next

        Return lResult
    End Function

    Public Overrides Sub ContextMenu(ByVal iCommandContext As QDbCommandContext, ByRef cPopupMenu As QDePopupMenu)
        ' The Variable flag is added before the base call, so the base receives a menu that
        ' already includes it and can extend it further.
        cPopupMenu = cPopupMenu Or QDePopupMenu.Variable
        MyBase.ContextMenu(iCommandContext, cPopupMenu)
    End Sub

    Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext, ByRef cResult As QDeCommandAllowed)
        ' NewVariable is switched on here, but the base method still runs afterwards on the same
        ' cResult and can change it.
        Select Case iCommand.Name
            Case "NewVariable"
                QDgGlobal.ToCommandAllowed(True, cResult)
        End Select

        MyBase.CommandAllowed(iCommand, iCommandContext, cResult)
    End Sub

#Region "ISelVariables Members"

    Private Function ISelVariables_Add(ByVal iVariable As ISelVariable) As Boolean Implements com.sap.bi.et.selector.api.ISelVariables.Add
        ' Any non-negative index counts as success; duplicates are not allowed on this path.
        Return Add(CType(iVariable, QDbVariable), False) >= 0
    End Function

    Private Function ISelVariables_Contains(ByVal iKey As String) As Boolean Implements com.sap.bi.et.selector.api.ISelVariables.Contains
        Return Me.Contains(iKey)
    End Function

    Private ReadOnly Property ISelVariables_Item(ByVal iIndex As Integer) As com.sap.bi.et.selector.api.ISelVariable Implements com.sap.bi.et.selector.api.ISelVariables.Item
        Get
            ' Goes through the typed default Item, which casts to QDbVariable before the cast to
            ' ISelVariable.
            Return CType(Me(iIndex), ISelVariable)
        End Get
    End Property

    Private ReadOnly Property ISelVariables_Item(ByVal iKey As String) As com.sap.bi.et.selector.api.ISelVariable Implements com.sap.bi.et.selector.api.ISelVariables.Item
        Get
            Return CType(Me.Item(iKey), ISelVariable)
        End Get
    End Property

    Private Sub ISelVariables_Clear() Implements com.sap.bi.et.selector.api.ISelVariables.Clear
    End Sub

    Private ReadOnly Property ISelVariables_Count() As Integer Implements com.sap.bi.et.selector.api.ISelVariables.Count
        Get
            Return MyBase.Count
        End Get
    End Property

    Private Function ISelVariables_CreateVariables() As com.sap.bi.et.selector.api.ISelVariables Implements com.sap.bi.et.selector.api.ISelVariables.CreateVariables
        ' Returns a new, empty collection created without a collection parent.
        Return New QDcVariable("ISelVariables :: Created from Selector")
    End Function

#End Region
End Class

Friend Class QDcView
    Inherits QDcCollectionBase
    Implements ICloneable

    Public Sub New(ByVal iDebugId As String)
        MyBase.New(iDebugId)
    End Sub

    Public Overridable Overloads Function Add(ByVal iValue As IQDView, Optional ByVal iWithDuplicates As Boolean = False) As Integer
        Return MyBase.Add(CType(iValue, IQDCollectionEntry), iWithDuplicates)
    End Function

    Public Overloads Sub Remove(ByVal iValue As IQDView)
        MyBase.Remove(CType(iValue, IQDCollectionEntry))
    End Sub

    Public Overloads Function Contains(ByVal iValue As IQDView) As Boolean
        Return MyBase.Contains(CType(iValue, IQDCollectionEntry))
    End Function

    ''' <summary>
    ''' Routes to the entry-typed Insert with duplicates disallowed.
    ''' </summary>
    Public Overloads Sub Insert(ByVal iIndex As Integer, ByVal iValue As IQDView)
        Insert(iIndex, CType(iValue, IQDCollectionEntry), False)
    End Sub

    Default Public Overloads Property Item(ByVal iIndex As Integer) As IQDView
        Get
            Return CType(MyBase.Item(iIndex), IQDView)
        End Get
        Set(ByVal value As IQDView)
            MyBase.Item(iIndex) = CType(value, IQDCollectionEntry)
        End Set
    End Property

    Public Overloads Property IndexOf(ByVal iValue As IQDView) As Integer
        Get
            Return MyBase.IndexOf(CType(iValue, IQDCollectionEntry))
        End Get

        Set(ByVal Value As Integer)
            MyBase.IndexOf(CType(iValue, IQDCollectionEntry)) = Value
        End Set
    End Property

    Default Public Overloads Property Item(ByVal iKey As String) As IQDView
        Get
            Return CType(MyBase.Item(iKey), IQDView)
        End Get
        Set(ByVal value As IQDView)
            MyBase.Item(iKey) = CType(value, IQDCollectionEntry)
        End Set
    End Property

    ''' <summary>
    ''' Adds the same view objects to a new collection; unlike QDcVariable.Clone, the copy has no
    ''' collection parent, since QDcView only offers a debug-id constructor.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim lView As IQDView
        Dim lResult As New QDcView("QDcViewNode::Clone")

        For Each lView In Me
            lResult.Add(lView)
        Next

        Clone = lResult
    End Function

End Class
