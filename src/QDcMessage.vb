Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.xml.QueryClassModel

#Region "QDcMessage"

''' <summary >
'''		<para language = "C++">Represents a collection of QDbMessage objects</para>
''' </summary >
Friend Class QDcMessage : Inherits QDcCollectionBase

#Region "QDcMessage: Variables"

    ''' <summary>display object: Message tree root</summary>
    Private mMessageRoot As QDbViewNode

    ''' <summary>display object: display flag</summary>
    Private mIsDisplayMessageList As Boolean

    ''' <summary>Messages related to query status are kept in this collection.</summary>
    Private mMessagesStatus As QDcMessage

    ''' <summary>Query related messages which do not fall into the "status messages" category go into this collection.</summary>
    Private mMessagesQuery As QDcMessage

    ''' <summary>All messages related to an element are stored here</summary>
    Private mMessagesSystem As QDcMessage

    ''' <summary>icon id for the node</summary>
    Private mIconId As Integer

#End Region

#Region "QDcError: Constructor"

    ''' <summary >
    '''		<para language = "C++">Initializes a new instance of the class</para>
    ''' </summary >
    Private Sub Init()
        ' Set for every message list, including the three group lists created in
        ' ToDisplayHeader.
        Me.IsContainingQueryElements = True
    End Sub

    ''' <summary >
    '''		<para language = "C++">Initializes a new instance of the class</para>
    ''' </summary >
    ''' <param name="iDebugId">instance id</param>
    Public Sub New(ByVal iDebugId As String)
        ' Only a debug id is taken, so message lists get no collection parent.
        MyBase.New(iDebugId)                                                             ' let the base constructor do his work

        Init()
    End Sub

#End Region

#Region "IList Members"
    ''' <summary >
    '''		<para language = "C++">Add a message to the list</para>
    ''' </summary >
    ''' <param name="iValue">message</param>
    ''' <param name="iWithDuplicates">allow duplicated messages?</param>
    Public Function Add(ByVal iValue As QDbMessage, Optional ByVal iWithDuplicates As Boolean = False) As Integer
        ' Messages always go through AddSorted, so their position follows MessageType and not
        ' call order. The return value is the insertion index, or -1 when the message was
        ' appended at the end or was already present.
        Return AddSorted(iValue, iWithDuplicates)
    End Function

    ''' <summary >
    '''		<para language = "C++">Removes a message from the list</para>
    ''' </summary >
    ''' <param name="iValue">message to be added</param>
    Public Shadows Sub Remove(ByVal iValue As QDbMessage)
        MyBase.Remove(iValue)
    End Sub

    ''' <summary >
    '''		<para language = "C++">Is a message contained in the list?</para>
    ''' </summary >
    ''' <param name="iValue">message</param>
    Public Overloads Function Contains(ByVal iValue As QDbMessage) As Boolean
        Return MyBase.Contains(iValue)
    End Function

    ''' <summary>
    ''' Union of two message lists: a new list holding each message of either list once.
    ''' </summary>
    Public Shared Operator Or(ByVal iMessages1 As QDcMessage, ByVal iMessages2 As QDcMessage) As QDcMessage
        Dim lResult As New QDcMessage("QDcMessage::Or")
        lResult.AddRange(iMessages1, True)
        lResult.AddRange(iMessages2, True)
        Return lResult
    End Operator

