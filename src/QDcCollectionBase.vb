Imports System.Collections
Imports com.sap.bi.et.common.appl

''' <summary>
''' Base class for all collection classes within the entire QueryDesigner useful for storing query model elements and their views and sub collections.
''' Add(s) and Insert(s) can happen two-pass. 
''' A referenced collection lets the original collection be filled on add or insert calls and therefore represent the view for another node only when those events happen.
''' ReferencedCollection property can be used – but must never be changed.
''' </summary>
''' <remarks>Class responsible for the collection itself, not for other collections to which it has references (in parent-child relationships).</remarks>
Friend MustInherit Class QDcCollectionBase
    Implements IList
    Implements IQDDebugSupport
    Implements IQDDisplayable
    Implements IDisposable
    Implements ComponentModel.ISupportInitialize

#Region "Declarations and Constructor"
    ''' <summary>Internal instance identification to allow searching after the initial fillling</summary>
    Protected _Instance As String

    ''' <summary>Reference to another collection, see ReferencedCollection</summary>
    ''' <remarks>Shall only be manipulated by the default setter method of ReferencedCollection</remarks>
    Private mReferencedCollection As QDcCollectionBase
    ''' <summary>
    ''' Read by IsDisposingHandler to decide whether entries disposed with
    ''' RemoveQueryElementsOnly are removed here.
    ''' </summary>
    Private mIsContainingQueryElements As Boolean

    ''' <summary>Collection containing the entries of this collection for access via an index</summary>
    Protected pHashtable As Hashtable

    ''' <summary>Collection containing the entries of this collection for access via a key</summary>
    Protected pList As ArrayList

    ''' <summary>Id used for debugging</summary>
    ''' <remarks>Not necessarily unique</remarks>
    Protected pDebugId As String

    ''' <summary>Reference to the internal collection's parent (usually to the model object which uses the collection as property for further subnodes)</summary>
    Protected pCollectionParent As IQDDisplayable

    ''' <summary>Whether the collection is loaded, switched to False once Load is called and switched to true by collection modifying routines including without changing the number of entries</summary>
    ''' <remarks>True per default</remarks>
    Private mIsReloaded As Boolean = True

    ''' <summary>Counts how often BeginInit was called minus how often EndInit was called</summary>
    ''' <remarks>0 if not reverentially initialized.
    ''' Only if 0 a collection throws the change event on change even if it is elegible otherwise
    ''' instead pRedisplayNecessaryDeferred is set to true to remember the redisplay is necessary</remarks>
    Protected pInitCounter As Integer

    ''' <summary>If pInitCounter is larger than 0 (after BeginInit calls) this boolean is set to True as RedisplayNecessary changes are just being ignored</summary>
    ''' <remarks>Just being used by OnRedisplayNecessary (called by EndInit if pInitCounter=0 after decrementing it).
    ''' If no change remains no event is sent once pInitCounter comes to 0.
    ''' If BeginInit is called again to reset inside BeginInit should put this back to false.</remarks>
    Protected pRedisplayNecessaryDeferred As Boolean

    ''' <summary>Instructs the view that the node should be expanded or kept expanded once it is refreshed</summary>
    ''' <remarks>Automatically reset to False once uses once</remarks>
    Protected mExpandOnNextRefresh As Boolean

    ''' <summary>Instructs a view that the node should be focused once it is refreshed</summary>
    ''' <remarks>Automatically reset to Nil once used (it just contains the areatype of the display context which should be also displayed once it gets focus.)</remarks>
    Protected mFocusOnNextRefresh As QDeAreaType

    ''' <summary>Instructs a view that the node should be in edit mode once it is refreshed</summary>
    ''' <remarks>Automatically reset to Nil once used (it just contains the areatype of the eventual edit boxes)</remarks>
    Protected mEditOnNextRefresh As QDeAreaType

    '''<summary>True per default for each existing or new collection.</summary>
    ''' <remarks>Reset to False by the reload routine or outside Load() and changed to true in Add() and Insert() and for new collections per default</remarks>
    Protected Property IsReloaded() As Boolean
        Get
            Return mIsReloaded
        End Get
        Set(ByVal Value As Boolean)
            mIsReloaded = Value
        End Set
    End Property

    Private Sub Init(ByVal iDebugId As String)
        Me.pDebugId = iDebugId
        ' The instance id is the stable prefix of every ViewPoolId, so it must be set before
        ' any view is requested.
        _Instance = QDgGlobal.NewInstanceId()
        pHashtable = New Hashtable
        pList = New ArrayList
    End Sub

    ''' <summary>Creates a new collection allowing to rebuild an existing collection within another node</summary>
    ''' <remarks>Constructor for the existing (key -and hash-) entries</remarks>
    Public Sub New(ByVal iDebugId As String)
        MyBase.New()
        Init(iDebugId)
    End Sub

    ''' <summary>Creates a new collection allowing to rebuild an existing collection within another node</summary>
    ''' <remarks>Constructor for the existing (key -and hash-) entries</remarks>
    Public Sub New(ByVal iCollectionParent As IQDDisplayable, ByVal iDebugId As String)
        MyBase.New()
        pCollectionParent = iCollectionParent
        Init(iDebugId)
    End Sub

    ''' <summary>Removes handlers to all (cross) events of this collection</summary>
    Protected Sub RemoveEventHandlers()
        ' Clears all subscribers of RedisplayNecessary and ViewsGet at once; IsDisposing
        ' subscribers are left in place.
        RedisplayNecessaryEvent = Nothing
        ViewsGetEvent = Nothing
    End Sub

    ''' <summary>Additional on-insertion code</summary>
    ''' <remarks>Entry shall not yet exist in the collection and be passed on as well as the index where it should be inserted</remarks>
    Protected Overridable Sub OnInsertComplete(ByVal iIndex As Integer, ByVal iEntry As IQDCollectionEntry)
    End Sub
#End Region

#Region "IQDDisplayable Interface ambiguous from here"
#Region "RedisplayNecessary: call from within child and allow to be catched / handled by parent, the displaying component"
    Public Event RedisplayNecessary(ByVal cSender As Object, ByVal iEventArgs As QDaChangeDetailEventArgs) Implements IQDDisplayable.RedisplayNecessary

    ''' <summary>Sends the RedisplayNecessary event to parent so that it can be redisplayed</summary>
    ''' <remarks>Call this function within any child as this collection sends the notification to its parent automatically</remarks>
    Public Overridable Sub OnRedisplayNecessary(ByVal iEventArgs As QDaChangeDetailEventArgs)
        ' While any BeginInit is open the event is suppressed and only remembered; EndInit
        ' raises a single TextAndUsing event for all of them.
        If pInitCounter = 0 Then
            RaiseEvent RedisplayNecessary(Me, iEventArgs)
        Else
            pRedisplayNecessaryDeferred = True
        End If
    End Sub
#End Region

#Region "ViewsGet: handle request from child (a view) by filling it with necessary subviews (a 'ben')"
    ''' <summary>Event sent by parent of a tree to collect view information</summary>
    ''' <remarks>Clients overwrite the OnViewsGet method only off this method</remarks>
    Public Event ViewsGet(ByVal iSender As IQDDisplayable, ByVal iArgs As QDcView) Implements IQDDisplayable.ViewsGet

    ''' <summary>Collects required runtime information about the object and writes it into the given list</summary>
    ''' <remarks>This is the default implementation to be enhanced by deriving classes</remarks>
    Protected Overridable Sub OnViewsGet(ByRef cViewlist As QDcView)
        ' ByRef lets the list created here be returned to the caller; DebugViews passes
        ' Nothing and relies on receiving the new list.
        If cViewlist Is Nothing Then cViewlist = New QDcView(QDgGlobal.DisplayClassAndMethod() & "- ViewList")
        RaiseEvent ViewsGet(Me, cViewlist)
    End Sub

    ''' <summary>Helper sub only calling the normally protected OnViewsGet method</summary>
    ''' <param name="cViewlist">View list to be filled</param>
    ''' <remarks>Needed to satisfy the IQDDisplayable interface as a class which inherits from this abstract class cannot make the OnViewsGet method public like this interface expects it to be</remarks>
    Private Sub OnViewsGetImpl(ByRef cViewlist As QDcView) Implements IQDDisplayable.OnViewsGet
        OnViewsGet(cViewlist)
    End Sub
#End Region
#End Region

#Region "IsDisposing"
    Public Event IsDisposing(ByVal iSender As IQDCollectionEntry, ByVal iE As QDaDisposeEventArgs) Implements IQDDisposable.IsDisposing

    Protected Overridable Sub OnIsDisposing(ByVal iE As QDaDisposeEventArgs)
        RaiseEvent IsDisposing(Me, iE)
    End Sub
#End Region

#Region "Public properties and methods"
#Region "Reference collections: an empty new collection can just be a reference to another collection"
    ''' <summary>Tells whether to just use a reference to another collection for all write operations</summary>
    ''' <remarks>False is the default.</remarks>
    Public ReadOnly Property IsReferencedCollection() As Boolean
        Get
            ' Every write and read member checks this first and forwards to the referenced
            ' collection, leaving pList and pHashtable unused.
            Return (mReferencedCollection IsNot Nothing)
        End Get
    End Property

    ''' <summary>Collections can be just a reference to another collection on write operations (Add and Insert)</summary>
    ''' <remarks>The default setter just checks the assumption that this is only to be used in constructors.
    ''' Other clients should not add query element operations to this collection 
    ''' (then the parents IQDDisplayable.ModelObject functionality is used, 
    ''' but use for displaying as IQDDisplayable in case only a subset is to be displayed and therefore a reference based collection shall be used.</remarks>
    Public Property ReferencedCollection() As QDcCollectionBase
        Get
            Return mReferencedCollection
        End Get
        Set(ByVal value As QDcCollectionBase)
            ' The assertion allows setting the same collection again but flags any switch to a
            ' different one once set.
            Log.Debug.Assert(mReferencedCollection Is Nothing OrElse mReferencedCollection Is value, QDgGlobal.DisplayClassAndMethod & "- ReferencedCollection should not change during lifetime of the collction!")
            mReferencedCollection = value
        End Set
    End Property
