' Supplies the common behaviour of display model objects: identity, key-change notification, view
' creation and display, expansion state, one-shot refresh flags, default command, menu, undo and
' paste answers, debug output and lazily created repair state. The constructor assigns a fresh
' instance id and virtual key, and the instance id becomes the view pool key, so the views of one
' object are found again by that id plus any extension. Display runs ToDisplay, which calls
' ToDisplayHeader and then, when the context asks for changed details, ToDisplayDetail, which
' hands off to the dependency collection. Setting a next-refresh flag subscribes this instance to
' the shared RedisplayFinished event, and raising that event through OnRedisplayFinished clears
' the flags again and unsubscribes. Derived classes refine these defaults by overriding the
' virtual members.
Option Strict On
Option Explicit On

Imports System.Collections
Imports System.Windows.Forms
Imports BExQueryDesignerFormulaParser.FormulaParser
Imports com.sap.bi.et.common
Imports bExSapOlapServices
Imports Syncfusion.Windows.Forms.Tools

Partial Friend MustInherit Class QDbModelBase
    Implements ICloneable, IQDCollectionEntry, IQDDebugSupport
    Implements IQDDisplayable, IQDChangeable

    Protected Overridable Sub RemoveEventHandlers()
        ' Clearing the backing delegates drops every subscriber of these four instance events at
        ' once. The shared RedisplayFinished event is not touched here.
        IsDisposingEvent = Nothing
        KeyChangedEvent = Nothing
        RedisplayNecessaryEvent = Nothing
        ViewsGetEvent = Nothing
    End Sub

    Protected Overridable Sub OnIsDisposing(ByVal iEventArgs As QDaDisposeEventArgs)
        RaiseEvent IsDisposing(Me, iEventArgs)
    End Sub

    Public Event KeyChanged(ByVal iOBJ As Object, ByVal iEventArgs As QDaKeyChangedEventArgs) Implements IQDCollectionEntry.KeyChanged
    Protected Overridable Sub OnKeyChanged(ByVal iEventArgs As QDaKeyChangedEventArgs)
        RaiseEvent KeyChanged(Me, iEventArgs)
    End Sub

    Public Event RedisplayNecessary(ByVal iOBJ As Object, ByVal iEventArgs As QDaChangeDetailEventArgs) Implements IQDDisplayable.RedisplayNecessary


    Public Overridable Sub OnRedisplayNecessary(ByVal iEventArgs As QDaChangeDetailEventArgs)
        RaiseEvent RedisplayNecessary(Me, iEventArgs)
    End Sub

    Public Event ViewsGet(ByVal iOBJ As Object, ByVal cViewlist As QDcView) Implements IQDDisplayable.ViewsGet

    ''' <summary>
    ''' cViewlist is ByRef, so a list created here is handed back to the caller. The ViewsGet event
    ''' then lets every subscriber add its views to that same list.
    ''' </summary>
    Protected Overridable Sub OnViewsGet(ByRef cViewlist As QDcView) Implements IQDDisplayable.OnViewsGet
        If cViewlist Is Nothing Then
            cViewlist =
                    New QDcView(QDgGlobal.DisplayClassAndMethod() & _
                        "- ViewList") 'VIEW_AUTOMATICALLY_DISPOSED
        End If

		'pass viewlist to entire hierarchie for view building
		RaiseEvent ViewsGet(Me, cViewlist)
    End Sub

#Region " Base data "
	'-------------------------------------------------------------------
	' 
	Public Sub New()
		MyBase.New()
		' Each object gets its own instance id, which ViewPoolId uses, and a virtual key that
		' stays in place until Key is assigned.
		_Instance = QDgGlobal.NewInstanceId
		pKey = QDgGlobal.NewVirtualKey
	End Sub
#End Region