''' <summary >
'''		<para language = "C++">Add message to the list</para>
''' </summary >
''' <param name="iIndex"> Index position where the message has to be added.</param>
''' <param name="iValue">message</param>
''' <param name="iWithDuplicates">allow duplicated messages?</param>
Public Sub Insert(ByVal iIndex As Int32, ByVal iValue As QDbMessage, Optional ByVal iWithDuplicates As Boolean = False)
' Inserts at the given index without sorting, so it can break the MessageType order
' that AddSorted keeps.
MyBase.Insert(iIndex, iValue, iWithDuplicates)
End Sub

    ''' <summary >
    '''		<para language = "C++">Returns a message from the list</para>
    ''' </summary >
    ''' <param name="iIndex">index of the message in the list</param>
    Default Public Overloads Property Item(ByVal iIndex As Int32) As QDbMessage
        Get
            Return CType(MyBase.Item(iIndex), QDbMessage)
        End Get
        Set(ByVal Value As QDbMessage)
            ' Replacing an entry by index does not re-sort either.
            MyBase.Item(iIndex) = Value
        End Set
    End Property

    ''' <summary>Returns a message from the list</summary>
    Default Public Overloads Property Item(ByVal iKey As String) As QDbMessage
        Get
            Return CType(MyBase.Item(iKey), QDbMessage)
        End Get
        Set(ByVal Value As QDbMessage)
            MyBase.Item(iKey) = Value
        End Set
    End Property

    ''' <summary >
    '''		<para language = "C++">Determines the index of a specific message in the list.</para>
    ''' </summary >
    ''' <param name="iValue">The message to locate in the list.</param>
    Public Overloads Property IndexOf(ByVal iValue As QDbMessage) As Integer
        Get
            Return MyBase.IndexOf(iValue)
        End Get
        Set(ByVal Value As Integer)
            MyBase.IndexOf(iValue) = Value
        End Set
    End Property

#End Region

#Region "Error"

    ''' <summary >
    '''		<para language = "C++">Adds an error to the list</para>
    ''' </summary >
    ''' <param name="iModelObject">model object the message belongs to</param>
    ''' <param name="iAreaType">area of a model object that a message was raised for</param>
    ''' <param name="iType">error type</param>
    ''' <param name="iClass">Message class</param>
    ''' <param name="iNumber">Message number</param>
    ''' <param name="iMsgV1">V1 parameter</param>
    ''' <param name="iMsgV2">v2 parameter</param>
    ''' <param name="iMsgV3">v3 parameter</param>
    ''' <param name="iMsgV4">v4 parameter</param>
    Public Function Add(ByVal iModelObject As QDbModelBase, _
                        ByVal iAreaType As QDeAreaType, _
                        ByVal iType As QDeMessageType, _
                        ByVal iClass As String, _
                        ByVal iNumber As Integer, _
                        Optional ByVal iMsgV1 As String = "", _
                        Optional ByVal iMsgV2 As String = "", _
                        Optional ByVal iMsgV3 As String = "", _
                        Optional ByVal iMsgV4 As String = "") As QDbMessage

        Dim cNew As QDbMessage = New QDbMessage(iModelObject, iAreaType, iType, iClass, iNumber, iMsgV1, iMsgV2, iMsgV3, iMsgV4)

        ' Added with duplicates allowed, and the list stays ordered by MessageType.
        AddSorted(cNew, True)

        Return cNew
    End Function                                                                         ' add

    ''' <summary >
    '''		<para language = "C++">Adds an error to the list</para>
    ''' </summary >
    ''' <param name="isError">MDX error element</param>
    ''' <param name="iModelObject">model object the message belongs to</param>
    ''' <param name="iAreaType">area of a model object that a message was raised for</param>
    Public Function Add(ByVal isError As Communication.RZX0.RRX_MESG, _
                        Optional ByVal iModelObject As QDbModelBase = Nothing, _
                        Optional ByVal iAreaType As QDeAreaType = QDeAreaType.Nil) As QDbMessage

        ' Val reads the leading digits of TXTNR and yields 0 when there are none: "012" gives
        ' 12 and "" gives 0. The MSGTY code is mapped by QDgEnum.ToErrorType.
        Dim cNew As QDbMessage = New QDbMessage(iModelObject, iAreaType, QDgEnum.ToErrorType(isError.MSGTY), isError.ARBGB, CInt(Val(isError.TXTNR)), _
                                                isError.MSGV1, isError.MSGV2, isError.MSGV3, isError.MSGV4)

        AddSorted(cNew, True)

        Return cNew
    End Function                                                                         ' add
''' <summary >
'''		<para language = "C++">Adds a message to the list</para>
''' </summary >
''' <param name="iMessage"> Message that has to be added</param>
''' <param name="iModelObject"> Model object that has to be added</param>
''' <param name = "iAreaType">Area type on which the message has to be added</param>
''' <param name="iType"> Message type</param>
''' <param name="iMsgV1"> An optional parameter,Which has values to be replaced for V1 variable in the message.</param>
''' <param name="iMsgV2"> An optional parameter,Which has values to be replaced for V2 variable in the message.</param>
''' <param name="iMsgV3"> An optional parameter,Which has values to be replaced for V3 variable in the message.</param>
''' <param name="iMsgV4"> An optional parameter,Which has values to be replaced for V4 variable in the message.</param>
''' <returns>bexmessage object which contains message related variables.</returns >
Public Function Add(ByVal iMessage As String, Optional ByVal iType As QDeMessageType = QDeMessageType.Information, Optional ByVal iModelObject As QDbModelBase = Nothing, Optional ByVal iAreaType As QDeAreaType = QDeAreaType.Nil, Optional ByVal iMsgV1 As String = "", Optional ByVal iMsgV2 As String = "", Optional ByVal iMsgV3 As String = "", Optional ByVal iMsgV4 As String = "") As QDbMessage

' This overload always uses message number 0.
Dim cNew As QDbMessage = New QDbMessage(iModelObject, iAreaType, iType, 0, iMsgV1, iMsgV2, iMsgV3, iMsgV4)
cNew.Text = iMessage

AddSorted(cNew, True)

Return cNew
End Function ' AddInfo


''' <summary >
'''		<para language = "C++">Adds an error to the list</para>
''' </summary >
''' <param name="iModelObject">model object the message belongs to</param>
''' <param name="iAreaType">area of a model object that a message was raised for</param>
''' <param name="iType">error type</param>
''' <param name="iNumber">Message number</param>
''' <param name="iMsgV1">V1 parameter</param>
''' <param name="iMsgV2">v2 parameter</param>
''' <param name="iMsgV3">v3 parameter</param>
''' <param name="iMsgV4">v4 parameter</param>
Public Function Add(ByVal iModelObject As QDbModelBase, _
                  ByVal iAreaType As QDeAreaType, _
                  ByVal iType As QDeMessageType, _
                  ByVal iNumber As Integer, _
                  Optional ByVal iMsgV1 As String = "", _
                  Optional ByVal iMsgV2 As String = "", _
                  Optional ByVal iMsgV3 As String = "", _
                  Optional ByVal iMsgV4 As String = "" _
                  ) As QDbMessage