#End Region

#Region "Add and Insert methods / updated two-pass when ReferencedCollection is set"
    ''' <summary>Adds Entry to list (at the end)</summary>
    ''' <remarks>Shall not be called by clients, but just by deriving classes. 
    ''' Deriving classes should have and Add routine taking a strongly typed entry and calling this routine.
    ''' Returns the index of the insertion into the collection</remarks>
    Private Function AddInternal(ByVal iEntry As IQDCollectionEntry) As Integer
        Dim lIndex As Integer = -1
        If IsReferencedCollection Then
            ' Routes through the referenced collection's own Add, so duplicate checks,
            ' handlers and the redisplay event happen there and not here.
            lIndex = mReferencedCollection.Add(iEntry)
        ElseIf CheckArgument(iEntry) AndAlso CheckDuplicateKey(iEntry) Then
            ' The checks throw rather than return False, so on this branch lIndex is always
            ' the ArrayList position and the hash and list are both updated.
            pHashtable.Add(iEntry.Key, iEntry)
            AddHandlers(iEntry)
            lIndex = pList.Add(iEntry)
            OnRedisplayNecessary(QDaChangeDetailEventArgs.TextAndUsing)
        End If
        ' Runs on both branches; when referenced, lIndex is the position inside the referenced
        ' collection.
        OnInsertComplete(lIndex, iEntry)
        Return lIndex
    End Function

    ''' <summary>Adds Entry to list at given Index position</summary>
    ''' <remarks>Shall not be called by clients, but just by deriving classes. 
    ''' Deriving classes should have and Insert routine taking a strongly typed entry and calling this routine.</remarks>
    Private Sub InsertInternal(ByVal iIndex As Integer, ByVal iEntry As IQDCollectionEntry)
        If IsReferencedCollection Then
            mReferencedCollection.Insert(iIndex, iEntry)
        ElseIf CheckArgument(iEntry) AndAlso CheckDuplicateKey(iEntry) AndAlso CheckListCount(iIndex) Then
            pHashtable.Add(iEntry.Key, iEntry)
            pList.Insert(iIndex, iEntry)
            AddHandlers(iEntry)
            OnRedisplayNecessary(QDaChangeDetailEventArgs.TextAndUsing)
        End If
        ' Called even when the entry went to the referenced collection, with the index the
        ' caller asked for.
        OnInsertComplete(iIndex, iEntry)
    End Sub

    ''' <summary>Adds Entry to list (at the end) in a two-pass manner if necessary</summary>
    ''' <param name="iEntry">Entry to be inserted</param>
    ''' <param name="iWithDuplicates">If True filters and sorts duplicates.</param>
    ''' <remarks>Repeated calls within ReferencedCollection context does not differ from the final result.
    ''' Clients can overwrite this Add by a typed interface which just casts and than calls this base implementation as in this routine
    ''' the IQDCollectionEntry is used and only casted once on access based on the currently set ReferencedCollection param !
    ''' </remarks>
    Protected Function Add(ByVal iEntry As IQDCollectionEntry, ByVal iWithDuplicates As Boolean) As Integer
        Dim lIndex As Integer
        ' With duplicates allowed and the key present, the index of the stored entry is
        ' returned and nothing is added; with a ReferencedCollection, Contains and IndexOf
        ' answer from that collection.
        If iWithDuplicates AndAlso Contains(iEntry.Key) Then
            lIndex = IndexOf(iEntry.Key)
        Else
            lIndex = AddInternal(iEntry)
        End If
        Return lIndex
    End Function

    ''' <summary>Inserts Entry to list (at position Index) in two-pass manner if necessary</summary>
    ''' <remarks>Repeated calls within ReferencedCollection context may differ to the final result on two-pass collections, therefore avoid repeated calls.
    ''' Clients can overwrite this Insert by a typed interface which just casts and than calls this base implementation as in this routine
    ''' the IQDCollectionEntry is used and only casted once on access based on the currently set ReferencedCollection param !
    ''' </remarks>
    Protected Sub Insert(ByVal iIndex As Integer, ByVal iEntry As IQDCollectionEntry, Optional ByVal iWithDuplicates As Boolean = False)
        ' With duplicates allowed and the key present, the stored entry with that key is moved
        ' to iIndex and iEntry itself is never inserted.
        If iWithDuplicates AndAlso Contains(iEntry.Key) Then
            If IndexOf(iEntry.Key) <> iIndex Then
                IndexOf(iEntry.Key) = iIndex
            End If
        Else
            InsertInternal(iIndex, iEntry)
        End If
    End Sub
#End Region

#Region "Remove and Clear methods"
    ''' <summary>Removes the Entry from list and hash</summary>
    ''' <remarks>Shall not be called by clients, but just by deriving classes.</remarks>
    ''' <remarks>Clients can overwrite this Remove by a typed interface which just casts and than calls this base implementation as in this routine
    ''' the IQDCollectionEntry is used and only casted once on access based on the currently set ReferencedCollection param !
    ''' </remarks>
    Protected Sub Remove(ByVal iEntry As IQDCollectionEntry)
        If IsReferencedCollection Then
            mReferencedCollection.Remove(iEntry)
        ElseIf CheckArgument(iEntry) AndAlso CheckExistingKey(iEntry) Then
            RemoveHandlers(iEntry)
            ' CheckExistingKey has already thrown for a missing key, so the hashtable removal
            ' here always applies.
            If pHashtable.ContainsKey(iEntry.Key) Then
                pHashtable.Remove(iEntry.Key)
            End If
            If pList.Contains(iEntry) Then
                pList.Remove(iEntry)
            End If
            OnRedisplayNecessary(QDaChangeDetailEventArgs.TextAndUsing)
        End If
    End Sub

    ''' <summary>Clears all entries, Clients can override by calling reset on their member collections and base.Clear on completion.</summary>
    ''' <remarks>End with expanded = Nil to prevent the collection/parent from being expanded.</remarks>
    Public Overridable Sub Clear() Implements IList.Clear
        If IsReferencedCollection Then
            mReferencedCollection.Clear()
        Else
            ' Iterates a copy so the list can be cleared afterwards; handlers must go first or
            ' cleared entries would still rekey or remove themselves here on rename or
            ' dispose.
            For Each lEntry As IQDCollectionEntry In pList.ToArray
                RemoveHandlers(lEntry)
            Next
            pList.Clear()
            pHashtable.Clear()
            ' A cleared collection is reset to collapsed so the view does not reopen an empty
            ' node.
            Expanded(QDeAreaType.Nil) = False
            OnRedisplayNecessary(QDaChangeDetailEventArgs.TextAndUsing)
        End If
    End Sub
#End Region

#Region "Array type method (equivalent to As Array type method)"
    ''' <summary>Returns all entries of the collection in an array</summary>
    ''' <returns>Array with all query elements in the set</returns>
    Public Overridable Function ToArray() As Object()
        ' For an empty collection the upper bound is -1, which yields a zero-length array.
        Dim lArray(Me.Count - 1) As Object
        ' CopyTo forwards to the referenced collection when set, so the array reflects the
        ' collection that actually holds the entries.
        CopyTo(lArray, 0)
        Return lArray
    End Function
#End Region

#Region "Indexing getters and setters: different implementation for referenced collection (see also below)"
    ''' <summary>Gives back number of entries</summary>
    ''' <remarks>Clients can overwrite this Count by a typed interface which just calls the base implementation generically returning the count</remarks>
    Public Overridable ReadOnly Property Count() As Integer Implements ICollection.Count
        Get
            If IsReferencedCollection Then
                Return mReferencedCollection.Count
            Else
                Return pList.Count
            End If
        End Get
    End Property

    ''' <summary>Gives back entry with given Index</summary>
    ''' <remarks>Shall not be called by clients, but just by deriving classes.
    ''' Deriving classes should have a typed I{Collection}.Item(Index) routine taking an existing Index and calling this routine.
    ''' Clients can overwrite this Item property by a typed interface which just gets the typed value calling this base implementation.
    ''' </remarks>
    Protected Default Property Item(ByVal iIndex As Integer) As IQDCollectionEntry
        Get
            If IsReferencedCollection Then
                Return mReferencedCollection.Item(iIndex)
            Else
                ' Out-of-range indexes are rejected by the ArrayList with
                ' ArgumentOutOfRangeException.
                Return pList.Item(iIndex)
            End If
        End Get
        Set(ByVal value As IQDCollectionEntry)
            If IsReferencedCollection Then
                mReferencedCollection.Item(iIndex) = value
            ElseIf CheckListCount(iIndex) Then
                Dim lOldItem As IQDCollectionEntry = pList.Item(iIndex)
                ' The replacement must carry a key not yet in the hashtable, including the
                ' replaced entry's own key, because the old entry is still registered when
                ' CheckDuplicateKey runs; assigning the same instance again is a no-op.
                If value IsNot lOldItem AndAlso CheckExistingKey(lOldItem) AndAlso CheckArgument(value) AndAlso CheckDuplicateKey(value) Then
                    ' Handlers are removed and the old key dropped before the new key is
                    ' added, so the hashtable and pList stay the same length.
                    RemoveHandlers(lOldItem)
                    pHashtable.Remove(lOldItem.Key)
                    pHashtable.Add(value.Key, value)
                    pList.Item(iIndex) = value
                    AddHandlers(value)
                    OnRedisplayNecessary(QDaChangeDetailEventArgs.TextAndUsing)
                End If
            End If
        End Set
    End Property

    ''' <summary>Gives back entry with given Key</summary>
    ''' <remarks>Shall not be called by clients, but just by deriving classes.
    ''' Deriving classes should have a typed I{Collection}.Item(iKey) routine taking an existing Key and calling this routine.
    ''' Clients can overwrite this Item property by a typed interface which just gets the typed value calling this base implementation.
    ''' </remarks>
    Protected Default Property Item(ByVal iKey As String) As IQDCollectionEntry
        Get
            Dim lElement As IQDCollectionEntry = Nothing
            If IsReferencedCollection Then
                lElement = mReferencedCollection.Item(iKey)
            ElseIf pHashtable.Contains(iKey) Then
                lElement = pHashtable(iKey)
            End If
            Return lElement
        End Get
        Set(ByVal value As IQDCollectionEntry)
            If IsReferencedCollection Then
                mReferencedCollection.Item(iKey) = value
            Else
                Dim lOldItem As IQDCollectionEntry = Nothing
                If pHashtable.Contains(iKey) Then
                    lOldItem = pHashtable(iKey)
                End If
                If value IsNot lOldItem Then
                    ' An absent key leaves lOldItem Nothing, so the index is -1 and the
                    ' ArrayList rejects it with ArgumentOutOfRangeException; a present key
                    ' delegates to the index setter with its duplicate-key checks.
                    Item(pList.IndexOf(lOldItem)) = value
                End If
            End If
        End Set
    End Property
