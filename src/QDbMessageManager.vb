' Validates a query model on a background thread and gathers check and server messages into one
' shared list that the main window displays. CheckQuery aborts any earlier check thread, then
' starts a thread that runs LocalCheckQuery, which calls the version and mode checks and the
' CheckDispatcher chain; every check appends to one per-run QDcMessage. LocalCheckQuery then looks
' for a key error, adds optional success messages, clears stale property markers and merges into
' or replaces MessageList. The GetServerError functions, GetMessages and Message write server or
' ad hoc messages to the same list, coordinated through ServerErrorsFetched and the check counter.
Option Strict On
Option Explicit On


Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.Communication.RZX0

''' <summary>
''' Holds only shared fields and shared methods, so every caller in the process works on one
''' MessageList, one check thread and one check counter.
''' </summary>
Friend Class QDbMessageManager


#Region "Delegates and Declarations"


    ''' <summary>
    ''' Global message list read by the main window. It is changed in place (AddRange, Clear, Add)
    ''' and also replaced by assignment whenever ServerErrorsFetched is False, so code that keeps a
    ''' reference to an older list object will not see later replacements.
    ''' </summary>
    Public Shared MessageList As New QDcMessage(QDgGlobal.DisplayClassAndMethod & "- Global MessageList")

    ''' <summary>
    ''' Must be set before any GetServerError overload, GetMessages or Message runs, because they
    ''' call MainWindow.DisplayErrorsThreadSafe without testing it for Nothing; check runs use the
    ''' form passed to CheckQuery instead.
    ''' </summary>
    Public Shared MainWindow As QDfMain

    ''' <summary>
    ''' Kinds of server message a caller of GetServerError waits for; the value goes in as the
    ''' minimum error level. UNKNOWN (any kind) is that parameter's default, 1.
    ''' </summary>
    Public Enum ServerMsgType As Integer
        UNKNOWN = 1
    End Enum

#End Region


    Private Class QDhParameterLocalCheckQuery
        ' **********************************************************************************************
        ' Use of class QDhParameterLocalCheckQuery to overcome .NET limitation of only one parameter 
        ' for methods called within a new thread
        ' Parameters are assigned in New
        ' Execute is the ThreadStart-target
        ' **********************************************************************************************
        Private dDelegate As LocalCheckQueryDelegate
        Private mQuery As QDbQuery
        Private mView As QDfMain
        Private mLocalOutputSuccessMessage As Boolean
        Private mServerOutputSuccessMessage As Boolean

        ''' <summary>
        ''' The two flags are handed on unchanged to LocalCheckQuery; their False defaults mean no
        ''' success message is added unless a caller asks for one.
        ''' </summary>
        Public Sub New(ByVal iDelegate As LocalCheckQueryDelegate, _
                       ByVal iQuery As QDbQuery, _
                       ByVal iView As QDfMain, _
                       Optional ByVal iLocalOutputSuccessMessage As Boolean = False, _
                       Optional ByVal iServerOutputSuccessMessage As Boolean = False)
            dDelegate = iDelegate
            mQuery = iQuery
            mView = iView
            mLocalOutputSuccessMessage = iLocalOutputSuccessMessage
            mServerOutputSuccessMessage = iServerOutputSuccessMessage
        End Sub

        ' Target for ThreadStart Delegate
        Public Sub Execute()
            dDelegate(mQuery, mView, mLocalOutputSuccessMessage, mServerOutputSuccessMessage)
        End Sub
    End Class

#Region "check controlling the check"

    ''' <summary>
    ''' Last check thread started by CheckQuery. It stays Nothing until the first check and is never
    ''' cleared afterwards, so CheckAbort and IsCheckProcessing may be looking at a thread that has
    ''' already finished.
    ''' </summary>
    Private Shared mCheckThread As Threading.Thread

    ''' <summary>
    ''' Backing field for ServerErrorsFetched; False by default, so the first write to MessageList
    ''' replaces it.
    ''' </summary>
    Private Shared msServerErrorsFetched As Boolean

    ''' <summary>
    ''' When True, the next writer of MessageList appends to it instead of replacing it.
    ''' GetServerError, GetServerError2, GetMessages and Message set it to True after adding their
    ''' messages; LocalCheckQuery sets it back to False after merging. Example: a server error is
    ''' fetched (flag True), the next check merges its own results with it and resets the flag, and
    ''' the check after that replaces the list.
    ''' </summary>
    Public Shared Property ServerErrorsFetched() As Boolean
        Get
            Return msServerErrorsFetched
        End Get
        Set(ByVal value As Boolean)
            msServerErrorsFetched = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True when no check thread has ever been started, or when the previous thread ends
    ''' after one of up to three abort attempts. False means it was still alive after all attempts,
    ''' and CheckQuery then starts no new check. Each attempt waits at most 100 ms in Join, so the
    ''' caller can block for roughly 300 ms. Example: a thread that needs 150 ms to unwind fails the
    ''' first Join and is reported ended by the second.
    ''' </summary>
    Public Shared Function CheckAbort() As Boolean
        Dim lResult As Boolean = True
        Dim lThreadProcessCount As Integer
        If mCheckThread IsNot Nothing Then
            ' The loop stops at the first successful attempt, so no further Abort calls are made
            ' on a thread already known to have ended.
            For lThreadProcessCount = 1 To 3
                lResult = CheckAbortInternal()
                If lResult = True Then
                    Exit For
                End If
            Next
        End If
        Return lResult
    End Function

    ''' <summary>
    ''' Requests an abort and reports whether the thread has ended. Any exception from Abort is
    ''' swallowed, with a debugger break only when a debugger is attached, so the outcome rests
    ''' entirely on the Join result.
    ''' </summary>
    Private Shared Function CheckAbortInternal() As Boolean
        Dim lResult As Boolean = False
        Try
            ' The check thread catches the resulting ThreadAbortException in LocalCheckQuery and
            ' calls ResetAbort, so it leaves its Try block early but still decrements the check
            ' counter before ending.
            mCheckThread.Abort()
        Catch lEx As Exception
            If Diagnostics.Debugger.IsAttached Then
                Diagnostics.Debugger.Break()
            End If
        Finally
            ' Abort is asynchronous, so success is judged by the thread ending within a moment (a
            ' check resets the abort and ends, or had already ended). CheckAbort retries up to
            ' three times for that reason.
            If mCheckThread.Join(100) Then
                lResult = True
            End If
        End Try
        Return lResult
    End Function

    ''' <summary>
    ''' True only while the thread's state equals Running exactly. ThreadState is a flags value, so
    ''' a thread that is sleeping (for example during the 500 ms pause at the start of
    ''' LocalCheckQuery), blocked, or has an abort requested reports False here even though it has
    ''' not finished.
    ''' </summary>
    Public Shared ReadOnly Property IsCheckProcessing() As Boolean
        Get
            Dim lResult As Boolean = (mCheckThread IsNot Nothing)
            If lResult = True Then
                lResult = (mCheckThread.ThreadState = Threading.ThreadState.Running)
            End If
            Return lResult
        End Get
    End Property

#End Region


#Region "Secondary methods locally called for threaded calls"

    ''' <summary>
    ''' Signature matches LocalCheckQuery, so the parameter holder can call it through this delegate
    ''' from the thread entry point.
    ''' </summary>
    Private Delegate Sub LocalCheckQueryDelegate(ByVal iQuery As QDbQuery, _
                                                     ByVal iForm As QDfMain, _
                                                     ByVal iLocalOutputSuccessMessage As Boolean, _
                                                     ByVal iServerOutputSuccessMessage As Boolean)

    ''' <summary>
    ''' Starts a new asynchronous check of iQuery and returns at once; results arrive later through
    ''' iView.DisplayErrorsThreadSafe. Nothing happens when the previous check thread cannot be
    ''' stopped. If iQuery is Nothing the previous check is still aborted, but no new one starts and
    ''' MessageList keeps its current contents.
    ''' </summary>
    Public Shared Sub CheckQuery(ByVal iQuery As QDbQuery, _
                                 ByVal iView As QDfMain, _
                                 Optional ByVal iLocalOutputSuccessMessage As Boolean = False, _
                                 Optional ByVal iServerOutputSuccessMessage As Boolean = False)

        If CheckAbort() Then
            ' Zeroed before the new thread starts, so a count left by an aborted or earlier run
            ' cannot make sIsCheckRunning report True before the new check increments it.
            msCheckCount = 0
            If iQuery IsNot Nothing Then
                Dim lLocalCheckQueryDelegate As LocalCheckQueryDelegate = New LocalCheckQueryDelegate(AddressOf LocalCheckQuery)
                Dim lLocalCheckQueryParameter As QDhParameterLocalCheckQuery = New QDhParameterLocalCheckQuery(lLocalCheckQueryDelegate, _
                                                                                                              iQuery, _
                                                                                                              iView, _
                                                                                                              iLocalOutputSuccessMessage, _
                                                                                                              iServerOutputSuccessMessage)
                ' A foreground thread by .NET default, so the process does not exit while it runs;
                ' mCheckThread now points at it, replacing the reference to the previous thread.
                mCheckThread = New Threading.Thread(AddressOf lLocalCheckQueryParameter.Execute)
                mCheckThread.Name = "QDgChecker::LocalCheckQuery"
                mCheckThread.Start()
                ' Sleep(0) yields the rest of the calling thread's time slice, giving the new
                ' thread a chance to be scheduled before the caller continues.
                System.Threading.Thread.Sleep(0)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Counter for running checks. sIsCheckRunning reads it, and the GetServerError overloads use
    ''' that to skip updating MessageList and the window while a check is in progress.
    ''' </summary>
    Private Shared msCheckCount As Integer = 0

    ''' <summary>
    ''' A negative value is first raised to zero, so the count after this call is at least 1.
    ''' </summary>
    Public Shared Sub IncreaseCheckCount()
        If msCheckCount < 0 Then
            msCheckCount = 0
        End If
        msCheckCount += 1
    End Sub

    ''' <summary>
    ''' Clamped at zero: decrementing from 0 gives -1, which is reset to 0, so extra decrements
    ''' cannot leave the counter negative.
    ''' </summary>
    Public Shared Sub DecreaseCheckCount()
        msCheckCount -= 1
        If msCheckCount < 0 Then
            msCheckCount = 0
        End If
    End Sub

    ''' <summary>
    ''' True while at least one check holds the counter; read by the GetServerError overloads.
    ''' </summary>
    Private Shared ReadOnly Property sIsCheckRunning() As Boolean
        Get
            Return msCheckCount > 0
        End Get
    End Property

    ''' <summary>
    ''' Body of the check thread. It waits, counts itself as running, runs all checks into a new
    ''' local error list, then decides whether a key error exists, adds the requested success
    ''' messages, triggers redisplay of affected objects, clears stale property messages and finally
    ''' publishes the list to MessageList and the form. An abort before the publishing step leaves
    ''' MessageList unchanged.
    ''' </summary>
    Private Shared Sub LocalCheckQuery(ByVal iQuery As QDbQuery, ByVal iForm As QDfMain, ByVal iLocalOutputSuccessMessage As Boolean, ByVal iServerOutputSuccessMessage As Boolean)

        ' Collects this run's messages only; it is compared with the previous MessageList later
        ' and then merged into it or replaces it.
        Dim lErrorList As New QDcMessage(QDgGlobal.DisplayClassAndMethod & "- ErrorList")
        Dim lMessage As QDbMessage
        Dim lUsingDeep As QDcElement = Nothing
        ' Stays False unless a message marks the query as having a key error; it gates both
        ' success messages.
        Dim lIsKeyError As Boolean = False

        Try
            ' A newer CheckQuery call during this pause aborts the thread before any check runs;
            ' the abort lands in the Catch below, so rapid repeated calls end up running only the
            ' last check.
            Threading.Thread.Sleep(500)
            ' Paired with the DecreaseCheckCount after the Try block; between them sIsCheckRunning
            ' is True, so GetServerError calls made while checking do not touch MessageList or the
            ' window.
            IncreaseCheckCount()
            ' Runs first; when the exclusive-user property excludes the current user it shows a
            ' message box and closes the form, yet the remaining checks still run afterwards.
            CheckComponentVersion(iForm, lErrorList)
            CheckB4HanaMode(lErrorList)
            CheckDispatcher(iQuery, lErrorList)
            lUsingDeep = iQuery.UsingDeep
            ' Scans this run's messages together with the previous MessageList. A message counts
            ' as a key error when its type is above Success and not above Error in QDeMessageType
            ' order and it belongs to no model object, to a QDbQuery, or to a QDbElement in the
            ' query's deep usage. Messages on other objects leave the flag as it was, which is
            ' always False here because the loop exits at the first hit.
            For Each lMessage In (lErrorList Or MessageList).ToArray    'OR on two sets
                If lMessage.ModelObject IsNot Nothing Then
                    If TypeOf lMessage.ModelObject Is QDbQuery Then
                        lIsKeyError = ((lMessage.MessageType > QDeMessageType.Success) AndAlso (lMessage.MessageType <= QDeMessageType.Error))
                    ElseIf TypeOf lMessage.ModelObject Is QDbElement AndAlso _
                           lUsingDeep IsNot Nothing AndAlso _
                           lUsingDeep.Contains(CType(lMessage.ModelObject, IQDCollectionEntry)) Then
                        lIsKeyError = ((lMessage.MessageType > QDeMessageType.Success) AndAlso (lMessage.MessageType <= QDeMessageType.Error))
                    End If
                Else
                    lIsKeyError = ((lMessage.MessageType > QDeMessageType.Success) AndAlso (lMessage.MessageType <= QDeMessageType.Error))
                End If
                If lIsKeyError = True Then
                    ' Decrements now as well as after the Try block, so sIsCheckRunning becomes
                    ' False as soon as a key error is found; the second decrement is absorbed by
                    ' the clamp at zero.
                    DecreaseCheckCount()
                    Exit For
                End If
            Next
            ' Success message 1 is added only on request, for a non-initial query and when no key
            ' error was found; the following message 43 obeys the same rule, so both can be added
            ' in one run.
            If iLocalOutputSuccessMessage = True AndAlso _
                iQuery.IsInitial = False AndAlso _
                lIsKeyError = False Then
                lErrorList.Add(iQuery, QDeAreaType.Nil, QDeMessageType.Success, _
                               1, iQuery.Description(QDeDescriptionType.Text))
            End If
            If iServerOutputSuccessMessage = True AndAlso _
                iQuery.IsInitial = False AndAlso _
                lIsKeyError = False Then
                lErrorList.Add(iQuery, QDeAreaType.Nil, QDeMessageType.Success, _
                               43, iQuery.Description(QDeDescriptionType.Text))
            End If
            ' Redisplay runs over old and new messages, so an object whose message has just
            ' disappeared is refreshed as well as one that just got a message; only objects with
            ' ReDisplayOnError set are notified, with a text-only change.
            For Each lMessage In (lErrorList Or MessageList).ToArray    'OR on two sets
                If lMessage.ModelObject IsNot Nothing AndAlso lMessage.ModelObject.ReDisplayOnError = True Then
                    lMessage.ModelObject.OnRedisplayNecessary(QDaChangeDetailEventArgs.TextOnly)
                End If
            Next
            ' Removes property markers left by messages of the previous list: a property keeps its
            ' marker only when that old message's key also occurs in this run's list.
            If MessageList IsNot Nothing Then
                For Each lMessage In MessageList.ToArray
                    If lMessage.Property IsNot Nothing AndAlso lErrorList.Contains(lMessage.Key) = False Then
                        lMessage.Property.Message = Nothing
                    End If
                Next
            End If
            ' With ServerErrorsFetched True the server messages already in MessageList are kept
            ' and this run's messages are appended, then the flag is reset; otherwise the list
            ' object is replaced by this run's list.
            If ServerErrorsFetched Then
                MessageList.AddRange(lErrorList, True)
                ServerErrorsFetched = False
            Else
                MessageList = lErrorList
            End If
            ' Shows the published list in the form that was passed to CheckQuery, not in
            ' MainWindow.
            iForm.DisplayErrorsThreadSafe()
        Catch lEx As System.Threading.ThreadAbortException
            System.Threading.Thread.ResetAbort()
        End Try
        DecreaseCheckCount()
    End Sub

    ''' <summary>
    ''' True only when MessageList exists and holds at least one entry of any type, including
    ''' success or information messages. When MessageList is Nothing the function value is never
    ''' assigned and stays False.
    ''' </summary>
    Public Shared ReadOnly Property ErrorExist() As Boolean
        Get
            If MessageList IsNot Nothing Then
                ErrorExist = MessageList.Count > 0
            End If
        End Get
    End Property