Dim cNew As QDbMessage = New QDbMessage(iModelObject, iAreaType, iType, iNumber, iMsgV1, iMsgV2, iMsgV3, iMsgV4)

AddSorted(cNew, True)

Return cNew

End Function                                                                         ' add

''' <summary >
'''		<para language = "C++">Adds an error to the list sorted by its type</para>
''' </summary >
''' <param name="iMessage">msg to be added to collection</param>
''' <param name="iWithDuplicates">duplicate messages allowed?</param>
''' <returns>
'''     <para language = "C++">Index of error in collection</para>
''' </returns>
Private Overloads Function AddSorted(ByVal iMessage As QDbMessage, ByVal iWithDuplicates As Boolean) As Integer
' Keeps entries in descending MessageType order and places a new message after those
' of equal type. Example with types 3, 3, 1: adding 2 lands at index 2, giving 3, 3,
' 2, 1; adding another 3 also lands at index 2, after the existing 3s.
Dim cIndex As Integer
Dim cResult As Integer = -1

' search error to get the insertion position
If Not Me.Contains(iMessage) Then
cIndex = 0
Do While cIndex <= Me.Count - 1
	If CType(Me.Item(cIndex), QDbMessage).MessageType < iMessage.MessageType Then
		cResult = cIndex
		Exit Do
	End If
	cIndex = cIndex + 1
Loop
If cResult >= 0 Then
	' The insert path always passes False for duplicates. iWithDuplicates only
	' reaches the append path below.
	MyBase.Insert(cResult, iMessage, False)
Else
	' MyBase is needed here: the Add overloads of this class hide the base ones
	' and would re-enter AddSorted. Nothing has a lower type, so the message goes
	' to the end and cResult stays -1.
	MyBase.Add(iMessage, iWithDuplicates)
End If
End If