#End Region

#Region "Contains and CopyTo methods"
    ''' <summary>Checks whether a given entry is already contained in the set</summary>
    ''' <remarks>Clients can overwrite this Contains by a typed interface which just calls the base implementation using the given parameter casted.
    ''' Note: Only overloaded function - as always calling a function with same signature but other parameter types - may also overwrite the function 
    ''' of the base class (in this case IQDCollectionEntry which is below all strongly typed Query Designer elements).
    ''' Deriving clases available in last DLL but older in interface will allways be bound to version of base interface and will never call version 
    ''' of derived clases (if found) so that any such code will not be executed.</remarks>
    Public Function Contains(ByVal iEntry As IQDCollectionEntry) As Boolean
        ' Containment is by key, so a different object with the same key counts as contained;
        ' an entry of Nothing throws NullReferenceException on the Key access.
        Return Contains(iEntry.Key)
    End Function
#End Region

#Region "CollectionEntry Fetcher methods / updated if collection is reference collection"
    Public Overridable Sub AddRange(ByVal iEntries As QDcCollectionBase, Optional ByVal iWithDuplicates As Boolean = False)
        ' Bracketing the loop makes the whole range produce at most one RedisplayNecessary
        ' event instead of one per entry.
        BeginInit()
        Try
            ' ToArray takes a snapshot, so adding the entries of a collection into itself does not
            ' invalidate an enumerator.
            For Each lEntry As IQDCollectionEntry In iEntries.ToArray()
                Add(lEntry, iWithDuplicates)
            Next
        Finally
            EndInit()
        End Try
    End Sub

    ''' <summary>Checks whether a given entry Key is already contained in the set</summary>
    ''' <remarks>auto-corrected collections have always no duplicates.</remarks>
    Public Overridable Function Contains(ByVal iKey As String) As Boolean
        If IsReferencedCollection Then
            Return mReferencedCollection.Contains(iKey)
        Else
            Return pHashtable.ContainsKey(iKey)
        End If
    End Function

    ''' <summary>Gets or sets the index for the given item</summary>
    ''' <remarks>Shall not be called by clients, but just by deriving classes.
    ''' Deriving classes should have a typed I{Collection}.IndexOf(iItem) routine taking an existing Item and calling this routine.
    ''' Clients can overwrite this IndexOf function by a typed interface which just gets the typed value calling this base implementation.</remarks>
    Public Property IndexOf(ByVal iEntry As IQDCollectionEntry) As Integer
        Get
            If IsReferencedCollection Then
                Return mReferencedCollection.IndexOf(iEntry)
            Else
                Return pList.IndexOf(iEntry)
            End If
        End Get
        Set(ByVal value As Integer)
            If IsReferencedCollection Then
                mReferencedCollection.IndexOf(iEntry) = value
            Else
                Dim lIndex As Integer = pList.IndexOf(iEntry)
                ' Nothing happens when the entry is not in the list (-1) or already sits at
                ' the target index.
                If lIndex <> value AndAlso lIndex >= 0 Then
                    pList.RemoveAt(lIndex)
                    ' The target index is applied after the removal, so anything at or beyond
                    ' the reduced count appends: moving A in A,B,C to index 5 gives B,C,A.
                    If value >= pList.Count Then
                        pList.Add(iEntry)
                    Else
                        pList.Insert(value, iEntry)
                    End If
                    OnRedisplayNecessary(QDaChangeDetailEventArgs.TextAndUsing)
                End If
            End If
        End Set
    End Property

    ''' <summary>Gets or sets the index for the given item key</summary>
    ''' <remarks>Shall not be called by clients, but just by deriving classes.
    ''' Deriving classes should have a typed I{Collection}.Item(IKey) routine taking an existing Item and calling this routine.
    ''' Clients can overwrite this Item function by a typed interface which just gets the typed value calling this base implementation.</remarks>
    Public Property IndexOf(ByVal iKey As String) As Integer
        Get
            If IsReferencedCollection Then
                Return mReferencedCollection.IndexOf(iKey)
            Else
                ' An unknown key yields Nothing, and pList.IndexOf(Nothing) returns -1, so
                ' absent keys read as -1 rather than throwing.
                Return IndexOf(DirectCast(pHashtable.Item(iKey), IQDCollectionEntry))
            End If
        End Get
        Set(ByVal Value As Integer)
            If IsReferencedCollection Then
                mReferencedCollection.IndexOf(iKey) = Value
            Else
                ' Setting the index of an unknown key does nothing, because the Nothing entry
                ' is not found in pList.
                IndexOf(DirectCast(pHashtable.Item(iKey), IQDCollectionEntry)) = Value
            End If
        End Set
    End Property
#End Region

#Region "Filter, Create Copy and enumerator methods / updated if collection is reference collection"
    ''' <summary>Removes entry with given Index from collection.</summary>
    ''' <remarks>Clients can overwrite this RemoveAt by a typed interface which just calls the base implementation itself.
    ''' </remarks>
    Public Sub RemoveAt(ByVal iIndex As Integer) Implements IList.RemoveAt
        If IsReferencedCollection Then
            mReferencedCollection.RemoveAt(iIndex)
        ElseIf CheckListCount(iIndex) Then
            Dim lEntry As IQDCollectionEntry = pList.Item(iIndex)
            If CheckArgument(lEntry) AndAlso CheckExistingKey(lEntry) Then
                RemoveHandlers(lEntry)
                ' Hash and list are removed together so their counts stay equal, as
                ' CheckSanity asserts.
                pHashtable.Remove(lEntry.Key)
                pList.RemoveAt(iIndex)
                OnRedisplayNecessary(QDaChangeDetailEventArgs.TextAndUsing)
            End If
        End If
    End Sub

    ''' <summary>Removes entry with given Key from collection (calling virtual Remove(By entry) of derived type)</summary>
    ''' <remarks>may also be overriden by derived type</remarks>
    Public Sub Remove(ByVal iKey As String)
        If IsReferencedCollection Then
            mReferencedCollection.Remove(iKey)
        Else
            ' An unknown key yields Nothing from the hashtable, which CheckArgument rejects
            ' with ArgumentNullException.
            Remove(DirectCast(pHashtable.Item(iKey), IQDCollectionEntry))
        End If
    End Sub

    ''' <summary>Returns enumerator for all entries of the collection</summary>
    ''' <remarks>Clients can overwrite this GetEnumerator by a typed interface 
    ''' which just calls the below GetEnumerator function for the pList member box.
    ''' </remarks>
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        If IsReferencedCollection Then
            Return mReferencedCollection.GetEnumerator
        Else
            Return pList.GetEnumerator
        End If
    End Function

    ''' <summary>Copies all entries of the collection to the lets start at iIndex of target array cArray</summary>
    ''' <remarks>Clients can overwrite this CopyTo by a typed interface 
    ''' which just calls the below CopyTo function for the pList member box.
    ''' Underlaying Arraylist GetHashCode does not brake but shows duplicates as well
    ''' </remarks>
    Public Sub CopyTo(ByVal cArray As Array, ByVal iIndex As Integer) Implements ICollection.CopyTo
        If IsReferencedCollection Then
            mReferencedCollection.CopyTo(cArray, iIndex)
        Else
            pList.CopyTo(cArray, iIndex)
        End If
    End Sub
#End Region

#Region "Event handlers for the included query elements"
    ''' <summary>Key changed event handler updating the internal list</summary>
    ''' <param name="iSender">The query element where the key was changed</param>
    ''' <param name="iEventArgs">The event detail arguments</param>
    Private Sub KeyChangedHandler(ByVal iSender As IQDCollectionEntry, ByVal iEventArgs As QDaKeyChangedEventArgs)
        ' Only rekeys entries that this collection has in its own hashtable; a rename reported
        ' for a key it doesn't hold is ignored.
        If pHashtable.ContainsKey(iEventArgs.OldKey) Then
            pHashtable.Remove(iEventArgs.OldKey)
            If Not pHashtable.ContainsKey(iEventArgs.NewKey) Then
                pHashtable.Add(iEventArgs.NewKey, iSender)
            End If
        End If
    End Sub

    ''' <summary>IsDisposing event handler automatically removing a disposed element from the collection</summary>
    ''' <param name="iSender">The query element which is disposed</param>
    ''' <param name="iEventArgs">The event detail arguments</param>
    Protected Overridable Sub IsDisposingHandler(ByVal iSender As IQDCollectionEntry, ByVal iEventArgs As QDaDisposeEventArgs)
        ' Removes the sender on every dispose unless RemoveQueryElementsOnly is set; in that
        ' case only collections flagged by IsContainingQueryElements drop it, and others keep
        ' the entry.
        If Not iEventArgs.RemoveQueryElementsOnly OrElse iEventArgs.RemoveQueryElementsOnly = IsContainingQueryElements Then
            ' Contains goes by key, so the Remove below throws ArgumentException from
            ' CheckExistingKey if the key was never registered here.
            If Contains(iSender) Then
                Remove(iSender)
            End If
        End If
    End Sub

    ''' <summary>Adds handlers to all internal elements</summary>
    ''' <remarks>Internally called Add methods add the handlers to all elements. 
    ''' All internal elements shall be added by such add calls automatically.</remarks>
    Protected Overridable Sub AddHandlers(ByVal iEntry As IQDCollectionEntry)
        ' Every add path calls this after the entry is stored, so renames and disposals of
        ' stored entries keep the hashtable in step.
        AddHandler iEntry.KeyChanged, AddressOf KeyChangedHandler
        AddHandler iEntry.IsDisposing, AddressOf IsDisposingHandler
    End Sub

    ''' <summary>Removes handlers from all elements added via AddHandlers. Use to prevent garbage collection</summary>
    Protected Overridable Sub RemoveHandlers(ByVal iEntry As IQDCollectionEntry)
        ' While subscribed, each entry's events hold a delegate to this collection; every path
        ' that takes an entry out of pList or the hashtable must call this.
        RemoveHandler iEntry.KeyChanged, AddressOf KeyChangedHandler
        RemoveHandler iEntry.IsDisposing, AddressOf IsDisposingHandler
    End Sub