#End Region

#Region "primary Methods all areas are initialised"

    ''' <summary>
    ''' Runs every query-level check in a fixed order against one shared error list; no check stops
    ''' the others, so one query can collect messages from all of them. The per-element checks come
    ''' first, and the technical-name check, which reads the global element list, comes after the
    ''' formula, condition, exception and cell checks.
    ''' </summary>
    Private Shared Sub CheckDispatcher(ByVal iQuery As QDbQuery, ByVal iErrorList As QDcMessage)

        CheckElementsDispatcher(iQuery, iErrorList)
        CheckRestictionsInFilter(iQuery, iErrorList)
        CheckHomogenityInStructures(iQuery, iErrorList)
        CheckMissingInfoObjects(iQuery, iErrorList)
        CheckErrorFormulas(iQuery, iErrorList)
        CheckGeneratedTechNames(iQuery, iErrorList)
        CheckErrorConditions(iQuery, iErrorList)
        CheckErrorExceptions(iQuery, iErrorList)
        CheckCells(iQuery, iErrorList)
        CheckExistingTechnicalName(iErrorList)
        CheckQueryPropertiesInMDX(iQuery, iErrorList)
        CheckEasyQuery(iQuery, iErrorList)
        CheckODataQuery(iQuery, iErrorList)

    End Sub

    ''' <summary>
    ''' Two independent checks. First, the component version reported by CommunicationFactory: when
    ''' it returns False, its output values are turned into a report message. Second, the
    ''' exclusive-user custom property of the connection, which can lock the current user out and
    ''' close the form.
    ''' </summary>
    Private Shared Sub CheckComponentVersion(ByVal iForm As QDfMain, ByVal iErrorList As QDcMessage)

        Dim lMessage As QDbMessage

        Dim lNumber As String = ""
        Dim lType As String = ""
        Dim lV1 As String = ""
        Dim lV2 As String = ""
        Dim lV3 As String = ""
        Dim lLevel As String = ""
        Dim lABT As Boolean
        If CommunicationFactory.CheckComponentVersion(Communication.Application.QueryDesigner, _
               lNumber, lType, lV1, lABT, lLevel, lV2, lV3, Nothing) = False Then
            Dim lMessageType As QDeMessageType
            ' "001" maps to Abort and "002" to Information; any other type leaves lMessageType at
            ' the enum's zero value.
            If lType = "001" Then
                lMessageType = QDeMessageType.Abort
            ElseIf lType = "002" Then
                lMessageType = QDeMessageType.Information
            End If
            lMessage = New QDbMessage(Nothing, QDeAreaType.Report, _
                                      lMessageType, _
                                      lNumber, lType, lV1, _
                                      lABT, lLevel, _
                                      lV2, _
                                      lV3)
            iErrorList.Add(lMessage, True)
        End If

        ' Stays empty when not connected, so no exclusive-user restriction applies then.
        Dim lResult As String = ""
        Dim lIsProcessExclusive As Boolean = False
        If QDgGlobal.IsConnected Then
            lResult = CommunicationFactory.SAPConnection.CustomPropertyGet("QD_EXCLUSIVE_USER")
        End If
        ' An empty property or "*" lets everyone work. Otherwise the value is lowercased and
        ' trimmed and the current user name is searched for in it as a substring; a value such as
        ' "usera,userb" admits "userb", found at index 6. The user name itself is not lowercased
        ' before the search.
        If lResult <> "" Then
            lResult = lResult.ToLower.Trim
            If lResult <> "*" Then
                If lResult.IndexOf(QDgGlobal.UserName) < 0 Then
                    lIsProcessExclusive = True
                End If
            End If
        End If
        ' Debug users bypass the lock. For others the abort message is recorded, work is
        ' forbidden, a modal message box is shown from the check thread, and the form is closed
        ' through Invoke so that Close runs on the form's own thread; the check itself continues
        ' afterwards.
        If lIsProcessExclusive = True AndAlso Not QDgDebug.IsDebugUser Then
            lMessage = New QDbMessage(Nothing, QDeAreaType.Report, _
                                      QDeMessageType.Abort, _
                                      998)
            iErrorList.Add(lMessage, True)
            iForm.ForbidWorkThreadSafe()
            QDgGlobal.MessageBox(lMessage.Text, "Server message", MessageBoxButtons.OK, MessageBoxIcon.None, _
                                 MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
            Dim lCloseDelegate As QDgGlobal.DelegateForMethodCall
            lCloseDelegate = New QDgGlobal.DelegateForMethodCall(AddressOf iForm.Close)
            iForm.Invoke(lCloseDelegate)
        End If

    End Sub

    ''' <summary>
    ''' Adds information message 65 with its fixed text whenever the capability reports Classic mode
    ''' or a lower value; it is not tied to any model object.
    ''' </summary>
    Private Shared Sub CheckB4HanaMode(ByVal iErrorList As QDcMessage)
        If QDgCapabilities.B4HanaMode <= QDeB4HanaMode.Classic Then
            iErrorList.Add(Nothing, QDeAreaType.Nil, _
                           QDeMessageType.Information, _
                           65, _
                           "BEx Query Designer not supported in SAP BW/4HANA – use BW Modeling Tools")
        End If
    End Sub

    ''' <summary>
    ''' Looks at the elements used by the filter space and, if present, the sub-filter's filter
    ''' space. For each drilldown only the first selection line is inspected: with no ranges it gets
    ''' warning 3 unless a property provider is set; when its characteristic is a key figure with
    ''' more than one range it gets error 27. Both branches use the main filter space's area type,
    ''' also for sub-filter elements.
    ''' </summary>
    Private Shared Sub CheckRestictionsInFilter(ByVal iQuery As QDbQuery, ByVal iErrorList As QDcMessage)

        Dim lFilterSpace As QDbAreaFilterSpace
        lFilterSpace = iQuery.Filter.FilterSpace
        Dim lCheckElements As New QDcElement("CheckRestrictionsInFilter")
        lCheckElements.AddRange(lFilterSpace.Using)
        If iQuery.Filter.SubFilter IsNot Nothing Then
            lCheckElements.AddRange(iQuery.Filter.SubFilter.FilterSpace.Using)
        End If
        Dim lDrilldown As QDbDrilldown
        For Each lCheckElement As QDbElement In lCheckElements.ToArray
            If TypeOf lCheckElement Is QDbDrilldown Then
                lDrilldown = DirectCast(lCheckElement, QDbDrilldown)
                If lDrilldown.SelectionLinesSpace.Count > 0 Then
                    If lDrilldown.SelectionLinesSpace.Item(0).Ranges.Count = 0 Then
                        If lDrilldown.PropertyProvider Is Nothing Then
                            iErrorList.Add(lDrilldown, lFilterSpace.AreaType, QDeMessageType.Warning, 3, lDrilldown.Text.ValueResolvedPlain())
                        End If
                        Continue For
                    ElseIf TypeOf lDrilldown.SelectionLinesSpace.Item(0).Characteristic Is QDmKeyfigure AndAlso _
                           lDrilldown.SelectionLinesSpace.Item(0).Ranges.Count > 1 Then
                        iErrorList.Add(lDrilldown, lFilterSpace.AreaType, QDeMessageType.Error, 27, "")
                        Continue For
                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' A structure is homogeneous when each of its selection members has the same IsKeyfigure value
    ''' as the structure itself; every mismatching member gets error 2 naming the structure and the
    ''' member. Formula members and other used elements are not tested.
    ''' </summary>
    Private Shared Sub CheckHomogenityInStructures(ByVal iQuery As QDbQuery, ByVal iErrorList As QDcMessage)

        Dim lStructure As QDbStructure
        Dim lStructureMemberSel As QDbStructureMemberSelection
        Dim lIsKeyfigure As Boolean
        Dim lCheckElement As QDbElement
        For Each lStructure In iQuery.Sheet.Structures.ToArray
            lIsKeyfigure = lStructure.IsKeyfigure
            For Each lCheckElement In lStructure.Using.ToArray
                If TypeOf lCheckElement Is QDbStructureMemberSelection Then
                    lStructureMemberSel = DirectCast(lCheckElement, QDbStructureMemberSelection)
                    If lStructureMemberSel.IsKeyfigure <> lIsKeyfigure Then
                        iErrorList.Add(lStructureMemberSel, QDeAreaType.Nil, QDeMessageType.Error, 2, lStructure.Text.ValueResolvedPlain(), lStructureMemberSel.Text.ValueResolvedPlain())
                    End If
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Only when RfcSupport is set: zero suppression with any value other than empty or "0" gives
    ''' message 963, and hierarchy display on rows or columns gives 961 or 960. All three are
    ''' information only.
    ''' </summary>
    Private Shared Sub CheckQueryPropertiesInMDX(ByVal iQuery As QDbQuery, ByVal iErrorList As QDcMessage)
        If iQuery.RfcSupport.Value = True Then
            If iQuery.ZeroSuppression.Value <> "" And iQuery.ZeroSuppression.Value <> "0" Then
                iErrorList.Add(iQuery, QDeAreaType.Report, QDeMessageType.Information, 963, iQuery.Text.ValueResolvedPlain)
            End If
            If iQuery.Sheet.Rows.DisplayAsHierarchy.Value = True Then
                iErrorList.Add(iQuery, QDeAreaType.Nil, QDeMessageType.Information, 961)
            End If
            If iQuery.Sheet.Columns.DisplayAsHierarchy.Value = True Then
                iErrorList.Add(iQuery, QDeAreaType.Nil, QDeMessageType.Information, 960)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs only for queries with OData support and mirrors CheckEasyQuery with messages 125 to 128
    ''' of class "BW_BICS_EQ". Warnings are given for two structures, for a column structure that is
    ''' missing or not a key figure structure, and for columns holding more than one element or one
    ''' element that is not a structure; an empty column axis passes that last test. Information 128
    ''' is added only for a saved, unchanged query that raised none of these warnings.
    ''' </summary>
    Private Shared Sub CheckODataQuery(ByVal iQuery As QDbQuery, ByVal iErrorList As QDcMessage)
        If iQuery.ODataSupport.Value = True Then
            Dim lHasError As Boolean = False
            If iQuery.Sheet.StructureCount = 2 Then
                iErrorList.Add(iQuery, QDeAreaType.Report, QDeMessageType.Warning, _
                           "BW_BICS_EQ", 127, iQuery.Text.ValueResolvedPlain)
                lHasError = True
            End If
            Dim lStructure As QDbStructure
            lStructure = iQuery.Sheet.StructureColumn
            If lStructure Is Nothing OrElse _
                    (lStructure IsNot Nothing AndAlso Not lStructure.IsKeyfigure) Then
                iErrorList.Add(iQuery, QDeAreaType.Report, QDeMessageType.Warning, _
                        "BW_BICS_EQ", 125, iQuery.Text.ValueResolvedPlain)
                lHasError = True
            End If
            Dim lCellCount As Integer
            lCellCount = iQuery.Sheet.Columns.Using.Count
            If lCellCount > 1 OrElse _
                    (lCellCount = 1 AndAlso Not TypeOf iQuery.Sheet.Columns.Using.Item(0) Is QDbStructure) Then
                iErrorList.Add(iQuery, QDeAreaType.Report, QDeMessageType.Warning, _
                        "BW_BICS_EQ", 126, iQuery.Text.ValueResolvedPlain)
                lHasError = True
            End If
            If iQuery.IsNew = False AndAlso iQuery.Changed(False) = False AndAlso lHasError = False Then
                iErrorList.Add(iQuery, QDeAreaType.Report, QDeMessageType.Information, _
                         "BW_BICS_EQ", 128, iQuery.Text.ValueResolvedPlain)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same three tests and final information as CheckODataQuery, gated by EQSupport and using
    ''' messages 25 to 28 of the same class. Example: a saved, unchanged query with one structure
    ''' that is a key figure structure and is the only column element gets only information 28.
    ''' </summary>
    Private Shared Sub CheckEasyQuery(ByVal iQuery As QDbQuery, ByVal iErrorList As QDcMessage)
        If iQuery.EQSupport.Value = True Then
            Dim lHasError As Boolean = False
            If iQuery.Sheet.StructureCount = 2 Then
                iErrorList.Add(iQuery, QDeAreaType.Report, QDeMessageType.Warning, _
                           "BW_BICS_EQ", 27, iQuery.Text.ValueResolvedPlain)
                lHasError = True
            End If
            Dim lStructure As QDbStructure
            lStructure = iQuery.Sheet.StructureColumn
            If lStructure Is Nothing OrElse _
                    (lStructure IsNot Nothing AndAlso Not lStructure.IsKeyfigure) Then
                iErrorList.Add(iQuery, QDeAreaType.Report, QDeMessageType.Warning, _
                        "BW_BICS_EQ", 25, iQuery.Text.ValueResolvedPlain)
                lHasError = True
            End If
            Dim lCellCount As Integer
            lCellCount = iQuery.Sheet.Columns.Using.Count
            If lCellCount > 1 OrElse _
                    (lCellCount = 1 AndAlso Not TypeOf iQuery.Sheet.Columns.Using.Item(0) Is QDbStructure) Then
                iErrorList.Add(iQuery, QDeAreaType.Report, QDeMessageType.Warning, _
                        "BW_BICS_EQ", 26, iQuery.Text.ValueResolvedPlain)
                lHasError = True
            End If
            If iQuery.IsNew = False AndAlso iQuery.Changed(False) = False AndAlso lHasError = False Then
                iErrorList.Add(iQuery, QDeAreaType.Report, QDeMessageType.Information, _
                         "BW_BICS_EQ", 28, iQuery.Text.ValueResolvedPlain)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Walks every element in the query's deep usage. For each selection that is not a variable,
    ''' every selection line whose characteristic is local produces error 4, so one selection can
    ''' get several messages. Selections that are structure members are reported with area Nil
    ''' instead of their own area type.
    ''' </summary>
    Private Shared Sub CheckMissingInfoObjects(ByVal iQuery As QDbQuery, ByVal iErrorList As QDcMessage)

        Dim lSelection As QDbSelection
        Dim lSelectionLine As QDbSelectionLine
        Dim lCheckElement As QDbElement
        Dim lAreaType As QDeAreaType
        For Each lCheckElement In iQuery.UsingDeep.ToArray
            If TypeOf lCheckElement Is QDbSelection Then
                lSelection = DirectCast(lCheckElement, QDbSelection)
                If Not TypeOf lCheckElement Is QDbVariable Then
                    For Each lSelectionLine In lSelection.SelectionLinesSpace.ToArray
                        If lSelectionLine.Characteristic.IsLocal = True Then
                            If TypeOf lSelection Is IQDStructureMember Then
                                lAreaType = QDeAreaType.Nil
                            Else
                                lAreaType = lSelection.AreaType
                            End If
                            iErrorList.Add(lSelection, lAreaType, QDeMessageType.Error, _
                                           4, lSelection.Text.ValueResolvedPlain(), _
                                           lSelectionLine.Characteristic.Name.Value)
                        End If
                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Tests every formula in the query's deep usage plus the provider's calculated key figures.
    ''' Each formula can get error 9 when not correct, error 23 when corrupt, error 61 when it uses
    ''' the FIX operator without an exception aggregation or without any of the five aggregation
    ''' references, and error 62 when multiple exception aggregation is supported and allowed for
    ''' its aggregation and a reference value repeats.
    ''' </summary>
    Private Shared Sub CheckErrorFormulas(ByVal iQuery As QDbQuery, ByVal iErrorList As QDcMessage)

        Dim lCheckElement As QDbElement
        Dim lFormula As QDbFormula = Nothing
        Dim lCheckElements As QDcElement
        Dim lType As String = "Formula"

        lCheckElements = iQuery.UsingDeep
        lCheckElements.AddRange(iQuery.InfoProvider.CalculatedKeyfigures, True)

        For Each lCheckElement In lCheckElements.ToArray
            If TypeOf lCheckElement Is QDbFormula Then
                lFormula = CType(lCheckElement, QDbFormula)
                'Testing errors
                If Not lFormula.IsCorrect Then
                    iErrorList.Add(lCheckElement, QDeAreaType.Nil, QDeMessageType.Error, 9, lCheckElement.Text.ValueResolvedPlain())
                End If
                If lFormula.IsCorrupt Then
                    If TypeOf lFormula Is QDbCalculatedKeyfigure Then
                        lType = "Calculated Key Figure"
                    End If
                    iErrorList.Add(lCheckElement, QDeAreaType.Nil, QDeMessageType.Error, 23, lType, lCheckElement.Text.ValueResolvedPlain())
                End If
                If lFormula.ContainsFixOperator Then
                    If lFormula.AggregationException.Value = "" OrElse _
                       (lFormula.AggregationReference.Value = "" AndAlso lFormula.AggregationReference2.Value = "" AndAlso _
                        lFormula.AggregationReference3.Value = "" AndAlso lFormula.AggregationReference4.Value = "" AndAlso _
                        lFormula.AggregationReference5.Value = "") Then
                        iErrorList.Add(lCheckElement, QDeAreaType.Nil, QDeMessageType.Error, 61, "FIX", lCheckElement.Uid, lCheckElement.Text.ValueResolvedPlain)
                    End If
                End If
                ' Example: references "A", "B", "A" in the first three slots make ExistingInList
                ' return "" for "A" and "B" and then "A", so error 62 names "A". The chain stops
                ' calling ExistingInList once a repeat has been found.
                Dim lMultiFAGGRAllow As Boolean = QDpAggregationException.IsMultiFAGGRAllow(lFormula.AggregationException.Value)
                If QDgCapabilities.IsMultiFAGGR = True Then
                    If lMultiFAGGRAllow = True Then
                        Dim lFAGGRInException As New List(Of String)
                        Dim lExistingFAggr As String = ""
                        lExistingFAggr = ExistingInList(lFAGGRInException, lFormula.AggregationReference.Value)
                        If lExistingFAggr = "" Then lExistingFAggr = ExistingInList(lFAGGRInException, lFormula.AggregationReference2.Value)
                        If lExistingFAggr = "" Then lExistingFAggr = ExistingInList(lFAGGRInException, lFormula.AggregationReference3.Value)
                        If lExistingFAggr = "" Then lExistingFAggr = ExistingInList(lFAGGRInException, lFormula.AggregationReference4.Value)
                        If lExistingFAggr = "" Then lExistingFAggr = ExistingInList(lFAGGRInException, lFormula.AggregationReference5.Value)
                        If lExistingFAggr <> "" Then
                            iErrorList.Add(lCheckElement, QDeAreaType.Nil, QDeMessageType.Error, 62, lExistingFAggr, lCheckElement.Text.ValueResolvedPlain)
                        End If
                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns iValue when the list already holds it and "" otherwise; in both cases iValue is
    ''' appended, so repeated calls over a sequence report the first value that occurs a second
    ''' time.
    ''' </summary>
    Private Shared Function ExistingInList(ByRef iList As List(Of String), ByVal iValue As String) As String
        Dim lResult As String = ""
        If iList.Count > 0 AndAlso iList.Contains(iValue) Then
            lResult = iValue
        End If
        iList.Add(iValue)
        Return lResult
    End Function

    ''' <summary>
    ''' Covers objects of the InfoProvider rather than the query: calculated and restricted key
    ''' figures and the variables of every characteristic. Each of them that is new and still has a
    ''' generated technical name gets warning 996, which is also attached to its Name property so
    ''' the name field can show it.
    ''' </summary>
    Private Shared Sub CheckGeneratedTechNames(ByVal iQuery As QDbQuery, ByVal iErrorList As QDcMessage)
        Dim lCheckElements As QDcElement
        Dim lInfoObjects As QDcInfoObject
        lCheckElements = New QDcElement(iQuery.InfoProvider, QDgGlobal.DisplayClassAndMethod())
        lCheckElements.AddRange(iQuery.InfoProvider.CalculatedKeyfigures, True)
        lCheckElements.AddRange(iQuery.InfoProvider.RestrictedKeyfigures, True)
        lInfoObjects = iQuery.InfoProvider.InfoObjects(QDeInfoObjectFilter.All)
        For Each lInfoObject As QDbInfoObject In lInfoObjects.ToArray
            If TypeOf lInfoObject Is QDbCharacteristic Then
                lCheckElements.AddRange(CType(lInfoObject, QDbCharacteristic).Variables, True)
            End If
        Next
        Dim lMessage As QDbMessage
        Dim lCheckElement As QDbElement
        For Each lCheckElement In lCheckElements.ToArray
            If lCheckElement.IsNew AndAlso lCheckElement.Name.IsGeneratedName Then
                lMessage = New QDbMessage(lCheckElement, _
                                          lCheckElement.Name, _
                                          QDeAreaType.InfoProvider, _
                                          QDeMessageType.Warning, _
                                          996, _
                                          lCheckElement.Text.ValueResolvedPlain)
                lCheckElement.Name.Message = lMessage
                iErrorList.Add(lMessage, False)
            End If
        Next

    End Sub

    ''' <summary>
    ''' For each condition in the Conditions area, each failed check yields one message that is also
    ''' stored on the property it concerns. Text.Message can be set by several checks and keeps the
    ''' last one: if CheckValues and CheckSecondStructure both fail, the list has 47 and 63 but the
    ''' text keeps 63. With RfcSupport every condition also gets information 965 regardless of its
    ''' other results, which then becomes the text's marker.
    ''' </summary>
    Private Shared Sub CheckErrorConditions(ByVal iQuery As QDbQuery, ByVal iErrorList As QDcMessage)
        Dim lConditions As QDbArea
        Dim lCheckElement As QDbElement
        Dim lCondition As QDbCondition = Nothing
        lConditions = iQuery.Conditions
        For Each lCheckElement In lConditions.Using.ToArray
            If TypeOf lCheckElement Is QDbCondition Then
                lCondition = CType(lCheckElement, QDbCondition)
                If Not lCondition.CheckStructureMemberVisibility Then
                    Dim lMessage As QDbMessage = New QDbMessage(lCondition, lCondition.Text, QDeAreaType.Condition, _
                            QDeMessageType.Warning, 15, lCheckElement.Text.ValueResolvedPlain())
                    lCondition.Text.Message = lMessage
                    iErrorList.Add(lMessage, True)
                End If
                If Not lCondition.CheckCharacteristicAssignment Then
                    Dim lMessage As QDbMessage = New QDbMessage(lCondition, lCondition.CharacteristicAssignment, QDeAreaType.Condition, _
                            QDeMessageType.Warning, 29, lCheckElement.Text.ValueResolvedPlain())
                    lCondition.CharacteristicAssignment.Message = lMessage
                    iErrorList.Add(lMessage, True)
                End If
                If Not lCondition.CheckValues Then
                    Dim lMessage As QDbMessage = New QDbMessage(lCondition, lCondition.Text, QDeAreaType.Condition, _
                            QDeMessageType.Error, 47, lCheckElement.Description(QDeDescriptionType.ObjectName), lCheckElement.Text.ValueResolvedPlain())
                    lCondition.Text.Message = lMessage
                    iErrorList.Add(lMessage, True)
                End If
                If Not lCondition.CheckSecondStructure Then
                    Dim lMessage As QDbMessage = New QDbMessage(lCondition, lCondition.Text, QDeAreaType.Condition, _
                            QDeMessageType.Error, 63, lCheckElement.Description(QDeDescriptionType.ObjectName), lCheckElement.Text.ValueResolvedPlain())
                    lCondition.Text.Message = lMessage
                    iErrorList.Add(lMessage, True)
                End If
                If iQuery.RfcSupport.Value = True Then
                    Dim lMessage As QDbMessage = New QDbMessage(lCondition, lCondition.Text, QDeAreaType.Condition, _
                            QDeMessageType.Information, 965, lCheckElement.Text.ValueResolvedPlain())
                    lCondition.Text.Message = lMessage
                    iErrorList.Add(lMessage, True)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same pattern as CheckErrorConditions for the Exceptions area: warning 38 for structure
    ''' member visibility and error 47 for values, both stored on the exception's Text, where a
    ''' failing value check replaces a visibility marker.
    ''' </summary>
    Private Shared Sub CheckErrorExceptions(ByVal iQuery As QDbQuery, ByVal iErrorList As QDcMessage)
        Dim lExceptions As QDbArea
        Dim lCheckElement As QDbElement
        Dim lException As QDbException = Nothing

        lExceptions = iQuery.Exceptions
        For Each lCheckElement In lExceptions.Using.ToArray
            If TypeOf lCheckElement Is QDbException Then
                lException = CType(lCheckElement, QDbException)

                If Not lException.CheckStructureMemberVisibility Then
                    Dim lMessage As QDbMessage = New QDbMessage(lException, lException.Text, QDeAreaType.Exception, _
                            QDeMessageType.Warning, 38, lCheckElement.Description(QDeDescriptionType.ObjectName), lCheckElement.Text.ValueResolvedPlain())
                    lException.Text.Message = lMessage
                    iErrorList.Add(lMessage, True)
                End If
                If Not lException.CheckValues Then
                    Dim lMessage As QDbMessage = New QDbMessage(lException, lException.Text, QDeAreaType.Exception, _
                            QDeMessageType.Error, 47, lCheckElement.Description(QDeDescriptionType.ObjectName), lCheckElement.Text.ValueResolvedPlain())
                    lException.Text.Message = lMessage
                    iErrorList.Add(lMessage, True)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Checks all internal and external cells. A cell reference missing either coordinate gets
    ''' error 985. For non-external cells the pair of coordinate Uids forms a key: a second cell
    ''' with the same key reports both cells (987 for Mark cells, 989 otherwise), and a coordinate
    ''' not in the query's deep usage gives 988 or 990.
    ''' </summary>
    Private Shared Sub CheckCells(ByVal iQuery As QDbQuery, ByVal iErrorList As QDcMessage)

        Dim lCell As IQDCell
        Dim lCheckElement As QDbElement
        Dim lHashTable As New Hashtable
        Dim lCoord1, lCoord2 As IQDStructureMember
        Dim lOtherCheckElement As QDbElement
        Dim lCellKey As String
        Dim lMessageNumber As Integer
        Dim lTempUsing As QDcElement = iQuery.UsingDeep
        Dim lAllCells As New QDcElement(QDgGlobal.DisplayClassAndMethod() & "- All Cells")
        lAllCells.AddRange(iQuery.Sheet.Cells.Using)
        lAllCells.AddRange(iQuery.Sheet.CellsExternal.Using)

        For Each lCell In lAllCells.ToArray
            lCheckElement = CType(lCell, QDbElement)
            If TypeOf lCell Is QDbCellReference Then
                If lCell.Coordinate1 Is Nothing OrElse _
                        lCell.Coordinate2 Is Nothing Then
                    iErrorList.Add(lCheckElement, QDeAreaType.Nil, QDeMessageType.Error, 985, _
                                   lCheckElement.Description(QDeDescriptionType.ObjectName), _
                                   lCheckElement.Description(QDeDescriptionType.Text))
                End If
            End If
            If Not lCell.CellType = QDeCellType.External Then
                lCoord1 = lCell.Coordinate1
                lCoord2 = lCell.Coordinate2
                lCellKey = lCoord1.Uid & lCoord2.Uid
                ' The table keeps only the first cell for each key, so with three cells on one
                ' coordinate pair the second and third are each reported together with the first,
                ' and the first cell receives two messages.
                If lHashTable.Contains(lCellKey) Then
                    If lCell.CellType = QDeCellType.Mark Then
                        lMessageNumber = 987
                    Else
                        lMessageNumber = 989
                    End If
                    lOtherCheckElement = CType(lHashTable.Item(lCellKey), QDbElement)
                    iErrorList.Add(lCheckElement, QDeAreaType.Nil, QDeMessageType.Error, lMessageNumber, _
                                   lCheckElement.Description(QDeDescriptionType.ObjectName), _
                                   lCheckElement.Description(QDeDescriptionType.Text), _
                                   lOtherCheckElement.Description(QDeDescriptionType.Text))
                    iErrorList.Add(lOtherCheckElement, QDeAreaType.Nil, QDeMessageType.Error, lMessageNumber, _
                                   lOtherCheckElement.Description(QDeDescriptionType.ObjectName), _
                                   lOtherCheckElement.Description(QDeDescriptionType.Text), _
                                   lCheckElement.Description(QDeDescriptionType.Text))
                Else
                    lHashTable.Add(lCellKey, lCell)
                End If
                If Not lTempUsing.Contains(CType(lCoord1, QDbElement)) OrElse Not lTempUsing.Contains(CType(lCoord2, QDbElement)) Then
                    If lCell.CellType = QDeCellType.Mark Then
                        lMessageNumber = 988
                    Else
                        lMessageNumber = 990
                    End If
                    iErrorList.Add(lCheckElement, QDeAreaType.Nil, QDeMessageType.Error, lMessageNumber, _
                                   lCheckElement.Description(QDeDescriptionType.ObjectName), _
                                   lCheckElement.Description(QDeDescriptionType.Text))
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Scans the global element list, not just this query. Among reusable elements with a non-empty
    ''' name, the first holder of each name is kept and every later holder gets error 21, also
    ''' stored on its Name. Any element whose Name already carries a message, including those set
    ''' earlier in this run by CheckGeneratedTechNames, has that message passed to Add again.
    ''' </summary>
    Private Shared Sub CheckExistingTechnicalName(ByVal iErrorList As QDcMessage)

        Dim lReusableNamesHashTable As New Hashtable
        Dim lCheckElement As QDbElement = Nothing
        Dim lMessage As QDbMessage

        For Each lCheckElement In QDgGlobal.Elements.ToArray
            If lCheckElement.Reusable AndAlso _
               lCheckElement.Name.Value <> "" Then
                If Not lReusableNamesHashTable.Contains(lCheckElement.Name.Value) Then
                    lReusableNamesHashTable.Add(lCheckElement.Name.Value, lCheckElement)
                Else
                    lMessage = New QDbMessage(lCheckElement, lCheckElement.Name, QDeAreaType.Nil, _
                            QDeMessageType.Error, 21, lCheckElement.Name.Value)
                    lCheckElement.Name.Message = lMessage
                    iErrorList.Add(lMessage, True)
                End If
            End If
            If lCheckElement.Name.Message IsNot Nothing Then
                iErrorList.Add(lCheckElement.Name.Message, True)
            End If
        Next

    End Sub

#End Region

#Region "Secondary methods already prepared"

    ''' <summary>
    ''' Gathers the query's deep usage, passes the same collection to the InfoProvider's
    ''' GetElementsDeep, and runs every per-element check on each element in a fixed order.
    ''' CheckMapNames also gets the whole collection and scans it for each structure element that
    ''' has a map name, so its work grows with the square of the element count.
    ''' </summary>
    Private Shared Sub CheckElementsDispatcher(ByVal iQuery As QDbQuery, ByVal iErrorList As QDcMessage)

        Dim lCheckElement As QDbElement
        Dim lCheckElements As QDcElement

        lCheckElements = iQuery.UsingDeep
        iQuery.InfoProvider.GetElementsDeep(lCheckElements)

        For Each lCheckElement In lCheckElements.ToArray
            CheckElementForLocalMessages(iQuery, lCheckElement, iErrorList)
            CheckEmptyElements(iQuery, lCheckElement, iErrorList)
            CheckTextLength(iQuery, lCheckElement, iErrorList)
            CheckRKFwithoutKeyfigure(iQuery, lCheckElement, iErrorList)
            CheckChangedReusables(iQuery, lCheckElement, iErrorList)
            CheckVariableConsistency(iQuery, lCheckElement, iErrorList)
            CheckVariableUsage(iQuery, lCheckElement, iErrorList)
            CheckLoadedVersion(iQuery, lCheckElement, iErrorList)
            CheckSaveVersion(iQuery, lCheckElement, iErrorList)
            CheckHierarchyExistence(iQuery, lCheckElement, iErrorList)
            CheckHierarchyRestriction(iQuery, lCheckElement, iErrorList)
            CheckExcludedHierarchies(iQuery, lCheckElement, iErrorList)
            CheckStrMemVisible(iQuery, lCheckElement, iErrorList)
            CheckMapNames(iQuery, lCheckElement, iErrorList, lCheckElements)
            CheckStructureReusability(iQuery, lCheckElement, iErrorList)
            CheckVarInCharacteristicRestrictions(iQuery, lCheckElement, iErrorList)
            CheckCalculationBeforeAggregation(iQuery, lCheckElement, iErrorList)
            CheckElementProperties(iQuery, lCheckElement, iErrorList)
            CheckFormulaInverse(iQuery, lCheckElement, iErrorList)
            CheckSwitches(iQuery, lCheckElement, iErrorList)
            CheckLocalCalculationsInMDX(iQuery, lCheckElement, iErrorList)
            CheckVariableInFilterStateInMDX(iQuery, lCheckElement, iErrorList)
            CheckCurrentmemberInFilter(iQuery, lCheckElement, iErrorList)
        Next

    End Sub

    ''' <summary>
    ''' Copies messages an element already holds on itself into this run's list.
    ''' </summary>
    Private Shared Sub CheckElementForLocalMessages(ByVal iQuery As QDbQuery, _
                                                    ByVal iElement As QDbElement, _
                                                    ByVal iErrorList As QDcMessage)

        If iElement.HasMessages Then
            iErrorList.AddRange(iElement.MessageList, True)
        End If

    End Sub

    ''' <summary>
    ''' Initial areas, sheets, queries and filters are allowed to be empty. Any other initial
    ''' element gets message 8, as an error for formulas and structures and as a warning for
    ''' everything else.
    ''' </summary>
    Private Shared Sub CheckEmptyElements(ByVal iQuery As QDbQuery, _
                                          ByVal iElement As QDbElement, _
                                          ByVal iErrorList As QDcMessage)

        If iElement.IsInitial Then
            If TypeOf iElement Is QDbArea OrElse _
               TypeOf iElement Is QDbSheet OrElse _
               TypeOf iElement Is QDbQuery OrElse _
               TypeOf iElement Is QDbFilter Then
                ' Empty areas are allowed
            Else
                If TypeOf iElement Is QDbFormula OrElse _
                   TypeOf iElement Is QDbStructure Then
                    iErrorList.Add(iElement, QDeAreaType.Nil, QDeMessageType.Error, 8, iElement.Text.ValueResolvedPlain())
                Else
                    iErrorList.Add(iElement, QDeAreaType.Nil, QDeMessageType.Warning, 8, iElement.Text.ValueResolvedPlain())
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Text longer than 60 characters gets warning 981, stored on the Text property; a 60-character
    ''' text passes, a 61-character one does not.
    ''' </summary>
    Private Shared Sub CheckTextLength(ByVal iQuery As QDbQuery, _
                                       ByVal iElement As QDbElement, _
                                       ByVal iErrorList As QDcMessage)

        Dim lText As String = iElement.Text.Value
        If lText <> "" AndAlso _
           lText.Length > 60 Then
            Dim lMessage As QDbMessage
            lMessage = New QDbMessage(iElement, iElement.Text, QDeAreaType.Nil, _
                                      QDeMessageType.Warning, 981, _
                                      iElement.Description(QDeDescriptionType.ObjectName), _
                                      iElement.Text.ValueResolvedPlain())
            iElement.Text.Message = lMessage
            iErrorList.Add(lMessage, False)
        End If

    End Sub

    ''' <summary>
    ''' A restricted key figure with no key figure assigned gets error 994.
    ''' </summary>
    Private Shared Sub CheckRKFwithoutKeyfigure(ByVal iQuery As QDbQuery, _
                                                ByVal iElement As QDbElement, _
                                                ByVal iErrorList As QDcMessage)

        If TypeOf iElement Is QDbRestrictedKeyfigure Then
            If CType(iElement, QDbRestrictedKeyfigure).Keyfigure Is Nothing Then
                iErrorList.Add(iElement, QDeAreaType.Nil, QDeMessageType.Error, 994, _
                               iElement.Text.ValueResolvedPlain)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Information 992 for every reusable element other than the query itself that is not new and
    ''' has been changed.
    ''' </summary>
    Private Shared Sub CheckChangedReusables(ByVal iQuery As QDbQuery, _
                                             ByVal iElement As QDbElement, _
                                             ByVal iErrorList As QDcMessage)
        If iElement.Reusable AndAlso _
            iElement.Changed(False) AndAlso _
            iElement.IsNew = False AndAlso _
            iElement IsNot iQuery Then
            iErrorList.Add(iElement, QDeAreaType.Nil, QDeMessageType.Information, _
                           992, iElement.Text.ValueResolvedPlain)
        End If
    End Sub

    ''' <summary>
    ''' Runs a set of independent variable checks; each failure produces one message that is also
    ''' stored on a property of the variable. The replacement-by-variable test runs only when the
    ''' replacement path passes, so at most one of messages 16 and 39 appears. For a failed default
    ''' value, variable type "4" gives error 58 and any other type warning 36.
    ''' </summary>
    Private Shared Sub CheckVariableConsistency(ByVal iQuery As QDbQuery, _
                                                ByVal iElement As QDbElement, _
                                                ByVal iErrorList As QDcMessage)

        If TypeOf iElement Is QDbVariable Then
            Dim lVariable As QDbVariable = DirectCast(iElement, QDbVariable)
            If Not lVariable.CheckParameterSelection Then
                Dim lMessage As New QDbMessage(lVariable, lVariable.ParameterSelection, QDeAreaType.InfoProvider, QDeMessageType.Error, _
                                          991, _
                                          lVariable.Description(QDeDescriptionType.Text))
                lVariable.ParameterSelection.Message = lMessage
                iErrorList.Add(lMessage, True)
            End If
            If Not lVariable.CheckReplacementPath Then
                Dim lMessage As New QDbMessage(lVariable, lVariable.ReplaceSourceText, QDeAreaType.InfoProvider, QDeMessageType.Error, _
                                          16, _
                                          lVariable.Description(QDeDescriptionType.Text))
                lVariable.ReplaceSourceText.Message = lMessage
                iErrorList.Add(lMessage, True)
            Else
                Dim lMultipleReplacementByVariable As String = ""
                If Not lVariable.CheckReplacementByVariable(lMultipleReplacementByVariable) Then
                    Dim lMessage As New QDbMessage(lVariable, lVariable.ReplaceSourceText, QDeAreaType.InfoProvider, QDeMessageType.Error, _
                                          39, lMultipleReplacementByVariable, lVariable.Description(QDeDescriptionType.Text))
                    lVariable.ReplaceSourceText.Message = lMessage
                    iErrorList.Add(lMessage, True)
                End If
            End If
            If Not lVariable.CheckReferenceCharacteristic Then
                Dim lMessage As New QDbMessage(lVariable, lVariable.CharacteristicReference, QDeAreaType.InfoProvider, QDeMessageType.Error, _
                                          18, _
                                          lVariable.CharacteristicReference.Value, _
                                          lVariable.Description(QDeDescriptionType.Text))
                lVariable.CharacteristicReference.Message = lMessage
                iErrorList.Add(lMessage, True)
            End If
            If Not lVariable.CheckAttributeValue Then
                Dim lMessage As New QDbMessage(lVariable, lVariable.ReplaceSourceAttribute, QDeAreaType.InfoProvider, QDeMessageType.Error, _
                                          19, _
                                          lVariable.ReplaceSourceAttribute.Value, _
                                          lVariable.Description(QDeDescriptionType.Text))
                lVariable.ReplaceSourceAttribute.Message = lMessage
                iErrorList.Add(lMessage, True)
            End If
            If Not lVariable.CheckInputFieldLength Then
                Dim lMessage As New QDbMessage(lVariable, lVariable.TextLength, QDeAreaType.InfoProvider, QDeMessageType.Warning, _
                                          51, _
                                          "60", _
                                          iElement.Description(QDeDescriptionType.ObjectName), _
                                          lVariable.Name.Value)
                lVariable.TextLength.Message = lMessage
                iErrorList.Add(lMessage, True)
            End If
            If Not lVariable.CheckOffsetStart Then
                Dim lMessage As New QDbMessage(lVariable, lVariable.OffsetStart, QDeAreaType.InfoProvider, QDeMessageType.Error, _
                                          34, _
                                          QDgGlobal.TextPool("527", "Offset Start"), _
                                          iElement.Description(QDeDescriptionType.ObjectName), _
                                          lVariable.Name.Value)
                lVariable.TextLength.Message = lMessage
                iErrorList.Add(lMessage, True)
            End If
            If Not lVariable.CheckOffsetLength Then
                Dim lMessage As New QDbMessage(lVariable, lVariable.OffsetLength, QDeAreaType.InfoProvider, QDeMessageType.Error, _
                                          34, _
                                          QDgGlobal.TextPool("528", "Offset Length"), _
                                          iElement.Description(QDeDescriptionType.ObjectName), _
                                          lVariable.Name.Value)
                lVariable.TextLength.Message = lMessage
                iErrorList.Add(lMessage, True)
            End If
            If Not lVariable.CheckDefaultValueText Then
                If lVariable.VariableType.Value.Equals("4") Then
                    Dim lMessage As New QDbMessage(lVariable, lVariable.StandardValueText, QDeAreaType.InfoProvider, QDeMessageType.Error, _
                         58, _
                         iElement.Description(QDeDescriptionType.ObjectName), _
                         lVariable.Name.Value)
                    lVariable.StandardValueText.Message = lMessage
                    iErrorList.Add(lMessage, True)
                Else
                    Dim lMessage As New QDbMessage(lVariable, lVariable.StandardValueText, QDeAreaType.InfoProvider, QDeMessageType.Warning, _
                         36, _
                         lVariable.StandardValueText.Value, _
                         iElement.Description(QDeDescriptionType.ObjectName), _
                         lVariable.Name.Value)
                    lVariable.TextLength.Message = lMessage
                    iErrorList.Add(lMessage, True)
                End If
            End If
            ' Both operands of And are evaluated; message 55 needs a missing personalization
            ' variable and a non-empty PersonalizeFrom value.
            If Not lVariable.CheckPersonalizationVariableExists And lVariable.PersonalizeFrom.Value <> "" Then
                Dim lMessage As New QDbMessage(lVariable, lVariable.PersonalizeFrom, QDeAreaType.InfoProvider, QDeMessageType.Error, _
                    55, _
                    lVariable.PersonalizeFrom.Value, _
                    lVariable.Name.Value)
                lVariable.TextLength.Message = lMessage
                iErrorList.Add(lMessage, True)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Only variables of type "1" with parameter selection "Q" or "T" are checked. For each place
    ''' the variable is used: in a drilldown, error 982 is raised only when the variable appears in
    ''' the first line of its filter state; in a query variable area nothing is raised; anywhere
    ''' else error 982 names that element.
    ''' </summary>
    Private Shared Sub CheckVariableUsage(ByVal iQuery As QDbQuery, _
                                          ByVal iElement As QDbElement, _
                                          ByVal iErrorList As QDcMessage)

        If TypeOf iElement Is QDbVariable Then
            Dim lVariable As QDbVariable = DirectCast(iElement, QDbVariable)
            If lVariable.VariableType.Value = "1" Then
                If lVariable.ParameterSelection.Value = "Q" OrElse _
                   lVariable.ParameterSelection.Value = "T" Then
                    Dim lWhereUsedElement As QDbElement
                    Dim lDrilldown As QDbDrilldown
                    Dim lSelectionLine As QDbSelectionLine
                    Dim lVariablesInFilterState As New QDcElement(QDgGlobal.DisplayClassAndMethod())
                    For Each lWhereUsedElement In lVariable.WhereUsed.ToArray
                        If TypeOf lWhereUsedElement Is QDbDrilldown OrElse _
                           TypeOf lWhereUsedElement Is QDbAreaQueryVariable Then
                            If TypeOf lWhereUsedElement Is QDbDrilldown Then
                                lDrilldown = DirectCast(lWhereUsedElement, QDbDrilldown)
                                ' Cleared for each drilldown so variables gathered from a previous
                                ' drilldown cannot produce a match here.
                                lVariablesInFilterState.Clear()
                                With lDrilldown.SelectionLinesState
                                    If .Count > 0 Then
                                        lSelectionLine = .Item(0)
                                        lSelectionLine.ElementsGet(lVariablesInFilterState, GetType(QDbVariable))
                                        If lVariablesInFilterState.Contains(lVariable) Then
                                            iErrorList.Add(lWhereUsedElement, _
                                                           QDeAreaType.FilterState, _
                                                           QDeMessageType.Error, _
                                                           982, _
                                                           lVariable.Description(QDeDescriptionType.ObjectName), _
                                                           lVariable.Description(QDeDescriptionType.Text), _
                                                           QDgGlobal.TextPool("017", "Filter"), _
                                                           QDgGlobal.TextPool("054", "Dynamic filter"))
                                        End If
                                    End If
                                End With
                            End If
                        Else
                            iErrorList.Add(lWhereUsedElement, _
                                            QDeAreaType.Nil, _
                                            QDeMessageType.Error, _
                                            982, _
                                            lVariable.Description(QDeDescriptionType.ObjectName), _
                                            lVariable.Description(QDeDescriptionType.Text), _
                                            lWhereUsedElement.Description(QDeDescriptionType.ObjectName), _
                                            lWhereUsedElement.Description(QDeDescriptionType.Text))
                        End If
                    Next
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' With RfcSupport, every variable found in a drilldown's filter-state selection gets
    ''' information 962, attached to the variable and the filter state area.
    ''' </summary>
    Private Shared Sub CheckVariableInFilterStateInMDX(ByVal iQuery As QDbQuery, _
                                                       ByVal iElement As QDbElement, _
                                                       ByVal iErrorList As QDcMessage)

        If iQuery.RfcSupport.Value = True AndAlso TypeOf iElement Is QDbDrilldown Then
            Dim lDrilldown As QDbDrilldown = DirectCast(iElement, QDbDrilldown)
            If lDrilldown.IsSelectionState Then
                Dim lExcludedVariables As New QDcElement(QDgGlobal.DisplayClassAndMethod())
                lDrilldown.SelectionLinesState.ElementsGet(lExcludedVariables, GetType(QDbVariable))
                For Each lExludedVariable As QDbElement In lExcludedVariables.ToArray
                    If TypeOf lExludedVariable Is QDbVariable Then
                        iErrorList.Add(lExludedVariable, _
                                                       QDeAreaType.FilterState, _
                                                       QDeMessageType.Information, _
                                                       962, _
                                                       lExludedVariable.Description(QDeDescriptionType.ObjectName), _
                                                       lExludedVariable.Description(QDeDescriptionType.Text))
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' A saved, non-initial query loaded from a version below 100 gets information 54, and then the
    ''' reusable-version test is skipped for that element. Otherwise a changed, saved reusable
    ''' element whose loaded version is lower than the version it will be saved with gets
    ''' information 984. Example: a query with VersionLoaded 90 gets only 54.
    ''' </summary>
    Private Shared Sub CheckSaveVersion(ByVal iQuery As QDbQuery, _
                                        ByVal iElement As QDbElement, _
                                        ByVal iErrorList As QDcMessage)
        Dim lCheckReusables As Boolean = True
        If iElement Is iQuery AndAlso _
           iQuery.IsInitial = False AndAlso _
           iQuery.IsNew = False AndAlso iQuery.VersionLoaded < 100 Then
            iErrorList.Add(iElement, QDeAreaType.Nil, QDeMessageType.Information, 54, _
                           iElement.Description(QDeDescriptionType.ObjectName), _
                           iElement.Description(QDeDescriptionType.Text))
            lCheckReusables = False
        End If
        If lCheckReusables AndAlso _
            iElement.Reusable AndAlso _
            iElement.Changed(False) AndAlso _
            iElement.IsNew = False AndAlso iElement.VersionLoaded < iElement.VersionToSave Then
            iErrorList.Add(iElement, QDeAreaType.Nil, QDeMessageType.Information, 984, _
                           iElement.Description(QDeDescriptionType.ObjectName), _
                           iElement.Description(QDeDescriptionType.Text))
        End If
    End Sub

    ''' <summary>
    ''' Information 40 for a saved reusable element whose loaded version is above VersionMax.
    ''' </summary>
    Private Shared Sub CheckLoadedVersion(ByVal iQuery As QDbQuery, _
                                          ByVal iElement As QDbElement, _
                                          ByVal iErrorList As QDcMessage)
        If iElement.Reusable AndAlso _
           iElement.IsNew = False AndAlso iElement.VersionLoaded > iElement.VersionMax Then
            iErrorList.Add(iElement, QDeAreaType.Nil, QDeMessageType.Information, 40, _
                           iElement.Description(QDeDescriptionType.ObjectName), _
                           iElement.Description(QDeDescriptionType.Text))
        End If
    End Sub

    ''' <summary>
    ''' For a drilldown shown as a hierarchy, looks up the hierarchy metadata; when a real entry
    ''' (neither Nothing nor the Empty instance) reports that it does not exist, warning 983 is
    ''' raised and attached to HierarchyText.
    ''' </summary>
    Private Shared Sub CheckHierarchyExistence(ByVal iQuery As QDbQuery, _
                                               ByVal iElement As QDbElement, _
                                               ByVal iErrorList As QDcMessage)
        If TypeOf iElement Is QDbDrilldown Then
            Dim lDrilldown As QDbDrilldown = DirectCast(iElement, QDbDrilldown)
            If lDrilldown.PresentationHierarchy.IsHierarchy Then
                Dim lHierarchy As QDbHierarchyMeta = _
                    lDrilldown.PresentationHierarchy.GetHierachyMeta(lDrilldown.Characteristic, True)
                If lHierarchy IsNot Nothing AndAlso _
                    lHierarchy IsNot QDbHierarchyMeta.Empty AndAlso _
                    Not lHierarchy.IsExisting Then
                    Dim lMessage As New QDbMessage(lDrilldown, lDrilldown.HierarchyText, QDeAreaType.FilterState, QDeMessageType.Warning, _
                                                   983, lDrilldown.PresentationHierarchy.Text(False), _
                                                   iElement.Description(QDeDescriptionType.ObjectName), _
                                                   iElement.Description(QDeDescriptionType.Text))
                    lDrilldown.HierarchyText.Message = lMessage
                    iErrorList.Add(lMessage, False)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The three filter-state hierarchy tests are tried in order and only the first failing one is
    ''' reported (24, 25 or 26), so resolving one can reveal the next on the following check.
    ''' </summary>
    Private Shared Sub CheckHierarchyRestriction(ByVal iQuery As QDbQuery, _
                                                 ByVal iElement As QDbElement, _
                                                 ByVal iErrorList As QDcMessage)
        If TypeOf iElement Is QDbDrilldown Then
            Dim lDrilldown As QDbDrilldown = DirectCast(iElement, QDbDrilldown)
            If lDrilldown.CheckHierarchiesInFilterState = False Then
                iErrorList.Add(iElement, QDeAreaType.FilterState, QDeMessageType.Error, 24 _
                               , iElement.Description(QDeDescriptionType.ObjectName) _
                               , iElement.Description(QDeDescriptionType.Text))
            ElseIf lDrilldown.CheckPresentationHierarchyForFilterState = False Then
                iErrorList.Add(iElement, QDeAreaType.FilterState, QDeMessageType.Error, 25 _
                               , iElement.Description(QDeDescriptionType.ObjectName) _
                               , iElement.Description(QDeDescriptionType.Text))
            ElseIf lDrilldown.CheckFilterStateForPresentationHierarchy = False Then
                iErrorList.Add(iElement, QDeAreaType.FilterState, QDeMessageType.Error, 26 _
                               , iElement.Description(QDeDescriptionType.ObjectName) _
                               , iElement.Description(QDeDescriptionType.Text), lDrilldown.PresentationHierarchy.Text(False))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Error 33 when the drilldown's excluded hierarchies in the filter state fail their check.
    ''' </summary>
    Private Shared Sub CheckExcludedHierarchies(ByVal iQuery As QDbQuery, _
                                                ByVal iElement As QDbElement, _
                                                ByVal iErrorList As QDcMessage)
        If TypeOf iElement Is QDbDrilldown Then
            Dim lDrilldown As QDbDrilldown = DirectCast(iElement, QDbDrilldown)
            If lDrilldown.CheckExcludedHierarchiesInFilterState = False Then
                iErrorList.Add(iElement, QDeAreaType.FilterState, QDeMessageType.Error, 33 _
                               , iElement.Description(QDeDescriptionType.ObjectName) _
                               , iElement.Description(QDeDescriptionType.Text), QDgGlobal.TextPool("054", "Dynamic filter"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' The two tests have opposite sense: warning 28 when CheckStrMemVeryHidden returns False,
    ''' information 32 when CheckStrMemHidden returns True.
    ''' </summary>
    Private Shared Sub CheckStrMemVisible(ByVal iQuery As QDbQuery, _
                                          ByVal iElement As QDbElement, _
                                          ByVal iErrorList As QDcMessage)

        If TypeOf iElement Is QDbStructure Then
            Dim lStructure As QDbStructure = DirectCast(iElement, QDbStructure)
            If lStructure.CheckStrMemVeryHidden = False Then
                iErrorList.Add(iElement, QDeAreaType.Sheet, QDeMessageType.Warning, _
                               28, lStructure(QDeDescriptionType.Text))
            End If
            If lStructure.CheckStrMemHidden Then
                iErrorList.Add(iElement, QDeAreaType.Sheet, QDeMessageType.Information, _
                           32, lStructure(QDeDescriptionType.Text))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Map names of structures and structure members must be unique among structures, structure
    ''' members and reusable elements of the checked collection. Each element of a clashing pair is
    ''' reported when it is itself checked, so two structure members sharing a map name give two
    ''' errors 59, one per member. Separately, a changed map name on a formula member, selection
    ''' member or structure gives warning 37.
    ''' </summary>
    Private Shared Sub CheckMapNames(ByVal iQuery As QDbQuery, _
                                     ByVal iElement As QDbElement, _
                                     ByVal iErrorList As QDcMessage, _
                                     ByVal iElements As QDcElement)

        If TypeOf iElement Is IQDStructureMember OrElse _
           TypeOf iElement Is QDbStructure Then
            If iElement.MapName.Value <> "" Then
                Dim lTestElement As QDbElement
                For Each lTestElement In iElements.ToArray
                    If iElement IsNot lTestElement Then
                        If TypeOf lTestElement Is IQDStructureMember OrElse _
                           TypeOf lTestElement Is QDbStructure OrElse _
                           lTestElement.Reusable Then
                            If iElement.MapName.Value = lTestElement.MapName.Value Then
                                iErrorList.Add(iElement, QDeAreaType.Sheet, QDeMessageType.Error, 59, _
                                               iElement.Description(QDeDescriptionType.ObjectName), _
                                               iElement.Description(QDeDescriptionType.Text), _
                                               lTestElement.Description(QDeDescriptionType.ObjectName), _
                                               lTestElement.Description(QDeDescriptionType.Text))
                            End If
                        End If
                    End If
                Next
            End If
        End If

        ' The ElseIf chain tests the member types before QDbStructure, so each element reaches at
        ' most one CheckMapNameChanged.
        If TypeOf iElement Is QDbStructureMemberFormula Then
            If Not CType(iElement, QDbStructureMemberFormula).CheckMapNameChanged Then
                iErrorList.Add(iElement, QDeAreaType.Sheet, QDeMessageType.Warning, 37, _
                           iElement.Description(QDeDescriptionType.ObjectName), iElement.Description(QDeDescriptionType.Text))
            End If

        ElseIf TypeOf iElement Is QDbStructureMemberSelection Then
            If Not CType(iElement, QDbStructureMemberSelection).CheckMapNameChanged Then
                iErrorList.Add(iElement, QDeAreaType.Sheet, QDeMessageType.Warning, 37, _
                           iElement.Description(QDeDescriptionType.ObjectName), iElement.Description(QDeDescriptionType.Text))
            End If

        ElseIf TypeOf iElement Is QDbStructure Then
            If Not CType(iElement, QDbStructure).CheckMapNameChanged Then
                iErrorList.Add(iElement, QDeAreaType.Sheet, QDeMessageType.Warning, 37, _
                           iElement.Description(QDeDescriptionType.ObjectName), iElement.Description(QDeDescriptionType.Text))
            End If
        End If

    End Sub

    ''' <summary>
    ''' When a structure fails its reusability check, a reusable structure gets error 42 and a
    ''' non-reusable one only information 41.
    ''' </summary>
    Private Shared Sub CheckStructureReusability(ByVal iQuery As QDbQuery, _
                                                 ByVal iElement As QDbElement, _
                                                 ByVal iErrorList As QDcMessage)

        If TypeOf iElement Is QDbStructure Then
            Dim lStructure As QDbStructure = DirectCast(iElement, QDbStructure)
            If Not lStructure.CheckReusability Then
                If lStructure.Reusable Then
                    iErrorList.Add(iElement, QDeAreaType.InfoProvider, QDeMessageType.Error, 42, _
                           iElement.Description(QDeDescriptionType.ObjectName), iElement.Description(QDeDescriptionType.Text))
                Else
                    iErrorList.Add(iElement, QDeAreaType.Sheet, QDeMessageType.Information, 41, _
                           iElement.Description(QDeDescriptionType.ObjectName), iElement.Description(QDeDescriptionType.Text))
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Uses reflection to find every public instance property that has a parameterless getter and
    ''' whose declared type derives from QDpEnumeratorBase. Since IsSubclassOf is False for the type
    ''' itself, properties declared exactly as QDpEnumeratorBase are skipped. Each found value that
    ''' allows checking but holds a disallowed value gets warning 30, stored on that property.
    ''' </summary>
    Private Shared Sub CheckElementProperties(ByVal iQuery As QDbQuery, _
                                              ByVal iElement As QDbElement, _
                                              ByVal iErrorList As QDcMessage)
        Dim i As Integer = 0
        Dim lProperties As System.Reflection.PropertyInfo() = iElement.GetType.GetProperties(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
        For i = 0 To lProperties.Length - 1
            Dim lProperty As System.Reflection.PropertyInfo = lProperties(i)
            If lProperty.GetGetMethod.GetParameters.Length = 0 AndAlso _
                lProperty.PropertyType.IsSubclassOf(GetType(QDpEnumeratorBase)) Then
                Dim lPropertyValue As Object
                lPropertyValue = lProperty.GetValue(iElement, Nothing)
                Dim lEnumeratorProperty As QDpEnumeratorBase = Nothing
                lEnumeratorProperty = DirectCast(lPropertyValue, QDpEnumeratorBase)
                If lEnumeratorProperty.IsCheckAllowed Then
                    If Not lEnumeratorProperty.IsValueAllowed Then
                        Dim lMessage As New QDbMessage(iElement, lEnumeratorProperty, QDeAreaType.PropertySelector, QDeMessageType.Warning, 30, _
                          lEnumeratorProperty.Value(), _
                          lEnumeratorProperty.DisplayText, _
                          iElement.Description(QDeDescriptionType.Text))
                        lEnumeratorProperty.Message = lMessage
                        iErrorList.Add(lMessage, True)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only for calculated key figures whose AggregationCallLate ABAP value is "0": information 49
    ''' when CallLateAllowedChecker returns True for its tokens, error 56 when it returns False.
    ''' Other values produce nothing.
    ''' </summary>
    Private Shared Sub CheckCalculationBeforeAggregation(ByVal iQuery As QDbQuery, _
                                                         ByVal iElement As QDbElement, _
                                                         ByVal iErrorList As QDcMessage)

        If TypeOf iElement Is QDbCalculatedKeyfigure Then
            Dim lCalcKeyfigure As QDbCalculatedKeyfigure = DirectCast(iElement, QDbCalculatedKeyfigure)
            Dim lTokens As QDcFormulaToken = lCalcKeyfigure.TokensForInternalChecker
            If lCalcKeyfigure.CallLateAllowedChecker(lTokens) AndAlso _
               lCalcKeyfigure.AggregationCallLate.AbapValue = "0" Then
                iErrorList.Add(iElement, QDeAreaType.InfoProvider, QDeMessageType.Information, 49, _
                               iElement.Description(QDeDescriptionType.ObjectName), _
                               iElement.Description(QDeDescriptionType.Text))
            ElseIf Not lCalcKeyfigure.CallLateAllowedChecker(lTokens) AndAlso _
                  lCalcKeyfigure.AggregationCallLate.AbapValue = "0" Then
                iErrorList.Add(iElement, QDeAreaType.InfoProvider, QDeMessageType.Error, 56, _
                           iElement.Description(QDeDescriptionType.ObjectName), _
                           iElement.Description(QDeDescriptionType.Text))
            End If
        End If

    End Sub

    ''' <summary>
    ''' With RfcSupport, information 964 for a structure member with any non-default local
    ''' aggregation setting. AndAlso binds more tightly than OrElse, so each "not default AndAlso
    ''' value" pair forms one term: a cumulated setting that differs from its default but is False
    ''' does not trigger the message, while a non-default axis does on its own. An OnResult value of
    ''' "00" or empty counts as default.
    ''' </summary>
    Private Shared Sub CheckLocalCalculationsInMDX(ByVal iQuery As QDbQuery, _
                                                   ByVal iElement As QDbElement, _
                                                   ByVal iErrorList As QDcMessage)

        If iQuery.RfcSupport.Value = True AndAlso TypeOf iElement Is IQDStructureMember Then
            If Not CType(iElement.LocalAggregationAxis, QDpString).IsDefault OrElse _
               Not CType(iElement.LocalAggregationCumulated, QDpBooleanNewDefault).IsDefault AndAlso _
               iElement.LocalAggregationCumulated.Value OrElse _
               Not CType(iElement.LocalAggregationOnItems, QDpString).IsDefault OrElse _
               (iElement.LocalAggregationOnResult.Value <> "00" AndAlso _
                iElement.LocalAggregationOnResult.Value <> "") OrElse _
               Not CType(iElement.LocalAggregationWithSubResults, QDpBooleanNewDefault).IsDefault AndAlso _
               iElement.LocalAggregationWithSubResults.Value Then
                iErrorList.Add(iElement, QDeAreaType.Column, QDeMessageType.Information, 964, _
                               iElement.Description(QDeDescriptionType.ObjectName), _
                               iElement.Description(QDeDescriptionType.Text))
            End If
        End If

    End Sub

    ''' <summary>
    ''' CheckCharacteristicRestrictions returns the offending drilldown through its ByRef argument;
    ''' error 50 is attached to that drilldown in the Filter area, naming the variable.
    ''' </summary>
    Private Shared Sub CheckVarInCharacteristicRestrictions(ByVal iQuery As QDbQuery, _
                                                            ByVal iElement As QDbElement, _
                                                            ByVal iErrorList As QDcMessage)

        If TypeOf iElement Is QDbVariable Then
            Dim lDrilldown As QDbDrilldown = Nothing
            Dim lVariable As QDbVariable = DirectCast(iElement, QDbVariable)
            If Not lVariable.CheckCharacteristicRestrictions(lDrilldown) Then
                iErrorList.Add(lDrilldown, QDeAreaType.Filter, QDeMessageType.Error, 50, _
                               iElement.Description(QDeDescriptionType.ObjectName), _
                               iElement.Description(QDeDescriptionType.Text))
            End If
        End If

    End Sub

    ''' <summary>
    ''' A current-member variable used in any drilldown gets error 60, attached to the first such
    ''' drilldown only; further uses are not reported.
    ''' </summary>
    Private Shared Sub CheckCurrentmemberInFilter(ByVal iQuery As QDbQuery, _
                                                ByVal iElement As QDbElement, _
                                                ByVal iErrorList As QDcMessage)
        If TypeOf iElement Is QDbVariable Then
            Dim lVariable As QDbVariable = DirectCast(iElement, QDbVariable)
            If lVariable.IsCurrentMember Then
                For Each lWhereUsedElement As QDbElement In lVariable.WhereUsed.ToArray
                    If TypeOf lWhereUsedElement Is QDbDrilldown Then
                        iErrorList.Add(lWhereUsedElement, QDeAreaType.Filter, QDeMessageType.Error, _
                                       60, iElement.Description(QDeDescriptionType.Text), "", "", "")
                        Exit For
                    End If
                Next

            End If
        End If
    End Sub

    ''' <summary>
    ''' Only when the inverse-formula capability is present. Formulas in an inversion group are
    ''' checked against their parent and inversion reference; other formulas in input mode "U" are
    ''' checked for cells and for references that cannot be inverted; redefined cells on input-ready
    ''' key figures are checked further below.
    ''' </summary>
    Private Shared Sub CheckFormulaInverse(ByVal iQuery As QDbQuery, _
                                           ByVal iElement As QDbElement, _
                                           ByVal cErrorList As QDcMessage)

        If QDgCapabilities.IsInverseFormula() Then
            If TypeOf iElement Is IQDFormulaInverse Then

                ' Assumes every element implementing IQDFormulaInverse is a QDbFormula; DirectCast
                ' throws otherwise.
                Dim lFormula As QDbFormula = DirectCast(iElement, QDbFormula)
                Dim lInverseFormula As IQDFormulaInverse = DirectCast(iElement, IQDFormulaInverse)

                ' Group members get warning 976 when their parent is not in mode "U", warning 974
                ' when the inversion reference is not, and warning 971 once when their own tokens
                ' refer to the inversion reference.
                If lInverseFormula.IsInverse Then 'GROUP OF FORMULAS
                    If Not CType(lInverseFormula.GroupParent, QDbFormula) Is Nothing Then
                        Dim lParentInverse As QDbFormula = CType(lInverseFormula.GroupParent, QDbFormula)
                        If lParentInverse.InputMode.Value <> "U" Then
                            cErrorList.Add(lFormula, QDeAreaType.Nil, _
                                       QDeMessageType.Warning, 976, _
                                       iElement.Description(QDeDescriptionType.Text), _
                                       lParentInverse(QDeDescriptionType.Text))
                        End If
                    End If
                    If lInverseFormula.InversionReference.InputMode.ValueResolved() <> "U" Then
                        cErrorList.Add(lFormula, QDeAreaType.Nil, _
                            QDeMessageType.Warning, 974, _
                                   lFormula(QDeDescriptionType.Text), _
                                   lInverseFormula.InversionReference.Description(QDeDescriptionType.ObjectName), _
                                   lInverseFormula.InversionReference.Description(QDeDescriptionType.Text))
                    End If


                    For Each lToken As QDbFormulaToken In lFormula.Tokens.ToArray

                        If lToken.ModelObject Is lInverseFormula.InversionReference Then
                            Dim lRefElement As QDbElement = CType(lToken.ModelObject, QDbElement)
                            cErrorList.Add(lFormula, QDeAreaType.Nil, _
                                           QDeMessageType.Warning, 971, _
                                            lFormula(QDeDescriptionType.Text), lToken.Text)
                            Exit For
                        End If

                    Next

                ElseIf lFormula.InputMode.ValueResolved() = "U" Then
                    If TypeOf iElement Is QDbStructureMemberFormula Then
                        If CType(iElement, QDbStructureMemberFormula).WithCells Then
                            cErrorList.Add(lFormula, QDeAreaType.Nil, _
                                           QDeMessageType.Error, 975, _
                                           iElement.Description(QDeDescriptionType.Text))
                        End If
                    End If
                    ' Without automatic inversion, each token element in mode "U" must be the
                    ' inversion reference of some group member; every token without one gets error
                    ' 973. Example: tokens A and B both in "U" with only A covered by the group
                    ' gives one 973 naming B.
                    If Not lFormula.AutoInversionPossible Then
                        For Each lToken As QDbFormulaToken In lFormula.Tokens.ToArray
                            If TypeOf lToken.ModelObject Is QDbElement Then
                                Dim lElement As QDbElement = CType(lToken.ModelObject, QDbElement)
                                If lElement.InputMode.ValueResolved = "U" Then
                                    Dim lFoundInverse As Boolean = False
                                    For Each lObject As IQDFormulaInverse In lInverseFormula.Group.ToArray
                                        If lObject.InversionReference Is lElement Then
                                            lFoundInverse = True
                                        End If
                                    Next
                                    If Not lFoundInverse Then
                                        cErrorList.Add(lFormula, QDeAreaType.Nil, _
                                           QDeMessageType.Error, 973, _
                                           lFormula(QDeDescriptionType.Text), lToken.Text)
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            End If

            'if there are selection each time the keyfigure is inverse the reference is the other element.
            'So that we can check if the inversion can be executed.
            If TypeOf iElement Is IQDCell Then

                Dim lCell As IQDCell = DirectCast(iElement, IQDCell)

                ' For a redefined cell the coordinates are ordered so that lStruMem is the key
                ' figure member when the first one is not; if neither is a key figure the test
                ' below fails and nothing is reported.
                If lCell.CellType = QDeCellType.Redefine Then
                    Dim lStruMem As QDbElement = CType(lCell.Coordinate1, QDbElement)
                    Dim lMemb As QDbElement = CType(lCell.Coordinate2, QDbElement)

                    If Not lStruMem.IsKeyfigure Then
                        lStruMem = CType(lCell.Coordinate2, QDbElement)
                        lMemb = CType(lCell.Coordinate1, QDbElement)
                    End If

                    ' An input-ready key figure member redefined against a non-formula member: a
                    ' formula member gets error 972, and for a selection member every formula
                    ' member using it that is also in mode "U" gets error 970.
                    If lStruMem.IsKeyfigure AndAlso Not TypeOf lMemb Is QDbFormula _
                       AndAlso lStruMem.InputMode.ValueResolved() = "U" Then
                        If TypeOf lStruMem Is QDbStructureMemberFormula Then
                            cErrorList.Add(lStruMem, QDeAreaType.Nil, _
                                           QDeMessageType.Error, 972, _
                                           lStruMem.Description(QDeDescriptionType.Text))
                        End If
                        If TypeOf lStruMem Is QDbStructureMemberSelection Then
                            Dim lWhereUsedElement As QDbElement
                            For Each lWhereUsedElement In lStruMem.WhereUsed.ToArray
                                If TypeOf lWhereUsedElement Is QDbStructureMemberFormula Then
                                    With CType(lWhereUsedElement, QDbStructureMemberFormula)
                                        If .InputMode.ValueResolved() = "U" Then
                                            cErrorList.Add(lWhereUsedElement, QDeAreaType.Nil, _
                                           QDeMessageType.Error, 970, _
                                           lWhereUsedElement.Description(QDeDescriptionType.Text), lStruMem.Description(QDeDescriptionType.Text))
                                        End If
                                    End With
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' First part: an element with a switch requires each dependency to share it; a dependency with
    ''' no switch gets error 968 and one with a different switch gets warning 969. Second part, for
    ''' structures only: the members' switches are folded into one group value.
    ''' </summary>
    Private Shared Sub CheckSwitches(ByVal iQuery As QDbQuery, _
                                                ByVal iElement As QDbElement, _
                                                ByVal cErrorList As QDcMessage)

        Dim lSwitch As String = iElement.Switch.Value
        If lSwitch <> "" Then
            For Each lObject As QDbElement In iElement.GetSwitchDependencies.ToArray
                If lObject.Switch.Value = "" Then
                    cErrorList.Add(lObject, QDeAreaType.Nil, _
                                   QDeMessageType.Error, 968, lObject.Description(QDeDescriptionType.ObjectName), _
                                   lObject.Description(QDeDescriptionType.Text), _
                                   iElement.Description(QDeDescriptionType.ObjectName), iElement.Description(QDeDescriptionType.Text))
                ElseIf lObject.Switch.Value <> lSwitch Then
                    cErrorList.Add(lObject, QDeAreaType.Nil, _
                                   QDeMessageType.Warning, 969, lObject.Description(QDeDescriptionType.ObjectName), _
                                   lObject.Description(QDeDescriptionType.Text), _
                                   iElement.Description(QDeDescriptionType.ObjectName), iElement.Description(QDeDescriptionType.Text))
                End If
            Next
        End If
        ' Folding rule: any member without a switch ends the scan with no group value; otherwise
        ' the first switch becomes the group value and a different later one turns it into the
        ' marker string. Examples: "A","A" gives error 967; "A","B" gives warning 966; "A","B",""
        ' gives nothing.
        If QDgGlobal.TypeChecks.IsStructure(iElement) Then
            Dim lGroupSwitch As String = ""
            For Each lObject As QDbElement In iElement.Using.ToArray
                If QDgGlobal.TypeChecks.IsStructureMember(lObject) Then
                    lSwitch = lObject.Switch.Value
                    If lSwitch = "" Then
                        lGroupSwitch = ""
                        Exit For
                        'If one member has no switch the basis cannot be grouped any way
                    ElseIf lGroupSwitch = "" Then
                        lGroupSwitch = lSwitch
                    ElseIf lGroupSwitch <> lSwitch Then
                        ' Once set, the marker stays for every further member that has a switch,
                        ' because each such switch differs from the marker.
                        lGroupSwitch = "!~?Multiple~Values?~!"
                    End If
                End If
            Next
            If lGroupSwitch = "!~?Multiple~Values?~!" Then
                cErrorList.Add(iElement, QDeAreaType.Nil, _
                              QDeMessageType.Warning, 966, iElement.Description(QDeDescriptionType.Text))
            ElseIf lGroupSwitch <> "" Then
                cErrorList.Add(iElement, QDeAreaType.Nil, _
                              QDeMessageType.Error, 967, iElement.Description(QDeDescriptionType.Text))
            End If

        End If


    End Sub

#End Region

#Region "Message to let back only one message"

    ''' <summary>
    ''' Turns a server return code or exception into a fresh message list in eErrorList. An
    ''' exception always yields message 7 (code, group or source plus text) and 993 and returns
    ''' False. A return code from iMinimumErrorLevel up to 9999 fetches messages from the server. A
    ''' code below the minimum with no exception, or 10000 and above, returns True with an empty
    ''' list.
    ''' </summary>
    Public Shared Function GetServerError(ByVal iSubrc As Integer, _
                                          ByVal iException As Exception, _
                                          ByRef eErrorList As QDcMessage, _
                                          Optional ByVal iMinimumErrorLevel As Integer = 1, _
                                          Optional ByVal iErrorTitle As String = "") As Boolean

        Dim lFixedType As String
        Dim lNumberOfErrors As Integer
        Dim lMessageRecord As RRX_MESG
        Dim lMessageTable As RRX_MESGTable
        Dim lIndex As Integer
        Dim lMsgTy As String
        Dim lResult As Boolean = True

        eErrorList = New QDcMessage(QDgGlobal.DisplayClassAndMethod() & "- ServerErrorList")
        If iSubrc >= iMinimumErrorLevel OrElse iException IsNot Nothing Then
            If iException IsNot Nothing Then
                ' For the two RFC exception types the error code is preferred and the error group
                ' is used when the code is empty; other exceptions report their Source.
                If TypeOf iException Is BExRfcException OrElse TypeOf iException Is BExRfcRuntimeException Then
                    If TypeOf iException Is BExRfcException Then
                        Dim lCheckException As BExRfcException = DirectCast(iException, BExRfcException)
                        If lCheckException.ErrorCode = "" Then
                            eErrorList.Add(Nothing, QDeAreaType.Nil, QDeMessageType.Abort, 7 _
                                           , lCheckException.ErrorGroup.ToString, iException.Message)
                        Else
                            eErrorList.Add(Nothing, QDeAreaType.Nil, QDeMessageType.Abort, 7 _
                                           , lCheckException.ErrorCode.ToString, iException.Message)

                        End If
                    Else
                        Dim lCheckException As BExRfcRuntimeException = DirectCast(iException, BExRfcRuntimeException)
                        If lCheckException.ErrorCode = "" Then
                            eErrorList.Add(Nothing, QDeAreaType.Nil, QDeMessageType.Abort, 7 _
                                           , lCheckException.ErrorGroup.ToString, iException.Message)
                        Else
                            eErrorList.Add(Nothing, QDeAreaType.Nil, QDeMessageType.Abort, 7 _
                                           , lCheckException.ErrorCode.ToString, iException.Message)
                        End If
                    End If
                Else
                    eErrorList.Add(Nothing, QDeAreaType.Nil, QDeMessageType.Abort, 7 _
                                   , iException.Source, iException.Message)
                End If
                eErrorList.Add(Nothing, QDeAreaType.Nil, QDeMessageType.Abort, 993)
                lResult = False
            Else
                If iSubrc >= iMinimumErrorLevel AndAlso _
                   iSubrc < 10000 Then
                    ' Only code 99 combined with the capability switches the fetch to the
                    ' all-messages mode.
                    If iSubrc = 99 AndAlso _
                       QDgCapabilities.IsWithMultipleServerErrors() Then
                        lFixedType = "0000" 'All messages
                    Else
                        lFixedType = "0001" ' Only next error
                    End If
                    lMessageTable = New RRX_MESGTable
                    Try
                        CommunicationFactory.RZX0.rszxMessagesGet(lFixedType, lMessageTable, lNumberOfErrors)
                    Catch lException As BExRfcException
                        ' Add dump information to message structure
                        eErrorList.Add(Nothing, QDeAreaType.Nil, QDeMessageType.Abort, 7 _
                                       , lException.ErrorCode, lException.Message)
                        eErrorList.Add(Nothing, QDeAreaType.Nil, QDeMessageType.Abort, 993)
                        ' 20000 marks a failed fetch: both branches below then skip, so neither
                        ' message 6 nor table records are added, and lResult keeps its value.
                        lNumberOfErrors = 20000
                    End Try
                    ' An empty table after a successful fetch is forced to count 4 so that it is
                    ' reported as message 6 and returns False.
                    If lMessageTable.Count = 0 AndAlso lNumberOfErrors < 20000 Then
                        lNumberOfErrors = 4
                    End If
                    ' A non-zero count below 20000 adds only message 6; the table is read only
                    ' when the count is zero. Records are added from last to first, and any record
                    ' of type "A" or "E" makes the result False. Example: records "W","E" with
                    ' count 0 add "E" then "W" and return False.
                    If lNumberOfErrors > 0 Then
                        If lNumberOfErrors < 20000 Then
                            eErrorList.Add(Nothing, QDeAreaType.Nil, QDeMessageType.Abort, 6)
                            lResult = False
                        End If
                    Else
                        For lIndex = lMessageTable.Count - 1 To 0 Step -1
                            lMessageRecord = lMessageTable.Item(lIndex)
                            lMsgTy = lMessageRecord.MSGTY
                            If lMsgTy = "A" OrElse lMsgTy = "E" Then
                                lResult = False
                            End If
                            eErrorList.Add(lMessageRecord, Nothing, QDeAreaType.Nil)
                        Next
                    End If
                End If
            End If
        End If
        Return lResult
    End Function

    ''' <summary>
    ''' Overload that fetches the messages and publishes them itself. While a check runs nothing is
    ''' published and the list is discarded, but the fetch still happens and its result is returned.
    ''' Returns True when no error was found or when the only message is BRAIN 599.
    ''' </summary>
    Public Shared Function GetServerError(ByVal iSubrc As Integer, _
                                      ByVal iException As Exception, _
                                      Optional ByVal iMinimumErrorLevel As Integer = 1, _
                                      Optional ByVal iErrorTitle As String = "") As Boolean
        Dim lErrorList As QDcMessage = Nothing

        Dim lMultiHandling As Boolean = GetServerError(iSubrc, iException, lErrorList, iMinimumErrorLevel, iErrorTitle)

        If Not sIsCheckRunning Then
            'GetServerError can be called from a check and then must not throw messages
            Dim lMessage As QDbMessage = Nothing
            ' A lone message of class "BRAIN" with number 599 is treated as handled, so the result
            ' becomes True.
            If lMultiHandling = False AndAlso lErrorList.Count = 1 Then
                lMessage = lErrorList.Item(0)
                If lMessage.Class = "BRAIN" AndAlso _
                   lMessage.Number = 599 Then
                    lMultiHandling = True
                End If
            End If
            ' Publishes when the code reached the minimum, an exception was given, or earlier
            ' server messages are pending and the result is True; an empty list never changes
            ' MessageList. The merge-or-replace rule matches LocalCheckQuery, but here the flag is
            ' then set to True.
            If iSubrc >= iMinimumErrorLevel OrElse iException IsNot Nothing OrElse _
            (ServerErrorsFetched AndAlso lMultiHandling) Then
                If lErrorList.Count > 0 Then
                    If ServerErrorsFetched Then
                        MessageList.AddRange(lErrorList, True)
                    Else
                        MessageList = lErrorList
                    End If
                    ServerErrorsFetched = True
                    MainWindow.DisplayErrorsThreadSafe()
                End If
            End If
        End If
        Return lMultiHandling
    End Function

    ''' <summary>
    ''' Like the overload above but hands the list back to the caller. While a check is running it
    ''' neither fetches nor publishes: eErrorList keeps whatever the caller passed in and the result
    ''' is False.
    ''' </summary>
    Public Shared Function GetServerError2(ByVal iSubrc As Integer, _
                                           ByVal iException As Exception, _
                                           ByRef eErrorList As QDcMessage, _
                                           Optional ByVal iMinimumErrorLevel As Integer = 1, _
                                           Optional ByVal iErrorTitle As String = "") As Boolean

        Dim lMultiHandling As Boolean
        'GetServerError can be called from a check and then must not throw messages
        If Not sIsCheckRunning Then

            lMultiHandling = GetServerError(iSubrc, iException, eErrorList, iMinimumErrorLevel, iErrorTitle)

            If iSubrc >= iMinimumErrorLevel OrElse _
               iException IsNot Nothing OrElse _
               (ServerErrorsFetched AndAlso lMultiHandling) Then
                If eErrorList.Count > 0 Then
                    If ServerErrorsFetched Then
                        MessageList.AddRange(eErrorList, True)
                    Else
                        MessageList = eErrorList
                    End If
                    ServerErrorsFetched = True
                    MainWindow.DisplayErrorsThreadSafe()
                End If
                ' Refreshes the window whenever the publish condition holds, even if no message
                ' was produced; with messages present the window is refreshed twice.
                MainWindow.DisplayErrorsThreadSafe()
            End If
        End If
        Return lMultiHandling
    End Function


    ''' <summary>
    ''' Fetches all server messages and keeps only those whose message type equals iMessageType,
    ''' added from the last record to the first. MessageList is cleared once the call returns, so
    ''' when the fetch reports a non-zero count or no records the list ends up empty and nothing is
    ''' displayed. An exception from the fetch propagates before the clear. The result is always
    ''' True.
    ''' </summary>
    Public Shared Function GetMessages(ByVal iMessageType As String) As Boolean

        Dim lFixedType As String
        Dim lMessageTable As RRX_MESGTable
        Dim lMessageRecord As RRX_MESG
        Dim lErrorList As QDcMessage
        Dim lIndex As Integer
        Dim lNumberOfErrors As Integer

        lFixedType = "0000"
        lMessageTable = New RRX_MESGTable
        lErrorList = New QDcMessage(QDgGlobal.DisplayClassAndMethod() & "- ServerErrorList")
        CommunicationFactory.RZX0.rszxMessagesGet(lFixedType, lMessageTable, lNumberOfErrors)
        MessageList.Clear()
        If lMessageTable.Count > 0 AndAlso lNumberOfErrors = 0 Then

            For lIndex = lMessageTable.Count - 1 To 0 Step -1
                lMessageRecord = lMessageTable.Item(lIndex)
                If lMessageRecord.MSGTY = iMessageType Then
                    lErrorList.Add(lMessageRecord, Nothing, QDeAreaType.Nil)
                End If
            Next

            'Get all messages and display
            MessageList.AddRange(lErrorList, True)
            ServerErrorsFetched = True
            MainWindow.DisplayErrorsThreadSafe()

        End If
        GetMessages = True

    End Function

    ''' <summary>
    ''' Adds one local message to MessageList and shows it. The list is cleared first unless server
    ''' messages are pending; afterwards ServerErrorsFetched is True, so consecutive calls
    ''' accumulate until a check run merges them and resets the flag.
    ''' </summary>
    Public Shared Sub Message(ByVal iAreaType As QDeAreaType, _
                              ByVal iType As QDeMessageType, _
                              ByVal iNumber As Integer, _
                              Optional ByVal iClass As String = "R9E", _
                              Optional ByVal iMsgV1 As String = "", _
                              Optional ByVal iMsgV2 As String = "", _
                              Optional ByVal iMsgV3 As String = "", _
                              Optional ByVal iMsgV4 As String = "", _
                              Optional ByVal iDocuDisplayImmediately As Boolean = False)
        'with DocuDisplayImmediately the message is immediately displayed with the 
        'documentation. Allows showing a message without returning to standard Windows exception
        If Not ServerErrorsFetched Then
            MessageList.Clear()
        End If
        ' Add returns the new message, whose DocuDisplayImmediately flag is set straight from the
        ' argument.
        MessageList.Add(Nothing, iAreaType, iType, iClass, iNumber, iMsgV1, iMsgV2, iMsgV3, iMsgV4).DocuDisplayImmediately = iDocuDisplayImmediately
        ServerErrorsFetched = True
        MainWindow.DisplayErrorsThreadSafe()
    End Sub

#End Region

End Class