' A result of -1 is not a failure. It is also returned after appending at the end.
Return cResult
End Function                                                                         ' AddSorted

    ''' <summary >
    '''		<para language = "C++">Searches for a next error</para>
    ''' </summary >
''' <param name="iModelObject">The model object to be searched for errors inside the error list. </param>
''' <param name="iAreaType">area of a model object that error was raised for. </param>
''' <param name="eIndex">index of new error in the collection is returned</param>
    ''' <param name="eMessage">reference to new error</param>
    Public Function CheckForMessage(ByVal iModelObject As QDbModelBase, ByVal iAreaType As QDeAreaType, _
                               ByRef eIndex As Integer, ByRef eMessage As QDbMessage) As Boolean

        ' Starting at -1 makes the search begin at index 0.
        eIndex = -1
        Return CheckForNextMessage(iModelObject, iAreaType, eIndex, eMessage)
    End Function

    ''' <summary >
    '''		<para language = "C++">Searches for a next error</para>
    ''' </summary >
    ''' <param name="iModelObject">The model object to be searched for errors inside the error list. </param>
''' <param name="iAreaType">area of a model object that error was raised for. </param>
    ''' <param name="cIndex">index where the function starts to search for an error; at the end index of new error in the collection is returned</param>
    ''' <param name="eMessage">reference to new error</param>
Public Function CheckForNextMessage(ByVal iModelObject As QDbModelBase, ByVal iAreaType As QDeAreaType, _
                                    ByRef cIndex As Integer, ByRef eMessage As QDbMessage) As Boolean
        Dim cResult As Boolean
        Dim cEntry As QDbMessage

        ' eMessage stays Nothing whenever the result is False.
        eMessage = Nothing
        ' The search starts one past cIndex, so passing back the found index continues with
        ' the next entry.
        For cIndex = cIndex + 1 To Me.Count - 1
            cEntry = CType(Me.Item(cIndex), QDbMessage)
' Model objects are compared by reference, not by key.
If cEntry.ModelObject Is iModelObject Then
	' A message with area Nil matches any requested area.
	If cEntry.AreaType = QDeAreaType.Nil OrElse cEntry.AreaType = iAreaType Then
                    eMessage = cEntry
                    cResult = True
                    Exit For
                End If
            End If
        Next
        If Not cResult Then
            ' When the range is empty, the loop leaves cIndex at its start value plus one,
            ' which can exceed Count. For example, cIndex 5 with Count 3 would be left at 6,
            ' and this resets it to 3. A value of Count means nothing more was found.
            cIndex = Me.Count
        End If

        Return cResult
    End Function

    ''' <summary >
    '''		<para language = "C++">Add all errors from the given list</para>
    ''' </summary >
    ''' <param name="iErrorList">error list</param>
    Public Function op_OR(ByVal iErrorList As QDcMessage) As QDcMessage
        Dim cResult As QDcMessage
        Dim cError As QDbMessage

        ' The result is a new list and neither input is changed. Entries go through AddSorted,
        ' so the result is ordered by MessageType.
        cResult = New QDcMessage("QDcError::op_OR")
        For Each cError In Me
            cResult.Add(cError, False)
        Next
        ' A Nothing argument yields a list with this list's entries only.
        If Not iErrorList Is Nothing Then
            For Each cError In iErrorList
                ' Matching is by Key, not by object. Example: keys A, B here and B, C in
                ' iErrorList give A, B, C, with B taken from this list.
                If Not Me.Contains(cError.Key) Then
                    cResult.Add(cError, False)
                End If
            Next
        End If

        Return cResult
    End Function
    ''' <summary >
    '''		<para language = "C++">Add all but equal errors from list</para>
    ''' </summary >
    ''' <param name="iErrorList">Error list</param>
    Public Function op_XOR(ByVal iErrorList As QDcMessage) As QDcMessage
        Dim cResult As QDcMessage
        Dim cError As QDbMessage

        cResult = New QDcMessage("QDcError::op_XOR")
        For Each cError In Me
            ' Keeps keys found in only one of the two lists. Example: keys A, B here and B, C
            ' in iErrorList give A, C. With Nothing, the result holds this list's entries.
            If iErrorList Is Nothing Then
                cResult.Add(cError, False)
            ElseIf Not iErrorList.Contains(cError.Key) Then
                cResult.Add(cError, False)
            End If
        Next
        If Not iErrorList Is Nothing Then
            For Each cError In iErrorList
                If Not Me.Contains(cError.Key) Then
                    cResult.Add(cError, False)
                End If
            Next
        End If

        Return cResult
    End Function