#End Region

#Region "Checks for Arguments and return State for the different functionality groups (throw Exceptions)"
    ''' <summary>General check for arguments for the add and insert calls</summary>
    ''' <param name="iEntry">Entry to be checked</param>
    ''' <returns>True if passed</returns>
    ''' <exception cref="System.ArgumentNullException">iEntry or iEntry.Key is Nothing</exception>
    Private Function CheckArgument(ByVal iEntry As IQDCollectionEntry) As Boolean
        ' Both checks throw, so callers treat a True result as the only non-exceptional
        ' outcome.
        If iEntry Is Nothing Then Throw New ArgumentNullException("iEntry")
        If iEntry.Key Is Nothing Then Throw New ArgumentNullException("iEntry.Key")
        Return True
    End Function

    ''' <summary>Checks whether the key of the entry already exists in the collection</summary>
    ''' <param name="iEntry">Entry for which the key shall be checked</param>
    ''' <returns>True if passed</returns>
    ''' <exception cref="System.ArgumentException">iEntry.Key is not an existing key</exception>
    Private Function CheckExistingKey(ByVal iEntry As IQDCollectionEntry) As Boolean
        ' Throws ArgumentException for an unknown key; Remove and RemoveAt therefore never
        ' remove silently by object identity alone.
        If Not pHashtable.Contains(iEntry.Key) Then
            Throw New ArgumentException("Key " & iEntry.Key & " is not contained in the collection", "iEntry.Key")
        End If
        Return True
    End Function

    ''' <summary>Checks whether the key of the entry does not exist yet in the collection</summary>
    ''' <param name="iEntry">Entry for which the key shall be checked</param>
    ''' <returns>True if passed</returns>
    ''' <exception cref="System.ArgumentException">iEntry.Key is already contained</exception>
    Private Function CheckDuplicateKey(ByVal iEntry As IQDCollectionEntry) As Boolean
        ' Keys are unique within one collection; adding a second entry with an existing key
        ' throws ArgumentException.
        If pHashtable.Contains(iEntry.Key) Then
            Throw New ArgumentException("Key " & iEntry.Key & " is already contained in the collection", "iEntry.Key")
        End If
        Return True
    End Function

    ''' <summary>Checks whether the index is not off range</summary>
    ''' <param name="iIndex">Index to be checked</param>
    ''' <returns>True if passed</returns>
    ''' <exception cref="System.ArgumentOutOfRangeException">iIndex is too big</exception>
    ''' <remarks>Negative iIndex not checked here as the underlying arraylist call shall check that.</remarks>
    Private Function CheckListCount(ByVal iIndex As Integer) As Boolean
        ' Index equal to Count passes so Insert can append; Item and RemoveAt then let the
        ' ArrayList reject that index, and negative values are also left to the ArrayList.
        If pList.Count < iIndex Then Throw New ArgumentOutOfRangeException("iIndex", "Index " & iIndex.ToString & " is too big for collection, current count is " & pList.Count.ToString)
        Return True
    End Function
#End Region

#End Region

#Region "Only the methods below are still ambigous and use IQDDisplayable interface members"
#Region "Expansion configuration: only ambiguous part of IQDDisplayable interface as collections are always just entries of collections"
    ''' <summary>Gets or sets whether a node area which is an area available in the display shall be expanded.</summary>
    ''' <param name="iAreaType">Description area which shall be turned from collapsed to expanded.</param>
    ''' <returns>True if expanded, False if collapsed.</returns>
    ''' <remarks>Sets or gets whether the detail of the collection equal parts of the display are expanded or not. 
    ''' (default for collection is False, for derived classes all, only ChildNodes are important so far)</remarks>
    Public Overridable Property Expanded(ByVal iAreaType As QDeAreaType) As Boolean Implements IQDDisplayable.Expanded
        Get
            Return mExpanded
        End Get
        Set(ByVal value As Boolean)
            mExpanded = value
        End Set
    End Property
    Dim mExpanded As Boolean
#End Region