#Region " Redisplay "

    ''' <summary>
    ''' This is only a flag that derived code can read or set; nothing in this class acts on it.
    ''' </summary>
    Protected Property IsReloaded() As Boolean
        Get
            Return mIsReloaded
        End Get
        Set(ByVal Value As Boolean)
            mIsReloaded = Value
        End Set
    End Property


    'these properties are used to refresh the display (when an additional element is added) in a special way

    Public Overridable Property ExpandOnNextRefresh() As Boolean Implements IQDDisplayable.ExpandOnNextRefresh
        Get
            Return mExpandOnNextRefresh
        End Get
        Set(ByVal Value As Boolean)
            ' Subscribing to the shared RedisplayFinished event makes the flag one-shot:
            ' RedisplayFinishedHandler resets it after the next completed redisplay. Setting False
            ' stores the value without subscribing.
            mExpandOnNextRefresh = Value

			If Value Then
				AddHandler RedisplayFinished, AddressOf RedisplayFinishedHandler
			End If
		End Set
	End Property

    Public Property FocusOnNextRefresh() As QDeAreaType Implements IQDDisplayable.FocusOnNextRefresh
        Get
            Return mFocusOnNextRefresh
        End Get
        Set(ByVal Value As QDeAreaType)
            mFocusOnNextRefresh = Value

			' Only a real area subscribes the reset handler; Nil means that no view should take
			' focus.
			If Value <> QDeAreaType.Nil Then
				AddHandler RedisplayFinished, AddressOf RedisplayFinishedHandler
			End If
		End Set
	End Property

    Public Property EditOnNextRefresh() As QDeAreaType
        Get
            Return mEditOnNextRefresh
        End Get
        Set(ByVal Value As QDeAreaType)
            mEditOnNextRefresh = Value

            ' Editing a view also requires focus, so setting an edit area sets the same focus
            ' area. That setter subscribes the reset handler, so the edit flag is cleared along
            ' with the focus flag.
            If Value <> QDeAreaType.Nil Then
                FocusOnNextRefresh = Value
            End If
        End Set
    End Property

#End Region

#Region " Expanded "

	'expansionstate of all views that are based on this dbObject (to be implemented for future!)

    Public Overridable Property Expanded(ByVal iAreaType As QDeAreaType) As Boolean Implements IQDDisplayable.Expanded
        Get
			' WhereUsedInfo keeps its own expansion flag; every other area type shares mExpanded.
			' Collapsing the tree in one normal area therefore also collapses it in the others.
			If iAreaType = QDeAreaType.WhereUsedInfo Then
                'E50036 - 1
                Return mExpandedWhereUsed
            Else
                'E50036 - 1
                Return mExpanded
            End If
        End Get
        Set(ByVal value As Boolean)
            If iAreaType = QDeAreaType.WhereUsedInfo Then
                'E50036 - 1
                mExpandedWhereUsed = value
            Else
                'E50036 - 1
                mExpanded = value
            End If
        End Set
    End Property

	#End Region


#Region " Instance "

#Region " Clone "

	'-----------------------------------------------------------------
	'create clone for collection with unique instance id
	Public Overridable Function Clone() As Object Implements ICloneable.Clone
		' MemberwiseClone copies all fields shallowly, including pKey, so the clone keeps the same
		' key but gets a new instance id and therefore a different ViewPoolId.
		Clone = MemberwiseClone()
		DirectCast(Clone, QDbModelBase)._Instance = QDgGlobal.NewInstanceId
		' Without this step the clone would carry over the original's event delegates and notify
		' the original's listeners about its own disposal, key changes and redisplays.
		DirectCast(Clone, QDbModelBase).RemoveEventHandlers()
	End Function
#End Region

#End Region

#Region " Disposing "
	'-------------------------------------------------------------------
	'
	Public Sub Dispose()
		'Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) below.
		Dispose(True)
		' All cleanup runs in Dispose(True), so the finalizer does not need to run again for this
		' object.
		GC.SuppressFinalize(Me)
	End Sub

	'---------------------------------------------------------------------------------------------------
	'
	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
		' pIsDisposing is set before the event is raised, so handlers and overrides can see that
		' disposal is in progress; pIsDisposed is set only after the handlers have been removed.
		pIsDisposing = True
		If disposing Then
			' Listeners are told about the disposal before their handlers are removed, because
			' after RemoveEventHandlers nobody could receive the notice.
			RaiseEvent IsDisposing(Me, QDaDisposeEventArgs.Empty)

            'the general Remove event handlers 
            RemoveEventHandlers()

			'NO BASE CALL HERE! 
			'we have no HANDLE - only derivations should have handles  - NO BASE CALL HERE! 
		End If
		pIsDisposed = True
	End Sub

#End Region

#Region " Key "


    Public Overridable Property Key() As String Implements IQDCollectionEntry.Key, IQDDisplayable.Key
        Get
            Return pKey
        End Get
        Set(ByVal Value As String)
            ' Assigning the current key is a no-op and raises nothing. Otherwise the new key is
            ' stored first, and then KeyChanged passes the old and the new key, so a keyed
            ' collection can move the entry from the old key to the new one.
            If Value = pKey Then
            Else
                Dim OldKey As String = pKey
                pKey = Value
                OnKeyChanged(New QDaKeyChangedEventArgs(OldKey, Value))
            End If
        End Set
    End Property

#End Region

#Region " Redisplay "

	''' <summary>
	''' Shared, so one call reaches every instance that has a pending next-refresh flag. Each of
	''' those instances runs RedisplayFinishedHandler once.
	''' </summary>
	Public Shared Sub OnRedisplayFinished()
		RaiseEvent RedisplayFinished()
    End Sub

	'-----------------------------------------------------------------
	'during re-display(s) of already displayed objects, the expand ability
	'can be set for the next refresh - this ability is reseted when the refresh
	'is finished
	Private Sub RedisplayFinishedHandler()
		' The handler unsubscribes itself first. Resetting the flags to Nil and False does not
		' subscribe again, so after this the instance no longer listens.
		RemoveHandler RedisplayFinished, AddressOf RedisplayFinishedHandler
		FocusOnNextRefresh = QDeAreaType.Nil
		ExpandOnNextRefresh = False
		EditOnNextRefresh = QDeAreaType.Nil
    End Sub

#End Region

#Region " Display - Texts, etc. "

	Public Overridable ReadOnly Property ViewPoolId(ByVal iDisplayContext As QDbDisplayContext) As String
		Get
			Dim lExtension As String = ""
			' A Nothing context or an empty extension leaves only the instance id. For example, an
			' instance id of 42 with the extension "Filter" gives "42(Filter)".
			If (Not iDisplayContext Is Nothing) AndAlso (iDisplayContext.ViewKeyExtension <> "") Then
                lExtension = "(" & iDisplayContext.ViewKeyExtension & ")"
            End If

			Return _Instance & lExtension
        End Get
    End Property

	'-------------------------------------------------------------------
	'temporarily, icons will be provided for dbservices related objects

    Protected pIconId As Int32 = -1

	Public Overridable ReadOnly Property IconId() As Int32 Implements IQDDisplayable.IconId
		Get
			Return pIconId
		End Get
    End Property
	Private ReadOnly Property Text() As String Implements IQDDisplayable.Text
		Get
			Return Key
        End Get
    End Property

	'defines the model object responsible for action processing for this DisplayDB-Object 
    Public ReadOnly Property ActionSource() As IQDDisplayable Implements IQDDisplayable.ActionSource
        Get
            Return Me
        End Get
    End Property

    '-----------------------------------------------------------------
    'timelevel (1): Display
    'master is called either directly (1a) by find or via dependencies-> (1b)
    'Difference (1a/b):
    '   (1a)-> must keep all child elements
    '   (1b)-> does not display child elements with result=keep
    Protected Overridable Function ToDisplay(ByVal cView As IQDView, _
            ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult Implements IQDDisplayable.ToDisplay
        ' iDisplayContext must not be Nothing, because RedisplayDetails is read from it whenever
        ' the header returns Display.
        Dim lResult As QDeToDisplayResult
        'main structure of objecttodispaly 
        lResult = ToDisplayHeader(cView, iDisplayContext)
        ' The details are built only when the header decided to display and the context asks for
        ' changed details; any other header result is returned unchanged.
        If lResult = QDeToDisplayResult.Display AndAlso iDisplayContext.RedisplayDetails.UsingChanged Then
            'check must be made involed in tofinddispalyheader of the child class 
            'display the details (according to parameters) this is overwritten in derived classes 
            lResult = ToDisplayDetail(cView, iDisplayContext)
        End If
        Return lResult
    End Function

    Public Overridable Function ToDisplayViewGet(ByVal iDisplayContext As QDbDisplayContext, _
            Optional ByVal iKeyExtension As String = "") As IQDView Implements IQDDisplayable.ToDisplayViewGet
        ' The extra extension lets one model object own several views in the same context, each
        ' under a distinct pool key.
        Dim lKey As String = ViewPoolId(iDisplayContext) & iKeyExtension
        ' The area type chooses the view class: token for FormulaEdit, cell root for CellExternal,
        ' cell for CellNormal, and a tree node for all other areas.
        If iDisplayContext.AreaType = QDeAreaType.FormulaEdit Then
            ToDisplayViewGet = QDbViewToken.Create(iDisplayContext, lKey)
        ElseIf iDisplayContext.AreaType = QDeAreaType.CellExternal Then
            ToDisplayViewGet = QDbViewCellRoot.Create(iDisplayContext, lKey)
        ElseIf iDisplayContext.AreaType = QDeAreaType.CellNormal Then
            ToDisplayViewGet = QDbViewCell.Create(iDisplayContext, lKey)
        Else
            ToDisplayViewGet = QDbViewNode.Create(iDisplayContext, lKey)
        End If
        ' The view is tied back to this object, so later actions on the view can reach the model.
        ToDisplayViewGet.ModelObject = Me
    End Function

	'---------------------------------------------------------------------------------------------------------------------
	'timelevel (2): Display
    Public Overridable Function ToDisplayHeader(ByVal cView As IQDView, _
            ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        Dim lResult As QDeToDisplayResult
        Dim lMessageEntryBase As QDbMessage = Nothing

        'also for messages, we always display cell values (see TransientMessages)
        Dim AreaType As QDeAreaType
        AreaType = iDisplayContext.AreaType
        cView.ModelObject = Me
        cView.DisplayContext = iDisplayContext
        'icon, text, toolTipText, textEditable,  
        cView.IconId = IconId
        cView.Message = Nothing

        ' Message lookup only runs when the message manager reports an error and the area is not
        ' one of the message, property-selector, debug or where-used areas. The message is cleared
        ' first, so a view reused after an error was fixed loses its old message.
        If QDbMessageManager.ErrorExist = True AndAlso AreaType <> QDeAreaType.Message _
                AndAlso AreaType <> QDeAreaType.PropertySelector AndAlso AreaType <> QDeAreaType.DebugView AndAlso AreaType <> QDeAreaType.WhereUsedInfo Then

            If QDbMessageManager.MessageList.CheckForMessage(Me, AreaType, 0, lMessageEntryBase) Then
                cView.Message = lMessageEntryBase
            End If
        End If

        'set debug text
        If QDgConstants.InstanceDebug Then

            ' In instance-debug mode the padded class name is put in front of the view key, which
            ' replaces any text the view had.
            cView.Text = _Debug & "-" & cView.Key

        End If

        'First time displayed because model objetcs do not know the views they are
        'coupled with. Therefore always new views are created. They cannot be merged
        'until then
        If cView.ModelObject Is Me Then
            ' A pending one-shot expand is handed to the view as its own next-refresh flag instead
            ' of overwriting the stored expansion; otherwise the view takes the stored state for
            ' this area.
            If ExpandOnNextRefresh Then
                cView.ExpandOnNextRefresh = True
            Else
                cView.Expanded = Expanded(iDisplayContext.AreaType)
            End If
        End If

        ' Focus and edit are only passed on when the flag names this view's area, so one object
        ' shown in several areas is focused in one of them only.
        If FocusOnNextRefresh = iDisplayContext.AreaType Then
            cView.FocusOnNextRefresh = True
        End If

        If EditOnNextRefresh = iDisplayContext.AreaType Then
            cView.EditOnNextRefresh = True
        End If

		'objecttodispaly post processing overwritten in derived classes 
		lResult = QDeToDisplayResult.Display
		Return lResult
	End Function

    '---------------------------------------------------------------------------------------------------------------------
    'timelevel (2): Display
    Public Overridable Function ToDisplayDetail(ByVal cView As IQDView, _
            ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult

        ' With no dependencies the detail step simply confirms Display.
        Dim lResult As QDeToDisplayResult = QDeToDisplayResult.Display

        If Deps IsNot Nothing Then
            lResult = Deps.ToDisplay(cView, iDisplayContext)
        End If

        Return lResult
    End Function

#End Region

#Region " CommandAllowed "
	'-----------------------------------------------------------------------------------------------------------------------
	Protected Sub ToCommandAllowed(ByVal iCondition As Boolean, ByRef cResult As QDeCommandAllowed)
	
		' Both overloads hand the merge of a single condition or wanted result into cResult to
		' QDgGlobal, so all model classes combine permissions the same way.
		QDgGlobal.ToCommandAllowed(iCondition, cResult)

    End Sub
	'-----------------------------------------------------------------------------------------------------------------------
	Protected Sub ToCommandAllowed(ByVal iWantedResult As QDeCommandAllowed, ByRef cResult As QDeCommandAllowed)
	
		QDgGlobal.ToCommandAllowed(iWantedResult, cResult)

    End Sub

    '-----------------------------------------------------------------------------------------------------------------------
    Public Overridable Sub CommandAllowed(ByVal iCommand As QDbCommandBase, _
            ByVal iCommandContext As QDbCommandContext, _
            ByRef cResult As QDeCommandAllowed) Implements IQDDisplayable.CommandAllowed
		'avoid silly errors 

		Dim lQuery As QDbQuery = Nothing


		'check for special cases 
		If iCommand.Name = "EditText" Then
			'only formulavariables and parameters can be renamed
			ToCommandAllowed(False, cResult)
        End If
    End Sub
#End Region

#Region " ContextMenu "

    Public Overridable Sub ContextMenu(ByVal iCommandContext As QDbCommandContext, ByRef cPopupMenu As QDePopupMenu) Implements IQDDisplayable.ContextMenu
        'add Filter.menu anyhow
        If iCommandContext.AreaType = QDeAreaType.FilterState Or _
                iCommandContext.AreaType = QDeAreaType.FilterSpace Then
            ' The Filter flag is ORed into the existing menu flags, so flags set by the caller or
            ' by an override are kept.
            cPopupMenu = cPopupMenu Or QDePopupMenu.Filter
        End If
    End Sub

#End Region

#Region "  DebugText "
	'---------------------------------------------------------------------------------------------------------------------
	'Description 
    Public Overridable ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String Implements IQDDisplayable.Description
        Get
            '---------------------------------------------------------------------------------------
            Select Case iDescriptionType
                Case QDeDescriptionType.TaskBarDescription
                    ' The object name comes from a recursive call which, unless overridden,
                    ' reaches Case Else. For example, TaskBarDescription becomes the pooled text
                    ' "&1 tasks" with &1 filled by the debug class name.
                    Return QDgGlobal.TextPool("084", "&1 tasks", Description(QDeDescriptionType.ObjectName))   'action, but used for memo
                Case QDeDescriptionType.TaskBarDetails
                    '"130"="Selected"
                    Return QDgGlobal.DetailsEntry("130", "Selected", Description(QDeDescriptionType.ObjectName))    'action, but used for memo
                Case Else
                    ' Every type not handled above, including the object name used by the two task
                    ' bar texts, falls back to the debug class name.
                    Return QDgDebug.DebugClassName(Me.GetType)
            End Select
        End Get
    End Property

#End Region

#Region " IsMultiSelectAllowed "
    '-------------------------------------------------------------------------------
    ' 
    Public Overridable Function IsMultiSelectAllowed( _
                  ByVal iIQDDisplayable As IQDDisplayable, _
                  Optional ByVal iAreaType As QDeAreaType = QDeAreaType.Nil _
            ) As Boolean
        '-------------------------------------------------------------------------------
        Dim ltype As Type = iIQDDisplayable.GetType
        ' Multi-selection is decided by comparing this object with the runtime type of the other
        ' selected item.
        Return QDgGlobal.TypeChecks.IsType(Me, ltype, True)
    End Function

#End Region
#Region " Undo / Redo "
    '----------------------------------------------------------------------------------
    'alle undo und redo Methoden

    Public Overridable Sub PrepareUndo(ByVal iView As IQDView) Implements IQDChangeable.PrepareUndo
        ' Stores the view's expansion state before a change, so an undo in a derived class can
        ' restore it.
        pUndoExpanded = iView.Expanded
    End Sub

    '--------------------------------------------------------------------------------------------------------------------------
    'fill cUndoBuffer and return whether redo is possible or not  
    Public Overridable Function Undo(ByVal cUndoBuffer As QDbUndoRedoBuffer, ByRef cRedoBuffer As QDbUndoRedoBuffer) As Boolean
        ' By default nothing can be undone, so False tells the caller that no redo is possible.
        Return False
    End Function

    '--------------------------------------------------------------------------------------------------------------------------
    'iRevertBuffer contents is undo information
    Public Overridable Function Redo(ByVal cRedoBuffer As QDbUndoRedoBuffer) As Boolean
        ' The redo buffer is passed as both the source and the target, so a redo reuses the undo
        ' logic and refills the same buffer.
        Return Undo(cRedoBuffer, cRedoBuffer)
    End Function

    '----------------------------------------------------------------------------------
    'Variablen für die Aufbewahrung von Werten bei Änderungen
#End Region

#Region " Paste "
    '-------------------------------------------------------------------------------------------------------------------------------------------------
    'Position is allready known - it was tested in Gui 
    Public Overridable Function PasteAllowed(ByVal cPasteInfo As QDbPasteInfo) As QDeRelativePositions Implements IQDChangeable.PasteAllowed
        ' Nil refuses paste at every position unless a derived class overrides this.
        Return QDeRelativePositions.Nil
    End Function

    '-------------------------------------------------------------------------------------------------------------------------------------------------
    Public Overridable Function Paste(ByVal iPasteInfo As QDbPasteInfo, _
            ByVal iRelativePosition As QDeRelativePositions, _
            ByRef eUndoBuffer As QDbUndoRedoBuffer) As Boolean
        Return False
    End Function

#End Region

#Region " Debug Support "

	'------------------------------------------------------------------------------------------------
	Public Overridable Sub DebugViews()

		' Starting from Nothing makes OnViewsGet create a fresh list, which comes back through the
		' ByRef argument filled by the ViewsGet subscribers.
		Dim cView As QDcView = Nothing

		OnViewsGet(cView)

		cView.DebugOutput()
    End Sub

	'--------------------------------------------------------------------------------------------------
	Public Overridable ReadOnly Property _Debug() As String
		Get
			' The class name is left-aligned in a field of 10 characters; a six-character name
			' gets four trailing spaces, and longer names are not cut.
			Return String.Format("{0,-10}", QDgDebug.DebugClassName(Me.GetType))
		End Get
    End Property


	'---------------------------------------------------------------------------------------------
	Public Sub DebugOutput() Implements IQDDebugSupport.DebugOutput
		QDgDebug.DebugOutput(CType(Me, IQDDebugSupport))
	End Sub

	'---------------------------------------------------------------------------------------------
	Public Sub DebugOutputToFile()
		QDgDebug.DebugOutput(CType(Me, IQDDebugSupport), "")
	End Sub

	'---------------------------------------------------------------------------------------------
	Public Overridable Sub DebugProtocol(ByVal cProtocol As IQDProtocolOutput) Implements IQDDebugSupport.DebugProtocol

		'own line
		cProtocol.WriteLine(_Debug)

		'cpntained dep objects 

		Dim lObj As IQDDebugSupport

		' Each dependency writes its own subtree one level deeper, and the indent is undone
		' afterwards so that the siblings after this object line up again.
		If Deps IsNot Nothing Then
			'----------------------- BEGIN address handler method
			cProtocol.Indent()

			' Every element of Deps is converted to IQDDebugSupport, so an element that does not
			' implement it stops the loop with a cast error.
			For Each lObj In Deps
				lObj.DebugProtocol(cProtocol)
			Next

			cProtocol.UnIndent()
			'----------------------- END addresshandler method
		End If
	End Sub

	'---------------------------------------------------------------------------------------------------------------------------------------
    Public Sub DebugTree() Implements IQDDebugSupport.DebugTree
        QDgDebug.DebugTree(Me)
    End Sub

	'---------------------------------------------------------------------------------------------
	Protected Overridable Sub DebugTreeNode(ByVal iParent As QDbProtocolNode) Implements IQDDebugSupport.DebugTreeNode

		'own line
		iParent.Text = _Debug

		' The node keeps a reference to the model object, so a debug tree entry leads back to its
		' object.
		iParent.ModelObject = Me

		'cpntained dep objects 

		Dim lObj As IQDDebugSupport
		Dim NewNode As QDbProtocolNode

		If Deps IsNot Nothing Then
			'----------------------- BEGIN address handler method
			For Each lObj In Deps
				' Each dependency fills a new node of its own before it is added, which builds the
				' tree recursively.
				NewNode = New QDbProtocolNode
				lObj.DebugTreeNode(NewNode)
				iParent.Nodes.Add(NewNode)
			Next

			'----------------------- END addresshandler method
		End If
	End Sub

#End Region

#Region " Repair handler "

    Public ReadOnly Property HasMessages() As Boolean
        Get
            ' Reads the field directly, so asking whether there are messages never creates an
            ' empty list.
            If mMessageList IsNot Nothing AndAlso mMessageList.Count > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property MessageList() As QDcMessage
        Get
            'lazy loading of memo to localize memory consumption
            If mMessageList Is Nothing Then
                'a memowrite is not necessary since the 
                'messagelist would always have to be created before it is to be filled
                mMessageList =
                        New QDcMessage(QDgGlobal.DisplayClassAndMethod) 'VIEW_AUTOMATICALLY_DISPOSED
            End If
            ' Created on first access, so every caller of this property gets the same list until
            ' RepairReset drops it.
            Return mMessageList
        End Get
    End Property
    'is lazy created because it is not always
    'needed
    'consider also the possibility that some other system might be used
    'to pass erroneous information 
    Public ReadOnly Property ErrorBag() As Collections.Hashtable
        Get
            ' Created on first use, so objects without errors do not hold a table.
            If mErrorBag Is Nothing Then
                mErrorBag = New Collections.Hashtable
            End If
            Return mErrorBag
        End Get
    End Property

    'Default implementation.
    Public ReadOnly Property IsRepaired() As Boolean
        Get
            ' Like HasMessages, this reads the field and never creates the table; an object counts
            ' as repaired only when at least one error entry was recorded.
            If mErrorBag Is Nothing OrElse mErrorBag.Count <= 0 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

	'-------------------------------------------------------------------------------
	' 
	Public Overridable Sub RepairFinish()
		'-------------------------------------------------------------------------------

	End Sub


	'---------------------------------------------------------------------------------------------------------------------------------------
	'timelevel: Repair
	'Description: new start of error fixing 
	Public Sub RepairReset()
		' Dropping both references makes the next MessageList or ErrorBag access create empty
		' ones, and HasMessages and IsRepaired report False until new entries arrive.
		mErrorBag = Nothing
		mMessageList = Nothing
	End Sub

	'---------------------------------------------------------------------------------------------------------------------------------------
    Public Overridable ReadOnly Property ReDisplayOnError() As Boolean Implements IQDDisplayable.ReDisplayOnError
        Get
            ' By default any error makes the object display again; a derived class can return
            ' False to skip that.
            Return True
        End Get
    End Property

#End Region

End Class