#End Region

#Region "Display"
    ''' <summary >
    '''		<para language = "C++">Prepares the display object and displays the tree</para>
    ''' </summary >
    Public Overloads Function ToDisplay() As QDbViewNode
        ' The root node is created once and reused. Later calls display into the same node
        ' with its stored context.
        If mMessageRoot Is Nothing Then
            Dim cContext As QDbDisplayContext

            cContext = New QDbDisplayContext(QDeAreaType.Message)
            mMessageRoot = CType(Me.ToDisplayViewGet(cContext, ""), QDbViewNode)        ' get new view if necessary
        End If
        ToDisplay(mMessageRoot, mMessageRoot.DisplayContext)

        Return mMessageRoot
    End Function '  ToDisplay

    ''' <summary >
    '''		<para language = "C++">Displays the header</para>
    ''' </summary >
    ''' <param name="cView">display object</param>
    ''' <param name="iDisplayContext">display context</param>
    Public Overrides Function ToDisplayHeader(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        Dim cResult As QDeToDisplayResult
        Dim cError As QDbMessage
        Dim cElements As QDcElement = Nothing                                       'initialize cElements

        cResult = MyBase.ToDisplayHeader(cView, iDisplayContext)
        ' Only the top-level list splits its messages into groups. The group lists have the
        ' flag set, so they show their entries directly and do not split again.
        If Not mIsDisplayMessageList Then
            ' The three group lists are created on the first display and kept. Their contents
            ' are rebuilt below on every call.
            If mMessagesStatus Is Nothing Then
                mMessagesStatus = New QDcMessage(QDgGlobal.DisplayClassAndMethod & "- Status messages")
                mMessagesQuery = New QDcMessage(QDgGlobal.DisplayClassAndMethod & "- Query messages")
                mMessagesSystem = New QDcMessage(QDgGlobal.DisplayClassAndMethod & "- System messages")

                mMessagesStatus.mIsDisplayMessageList = True
                mMessagesQuery.mIsDisplayMessageList = True
                mMessagesSystem.mIsDisplayMessageList = True

                mMessagesStatus.Text = QDgGlobal.TextPool("ZUK", "Status messages")
                mMessagesQuery.Text = QDgGlobal.TextPool("ZUJ", "Messages related to this query")
                mMessagesSystem.Text = QDgGlobal.TextPool("ZUI", "Messages found for elements persisted on server")

                mMessagesStatus.mIconId = QDgConstants.IconId.WorkingPlan
                mMessagesQuery.mIconId = QDgConstants.IconId.Query
                mMessagesSystem.mIconId = QDgConstants.IconId.InfoProvider
            End If

            ' Cleared each time so that a group holds only the current messages and none left
            ' from earlier displays.
            mMessagesStatus.Clear()
            mMessagesQuery.Clear()
            mMessagesSystem.Clear()

            ' Without a processed query, every element message other than one for a QDbQuery
            ' goes to the server group.
            If Not mProcessedQuery Is Nothing Then
                cElements = mProcessedQuery.UsingDeep
            End If

            For Each cError In ToArray()
                ' No model object goes to the status group. A QDbQuery, or an element used by
                ' the processed query, goes to the query group. Any other element goes to the
                ' server group.
                If cError.ModelObject Is Nothing Then
                    mMessagesStatus.Add(cError, True)
                ElseIf TypeOf cError.ModelObject Is QDbElement Then
                    If TypeOf cError.ModelObject Is QDbQuery OrElse (Not cElements Is Nothing AndAlso cElements.Contains(CType(cError.ModelObject, QDbElement))) Then
                        mMessagesQuery.Add(cError, True)
                    Else
                        mMessagesSystem.Add(cError, True)
                    End If
                Else
                    ' A model object that is not a QDbElement is reported and placed in no
                    ' group.
                    Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod & "- wrong message", "")
                End If
            Next