#Region "Text configuration: same as IQDDisplayable interface but not ambiguous"
    ''' <summary>Gets or sets the text to be displayed by views</summary>
    ''' <value>Text as string</value>
    ''' <remarks>Text is not used for cyclic detection, will not cause view changes, but shall be set in an overriden Name property.</remarks>
    Public Property Text() As String
        Get
            Return mText
        End Get
        Set(ByVal value As String)
            mText = value
        End Set
    End Property
    Dim mText As String

    ''' <summary>Gets or sets the text to be displayed as bold</summary>
    ''' <value>Bold True or False</value>
    ''' <remarks>Bold is only seen as constant value not connected to cyclic detection. 
    ''' </remarks>
    Public Property Bold() As Boolean
        Get
            Return mBold
        End Get
        Set(ByVal value As Boolean)
            mBold = value
        End Set
    End Property
    Dim mBold As Boolean
#End Region

#Region "Explicit expansion, focus and edit members for the different areas"
    ''' <summary>Instructs the view that the node should be expanded or kept expanded once it is refreshed.</summary>
    ''' <value>True to prepare the views under conditions to be expanded</value>
    ''' <returns>True to prepare the views under conditions to be expanded</returns>
    ''' <remarks>Automatically reset to False once it is refreshed as this member is used by the views (they keep on in sync)</remarks>
    Public Overridable Property ExpandOnNextRefresh() As Boolean Implements IQDDisplayable.ExpandOnNextRefresh
        Get
            Return mExpandOnNextRefresh
        End Get
        Set(ByVal Value As Boolean)
            mExpandOnNextRefresh = Value
        End Set
    End Property

    ''' <summary>Focus on next refresh for separate areas</summary>
    ''' <value>Area to be focused</value>
    ''' <returns>Area which should be focused at next refreash or nil to prevent focus</returns>
    Public Property FocusOnNextRefresh() As QDeAreaType Implements IQDDisplayable.FocusOnNextRefresh
        Get
            Return mFocusOnNextRefresh
        End Get
        Set(ByVal Value As QDeAreaType)
            mFocusOnNextRefresh = Value
        End Set
    End Property

    ''' <summary>Do edit at next refresh for separate areas (normaly name area)</summary>
    ''' <value>Area to be in edit mode at next refresh</value>
    ''' <returns>Area to be in edit mode at next refresh</returns>
    Public Property EditOnNextRefresh() As QDeAreaType Implements IQDDisplayable.EditOnNextRefresh
        Get
            Return mEditOnNextRefresh
        End Get
        Set(ByVal Value As QDeAreaType)
            mEditOnNextRefresh = Value
        End Set
    End Property
#End Region

#Region "Set and Get Collection Parent and calling from there the methods of inherited interfaces"
    Public Overridable Property CollectionParent() As IQDDisplayable
        Get
            Return pCollectionParent
        End Get
        Set(ByVal value As IQDDisplayable)
            pCollectionParent = value
        End Set
    End Property

    ''' <summary>Adds this collection to another displayable (if view already exists) or creates a new view from us in the display context.</summary>
    Public Overridable Function ToDisplay(ByVal iAreaType As QDeAreaType) As IQDView
        Return ToDisplay(New QDbDisplayContext(iAreaType))
    End Function

    ''' <summary>New version of ToDisplay calling Viewget and then the view version.</summary>
    ''' <returns>true if displayed else false</returns>
    Public Overridable Function ToDisplay(ByVal iDisplayContext As QDbDisplayContext) As IQDView
        Dim lView As IQDView = ToDisplayViewGet(iDisplayContext)
        ToDisplay(lView, iDisplayContext)
        Return lView
    End Function

    Public Overridable Function ToDisplayViewGet(ByVal iDisplayContext As QDbDisplayContext, Optional ByVal iKeyExtension As String = "") As IQDView Implements IQDDisplayable.ToDisplayViewGet
        ' The pool id decides which view is reused, so the optional key extension separates
        ' several views of one collection in the same context.
        Dim lView As QDbViewNode = QDbViewNode.Create(iDisplayContext, ViewPoolId(iDisplayContext) & iKeyExtension)
        DirectCast(lView, IQDView).ModelObject = Me
        Return lView
    End Function

    Public Overridable ReadOnly Property ViewPoolId(ByVal iDisplayContext As QDbDisplayContext) As String Implements IQDDisplayable.ViewPoolId
        Get
            ' With a context whose ViewKeyExtension is Tree the id is _Instance followed by
            ' (Tree); without a context it is _Instance alone.
            Dim ldisplayContext As String = ""
            If iDisplayContext IsNot Nothing Then
                ldisplayContext = "(" & iDisplayContext.ViewKeyExtension & ")"
            End If
            Return _Instance & ldisplayContext
        End Get
    End Property
    Private ReadOnly Property Key() As String Implements IQDDisplayable.Key
        Get
            ' A collection has no key of its own, so it returns Nothing for the displayable
            ' key.
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property DisplayableText() As String Implements IQDDisplayable.Text
        Get
            ' VB treats Nothing and the empty string alike here, so an unset Text also shows
            ' as Collection.
            If Me.Text = "" Then
                Return "Collection"
            Else
                Return Me.Text
            End If
        End Get
    End Property

    ''' <summary>Icon id if displayed</summary>
    ''' <remarks> Derived classes may provide an id for a navigation specific icon.</remarks>
    Public Overridable ReadOnly Property IconId() As Integer Implements IQDDisplayable.IconId
        Get
            Return -1
        End Get
    End Property

    ''' <summary>If the CollectionParent is Nothing Return the collection itsself.</summary>
    Public ReadOnly Property ActionSource() As IQDDisplayable Implements IQDDisplayable.ActionSource
        Get
            ' Commands fall back to the collection itself only when it has no parent.
            If Me.CollectionParent Is Nothing Then
                Return Me
            Else
                Return Me.CollectionParent
            End If
        End Get
    End Property


    ''' <summary>Generic code to call the detail part of ToDisplay separately</summary>
    ''' <returns>true if displayed else false</returns>
    Public Overridable Function ToDisplay(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult Implements IQDDisplayable.ToDisplay
        'display header:
        ToDisplay = ToDisplayHeader(cView, iDisplayContext)
        'display details if:
        '   not header changed itself and result can continue to so,
        '   render childnodes (which detect their changed state on their own):
        If ToDisplay = QDeToDisplayResult.Display AndAlso _
           iDisplayContext.RedisplayDetails.UsingChanged _
        Then
            ToDisplay = ToDisplayDetail(cView, iDisplayContext)
        End If
    End Function

    ''' <summary>Tree displayable code to put the collection under the arealist as collapsed only node 
    ''' (as collection is not filled by filteredview) and expanded detail</summary>
    ''' <remarks>To be understand as treenode ToDisplay being similar to the main ToDisplay as mixture of both views</remarks>
    Public Overridable Function ToDisplayHeader(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult Implements IQDDisplayable.ToDisplayHeader
        ' Dependencies are rebuilt from scratch when usage changed, so stale ones are dropped
        ' before details add new ones.
        If iDisplayContext.RedisplayDetails.UsingChanged Then cView.Deps.Clear()
        If TypeOf Me.CollectionParent Is QDbCharacteristic Then iDisplayContext.ParentCharacteristic = Me.CollectionParent
        ' Only the view built for this collection takes over its expand, focus and bold state;
        ' views of other model objects are left alone.
        If cView.ModelObject Is Me Then 'set expanded and focus status from collection:
            If Me.ExpandOnNextRefresh Then
                ' Expand and focus requests are one-shot: copied to the view and then reset
                ' here so the next refresh does not repeat them.
                cView.ExpandOnNextRefresh = True
                Me.ExpandOnNextRefresh = False
            Else
                cView.Expanded = Me.Expanded(QDeAreaType.Nil)
            End If
            ' Focus is passed on only to the view whose display context has the requested area
            ' type.
            If Me.FocusOnNextRefresh = iDisplayContext.AreaType Then
                cView.FocusOnNextRefresh = True
                Me.FocusOnNextRefresh = QDeAreaType.Nil
            End If
            cView.Bold = Me.Bold
        End If
        Return QDeToDisplayResult.Display
    End Function

    ''' <summary>Adds all detail nodes if there are any (automatic, can be overwriten for manual details, irrelevant since display of collectionsisn´t called)</summary>
    ''' <returns>QDeToDisplayResult.Display or NoDetails according to whether there are any detail nodes</returns>
    ''' <remarks>This implementation is for automatic detail generation (fill view with all elements of the collection.).
    ''' Classes with manual subelements shall capsulate the subelement fill in FillDetails so that derived classes can add/remove
    ''' nodes after/before their insertion via ToDisplayDetails(This: cView...) call.
    ''' This should be done by views which need to deal with separate lists for certain groups (characteristics) anyway. (determined automatically by EqualDeps sufficiates for lists, not for groups)</remarks>
    Public Overridable Function ToDisplayDetail(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult Implements IQDDisplayable.ToDisplayDetail
        'filter according to current mode (view might be different for alternate views, filters etc.):
        If Me.Count > 0 Then
            'display unfiltered direct subnodes of this collection:
            cView.BeginInit()
            ' Every entry must implement IQDDisplayable, otherwise the For Each cast throws
            ' InvalidCastException.
            For Each lModelObject As IQDDisplayable In Me.ToArray
                ToDisplayDetail(cView, iDisplayContext, lModelObject)
            Next
            ' The view's BeginInit and EndInit bracket all child additions.
            cView.EndInit()
        End If
        Return QDeToDisplayResult.Display
    End Function

    ''' <summary>one node of a collection detail generation.</summary>
    Protected Overridable Function ToDisplayDetail(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext, _
                                                   ByVal iModelObject As IQDDisplayable) As QDeToDisplayResult
        Dim lView As IQDView = iModelObject.ToDisplayViewGet(iDisplayContext)
        ToDisplayDetail = iModelObject.ToDisplay(lView, iDisplayContext)
        ' Views that are displayed, with or without details, are added to the parent view;
        ' NoDisplay views are disposed; any other result is neither added nor disposed.
        If ToDisplayDetail = QDeToDisplayResult.Display OrElse ToDisplayDetail = QDeToDisplayResult.NoDetails Then
            cView.Add(lView)
        ElseIf ToDisplayDetail = QDeToDisplayResult.NoDisplay Then
            lView.Dispose()
        End If
    End Function

    ''' <summary>Collection must override the static method and add all commands necessary to real work</summary>
    ''' <remarks>Method must use the added Command objects, their RowValues and State collection to instruct allowed commands.</remarks>
    Public Overridable Sub CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext, ByRef cResult As QDeCommandAllowed) Implements IQDDisplayable.CommandAllowed
        ' Only Collapse is allowed by default; all other commands leave cResult unchanged.
        Select Case iCommand.Name
            Case "Collapse"
                QDgGlobal.ToCommandAllowed(True, cResult)
        End Select
    End Sub

    ''' <summary>Must be overriden by real classes and add all commands to the popout</summary>
    ''' <remarks>Method must create Command objects, set their RowValues and State collection, Text and Command.
    ''' Finally the Menupopout instance given must be filled with commands via the Add method</remarks>
    Public Overridable Sub ContextMenu(ByVal iCommandContext As QDbCommandContext, ByRef cPopupMenu As QDePopupMenu) Implements IQDDisplayable.ContextMenu
    End Sub

    ''' <summary>Return taskbar or details strings</summary>
    ''' <remarks>To be overwritten by derived classes to differentiate the texts better</remarks>
    Public Overridable ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String Implements IQDDisplayable.Description

        Get
            Select Case iDescriptionType
                Case QDeDescriptionType.TaskBarDescription
                    ' Both taskbar texts are built from the ObjectName description, which
                    ' falls to the class name below unless a derived class overrides it.
                    Return QDgGlobal.TextPool("084", "&1 tasks", Description(QDeDescriptionType.ObjectName))
                Case QDeDescriptionType.TaskBarDetails
                    Return QDgGlobal.DetailsEntry("130", "Selected", Description(QDeDescriptionType.ObjectName))
                Case Else
                    Return QDgDebug.DebugClassName(Me.GetType())
            End Select
        End Get
    End Property

    Public Function IsMultiSelectAllowed(ByVal iIQDDisplayable As IQDDisplayable, Optional ByVal iAreaType As QDeAreaType = QDeAreaType.Nil) As Boolean Implements IQDDisplayable.IsMultiSelectAllowed
        Return False
    End Function
#End Region
#End Region

#Region "IList"
#Region "IList Interface"

    ''' <summary>
    ''' Gets a value indicating whether access to the ICollection is synchronized (thread-safe).
    ''' </summary>
    ''' <value>true if access to the ICollection is synchronized (thread-safe); otherwise, false.</value>
    ''' <remarks>
    ''' <para>To guarantee the thread safety of the ICollection, all operations  must be done through the wrapper returned by the <see cref="SyncRoot"/> property.</para>
    ''' <para>Enumerating through a collection is intrinsically not a thread-safe procedure. Even when a collection is synchronized, other threads can still modify the collection, which causes the enumerator to throw an <see cref="InvalidOperationException"/>. To guarantee thread safety during enumeration, you can either lock the collection during the entire enumeration or catch the exceptions resulting from changes made by other threads.</para>
    ''' </remarks>
    Private ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            ' These IList/ICollection flags come from the local pList even when a
            ' ReferencedCollection is set.
            Return pList.IsSynchronized
        End Get
    End Property

    ''' <summary>
    ''' Gets an object that can be used to synchronize access to the ICollection.
    ''' </summary>
    ''' <value>An object that can be used to synchronize access to the ICollection.</value>
    ''' <remarks>
    ''' <para>Derived classes can provide their own synchronized version of the <b>ICollection</b> using the <see cref="SyncRoot"/> property.</para>
    ''' <para>Enumerating through a collection is intrinsically not a thread-safe procedure. Even when a collection is synchronized, other threads can still modify the collection, which causes the enumerator to throw an <see cref="InvalidOperationException"/>. To guarantee thread safety during enumeration, you can either lock the collection during the entire enumeration or catch the exceptions resulting from changes made by other threads.</para>
    ''' </remarks>
    Private ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return pList.SyncRoot
        End Get
    End Property

    ''' <summary>
    ''' Adds an item to the IList.
    ''' </summary>
    ''' <param name="value">The Object to add to the IList.</param>
    ''' <returns>The position into which the new element was inserted, or -1 to indicate that the item was not inserted into the collection,</returns>
    ''' <remarks>
    ''' <para>If a new item is added or an item is deleted from the IList before the end of the enumeration occurs, the enumerator is invalidated and will never again move forward but will always return false when it calls MoveNext.</para>
    ''' </remarks>
    Private Function Add(ByVal value As Object) As Integer Implements System.Collections.IList.Add
        Return Add(DirectCast(value, IQDCollectionEntry), False)
    End Function

    ''' <summary>
    ''' Determines whether the IList contains a specific value.
    ''' </summary>
    ''' <param name="value">The Object to locate in the IList.</param>
    ''' <returns>true if the Object is found in the IList; otherwise, false.</returns>
    Private Function Contains(ByVal value As Object) As Boolean Implements System.Collections.IList.Contains
        Return Contains(DirectCast(value, IQDCollectionEntry))
    End Function

    ''' <summary>
    ''' Determines the index of a specific item in the IList.
    ''' </summary>
    ''' <param name="value">The Object to locate in the IList.</param>
    ''' <returns>The index of value if found in the list; otherwise, -1.</returns>
    Private Function IListIndexOf(ByVal value As Object) As Integer Implements System.Collections.IList.IndexOf
        Return IndexOf(DirectCast(value, IQDCollectionEntry))
    End Function

    ''' <summary>
    ''' Inserts an item to the IList at the specified position.
    ''' </summary>
    ''' <param name="index">The zero-based index at which value should be inserted.</param>
    ''' <param name="value">The Object to insert into the IList.</param>
    ''' <exception cref="ArgumentOutOfRangeException">index is not a valid index in the IList.</exception>
    ''' <remarks>
    ''' <para>If index equals the number of items in the IList, then value is appended to the end.</para>
    ''' <para>If a new item is inserted into the IList before the end of the enumeration occurs, the enumerator is invalidated and will never again move forward but will always return false when it calls <see cref="System.Collections.IEnumerator.MoveNext"/>.</para>
    ''' </remarks>
    Private Sub Insert(ByVal index As Integer, ByVal value As Object) Implements System.Collections.IList.Insert
        Insert(index, DirectCast(value, IQDCollectionEntry))
    End Sub

    ''' <summary>
    ''' Gets a value indicating whether the IList has a fixed size.
    ''' </summary>
    ''' <value>true if the IList has a fixed size; otherwise, false.</value>
    ''' <remarks>
    ''' <para>If an attempt is made to add an item to an IList with a fixed size, an exception is thrown. If the number of items exceeds the storage capacity of the collection, then a new storage is allocated and all existing items are copied to the new storage.</para>
    ''' <para>If a new item is added or an item is deleted from the IList before the end of the enumeration occurs, the enumerator is invalidated and will never again move forward but will always return false when it calls <see cref="System.Collections.IEnumerator.MoveNext"/>.</para>
    ''' </remarks>
    Private ReadOnly Property IsFixedSize() As Boolean Implements System.Collections.IList.IsFixedSize
        Get
            Return pList.IsFixedSize
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether the IList is read-only.
    ''' </summary>
    ''' <value>true if the IList is read-only; otherwise, false.</value>
    ''' <remarks>
    ''' <para>If an attempt is made to add an item to a read-only IList, an exception is thrown.</para>
    ''' <para>On a read-only IList, the value of the IList remains invariable and <b>IsReadOnly</b> returns true. When a list is read-only, items cannot be added to or removed from the collection.</para>
    ''' </remarks>
    Private ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.IList.IsReadOnly
        Get
            Return pList.IsReadOnly
        End Get
    End Property

    Private Property IListItem(ByVal index As Integer) As Object Implements System.Collections.IList.Item
        Get
            Return Item(index)
        End Get
        Set(ByVal value As Object)
            Item(index) = DirectCast(value, IQDCollectionEntry)
        End Set
    End Property

    Private Sub Remove(ByVal value As Object) Implements System.Collections.IList.Remove

        Remove(DirectCast(value, IQDCollectionEntry))

    End Sub

#End Region
#End Region

#Region "IQDDebugSupport"


    ''' <summary>Initial routine setting global flag to make grid trappable in .net and which then tests a collection and protocols its result</summary>
    ''' <param name="cProtocol">Protocol output to write to, e.g. the one used by the main testroutine.</param>
    ''' <remarks>Currently this works only as some handling makes the collection neglect too much of its former task, like BIC-RRI,
    ''' Further modifications in a collection may not allow general testing anymore.</remarks>
    Public Shared Function SelfTest(ByVal cProtocol As QDbProtocolWriter) As Boolean
        Dim lIsOk As Boolean
        Dim lStatus As String
        SelfTest = True
        Dim lCollection As New QDcNamedObject("QDcCollectionBase::SelfTest")
        Dim lTestItems() As QDbNamedObject = {New QDbNamedObject("key1", "text1"), New QDbNamedObject("key2", "text2"), New QDbNamedObject("key3", "text3"), _
                                              New QDbNamedObject("key4", "text4"), New QDbNamedObject("key5", "text5"), New QDbNamedObject("key2", "text2"), New QDbNamedObject("keyNone", "nonexisting key test")}

        ' The error state is pushed before the tests and popped in Finally, so failures here
        ' do not leak into the caller's protocol state.
        cProtocol.PushErrorState()
        cProtocol.WriteLine(QDeProtocolEntryType.TestClass, "*** QDcCollectionBase ***")

        Try
            QDgDebug.AutomaticTestInit(NameOf(QDcCollectionBase), True)

            cProtocol.WriteLine(QDeProtocolEntryType.TestArea, "Method tests")


            '-------------------------------------------- filling entries tests ----------------------------------------------------

            cProtocol.WriteLine(QDeProtocolEntryType.TestMethod, QDgGlobal.DisplayClassAndMethod & "- Filling 3 entries")


            Try
                'adding a duplicate entry (test 6) is skipped, otherwise an expected exeption thrown in debug 
                lCollection.Add(lTestItems(0))
                lCollection.Add(lTestItems(1))
                lCollection.Add(lTestItems(2))
                cProtocol.WriteLine(QDeProtocolEntryType.Success, "Filling collection was successful")

                cProtocol.WriteLine(QDeProtocolEntryType.Info, "Collection content:")
                lCollection.DebugProtocol(cProtocol)
            Catch lEx As Exception
                cProtocol.WriteException(lEx)
            End Try

            cProtocol.WriteLine(QDeProtocolEntryType.TestMethod, QDgGlobal.DisplayClassAndMethod & "- Checking number of entries")

            Try

                ' Three entries were added; any other count means an Add failed or added
                ' twice.
                If lCollection.Count = 3 Then
                    cProtocol.WriteLine(QDeProtocolEntryType.Success, "3 entries found")
                Else
                    cProtocol.WriteLine("{0,-10} Only {1} entries found", "ERROR:", lCollection.Count)
                End If
            Catch lEx As Exception
                cProtocol.WriteException(lEx)
            End Try

            cProtocol.WriteLine(QDeProtocolEntryType.TestMethod, QDgGlobal.DisplayClassAndMethod & "- Check for key3")

            Try
                If lCollection.Contains("key3") Then
                    cProtocol.WriteLine(QDeProtocolEntryType.Success, "Entry found")
                Else
                    cProtocol.WriteLine(QDeProtocolEntryType.Failed, "Entry is missing")
                End If
            Catch lEx As Exception
                cProtocol.WriteException(lEx)
            End Try

            cProtocol.WriteLine(QDeProtocolEntryType.TestMethod, QDgGlobal.DisplayClassAndMethod & "- Check for Entry2")
            Try
                If lCollection.Contains(lTestItems(2)) Then
                    cProtocol.WriteLine(QDeProtocolEntryType.Success, "Entry found")
                Else
                    cProtocol.WriteLine(QDeProtocolEntryType.Failed, "Entry is missing")
                End If
            Catch lEx As Exception
                cProtocol.WriteException(lEx)
            End Try

            cProtocol.WriteLine(QDeProtocolEntryType.TestMethod, QDgGlobal.DisplayClassAndMethod & "- get index for key3")
            Try
                ' key3 was added third, so its zero-based index is 2.
                If lCollection.IndexOf("key3") = 2 Then
                    cProtocol.WriteLine(QDeProtocolEntryType.Success, "Index 2 found")
                Else
                    cProtocol.WriteLine(QDeProtocolEntryType.Failed, "Wrong index {0} found", lCollection.IndexOf("key3"))
                End If
            Catch lEx As Exception
                cProtocol.WriteException(lEx)
            End Try

            cProtocol.WriteLine(QDeProtocolEntryType.TestMethod, QDgGlobal.DisplayClassAndMethod & "- get index for Entry1")
            Try
                If lCollection.IndexOf(lTestItems(1)) = 1 Then
                    cProtocol.WriteLine(QDeProtocolEntryType.Success, "Index 1 found")
                Else
                    cProtocol.WriteLine(QDeProtocolEntryType.Failed, "Wrong index {0} found", lCollection.IndexOf(lTestItems(1)))
                End If
            Catch lEx As Exception
                cProtocol.WriteException(lEx)
            End Try

            cProtocol.WriteLine(QDeProtocolEntryType.TestMethod, QDgGlobal.DisplayClassAndMethod & "- Insert Entry4 at index 2")
            Try
                ' Inserting at 2 shifts key3 to index 3, giving key1, key2, key4, key3.
                lCollection.Insert(2, lTestItems(3))
                cProtocol.WriteLine(QDeProtocolEntryType.Success, "Insert was successful")
            Catch lEx As Exception
                cProtocol.WriteException(lEx)
            End Try

            If lCollection.IndexOf("key4") = 2 Then
                cProtocol.WriteLine(QDeProtocolEntryType.Success, "New entry is at right position")
            Else
                cProtocol.WriteLine(QDeProtocolEntryType.Failed, "New entry is at position {0}", lCollection.IndexOf("key4"))
            End If

            cProtocol.WriteLine(QDeProtocolEntryType.TestMethod, QDgGlobal.DisplayClassAndMethod & "- get item at index 3")
            Try
                ' After the insert, index 3 must hold the third test item, the key3 entry.
                If lCollection.Item(3) Is lTestItems(2) Then
                    cProtocol.WriteLine(QDeProtocolEntryType.Success, "Entry with key2 found")
                Else
                    cProtocol.WriteLine(QDeProtocolEntryType.Failed, "Wrong entry with {0} found", lCollection.Item(3).Key)
                End If
            Catch lEx As Exception
                cProtocol.WriteException(lEx)
            End Try

            cProtocol.WriteLine(QDeProtocolEntryType.TestMethod, QDgGlobal.DisplayClassAndMethod & "- get item with key2")
            Try
                If lCollection.Item("key2") Is lTestItems(1) Then
                    cProtocol.WriteLine(QDeProtocolEntryType.Success, "Entry with key2 found")
                Else
                    cProtocol.WriteLine(QDeProtocolEntryType.Failed, "Wrong entry with {0} found", lCollection.Item(3).Key)
                End If
            Catch lEx As Exception
                cProtocol.WriteException(lEx)
            End Try

            cProtocol.WriteLine(QDeProtocolEntryType.TestMethod, QDgGlobal.DisplayClassAndMethod & "- set (exchange) item at index 1 with Entry5")
            Try
                ' Replacing index 1 swaps the key2 entry for the key5 entry; key2 is no longer
                ' registered, so the later swap back can pass CheckDuplicateKey.
                lCollection.Item(1) = lTestItems(4)
                cProtocol.WriteLine(QDeProtocolEntryType.Success, "Entry5 could be set")
            Catch lEx As Exception
                cProtocol.WriteException(lEx)
            End Try

            If lCollection.IndexOf("key5") = 1 Then
                cProtocol.WriteLine(QDeProtocolEntryType.Success, "New entry is at right position")
            Else
                cProtocol.WriteLine(QDeProtocolEntryType.Failed, "New entry is at position {0}", lCollection.IndexOf("key5"))
            End If

            cProtocol.WriteLine(QDeProtocolEntryType.TestMethod, QDgGlobal.DisplayClassAndMethod & "- set (exchange) item with key5 with Entry2")
            Try
                ' Setting by key5 goes through the index setter and puts the key2 entry back
                ' at index 1.
                lCollection.Item("key5") = lTestItems(1)
                cProtocol.WriteLine(QDeProtocolEntryType.Success, "Entry2 could be set")
            Catch lEx As Exception
                cProtocol.WriteException(lEx)
            End Try

            If lCollection.IndexOf("key2") = 1 Then
                cProtocol.WriteLine(QDeProtocolEntryType.Success, "New entry is at right position")
            Else
                cProtocol.WriteLine(QDeProtocolEntryType.Failed, "New entry is at position {0}", lCollection.IndexOf("key2"))
            End If


            cProtocol.WriteLine(QDeProtocolEntryType.TestMethod, QDgGlobal.DisplayClassAndMethod & "- all Entries to an array")
            ' The upper bound Count - 1 sizes the array to exactly Count elements for CopyTo.
            Dim lNamedObjectArray(lCollection.Count - 1) As IQDNamedObject
            Try
                lCollection.CopyTo(lNamedObjectArray, 0)
                cProtocol.WriteLine(QDeProtocolEntryType.Success, "Array created")
                lIsOk = True
            Catch lEx As Exception
                cProtocol.WriteException(lEx)
            End Try

            If lIsOk Then
                For lIdx As Integer = 0 To lCollection.Count - 1
                    If lNamedObjectArray(lIdx) IsNot lCollection(lIdx) Then
                        cProtocol.WriteLine(QDeProtocolEntryType.Failed, "Entry at Index {0} not the same in collection and target array")
                        cProtocol.WriteLine(QDeProtocolEntryType.Info, "Entry in collection: {0}, in array: {1}", lCollection(lIdx).Key, lNamedObjectArray(lIdx).Key)
                        lIsOk = False
                    End If
                Next
                If lIsOk Then
                    cProtocol.WriteLine(QDeProtocolEntryType.Success, "Target array has the same enries as the collection")
                End If
            End If

            '-------------------------------------------- additional functionality test (cross component tests) ----------------------------------------------------

            cProtocol.WriteLine(QDeProtocolEntryType.TestArea, "Additional tests of related functionality")

            cProtocol.WriteLine(QDeProtocolEntryType.TestMethod, "Renaming key4 and checking key access")

            Try
                ' The renamed object is the key2 entry; the check below expects the KeyChanged
                ' handler to rekey it in the hashtable.
                lTestItems(1)._Name = "NewKey4"
                cProtocol.WriteLine(QDeProtocolEntryType.Success, "Old key4 successful renamed to NewKey4")
            Catch lEx As Exception
                cProtocol.WriteException(lEx)
            End Try

            If lCollection.Contains("NewKey4") Then
                cProtocol.WriteLine(QDeProtocolEntryType.Success, "Entry with changed NewKey4 found in collection")
            Else
                cProtocol.WriteLine(QDeProtocolEntryType.Failed, "Renamed key not found")
            End If

            '-------------------------------------------- errorneous tests ----------------------------------------------------

            cProtocol.WriteLine(QDeProtocolEntryType.TestArea, "Tests of errorneous access")

            cProtocol.WriteLine(QDeProtocolEntryType.TestMethod, QDgGlobal.DisplayClassAndMethod & "- Check for nonexisting key")
            Try
                If lCollection.Contains("keyNone") Then
                    cProtocol.WriteLine(QDeProtocolEntryType.Failed, "Nonexisting entry found")
                Else
                    cProtocol.WriteLine(QDeProtocolEntryType.Success, "Entry not found")
                End If
            Catch lEx As Exception
                cProtocol.WriteException(lEx)
            End Try

            cProtocol.WriteLine(QDeProtocolEntryType.TestMethod, QDgGlobal.DisplayClassAndMethod & "- Check for nonexisting Entry5")
            Try
                If lCollection.Contains(lTestItems(4)) Then
                    cProtocol.WriteLine(QDeProtocolEntryType.Failed, "Nonexisting entry found")
                Else
                    cProtocol.WriteLine(QDeProtocolEntryType.Success, "Entry not found")
                End If
            Catch lEx As Exception
                cProtocol.WriteException(lEx)
            End Try

            cProtocol.WriteLine(QDeProtocolEntryType.TestMethod, QDgGlobal.DisplayClassAndMethod & "- nonexising key")
            Try
                ' keyNone is absent, so IndexOf by key resolves Nothing and returns -1.
                If lCollection.IndexOf("keyNone") = -1 Then
                    cProtocol.WriteLine(QDeProtocolEntryType.Success, "Correct index value -1 returned")
                Else
                    cProtocol.WriteLine(QDeProtocolEntryType.Failed, "Wrong index {0} found", lCollection.IndexOf("keyNone"))
                End If
            Catch lEx As Exception
                cProtocol.WriteException(lEx)
            End Try

            cProtocol.WriteLine(QDeProtocolEntryType.TestMethod, QDgGlobal.DisplayClassAndMethod & "- get index for nonexisting Entry5")
            Try
                If lCollection.IndexOf(lTestItems(4)) = -1 Then
                    cProtocol.WriteLine(QDeProtocolEntryType.Success, "Correct index value -1 returned")
                Else
                    cProtocol.WriteLine(QDeProtocolEntryType.Failed, "Wrong index {0} found", lCollection.IndexOf(lTestItems(4)))
                End If
            Catch lEx As Exception
                cProtocol.WriteException(lEx)
            End Try

            cProtocol.WriteLine(QDeProtocolEntryType.TestMethod, QDgGlobal.DisplayClassAndMethod & "- Insert Entry5 behind end (index 20)")
            Try
                ' With four entries, 20 exceeds Count, so CheckListCount throws
                ' ArgumentOutOfRangeException before anything is stored.
                lCollection.Insert(20, lTestItems(4))
                cProtocol.WriteLine(QDeProtocolEntryType.Failed, "Insert was successful")
            Catch lEx As ArgumentOutOfRangeException
                cProtocol.WriteLine(QDeProtocolEntryType.Success, "Returned expected Exception: " & lEx.GetType.ToString)
            Catch lEx As Exception
                cProtocol.WriteException(lEx)
            End Try

            cProtocol.WriteLine(QDeProtocolEntryType.TestMethod, QDgGlobal.DisplayClassAndMethod & "- get item at wrong index 20")
            Try
                ' Index 20 reaches the ArrayList, which throws ArgumentOutOfRangeException.
                Dim lItemX As IQDNamedObject = lCollection.Item(20)
                cProtocol.WriteLine(QDeProtocolEntryType.Failed, "Entry found")
            Catch lEx As ArgumentOutOfRangeException
                cProtocol.WriteLine(QDeProtocolEntryType.Success, "Returned expected Exception: " & lEx.GetType.ToString)
            Catch lEx As Exception
                cProtocol.WriteException(lEx)
            End Try

            cProtocol.WriteLine(QDeProtocolEntryType.TestMethod, QDgGlobal.DisplayClassAndMethod & "- get item with nonexisting key")
            Try
                If lCollection.Item("keyNone") Is Nothing Then
                    cProtocol.WriteLine(QDeProtocolEntryType.Success, "Returned nothing as expected")
                Else
                    cProtocol.WriteLine(QDeProtocolEntryType.Failed, "Entry with keyNone found")
                End If
            Catch lEx As Exception
                cProtocol.WriteException(lEx)
            End Try

            cProtocol.WriteLine(QDeProtocolEntryType.TestMethod, QDgGlobal.DisplayClassAndMethod & "- try to add previously fetched key")
            Try
                ' keyNone has only been looked up, never added, so this Add is expected to
                ' succeed.
                lCollection.Add(lTestItems(6))
                cProtocol.WriteLine(QDeProtocolEntryType.Success, "Entry successfully added")
            Catch lEx As Exception
                cProtocol.WriteException(lEx)
            End Try

            '-------------------------------------------- cleanup ----------------------------------------------------

            cProtocol.WriteLine(QDeProtocolEntryType.TestArea, "Cleanup tests")

            cProtocol.WriteLine(QDeProtocolEntryType.TestMethod, QDgGlobal.DisplayClassAndMethod & "- item with index 1")
            Try
                ' Index 1 holds the entry renamed to NewKey4, so after removal key2 is gone as
                ' well.
                lCollection.RemoveAt(1)
                cProtocol.WriteLine(QDeProtocolEntryType.Success, "Entry removed")
            Catch lEx As Exception
                cProtocol.WriteException(lEx)
            End Try

            If lCollection.Contains("key2") Then
                cProtocol.WriteLine(QDeProtocolEntryType.Failed, "Entry with key2 still found")
            Else
                cProtocol.WriteLine(QDeProtocolEntryType.Success, "Entry with key2 not anymore in collection")
            End If

            cProtocol.WriteLine(QDeProtocolEntryType.TestMethod, QDgGlobal.DisplayClassAndMethod & "- item with key3")
            Try
                lCollection.Remove("key3")
                cProtocol.WriteLine(QDeProtocolEntryType.Success, "Entry removed")
            Catch lEx As Exception
                cProtocol.WriteException(lEx)
            End Try

            If lCollection.Contains("key3") Then
                cProtocol.WriteLine(QDeProtocolEntryType.Failed, "Entry with key3 still found")
            Else
                cProtocol.WriteLine(QDeProtocolEntryType.Success, "Entry with key3 not anymore in collection")
            End If

            cProtocol.WriteLine(QDeProtocolEntryType.TestMethod, QDgGlobal.DisplayClassAndMethod & "- Entry4")
            Try
                lCollection.Remove(lTestItems(3))
                cProtocol.WriteLine(QDeProtocolEntryType.Success, "Entry removed")
            Catch lEx As Exception
                cProtocol.WriteException(lEx)
            End Try

            If lCollection.Contains(lTestItems(3)) Then
                cProtocol.WriteLine(QDeProtocolEntryType.Failed, "Entry4 still found")
            Else
                cProtocol.WriteLine(QDeProtocolEntryType.Success, "Entry4 not anymore in collection")
            End If

            cProtocol.WriteLine(QDeProtocolEntryType.TestMethod, QDgGlobal.DisplayClassAndMethod & "- Entry4")
            ' The entry is added again so that its Dispose, through IsDisposingHandler, is
            ' what removes it.
            lCollection.Add(lTestItems(3))
            Try
                lTestItems(3).Dispose()
                cProtocol.WriteLine(QDeProtocolEntryType.Success, "Event sent")
            Catch lEx As Exception
                cProtocol.WriteException(lEx)
            End Try

            If lCollection.Contains(lTestItems(3)) Then
                cProtocol.WriteLine(QDeProtocolEntryType.Failed, "Entry4 still found")
            Else
                cProtocol.WriteLine(QDeProtocolEntryType.Success, "Entry4 not anymore in collection")
            End If

            cProtocol.WriteLine(QDeProtocolEntryType.TestMethod, QDgGlobal.DisplayClassAndMethod & "- Get rid all entries")
            Try
                lCollection.Clear()
                cProtocol.WriteLine(QDeProtocolEntryType.Success, "Clear successfully called")
            Catch lEx As Exception
                cProtocol.WriteException(lEx)
            End Try

            If lCollection.Count = 0 Then
                cProtocol.WriteLine(QDeProtocolEntryType.Success, "Zero entries found")
            Else
                cProtocol.WriteLine(QDeProtocolEntryType.Failed, "Still {0} entries found", lCollection.Count)
                cProtocol.WriteLine(QDeProtocolEntryType.Info, "Found entries:")
                lCollection.DebugProtocol(cProtocol)
            End If

            ' Any Failed entry written above turns the overall result to False even when no
            ' exception occurred.
            If cProtocol.ContainsFailed Then
                SelfTest = False
            End If
        Catch lEx As Exception
            cProtocol.WriteException(lEx)
            SelfTest = False
        Finally
            cProtocol.PopErrorState()
        End Try

        If SelfTest Then
            lStatus = "was successful"
        Else
            lStatus = "failed"
        End If
        cProtocol.WriteLine(QDeProtocolEntryType.TestSummary, String.Format("Test of {0} {1}!", NameOf(QDcCollectionBase), lStatus))
    End Function

#Region "OnViews for debugging"
    ''' <summary>Eyecatcher message if ViewsGet event is not handled automatically as there is no top node which creates a list 
    ''' (which would fill the list once its event is fired)</summary>
    ''' <remarks>The method updates internal structures independent from the display state.
    ''' Than it completes the given list with the subnodes of this node (as tree) and views with deps set according to those elements too.
    ''' </remarks>
    Public Overridable Sub DebugViews()
        Dim lViewList As QDcView = Nothing
        ' lViewList starts as Nothing and is filled by OnViewsGet through the ByRef parameter
        ' before DebugOutput is called.
        OnViewsGet(lViewList)
        lViewList.DebugOutput()
    End Sub
#End Region

    Private Sub CheckSanity()

        ' Invariants of an unreferenced collection: equal counts, each list key in the
        ' hashtable, and each hash key equal to its value's current Key.
        Log.Debug.Assert(pHashtable.Count = pList.Count, "Collection hashkey's and items count differs!")

        For Each lItem As IQDCollectionEntry In pList
            Log.Debug.Assert(pHashtable.Contains(lItem.Key), $"Key {lItem.Key} is in collection, but not in hashtable!")
        Next

        For Each lItem As DictionaryEntry In pHashtable
            Log.Debug.Assert(pList.IndexOf(lItem.Value) > -1, $"Key {lItem.Key} is in hashtable, but not in collection!")
            Log.Debug.Assert(lItem.Key.ToString() = DirectCast(lItem.Value, IQDCollectionEntry).Key, "Key in hashtable and key of value differ!")
        Next

    End Sub

    ''' <summary>Returns the classname and the _ID if the object</summary>
    ''' <returns>Returns the Debugging Info.</returns>
    ''' Typical implementation displays "&lt;Classname&gt:&lt;_DebugId&gt;" , but collections display Count.
    Public Overridable ReadOnly Property _Debug() As String Implements IQDDebugSupport._Debug
        Get
            ' Count comes first in the argument list but last in the text, for example a debug
            ' id of List with three entries ends in /List#<instance>: Count = 3.
            Return String.Format("{1}/{2}#{3}: Count = {0}", Count, QDgDebug.DebugClassName(Me.GetType), pDebugId, _Instance)
        End Get
    End Property

    ''' <summary>
    ''' Shows debug information in a msgbox.
    ''' </summary>
    Public Overridable Sub DebugOutput() Implements IQDDebugSupport.DebugOutput
        QDgDebug.DebugOutput(Me)
    End Sub

    ''' <summary>
    ''' Shows debug information in a file.
    ''' </summary>
    Public Sub DebugOutputToFile() Implements IQDDebugSupport.DebugOutputToFile
        QDgDebug.DebugOutput(Me, "")
    End Sub


    ''' <summary>Writes all debug information to a Protocol</summary>
    ''' <param name="cProtocol">Protocol implementation where the debug information should be appended.</param>
    ''' <remarks>First simple implementation. Might be uneffective for longer lists.</remarks>
    Public Overridable Sub DebugProtocol(ByVal cProtocol As IQDProtocolOutput) Implements IQDDebugSupport.DebugProtocol
        ' More hash keys than list entries indicates the two stores drifted apart, so the
        ' hashtable is dumped before the list.
        If pHashtable.Count > pList.Count Then
            cProtocol.WriteLine(QDeProtocolEntryType.Failed, "Collection is inconsistent, there are more hash keys than entries in collection!")
            For Each lItemEntry As DictionaryEntry In pHashtable
                cProtocol.WriteLine("Key: {0}, Value: {1}", lItemEntry.Key, CType(lItemEntry.Value, QDbNamedObject).Text.Value)
            Next
        End If

        cProtocol.WriteLine("Collection contents of {0}:", _Debug)

        For Each lItem As IQDCollectionEntry In pList
            If TypeOf lItem Is IQDDebugSupport Then
                CType(lItem, IQDDebugSupport).DebugProtocol(cProtocol)
            ElseIf TypeOf lItem Is IQDNamedObject Then
                Dim lItemNamed As IQDNamedObject = CType(lItem, IQDNamedObject)
                cProtocol.WriteLine("Name: {0}, Text: {1}", lItemNamed.Name, lItemNamed.Text.Value)
            Else
                cProtocol.WriteLine("Key: {0}", lItem.Key)
            End If
            ' Flags list entries whose current key is absent from the hashtable.
            If Not pHashtable.Contains(lItem.Key) Then
                cProtocol.WriteLine(QDeProtocolEntryType.Failed, "Missing above entry's key in local hashtable")
            End If
        Next
    End Sub

    ''' <summary>Shows debug information in a Treeview.</summary>
    Public Overridable Sub DebugTree() Implements IQDDebugSupport.DebugTree
        QDgDebug.DebugTree(Me)
    End Sub

    ''' <summary>Builds a nested tree of protocol notes with debug information</summary>
    ''' <param name="iParent">Parent protocol node under which the current debug information shall be added as new protocol node</param>
    Public Overridable Sub DebugTreeNode(ByVal iParent As QDbProtocolNode) Implements IQDDebugSupport.DebugTreeNode
    End Sub
#End Region

#Region "IDisposable Support"

    ''' <summary>
    ''' Default collection clear
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Default collection clear
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso Not IsReferencedCollection Then
            ' Clear unhooks every entry, so disposed collections no longer receive KeyChanged
            ' or IsDisposing from entries that outlive them.
            Clear()
        End If
    End Sub
#End Region

#Region "InitComponent"
    ''' <summary>Disable events if set within InitComponents As this prevents creating a new component which then itsself sends events to the code running InitComponents</summary>
    ''' <remarks>Basically there are no reasons to do anything within BeginInit and EndInit, all code should work wether or not any inits are called.</remarks>
    Public Sub BeginInit() Implements ComponentModel.ISupportInitialize.BeginInit
        ' Each BeginInit clears the pending flag, so only changes made after the latest
        ' BeginInit are reported at the matching EndInit.
        pRedisplayNecessaryDeferred = False
        pInitCounter += 1
    End Sub

    ''' <summary>Renable events again</summary>
    ''' <remarks>Basically there are no reasons to do anything within BeginInit and EndInit, all code should work wether or not any inits are called.
    ''' A collection cannot determine which events should fire again, therefore it saves pRedisplayNecessaryEventDeferred state and recalls all other events by setting this one.</remarks>
    Public Sub EndInit() Implements ComponentModel.ISupportInitialize.EndInit
        ' The counter never drops below zero; an unmatched EndInit is ignored.
        If pInitCounter > 0 Then pInitCounter -= 1
        ' The deferred event is sent only when the outermost EndInit brings the counter back
        ' to zero.
        If pInitCounter = 0 And pRedisplayNecessaryDeferred Then
            OnRedisplayNecessary(QDaChangeDetailEventArgs.TextAndUsing)
        End If
    End Sub
#End Region

    Public Property IsContainingQueryElements As Boolean
        Get
            Return mIsContainingQueryElements
        End Get
        Set
            mIsContainingQueryElements = Value
        End Set
    End Property
End Class