cView.Text = QDgGlobal.TextPool("038", "Messages")
        End If
        ' Every message node is shown expanded.
        cView.Expanded = True
        Return cResult
    End Function '  ToDisplay

    ''' <summary >
    '''		<para language = "C++">Display the detail</para>
    ''' </summary >
    ''' <param name="cView">display object</param>
    ''' <param name="iDisplayContext">display context</param>
    Public Overrides Function ToDisplayDetail(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        Dim cResult As QDeToDisplayResult
        Dim cView2 As IQDView

        ' Group lists show their own entries. The top-level list shows only the non-empty
        ' groups, in the order status, query, server.
        If mIsDisplayMessageList Then
            cResult = MyBase.ToDisplayDetail(cView, iDisplayContext)
        Else
            ' Relies on ToDisplayHeader having run first. Before that, the group lists are
            ' Nothing.
            If mMessagesStatus.Count > 0 Then
                cView2 = mMessagesStatus.ToDisplay()
                cView.Add(cView2, -1)
            End If
            If mMessagesQuery.Count > 0 Then
                cView2 = mMessagesQuery.ToDisplay()
                cView.Add(cView2, -1)
            End If
            If mMessagesSystem.Count > 0 Then
                cView2 = mMessagesSystem.ToDisplay()
                cView.Add(cView2, -1)
            End If
            cResult = QDeToDisplayResult.Display
        End If

        Return cResult
    End Function  'ToDisplay

#End Region

#Region "Query"
    ''' <summary>query belonging to the messages</summary>
    Private mProcessedQuery As QDbQuery

    ''' <summary>query belonging to the messages</summary>
    Public Property ProcessedQuery() As QDbQuery
        Get
            Return mProcessedQuery
        End Get
        Set(ByVal Value As QDbQuery)
            mProcessedQuery = Value
        End Set
    End Property
#End Region

#Region "QDcViewNode"
    ''' <summary >
    '''		<para language = "C++">Icon id</para>
    ''' </summary >
    Public Overrides ReadOnly Property IconId() As Integer
        Get
            ' Only the group lists get an icon. The top-level list reports 0.
            Return mIconId
        End Get
    End Property
#End Region

#Region "QDcCollectionBase"
    ''' <summary >
    '''		<para language = "C++">deletes all entries of a collection</para>
    ''' </summary >
    Public Overrides Sub Clear()
        MyBase.Clear()
    End Sub 'Clear()
#End Region

#Region "Observers"
''' <summary >
'''		<para language = "C++">Adds handler for Changed and MessagesChanged events</para>
''' </summary >
''' <param name="iEntry">changed enty</param>
Protected Overrides Sub AddHandlers(ByVal iEntry As IQDCollectionEntry)
Dim cMessage As QDbMessage

' Base handlers are attached first.
MyBase.AddHandlers(iEntry)

If TypeOf iEntry Is QDbMessage Then
cMessage = CType(iEntry, QDbMessage)
If TypeOf cMessage.ModelObject Is IQDCollectionEntry Then
	' Each message listens to KeyChanged of its model object. The model object
	' then holds a reference to the message until RemoveHandlers detaches it.
	AddHandler CType(cMessage.ModelObject, IQDCollectionEntry).KeyChanged, AddressOf cMessage.KeyChangedHandler
End If
End If
End Sub 'AddHandlers

''' <summary >
'''		<para language = "C++">Removes handler for Changed and MessagesChanged events</para>
''' </summary >
''' <param name="iEntry">removed enty</param>
Protected Overrides Sub RemoveHandlers(ByVal iEntry As IQDCollectionEntry)
Dim cMessage As QDbMessage

MyBase.RemoveHandlers(iEntry)

If TypeOf iEntry Is QDbMessage Then
cMessage = CType(iEntry, QDbMessage)
If TypeOf cMessage.ModelObject Is IQDCollectionEntry Then
	' Must detach the same handler attached in AddHandlers. Otherwise the model
	' object keeps the removed message alive and still calls it.
	RemoveHandler CType(cMessage.ModelObject, IQDCollectionEntry).KeyChanged, AddressOf cMessage.KeyChangedHandler
End If
End If
End Sub 'RemoveHandlers
#End Region
End Class

#End Region
