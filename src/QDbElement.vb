' Defines the abstract base of the model elements, which are read from and written to a family of
' server tables keyed by element uid and linked to each other through a two-way Using/WhereUsed
' graph. Loading runs Load, then the server call, then FromTables: CreateElements makes one
' instance per directory row, then every table's rows are routed by uid to overridable FromTable
' overloads between BeginInit and EndInit, while a shared counter holds back using-refresh work.
' Saving, copying and undo take the reverse path: ToTables asks each element of a UsingDeep list
' to fill rows through ToTable overloads, and Copy and Undo feed those rows back into FromTables.
' Access combines an allowed mask, a lazily set achieved level and server locking through Enqueue
' and Dequeue; non-reusable elements take both values from the nearest reusable ancestor. The
' element-number counter and the event-forbid counter are shared by all instances.
Imports System.IO
Imports System.Windows.Forms
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.Communication.IRZX0
Imports com.sap.bi.et.Communication.RZX0
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.gui

<DebuggerDisplay("{_Debug()}")>
Partial Friend MustInherit Class QDbElement
  Inherits QDbModelBase
  Implements IQDNamedObject, IQDModel, IQDOwner, System.ComponentModel.ISupportInitialize

  ''' <summary>The shared empty instance of the element's own type.</summary>
  Public MustOverride Function EmptyInstance() As QDbElement

#Region "Initialization and Events"

  ''' <summary>
  ''' Clears the implicit backing delegates that VB creates for the three element events, so no
  ''' subscriber stays attached once the base class has dropped its own handlers.
  ''' </summary>
  Protected Overrides Sub RemoveEventHandlers()
    MyBase.RemoveEventHandlers()
    ElementAddEvent = Nothing
    ElementRemoveEvent = Nothing
    ElementChangedEvent = Nothing
  End Sub

  ''' <summary>
  ''' Replay flags read by AfterInitializePrepareEvents when initialization ends.
  ''' BeforeInitializePrepareEvents resets them at the start and at the end of each
  ''' BeginInit/EndInit cycle.
  ''' </summary>
  Private mElementAddDefered As Boolean
  Private mElementRemoveDeferred As Boolean
  Private mElementChangedDeferred As Boolean

  ''' <summary>
  ''' Called from BeginInit, so each initialization cycle starts with no add, remove or change event
  ''' waiting to be replayed.
  ''' </summary>
  Protected Overridable Sub BeforeInitializePrepareEvents()
    mElementAddDefered = False
    mElementRemoveDeferred = False
    mElementChangedDeferred = False
  End Sub

  ''' <summary>
  ''' Called from EndInit after mInitializing has been cleared. This matters because
  ''' OnElementChanged raises ElementChanged only when Initializing is false, so a replay done
  ''' earlier would be swallowed. The events replay in a fixed order: add, then remove, then change.
  ''' Their args carry Me, not a child.
  ''' </summary>
  Protected Overridable Sub AfterInitializePrepareEvents()
    If mElementAddDefered Then
      OnElementAdd(New QDaElementEventArgs(Me))
    End If

    If mElementRemoveDeferred Then
      OnElementRemove(New QDaElementEventArgs(Me))
    End If

    If mElementChangedDeferred Then
      OnElementChanged(QDaChangeDetailEventArgs.AllChanged)
    End If

    ' Resets the flags so that a later BeginInit/EndInit cycle does not replay the same
    ' notifications again.
    BeforeInitializePrepareEvents()
  End Sub

  Public Event ElementAdd(ByVal iSender As QDbElement, ByVal iEventArgs As QDaElementEventArgs)

  ''' <summary>
  ''' UsingAdd calls this with args that wrap the newly used child; the sender is always the parent
  ''' element.
  ''' </summary>
  Public Overridable Sub OnElementAdd(ByVal iEventArgs As QDaElementEventArgs)
    RaiseEvent ElementAdd(Me, iEventArgs)
  End Sub

  Public Event ElementRemove(ByVal iSender As QDbElement, ByVal iEventArgs As QDaElementEventArgs)

  Public Overridable Sub OnElementRemove(ByVal iEventArgs As QDaElementEventArgs)
    RaiseEvent ElementRemove(Me, iEventArgs)
  End Sub

  ''' <summary>
  ''' Kept private and exposed only as IQDNamedObject.RedisplayNecessary, so outside code subscribes
  ''' through the interface. OnElementChanged is the only place that raises it.
  ''' </summary>
  Private Event ElementChanged As IQDNamedObject.RedisplayNecessaryEventHandler Implements IQDNamedObject.RedisplayNecessary

  ''' <summary>
  ''' The base redisplay notification is always sent. The interface event is sent only outside
  ''' BeginInit/EndInit, so a load that changes many properties does not fire it once per property.
  ''' </summary>
  Protected Overridable Sub OnElementChanged(ByVal iEventArgs As QDaChangeDetailEventArgs)
    MyBase.OnRedisplayNecessary(iEventArgs)
    If Not Initializing Then
      RaiseEvent ElementChanged(Me, iEventArgs)
    End If
  End Sub

  ''' <summary>
  ''' Save raises this with True before it starts its server work and with False after it, on every
  ''' path where the element was allowed to change.
  ''' </summary>
  Public Event ServerAccess(ByVal isender As QDbElement, ByVal iEventArgs As QDaServerAccessEventArgs)

  Protected Overridable Sub OnServerAccess(ByVal iEventArgs As QDaServerAccessEventArgs)
    RaiseEvent ServerAccess(Me, iEventArgs)
  End Sub

  Public Event Reloaded(ByVal isender As QDbElement, ByVal iEventArgs As QDaEventArgs)

  ''' <summary>
  ''' Reload raises this with empty args after it has fetched the element again from the server.
  ''' </summary>
  Public Overridable Sub OnReloaded(ByVal iEventArgs As QDaEventArgs)

    RaiseEvent Reloaded(Me, iEventArgs)
  End Sub

#End Region


#Region "ElementNumber properties"

  ''' <summary>
  ''' The highest element number handed out so far, shared by every element. FromTables sets it to
  ''' 0, and each directory row with a constant hint then raises it to that hint, so numbers
  ''' assigned later continue above the loaded ones.
  ''' </summary>
  Private Shared sElementNumber As Integer

  ''' <summary>
  ''' Overridable so that a subclass can keep its own counter. FromTables and FromTable(EltDir)
  ''' bypass this property and write the shared field directly.
  ''' </summary>
  Protected Overridable Property psElementNumber() As Integer
    Get
      Return sElementNumber
    End Get
    Set(ByVal value As Integer)
      sElementNumber = value
    End Set
  End Property


  ''' <summary>
  ''' Starts numbering from 1 again for the next GetElementNumber call on an element that has no
  ''' number yet.
  ''' </summary>
  Public Shared Sub ResetElementNumber()
    sElementNumber = 0
  End Sub

  ''' <summary>
  ''' 0 means no number has been assigned yet. FromTable(EltDir) loads it from a constant
  ''' DEFAULTHINT.
  ''' </summary>
  Protected mElementNumber As Integer

  ''' <summary>
  ''' Lazily takes the next counter value and keeps it, so repeated calls return the same text.
  ''' Example: with the counter at 7, a fresh element gets 8 and returns "8" from then on; a call
  ''' with iForceNew then moves it to 9. ToTable(EltDir) writes this value as the element's hint.
  ''' </summary>
  Public Function GetElementNumber(Optional ByVal iForceNew As Boolean = False) As String

    If mElementNumber = 0 OrElse iForceNew Then
      Me.psElementNumber += 1
      mElementNumber = Me.psElementNumber
    End If

    Return mElementNumber.ToString

  End Function

#End Region

#Region "IQDNamedObject Members"

  ''' <summary>
  ''' Declared WithEvents so that NameChangedHandler hears each name change.
  ''' </summary>
  Protected WithEvents pName As QDpName

  ''' <summary>
  ''' The elements this one uses. WithEvents lets RedisplayNecessaryHandler turn list changes into
  ''' change notifications. Init creates the list, and UsingAdd and UsingRemove keep it in step with
  ''' each child's WhereUsed list.
  ''' </summary>
  Private WithEvents mUsing As QDcUsingList

  ''' <summary>
  ''' This element's own change flag. The Changed property ORs it with pending messages and with the
  ''' state of the children, so clearing it alone does not make Changed false.
  ''' </summary>
  Private gChanged As Boolean

  Private Property mChanged() As Boolean
    Get
      Return gChanged
    End Get
    Set(ByVal value As Boolean)
      gChanged = value
    End Set
  End Property

  ''' <summary>
  ''' WithEvents so that TextChangedHandler can raise a text change and refresh variable usings.
  ''' </summary>
  Protected WithEvents pText As QDpTextStructureMember

  ''' <summary>
  ''' Property objects created in the constructor and bound to Me. FromTable(EltProp) fills them
  ''' from the property row and ToTable(EltProp) writes them back, column for column.
  ''' </summary>
  Protected WithEvents mScalingFactor As QDpScalingFactor
  Protected mDecimalPlaces As QDpDecimalPlaces
  Protected mHighlight As QDpHighlight
  Protected mSignInversion As QDpSignInversion
  Protected mFormulaCollision As QDpFormulaCollision

  ''' <summary>
  ''' Each conversion-type property is built over its target property (see the constructor).
  ''' ToTable(EltProp) writes a target only when its conversion type is set.
  ''' </summary>
  Protected mConversionTypeCurrency As QDpTranslationTypeCurrency
  Protected mTargetCurrency As QDpNamedObject
  Protected mConversionTypeUnit As QDpTranslationTypeUnit
  Protected mTargetUnit As QDpNamedObject

  Protected mAggregationException As QDpAggregationException
  Protected mAggregationReference As QDpAggregationReference

  ''' <summary>
  ''' LocalAggregationOnItems is constructed over the Cumulated and WithSubResults properties, so
  ''' those two must exist before it is created.
  ''' </summary>
  Protected mLocalAggregationOnResult As QDpLocalAggregationOnResult
  Protected mLocalAggregationOnItems As QDpLocalAggregationOnItems
  Protected mLocalAggregationCumulated As QDpLocalAggregationCumulated
  Protected mLocalAggregationWithSubResults As QDpLocalAggregationWithSubResults
  Protected mLocalAggregationAxis As QDpLocalAggregationAxis

  Protected mAggregationCallLate As QDpAggregationCallLate

  ''' <summary>
  ''' WithEvents so that InputModeChangedHandler can create or remove inverse formulas in the
  ''' elements that use this one.
  ''' </summary>
  Protected WithEvents pInputMode As QDpInputMode

  ''' <summary>
  ''' Refreshed from Uid on every read of _UID, so it never holds an outdated value when displayed.
  ''' </summary>
  Protected mUID As QDpString

  Protected mDrillState As QDpDrillstate

  Protected mDisaggregation As QDpDisaggregation
  Protected mDisaggregationNO2 As QDpDisaggregationNO2
  Protected mDisaggregationFunction As QDpDisaggregationFunction
  Protected mDisaggregationReference As QDpStructureMember

  Protected mAggregationReference2 As QDpAggregationReference
  Protected mAggregationReference3 As QDpAggregationReference
  Protected mAggregationReference4 As QDpAggregationReference
  Protected mAggregationReference5 As QDpAggregationReference

  Protected mAggregationExclude As QDpBoolean

  ''' <summary>
  ''' Set by FromTable(EltDir) when the row carries neither a default-text marker nor a long text.
  ''' The FromTables finalize pass then resets Text to its default value.
  ''' </summary>
  Private mClearDefaultFlag As Boolean = False

  ''' <summary>
  ''' True between BeginInit and EndInit. While it is set, UsingRefresh does nothing and
  ''' OnElementChanged does not raise ElementChanged.
  ''' </summary>
  Dim mInitializing As Boolean

#Region "Properties"

#Region "Property Text"

  Protected mAssociatedInfoProviders As QDcInfoProvider

  ''' <summary>
  ''' Loaded from the FOLDER column of the provider row and written back to it by ToTable(CompIC).
  ''' </summary>
  Private mInfoProviderFolder As String

  ''' <summary>
  ''' When true, UsingRefreshGet parses the resolved text for variables of type "3" and treats them
  ''' as wanted usings, so they are added to or removed from Using as the text changes.
  ''' </summary>
  Protected pParseTextForVariables As Boolean = False

  ''' <summary>
  ''' Set when the directory row's DELETED column holds "E".
  ''' </summary>
  Protected pIsExtended As Boolean

#End Region

#Region "Property ScalingFactor"

  Public Overridable ReadOnly Property ScalingFactor() As QDpScalingFactor
    Get
      Return mScalingFactor
    End Get
  End Property


  ''' <summary>
  ''' The ...Default members are constants here. Each is overridable, or at least public, so that a
  ''' subclass or a caller can compare a property with the value it has when nothing was set.
  ''' </summary>
  Public Overridable ReadOnly Property ScalingFactorDefault() As String
    Get
      Return "0"
    End Get
  End Property

  Public Overridable ReadOnly Property DecimalPlaces() As QDpDecimalPlaces
    Get
      Return mDecimalPlaces
    End Get
  End Property

  Public Overridable ReadOnly Property DecimalPlacesDefault() As String
    Get
      Return "0"
    End Get
  End Property

#End Region

#Region "Property Highlight"

  Public Overridable ReadOnly Property Highlight() As QDpHighlight
    Get
      Return mHighlight
    End Get
  End Property


  Public Overridable ReadOnly Property HighlightDefault() As Boolean
    Get
      Return False
    End Get
  End Property

#End Region

#Region "Property SignInversion"

  Public Overridable ReadOnly Property SignInversion() As QDpSignInversion
    Get
      Return mSignInversion
    End Get
  End Property

  Public Overridable ReadOnly Property SignInversionDefault() As Boolean
    Get
      Return False
    End Get
  End Property

#End Region

#Region "Property FormulaCollision"

  Public Overridable ReadOnly Property FormulaCollision() As QDpFormulaCollision
    Get
      Return mFormulaCollision
    End Get
  End Property

#End Region


#Region "Property Hidden"
  Protected mHidden As QDpHidden
  Public Overridable ReadOnly Property Hidden() As QDpHidden
    Get
      Return mHidden
    End Get
  End Property

  Public Overridable ReadOnly Property HiddenDefault() As String
    Get
      Return String.Empty
    End Get
  End Property
#End Region

#Region "Property ConversionTypeCurrency"

  Public Overridable ReadOnly Property ConversionTypeCurrency() As QDpTranslationTypeCurrency
    Get
      Return mConversionTypeCurrency
    End Get
  End Property

#End Region

#Region "Property TargetCurrency"

  Public Overridable ReadOnly Property TargetCurrency() As QDpNamedObject
    Get
      Return mTargetCurrency
    End Get
  End Property

#End Region

#Region "Property ConversionTypeUnit"

  Public Overridable ReadOnly Property ConversionTypeUnit() As QDpTranslationTypeUnit
    Get
      Return mConversionTypeUnit
    End Get
  End Property

#End Region

#Region "Property TargetUnit"

  Public Overridable ReadOnly Property TargetUnit() As QDpNamedObject
    Get
      Return mTargetUnit
    End Get
  End Property

#End Region

#Region "Property Aggregation"

  Public Overridable ReadOnly Property AggregationException() As QDpAggregationException
    Get
      Return mAggregationException
    End Get
  End Property

  Public Overridable ReadOnly Property AggregationReference() As QDpAggregationReference
    Get
      Return mAggregationReference
    End Get
  End Property

#End Region

#Region "Alternative Aggregations"
  Public Overridable ReadOnly Property AggregationReference2() As QDpAggregationReference
    Get
      Return mAggregationReference2
    End Get
  End Property

  Public Overridable ReadOnly Property AggregationReference3() As QDpAggregationReference
    Get
      Return mAggregationReference3
    End Get
  End Property

  Public Overridable ReadOnly Property AggregationReference4() As QDpAggregationReference
    Get
      Return mAggregationReference4
    End Get
  End Property

  Public Overridable ReadOnly Property AggregationReference5() As QDpAggregationReference
    Get
      Return mAggregationReference5
    End Get
  End Property

  Public Overridable ReadOnly Property AggregationExclude() As QDpBoolean
    Get
      Return mAggregationExclude
    End Get
  End Property
#End Region

#Region "Call Late property"

  Public Overridable ReadOnly Property AggregationCallLate() As QDpAggregationCallLate
    Get
      Return mAggregationCallLate
    End Get
  End Property


  ''' <summary>
  ''' Unlike the other boolean defaults, this one is True.
  ''' </summary>
  Public Overridable ReadOnly Property AggregationCallLateDefault() As Boolean
    Get
      Return True
    End Get
  End Property
#End Region

#End Region

#Region "LocalAggregation"
  Public ReadOnly Property InputMode() As QDpInputMode
    Get
      Return pInputMode
    End Get
  End Property

  Public Overridable ReadOnly Property LocalAggregationOnResult() As QDpLocalAggregationOnResult
    Get
      Return mLocalAggregationOnResult
    End Get
  End Property


  Public Overridable ReadOnly Property LocalAggregationOnItems() As QDpLocalAggregationOnItems
    Get
      Return mLocalAggregationOnItems
    End Get
  End Property

  Public Overridable ReadOnly Property LocalAggregationCumulated() As QDpLocalAggregationCumulated
    Get
      Return mLocalAggregationCumulated
    End Get
  End Property


  Public Overridable ReadOnly Property LocalAggregationWithSubResults() As QDpLocalAggregationWithSubResults
    Get
      Return mLocalAggregationWithSubResults
    End Get
  End Property


  Public Overridable ReadOnly Property LocalAggregationAxis() As QDpLocalAggregationAxis
    Get
      Return mLocalAggregationAxis
    End Get
  End Property

#End Region


#Region "Property _UID"

  Public ReadOnly Property _UID() As QDpString
    Get
      mUID.Value = Uid
      Return mUID
    End Get
  End Property

#End Region

#Region "Property DrillState"

  Public Overridable ReadOnly Property DrillState() As QDpDrillstate
    Get
      Return mDrillState
    End Get
  End Property

#End Region

  Public Overridable ReadOnly Property Disaggregation() As QDpDisaggregation
    Get
      Return mDisaggregation
    End Get
  End Property

  Public Overridable ReadOnly Property DisaggregationNO2() As QDpDisaggregationNO2
    Get
      Return mDisaggregationNO2
    End Get
  End Property

  Public Overridable ReadOnly Property DisaggregationFunction() As QDpDisaggregationFunction
    Get
      Return mDisaggregationFunction
    End Get
  End Property

  Public Overridable ReadOnly Property DisaggregationReference() As QDpStructureMember
    Get
      Return mDisaggregationReference
    End Get
  End Property


#End Region

#Region "PriorityProperties"

  ''' <summary>
  ''' Maps a priority enum value to the property object it governs. Example: TargetCur returns
  ''' TargetCurrency. A value with no case here is cast numerically to QDePrioProperties2 and
  ''' handled by the second overload, which returns Nothing for anything it does not know either, so
  ''' properties such as TargetUnit or Hidden are not reachable this way.
  ''' </summary>
  Default Public Overridable Overloads ReadOnly Property PrioProperty(ByVal iIndex As QDePrioProperties) As QDpPropertyBase
    Get

      Select Case iIndex

        Case QDePrioProperties.NumberScale

          Return ScalingFactor

        Case QDePrioProperties.DecimalPlaces

          Return DecimalPlaces

        Case QDePrioProperties.TargetCur

          Return TargetCurrency

        Case QDePrioProperties.CurConvType

          Return ConversionTypeCurrency

        Case QDePrioProperties.SignInversion

          Return SignInversion

        Case QDePrioProperties.Highlight

          Return Highlight

        Case QDePrioProperties.FmlCollsn

          Return FormulaCollision


        Case QDePrioProperties.Plevel

          Return LocalAggregationOnItems

        Case QDePrioProperties.Cumulated

          Return LocalAggregationCumulated

        Case QDePrioProperties.LocalAggregation

          Return LocalAggregationOnResult

        Case Else

          ' The cast keeps the number, so a QDePrioProperties2 member whose value equals one of
          ' the cases above is answered by the first overload and never reaches the second.
          Return PrioProperty(CType(iIndex, QDePrioProperties2))

      End Select

    End Get
  End Property

  Default Public Overridable Overloads ReadOnly Property PrioProperty(ByVal iIndex As QDePrioProperties2) As QDpPropertyBase
    Get

      Select Case iIndex

        Case QDePrioProperties2.Inputable

          Return InputMode

        Case QDePrioProperties2.UnitConvType

          Return ConversionTypeUnit

        Case QDePrioProperties2.Disaggregation

          Return Disaggregation

        Case Else

          Return Nothing

      End Select

    End Get
  End Property


#End Region

#Region "Property IsEditable"

  ''' <summary>
  ''' AccessAllowed caps any level above Display to Display when a subclass returns False here.
  ''' </summary>
  Public Overridable ReadOnly Property IsEditable() As Boolean
    Get
      Return True
    End Get
  End Property

#End Region

#Region "Property IsInconsistent"

  ''' <summary>
  ''' Bit masks of server tables. Each FromTable overload ORs in the bit of its table, and
  ''' CreateElements sets the loaded mask to 0 before a load. The constructors set the required
  ''' mask.
  ''' </summary>
  Protected pLoadedTables As QueryTableName
  Protected pRequiredTables As QueryTableName

  ''' <summary>
  ''' True while some bit of the required mask has not been loaded. Example: with required A|B|C and
  ''' loaded A|B, (A|B) And (A|B|C) gives A|B, which differs from required, so the element is
  ''' inconsistent. An override of a FromTable overload that skips MyBase leaves its bit out.
  ''' </summary>
  Public Overridable ReadOnly Property IsInconsistent() As Boolean
    Get
      Return (pLoadedTables And pRequiredTables) <> pRequiredTables
    End Get
  End Property

#End Region

#Region "Property IsChangeGranted"

  ''' <summary>
  ''' QDeAccess serves both as an ordered level, compared with &gt;=, and as a flag mask (see
  ''' GrantAccess). Here the achieved level must be at least Edit.
  ''' </summary>
  Public Overridable ReadOnly Property IsChangeGranted() As Boolean
    Get
      Return AccessAchieved() >= QDeAccess.Edit
    End Get
  End Property

#End Region

#Region "Property IsDisplayGranted"

  Public Overridable ReadOnly Property IsDisplayGranted() As Boolean
    Get
      Return AccessAchieved() >= QDeAccess.Display
    End Get
  End Property

#End Region


#Region "Property IsDisplayAllowed"

  ''' <summary>
  ''' The first query lazily fills an empty allowed mask through GrantAccess. Non-reusable elements
  ''' are always allowed. Reusable ones need the Display bit of the mask, which pAccessAllowed may
  ''' already have capped.
  ''' </summary>
  Public Overridable ReadOnly Property IsDisplayAllowed() As Boolean
    Get
      If pAccessAllowed = QDeAccess.Nil Then
        GrantAccess(QDeAccess.Display)
      End If
      Return Not Reusable OrElse
        (pAccessAllowed And QDeAccess.Display) = QDeAccess.Display
    End Get
  End Property

#End Region

#Region "Property IsUseAllowed"

  ''' <summary>
  ''' Each level requires the one below it. For a reusable element, Use needs Display plus the Use
  ''' bit, Change needs Use plus the Edit bit, and Delete needs Change plus the Delete bit. Example:
  ''' a mask of Display|Use makes IsUseAllowed true but IsChangeAllowed and IsDeleteAllowed false.
  ''' </summary>
  Public Overridable ReadOnly Property IsUseAllowed() As Boolean
    Get
      If pAccessAllowed = QDeAccess.Nil Then
        GrantAccess(QDeAccess.Use)
      End If
      Return Not Reusable OrElse
        (IsDisplayAllowed AndAlso
         (pAccessAllowed And QDeAccess.Use) = QDeAccess.Use)
    End Get
  End Property

#End Region

#Region "Property IsChangeAllowed"

  Public Overridable ReadOnly Property IsChangeAllowed() As Boolean
    Get
      If pAccessAllowed = QDeAccess.Nil Then
        GrantAccess(QDeAccess.Edit)
      End If
      Return Not Reusable OrElse
             (IsUseAllowed AndAlso
              ((pAccessAllowed) And QDeAccess.Edit) = QDeAccess.Edit)
    End Get
  End Property

#End Region

#Region "Property IsDeleteAllowed"

  Public Overridable ReadOnly Property IsDeleteAllowed() As Boolean
    Get
      If pAccessAllowed = QDeAccess.Nil Then
        GrantAccess(QDeAccess.Delete)
      End If
      Return Not Reusable OrElse
             (IsChangeAllowed AndAlso
              ((pAccessAllowed) And QDeAccess.Delete) = QDeAccess.Delete)
    End Get
  End Property

#End Region

#Region "Property IsEnqueued"

  ''' <summary>
  ''' Non-reusable elements count as locked, so RequestAccessLevel never calls Enqueue for them.
  ''' </summary>
  Public ReadOnly Property IsEnqueued() As Boolean
    Get
      Return pIsEnqueued OrElse Not Reusable
    End Get
  End Property

#End Region

#Region "Property Initializing"

  Public Overridable ReadOnly Property Initializing() As Boolean
    Get
      Return mInitializing
    End Get
  End Property

#End Region

#Region "Property IsKeyfigure"

  Public Overridable ReadOnly Property IsKeyfigure() As Boolean
    Get
      Return False
    End Get
  End Property

#End Region

#Region "Property IsInitial"

  ''' <summary>
  ''' True when the element uses nothing. The Save and SaveAs command rules and ReleaseAccessLevel
  ''' depend on it.
  ''' </summary>
  Public Overridable ReadOnly Property IsInitial() As Boolean
    Get
      Return [Using].Count = 0
    End Get
  End Property

#End Region

#Region "Property IsNew"

  ''' <summary>
  ''' New elements still carry the virtual uid given by Init. SavePostProcess replaces it with the
  ''' server's uid, after which the element is no longer new.
  ''' </summary>
  Public Overridable ReadOnly Property IsNew() As Boolean
    Get
      Return QDgGlobal.IsVirtualUid(Uid)
    End Get
  End Property

#End Region

#Region "Property Changed (and repair support)"

  ''' <summary>
  ''' Returns the first direct child whose Changed is true. Changed itself asks this method again,
  ''' so a change anywhere below marks every ancestor as changed.
  ''' </summary>
  Protected Overridable Function ChangedChildGet() As QDbElement
    Dim lChild As QDbElement
    Dim cChanged As QDbElement

    cChanged = Nothing

    For Each lChild In [Using]
      If lChild.Changed Then
        cChanged = lChild
        Exit For
      End If
    Next

    Return cChanged
  End Function

  ''' <summary>
  ''' Clears each child through its Changed setter, which in turn clears that child's children. When
  ''' iResetRepair is set, each child's repair state is reset as well.
  ''' </summary>
  Protected Overridable Sub ChangedClear(ByVal iResetRepair As Boolean)

    Dim lChild As QDbElement

    For Each lChild In [Using]
      lChild.Changed(iResetRepair) = False
      If iResetRepair Then
        lChild.RepairReset()
      End If
    Next

  End Sub


  ''' <summary>
  ''' Reads true for an own change, for pending messages or for a changed child. Setting True
  ''' refreshes variable usings while events are allowed; setting False clears the whole subtree.
  ''' Messages are not cleared, so Changed can still read true after being set to False.
  ''' </summary>
  Public Overridable Property Changed(Optional ByVal iResetRepair As Boolean = False) As Boolean
    Get
      Return mChanged OrElse HasMessages OrElse (ChangedChildGet() IsNot Nothing)
    End Get
    Set(ByVal Value As Boolean)

      ' A Static local in an instance member exists once per instance. It makes a nested set on
      ' the same element, for example one caused by UsingRefresh or ChangedClear, be ignored while
      ' the outer set is running.
      Static sRecursion As Boolean
      If Not sRecursion Then
        sRecursion = True

        mChanged = Value

        If Value Then
          If RaiseUsingEvents Then
            UsingRefresh()
          End If

        Else
          Me.ChangedClear(iResetRepair)

        End If

        sRecursion = False
      End If
    End Set
  End Property

#End Region

#Region "Property Uid"

  ''' <summary>
  ''' Stored as the base class Key, so the global Elements registry and Uid always agree.
  ''' </summary>
  Public Property Uid() As String
    Get
      Return Me.Key
    End Get
    Set(ByVal Value As String)
      Key = Value
    End Set
  End Property

#End Region


#Region "Property IsPrivate"

  Public Overridable ReadOnly Property IsPrivate() As Boolean
    Get
      Return False
    End Get
  End Property

#End Region

#Region "Property ElementType"

  Protected pElementType As QDeElementType

  Public Overridable ReadOnly Property ElementType() As QDeElementType
    Get
      Return pElementType
    End Get
  End Property

#End Region

#Region "Property ElementSubType"

  Protected pElementSubType As QDeElementType

  Public Overridable ReadOnly Property ElementSubType() As QDeElementType
    Get
      Return pElementSubType
    End Get
  End Property

#End Region

#Region "Property Using"

  Public ReadOnly Property [Using]() As QDcUsingList
    Get
      Return mUsing
    End Get
  End Property

#End Region

#Region "Property WhereUsed"

  Public ReadOnly Property WhereUsed() As QDcUsingList
    Get
      Return mWhereUsed
    End Get
  End Property

#End Region

#Region "Property Reusable"

  Private mReusable As Boolean

  ''' <summary>
  ''' A request for True silently becomes False unless ReusableAllowed holds, and it is False in
  ''' this class. Save sets this to True before saving and restores the old value when saving fails.
  ''' </summary>
  Public Overridable Property Reusable() As Boolean
    Get
      Return mReusable
    End Get
    Set(ByVal Value As Boolean)
      If Value AndAlso Not ReusableAllowed Then
        Value = False
      End If
      mReusable = Value
    End Set
  End Property

  Protected Overridable ReadOnly Property ReusableAllowed() As Boolean
    Get
      Return False
    End Get
  End Property


#End Region

  ''' <summary>
  ''' Set on a used element by FromTable(EltXRef) from the row's LAYTP column and written back by
  ''' ToTable(source, line). Since it is one value per element, a target referenced by several rows
  ''' keeps the last row's area.
  ''' </summary>
  Private mAreaType As QDeAreaType

  Public Overridable Property AreaType() As QDeAreaType
    Get
      Return mAreaType
    End Get
    Set(ByVal Value As QDeAreaType)
      mAreaType = Value
    End Set
  End Property

#Region "Property Name"

  Public Overridable ReadOnly Property Name() As QDpName
    Get
      Return pName
    End Get
  End Property

  Private mMapName As QDpName

  ''' <summary>
  ''' Reusable elements return Name here. Because FromTable(EltDir) sets Reusable before it assigns
  ''' MapName, the MAPNAME column lands in Name for reusable elements, and the later CompDir pass
  ''' then overwrites Name with COMPID.
  ''' </summary>
  Public ReadOnly Property MapName() As QDpName
    Get
      If Reusable Then
        Return Name
      Else
        Return mMapName
      End If
    End Get
  End Property
#End Region

#Region "Property CorrectionRequest"

  Private mCorrectionRequest As String

  Public Property CorrectionRequest() As String
    Get
      Return mCorrectionRequest
    End Get
    Set(ByVal value As String)
      mCorrectionRequest = value
    End Set
  End Property

#End Region

  ''' <summary>
  ''' Version and timestamp come from the component row. ToTable(CompDir) sends the timestamp back,
  ''' and Reload passes it to the server timestamp check.
  ''' </summary>
  Private mVersion As Integer
  Private mTimeStamp As String

  Public Overridable ReadOnly Property VersionLoaded() As Integer
    Get
      Return mVersion
    End Get
  End Property

#Region "Property VersionToSave"

  ''' <summary>
  ''' Starts at 11. An element with a switch value is raised to at least 120: Math.Max(11, 120)
  ''' gives 120. ToTable(CompDir) writes the result as the saved version.
  ''' </summary>
  Public Overridable ReadOnly Property VersionToSave() As Integer
    Get
      Dim lVersion As Integer = 11

      If lVersion = 0 Then
        lVersion = 15
      End If

      If WithSwitch Then
        lVersion = Math.Max(lVersion, 120)
      End If

      Return lVersion
    End Get
  End Property

#End Region

  ''' <summary>
  ''' When a loaded version is above this value, FromTable(CompDir) restricts access to Display and
  ''' CommandAllowed disables SaveAsElement for reusable elements.
  ''' </summary>
  Public Overridable ReadOnly Property VersionMax() As Integer
    Get
      Return 131
    End Get
  End Property


  Private mCreated As QDsChangeData

  Public Property Created() As QDsChangeData
    Get
      Return mCreated
    End Get
    Set(ByVal Value As QDsChangeData)
      mCreated = Value
    End Set
  End Property

  Private mLastChanged As QDsChangeData

  Public Property LastChanged() As QDsChangeData
    Get
      Return mLastChanged
    End Get
    Set(ByVal Value As QDsChangeData)
      mLastChanged = Value
    End Set
  End Property


#Region "Methods"

#Region "Method ParentComponent"

  Private mParentComponentRecursion As Boolean
  Protected mWhereUsed As QDcUsingList

  ''' <summary>
  ''' Finds the nearest reusable ancestor. Where-used entries are taken in order: a reusable one is
  ''' returned at once, while a non-reusable one is searched upward before the next entry is looked
  ''' at. The recursion flag makes a cycle that returns to this element yield Nothing for that
  ''' branch. AccessAllowed and AccessAchieved use the result through ModelParent.
  ''' </summary>
  Public Overridable Function ParentComponent() As QDbElement
    Dim lParent As QDbElement = Nothing

    'a component is defined as an instance of an reusable(!) element
    'so we walk up the using tree and first check all reusable Items
    'before dereferencing non-reusable items
    If Not mParentComponentRecursion Then
      mParentComponentRecursion = True
      For Each lWhereUsed As QDbElement In WhereUsed
        If lWhereUsed.Reusable Then 'reusable? found it -> Stop!
          lParent = lWhereUsed
        Else
          lParent = lWhereUsed.ParentComponent
        End If

        If lParent IsNot Nothing Then
          Exit For
        End If

      Next
      mParentComponentRecursion = False
    End If

    Return lParent
  End Function

#End Region

#Region "Parent InfoProvider"

  Private mInfoProvider As QDbInfoProvider

  ''' <summary>
  ''' Copies the info provider of the parent component into the cache. Without such a parent it
  ''' returns whatever is cached, which may be Nothing.
  ''' </summary>
  Private Function ParentInfoProvider() As QDbInfoProvider

    Dim lParent As QDbElement

    lParent = ParentComponent()

    If lParent IsNot Nothing AndAlso lParent IsNot Me Then
      mInfoProvider = lParent.InfoProvider
    End If

    Return mInfoProvider

  End Function

  ''' <summary>
  ''' The getter searches lazily and caches a result that is not Nothing. While none is found, each
  ''' read searches again.
  ''' </summary>
  Public Property InfoProvider() As QDbInfoProvider
    Get
      If mInfoProvider Is Nothing Then
        mInfoProvider = Me.ParentInfoProvider
      End If
      Return mInfoProvider
    End Get
    Set(ByVal value As QDbInfoProvider)
      mInfoProvider = value
    End Set
  End Property

  Public Property InfoProviderFolder() As String
    Get
      Return mInfoProviderFolder
    End Get
    Set(ByVal value As String)
      mInfoProviderFolder = value
    End Set
  End Property

  Public ReadOnly Property AssociatedInfoProviders() As QDcInfoProvider
    Get
      Return mAssociatedInfoProviders
    End Get
  End Property

#End Region

#Region "Initialization (and Locking)"

  ''' <summary>
  ''' Shared by both constructors and Clone. It assigns a fresh virtual uid when none is given,
  ''' creates empty Using and WhereUsed lists, and registers the element in the global registry.
  ''' Name must already exist because its value is reset here.
  ''' </summary>
  Private Sub Init(Optional ByVal iUid As String = "")

    Dim lUid As String

    lUid = iUid

    If lUid = "" Then
      lUid = QDgGlobal.NewVirtualUid()
    End If

    pKey = lUid

    mUsing = New QDcUsingList(Me, False, "Using")
    mWhereUsed = New QDcUsingList(Me, True, "WhereUsed")

    Name.Value = ""

    QDgGlobal.Elements.Add(Me, False)
  End Sub

#End Region

#Region "Constructor "

  ''' <summary>
  ''' The property objects must be created before Init, which writes Name.Value. Several
  ''' constructors also take a property made earlier (each conversion type takes its target, OnItems
  ''' takes Cumulated and WithSubResults, AggregationException takes AggregationReference), so this
  ''' order must be kept. The other constructor repeats this list, and the two must be changed
  ''' together.
  ''' </summary>
  Public Sub New()
    MyBase.New()

    ' The mask of tables a full load must provide. IsInconsistent compares pLoadedTables against
    ' it.
    pRequiredTables = CType(131071, QueryTableName)

    pName = New QDpName(Me)

    mMapName = New QDpName(Me, "MapName")
    mAssociatedInfoProviders = New QDcInfoProvider("QDbElement-AssociatedInfoProviders")
    pText = New QDpTextStructureMember(Me, "Text")

    mScalingFactor = New QDpScalingFactor(Me)
    mDecimalPlaces = New QDpDecimalPlaces(Me)

    mHighlight = New QDpHighlight(Me, "Highlight")
    mSignInversion = New QDpSignInversion(Me, "SignInversion")

    mFormulaCollision = New QDpFormulaCollision(Me)
    mHidden = New QDpHidden(Me)

    mTargetCurrency = New QDpNamedObject(Me, "TargetCurrency")
    mConversionTypeCurrency = New QDpTranslationTypeCurrency(Me, mTargetCurrency)

    mTargetUnit = New QDpNamedObject(Me, "TargetUnit")
    mConversionTypeUnit = New QDpTranslationTypeUnit(Me, mTargetUnit)

    mLocalAggregationOnResult = New QDpLocalAggregationOnResult(Me)
    mLocalAggregationCumulated = New QDpLocalAggregationCumulated(Me, "LocalAggregationCumulated")
    mLocalAggregationWithSubResults = New QDpLocalAggregationWithSubResults(Me, "LocalAggregationWithSubResults")
    mLocalAggregationOnItems = New QDpLocalAggregationOnItems(Me, mLocalAggregationCumulated, mLocalAggregationWithSubResults)

    mLocalAggregationAxis = New QDpLocalAggregationAxis(Me)

    mAggregationReference = New QDpAggregationReference(Me)
    mAggregationReference2 = New QDpAggregationReference(Me, "AggregationReference2")
    mAggregationReference3 = New QDpAggregationReference(Me, "AggregationReference3")
    mAggregationReference4 = New QDpAggregationReference(Me, "AggregationReference4")
    mAggregationReference5 = New QDpAggregationReference(Me, "AggregationReference5")
    mAggregationExclude = New QDpBoolean(Me, "AggregationExclude")

    mAggregationException = New QDpAggregationException(Me, mAggregationReference)

    mAggregationCallLate = New QDpAggregationCallLate(Me)

    pInputMode = New QDpInputMode(Me)

    mUID = New QDpString(Me, "_UID")

    mDrillState = New QDpDrillstate(Me)
    mDisaggregation = New QDpDisaggregation(Me)
    mDisaggregationNO2 = New QDpDisaggregationNO2(Me)
    mDisaggregationFunction = New QDpDisaggregationFunction(Me)
    mDisaggregationReference = New QDpStructureMember(Me, "DisaggregationReference")
    mSwitch = New QDpString(Me, "Switch")

    Init()

  End Sub

  ''' <summary>
  ''' Same setup as the parameterless constructor, but Init uses the given uid; an empty string
  ''' still gets a virtual uid.
  ''' </summary>
  Public Sub New(ByVal iUid As String)
    MyBase.New()

    pRequiredTables = CType(131071, QueryTableName)

    pName = New QDpName(Me)

    mMapName = New QDpName(Me, "MapName")
    mAssociatedInfoProviders = New QDcInfoProvider("QDbElement-AssociatedInfoProviders")
    pText = New QDpTextStructureMember(Me, "Text")

    mScalingFactor = New QDpScalingFactor(Me)
    mDecimalPlaces = New QDpDecimalPlaces(Me)

    mHighlight = New QDpHighlight(Me, "Highlight")
    mSignInversion = New QDpSignInversion(Me, "SignInversion")

    mFormulaCollision = New QDpFormulaCollision(Me)
    mHidden = New QDpHidden(Me)

    mTargetCurrency = New QDpNamedObject(Me, "TargetCurrency")
    mConversionTypeCurrency = New QDpTranslationTypeCurrency(Me, mTargetCurrency)

    mTargetUnit = New QDpNamedObject(Me, "TargetUnit")
    mConversionTypeUnit = New QDpTranslationTypeUnit(Me, mTargetUnit)

    mLocalAggregationOnResult = New QDpLocalAggregationOnResult(Me)
    mLocalAggregationCumulated = New QDpLocalAggregationCumulated(Me, "LocalAggregationCumulated")
    mLocalAggregationWithSubResults = New QDpLocalAggregationWithSubResults(Me, "LocalAggregationWithSubResults")
    mLocalAggregationOnItems = New QDpLocalAggregationOnItems(Me, mLocalAggregationCumulated, mLocalAggregationWithSubResults)

    mLocalAggregationAxis = New QDpLocalAggregationAxis(Me)


    mAggregationReference = New QDpAggregationReference(Me)
    mAggregationReference2 = New QDpAggregationReference(Me, "AggregationReference2")
    mAggregationReference3 = New QDpAggregationReference(Me, "AggregationReference3")
    mAggregationReference4 = New QDpAggregationReference(Me, "AggregationReference4")
    mAggregationReference5 = New QDpAggregationReference(Me, "AggregationReference5")
    mAggregationExclude = New QDpBoolean(Me, "AggregationExclude")
    mAggregationException = New QDpAggregationException(Me, mAggregationReference)

    mAggregationCallLate = New QDpAggregationCallLate(Me)

    pInputMode = New QDpInputMode(Me)

    mUID = New QDpString(Me, "_UID")

    mDrillState = New QDpDrillstate(Me)
    mDisaggregation = New QDpDisaggregation(Me)
    mDisaggregationNO2 = New QDpDisaggregationNO2(Me)
    mDisaggregationFunction = New QDpDisaggregationFunction(Me)
    mDisaggregationReference = New QDpStructureMember(Me, "DisaggregationReference")
    mSwitch = New QDpString(Me, "Switch")

    Init(iUid)

  End Sub

#End Region

#Region "To be object from RSZ_WorkSpace tables"

#Region "Create by RZX Tables "

  ''' <summary>
  ''' Picks the factory by the row's DEFTP. Query and Attribute take the uid and iWithInit; Formula
  ''' and Selection take the whole row and tables; the others take only the uid. FlatMode and
  ''' unknown types produce Nothing, which is logged and returned. Otherwise the disposal flags are
  ''' cleared and Uid is set from the row, whatever the factory returned.
  ''' </summary>
  Private Shared Function Create(ByVal isEltDir As RSZ_X_ELTDIR, ByVal iTables As Hashtable, ByVal iWithInit As Boolean) As QDbElement
    Dim lElement As QDbElement = Nothing

    Select Case ToElementType(isEltDir.DEFTP)

      Case QDeElementType.Query

        lElement = QDbQuery.Create(isEltDir.ELTUID, iWithInit)

      Case QDeElementType.Attribute

        lElement = QDbAttribute.Create(isEltDir.ELTUID, iWithInit)

      Case QDeElementType.CalculatedKeyfigure

        lElement = QDbCalculatedKeyfigure.Create(isEltDir.ELTUID)

      Case QDeElementType.Cell

        lElement = QDbCellReference.Create(isEltDir.ELTUID)

      Case QDeElementType.Formula

        lElement = QDbFormula.Create(isEltDir, iTables, iWithInit)

      Case QDeElementType.Selection

        lElement = QDbSelection.Create(isEltDir, iTables, iWithInit)

      Case QDeElementType.Structure

        lElement = QDbStructure.Create(isEltDir.ELTUID)

      Case QDeElementType.Variable

        lElement = QDbVariable.Create(isEltDir.ELTUID)

      Case QDeElementType.Filter

        lElement = QDbFilter.Create(isEltDir.ELTUID)

      Case QDeElementType.Sheet

        lElement = QDbSheet.Create(isEltDir.ELTUID)

      Case QDeElementType.FlatMode

      Case Else
        Log.Trace.Fail(QDgGlobal.DisplayClassAndMethod & "- Unknown Element-Type: " & ToElementType(isEltDir.DEFTP).ToString, String.Empty)

    End Select

    Log.Trace.Assert(lElement IsNot Nothing, QDgGlobal.DisplayClassAndMethod & "- Element not found")
    If lElement Is Nothing Then Return Nothing

    lElement.pIsDisposing = False
    lElement.pIsDisposed = False

    lElement.Uid = isEltDir.ELTUID

    Return lElement

  End Function

  ''' <summary>
  ''' Adds three lookup tables to iTables under QDeTableName keys. Because Hashtable.Add throws on
  ''' an existing key, this may run only once per table set, and the directory uids and the
  ''' uid+IOBJNM pairs it indexes must be unique.
  ''' </summary>
  Private Shared Sub HashIndexCreate(ByVal iTables As Hashtable)
    Dim lEltDir As RSZ_X_ELTDIRTable
    Dim lEltDirLine As RSZ_X_ELTDIR

    Dim lEltXRef As RSZ_X_ELTXREFTable
    Dim lEltXRefLine As RSZ_X_ELTXREF

    Dim lSelect As RSZ_X_SELECTTable
    Dim lSelectLine As RSZ_X_SELECT

    Dim lHashEltDir As Hashtable
    Dim lHashEltXRef As Hashtable
    Dim lHashSelect As Hashtable
    Dim lHashKey As String

    lHashEltDir = New Hashtable

    'create hashtable for RSZ_X_ELTDIR
    QDgDebug.WriteTime("Creating EltDirHash")
    lEltDir = CType(iTables.Item(CType(QueryTableName.RSZ_X_ELTDIR, QueryTableName)), RSZ_X_ELTDIRTable)

    For Each lEltDirLine In lEltDir
      ' Maps a uid to its directory row, so the cross-reference loop below can find a source's
      ' element type without a scan.
      lHashEltDir.Add(lEltDirLine.ELTUID, lEltDirLine)
    Next


    iTables.Add(CType(QDeTableName.HashedEltDir, QDeTableName), lHashEltDir)
    QDgDebug.WriteTime()

    'create hashtable for RSZ_X_SELECT
    QDgDebug.WriteTime("Creating SelectHash")
    lSelect = CType(iTables.Item(CType(QueryTableName.RSZ_X_SELECT, QueryTableName)), RSZ_X_SELECTTable)
    lHashSelect = New Hashtable

    For Each lSelectLine In lSelect
      ' Only select rows whose SORT parses to 1 (Val turns "0001" into 1) or whose IOBJNM is
      ' "1KYFNM" are indexed, keyed by ELTUID followed by IOBJNM.
      If Val(lSelectLine.SORT) = 1 OrElse
          lSelectLine.IOBJNM = "1KYFNM" Then
        lHashSelect.Add(lSelectLine.ELTUID & lSelectLine.IOBJNM, lSelectLine)
      End If
    Next

    iTables.Add(CType(QDeTableName.HashedSelect, QDeTableName), lHashSelect)

    QDgDebug.WriteTime()

    'create hashtable for RSZ_X_ELTXREF
    QDgDebug.WriteTime("Creating EltXRefHash")

    lEltXRef = CType(iTables.Item(CType(QueryTableName.RSZ_X_ELTXREF, QueryTableName)), RSZ_X_ELTXREFTable)
    lHashEltXRef = New Hashtable

    For Each lEltXRefLine In lEltXRef
      lHashKey = lEltXRefLine.TELTUID
      ' Looks up the source's directory row to learn its type, so every cross-reference source is
      ' expected to have a directory row.
      lEltDirLine = CType(lHashEltDir(lEltXRefLine.SELTUID), RSZ_X_ELTDIR)

      Select Case ToElementType(lEltDirLine.DEFTP)
        Case QDeElementType.Structure
          ' A set of target uids with Nothing as values. Indexer assignment tolerates repeats,
          ' unlike Add. Targets of a structure are stored under their plain uid, and targets of a
          ' formula under uid & "F", so the two can be told apart.
          lHashEltXRef(lHashKey) = Nothing
        Case QDeElementType.Formula
          lHashEltXRef(lHashKey & "F") = Nothing
        Case Else
      End Select

    Next

    iTables.Add(CType(QDeTableName.HashedEltXRef, QDeTableName), lHashEltXRef)
    QDgDebug.WriteTime()

  End Sub

#End Region

#Region "Create"

#Region "CreateElements"

  ''' <summary>
  ''' Creates one element per ELTDIR row (none for a type that Create builds nothing for) and per
  ''' ELTATTR row, then fills them, together with iElements, from all tables. Redisplay stays
  ''' blocked for the whole load. Returns only the newly created elements, not those passed in
  ''' iElements.
  ''' </summary>
  Protected Shared Function CreateElements(ByVal iTables As Hashtable, Optional ByVal iElements As QDcElement = Nothing) As QDcElement

    Dim lCreatedElements As QDcElement
    Dim lList As QDcElement

    Dim lElement As QDbElement
    Dim lEltDir As RSZ_X_ELTDIRTable
    Dim lEltDirLine As RSZ_X_ELTDIR

    Dim lEltAttr As RSZ_X_ELTATTRTable
    Dim lEltAttrLine As RSZ_X_ELTATTR

    ' lCreatedElements collects what is returned to the caller. lList also holds the caller's
    ' iElements, so FromTables can resolve uids against both.
    lCreatedElements = New QDcElement("QDbElement::CreateElements")
    lList = New QDcElement(QDgGlobal.DisplayClassAndMethod() & "- ToTableElements")

    ' Paired with RedisplayUnblock in Finally, so redisplay is unblocked again even when a factory
    ' or FromTables throws.
    QDbViewManager.RedisplayBlock()
    Try

      'create instance of each element in RSZ_X_ELTDIR
      'Instanciate all elements including cells and free formula elements
      'and store it in a collection

      QDgDebug.WriteTime("Instancing all elements")

      'hashtables for RSZ_X_ELTDIR and RSZ_X_ELTXREF
      HashIndexCreate(iTables)

      lEltDir = CType(iTables.Item(CType(QueryTableName.RSZ_X_ELTDIR, QueryTableName)), RSZ_X_ELTDIRTable)
      For Each lEltDirLine In lEltDir
        lElement = Create(lEltDirLine, iTables, True)
        If lElement Is Nothing Then Continue For
        ' Starts with no tables loaded, so IsInconsistent afterwards reflects only the tables this
        ' load delivered.
        lElement.pLoadedTables = CType(0, QueryTableName)

        lElement.RepairReset()  'assign empty repairbag, so that GUID is saved

        lCreatedElements.Add(lElement)

      Next


      'Instanciate all attributes and store it in a collection
      lEltAttr = CType(iTables.Item(CType(QueryTableName.RSZ_X_ELTATTR, QueryTableName)), RSZ_X_ELTATTRTable)

      For Each lEltAttrLine In lEltAttr
        ' Writes the new virtual uid back into the row, so the EltAttr pass in FromTables, which
        ' looks elements up by ATTRUID, finds this same instance.
        If lEltAttrLine.ATTRUID = String.Empty Then
          lEltAttrLine.ATTRUID = QDgGlobal.NewVirtualUid()
        End If

        lElement = QDbAttribute.Create(lEltAttrLine.ATTRUID, True)

        lCreatedElements.Add(lElement, True)

      Next

      ' The created elements are put first, then the caller's, so a uid present in both resolves
      ' against the list as FromTables sees it.
      lList.AddRange(lCreatedElements, True)

      If iElements IsNot Nothing Then
        lList.AddRange(iElements, True)
      End If

      'go through all tables for given elements
      FromTables(iTables, lList)

      QDgDebug.WriteTime()

    Finally
      QDbViewManager.RedisplayUnblock()
    End Try

    Return lCreatedElements

  End Function

#End Region

#End Region

#Region "LoadCheck"

  ''' <summary>
  ''' Returns False silently when nothing was loaded. A type mismatch is reported through the
  ''' message manager with the loaded element's name and both type descriptions before it returns
  ''' False.
  ''' </summary>
  Public Shared Function LoadCheck(ByVal iLoadedElement As QDbElement, ByVal iRequestedTypeEmpty As QDbElement) As Boolean

    If iLoadedElement Is Nothing Then        'element not available
      Return False
    ElseIf Not QDgGlobal.TypeChecks.IsType(iLoadedElement, iRequestedTypeEmpty.GetType(), False) Then
      'wrong element type -> type mismatch
      QDbMessageManager.Message(QDeAreaType.Nil, QDeMessageType.Error, 978, "R9E", iLoadedElement.Name.Value, iRequestedTypeEmpty.Description(QDeDescriptionType.ObjectName), iLoadedElement.Description(QDeDescriptionType.ObjectName), "", False)
      Return False
    End If

    Return True

  End Function

#End Region

#Region "Load"

#Region "Load Element(s)"

  ''' <summary>
  ''' Fetches one component by name, component uid or generated id and rebuilds it from the returned
  ''' tables. A BExRfcException is turned into return code 20000, so GetServerError takes the error
  ''' path and Nothing is returned.
  ''' </summary>
  Friend Shared Function Load(ByVal iElementType As QDeElementType,
                              Optional ByVal iName As String = "",
                              Optional ByVal iCompUid As String = "",
                              Optional ByVal iGenUniId As String = "") As QDbElement
    Dim lTables As Hashtable = Nothing
    Dim lReturnCode As Integer
    Dim lTransaction As String = ""
    Dim lCheckOnly As Boolean
    Dim lElement As QDbElement = Nothing

    Dim lEqApplication As String = ""

    lEqApplication = QDgCapabilities.FrontendVersion.Max

    QDgDebug.WriteTime("FunctionModule ComponentGet")

    Dim lEx As BExRfcException = Nothing
    Try
      CommunicationFactory.RZX0.rszxComponentGet(iName, iCompUid, iGenUniId, False, ToAbap(iElementType), Nothing, Nothing, Nothing, lTransaction, lCheckOnly, lTables, lReturnCode, lEqApplication)
    Catch ex As BExRfcException
      lEx = ex
      lReturnCode = 20000
    End Try

    'get error from server and put it into Messages Collection in the Message Manager
    If QDbMessageManager.GetServerError(lReturnCode, lEx, 2) Then

      QDgDebug.WriteTime()
      ' Automatic test runs also write every received table to XML.
      If QDgDebug.IsAutomaticTest Then
        'save all tables loaded
        QDgDebug.TablesToXML("LoadedFiles", lTables)
      End If

      ' The lTransaction string filled by the server call is the uid looked up among the created
      ' elements.
      lElement = QDbElement.FromTables(lTables, lTransaction)

      If lElement IsNot Nothing Then
        ' Loading leaves the element and its subtree unchanged, as the finalize pass of FromTables
        ' did for each element.
        lElement.Changed() = False
      End If

    End If

    Return lElement
  End Function

  ''' <summary>
  ''' Lists an info provider's components of one type. Restricted key figures are requested as
  ''' selections. On a server error the shared empty collection is returned instead of a new one.
  ''' </summary>
  Friend Shared Function Load(ByVal iInfoProvider As QDbInfoProvider, ByVal iElementType As QDeElementType) As QDcElement
    Dim lTables As Hashtable = Nothing
    Dim lReturnCode As Integer
    Dim lCheckOnly As Boolean
    Dim lAvailableElements As QDcElement = QDcElement.Empty

    QDgDebug.WriteTime("FunctionModule ComponentGet")

    If iElementType = QDeElementType.RestrictedKeyfigure Then
      iElementType = QDeElementType.Selection
    End If

    Dim lEx As BExRfcException = Nothing
    Dim lEqApplication As String

    lEqApplication = QDgCapabilities.FrontendVersion.Max

    Try
      CommunicationFactory.RZX0.rszxComponentGet(
              Nothing, Nothing, Nothing, True,
              ToAbap(iElementType), iInfoProvider.Name.Value, Nothing, Nothing,
              Nothing, lCheckOnly, lTables, lReturnCode,
              lEqApplication)
    Catch ex As BExRfcException
      lEx = ex
      lReturnCode = 20000
    End Try

    'get error from server and put it into Messages Collection in the Message Manager
    If QDbMessageManager.GetServerError(lReturnCode, lEx, 1) Then

      QDgDebug.WriteTime()
      lAvailableElements = CreateListElements(lTables)

    End If

    Return lAvailableElements
  End Function

  ''' <summary>
  ''' CreateElements for a list of an info provider's components. An element of the list that is
  ''' changed in memory stays as it is, together with the listed elements it uses (a structure's
  ''' members): the list is read into new elements in their place, which are dropped again.
  ''' </summary>
  Protected Shared Function CreateListElements(ByVal iTables As Hashtable) As QDcElement
    ' First pass: every listed element already in memory with unsaved changes adds itself and
    ' everything below it to lUsedByChanged, so the used elements are protected as well.
    Dim lEltDir As RSZ_X_ELTDIRTable = CType(iTables(QueryTableName.RSZ_X_ELTDIR), RSZ_X_ELTDIRTable)
    Dim lUsedByChanged As New QDcElement(QDgGlobal.DisplayClassAndMethod())
    For Each lEltDirLine As RSZ_X_ELTDIR In lEltDir
      Dim lLoaded As QDbElement = QDgGlobal.Elements(lEltDirLine.ELTUID)
      If lLoaded IsNot Nothing AndAlso lLoaded.Changed Then
        lUsedByChanged.AddRange(lLoaded.UsingDeep(), True)
      End If
    Next
    ' Second pass: protected instances are set aside and taken out of the global registry, so the
    ' factories in CreateElements build fresh instances for those uids instead of overwriting the
    ' edited ones.
    Dim lChanged As New QDcElement(QDgGlobal.DisplayClassAndMethod())
    For Each lEltDirLine As RSZ_X_ELTDIR In lEltDir
      Dim lLoaded As QDbElement = lUsedByChanged(lEltDirLine.ELTUID)
      If lLoaded IsNot Nothing Then
        lChanged.Add(lLoaded, True)
        QDgGlobal.Elements.Remove(lLoaded)
      End If
    Next
    Dim lElements As QDcElement = CreateElements(iTables)
    ' The fresh duplicate is disposed and the edited instance is registered again and returned in
    ' its place. Example: a changed structure S with members M1 and M2, all listed, comes back as
    ' the same edited S, M1 and M2.
    For Each lElement As QDbElement In lChanged
      lElements(lElement.Uid).Dispose()
      QDgGlobal.Elements.Add(lElement)
      lElements.Add(lElement)
    Next
    Return lElements
  End Function

  ''' <summary>
  ''' Keeps the current element when the uid matches, which skips a collection lookup when
  ''' consecutive rows belong to the same element. A uid that is not found sets cElement to Nothing.
  ''' </summary>
  Protected Shared Sub ElementLookup(ByVal iNewUid As String, ByRef cElement As QDbElement, ByVal iElements As QDcElement)
    If cElement Is Nothing OrElse Not (iNewUid = cElement.Uid) Then
      'look for element in already loaded pool of elements
      cElement = iElements.Item(iNewUid)
    End If
  End Sub

#Region "Load Element from Data Tables "

#Region "FromTables"


  'go through all tables for given elements
  Protected Shared Function FromTables(ByVal iTables As Hashtable, ByVal iCompUid As String, Optional ByVal iElements As QDcElement = Nothing) As QDbElement

    Dim lElements As QDcElement

    'instantiate all elements
    lElements = CreateElements(iTables, iElements)

    'search for element
    FromTables = lElements.Item(iCompUid)

    lElements.Dispose()
  End Function

  ''' <summary>
  ''' Fills elements from the tables in an order the passes depend on. Hierarchy metadata comes
  ''' first, and the directory pass puts each element into BeginInit. Rows are applied while using
  ''' events are held back; then positions, which need the links to exist; then EndInit for each
  ''' element; and last the MA_POSIT pass, which runs on initialized elements.
  ''' </summary>
  Private Shared Sub FromTables(ByVal iTables As Hashtable, ByVal iElements As QDcElement)
    Dim lEltDir As RSZ_X_ELTDIRTable
    Dim lEltXRef As RSZ_X_ELTXREFTable
    Dim lEltProp As RSZ_X_ELTPROPTable
    Dim lEltPrio As RSZ_X_ELTPRIOTable
    Dim lEltPrio2 As RSZ_X_ELTPRIO_2Table
    Dim lEltAttr As RSZ_X_ELTATTRTable
    Dim lCompDir As RSZ_X_COMPDIRTable
    Dim lCompIC As RSZ_X_COMPICTable
    Dim lSelect As RSZ_X_SELECTTable
    Dim lRange As RSZ_X_RANGETable
    Dim lCalc As RSZ_X_CALCTable
    Dim lCel As RSZ_X_CELTable
    Dim lVar As RSZ_X_VARTable
    Dim lWhereUsed As RSZ_X_ELTXREFTable = Nothing
    Dim lStrMemChildMembers As RSZ_X_ELTXREFTable = Nothing
    Dim lEltPrioStrMem As RSZ_X_ELTPRIOTable = Nothing

    Dim lEltDirLine As RSZ_X_ELTDIR
    Dim lEltXRefLine As RSZ_X_ELTXREF
    Dim lEltPropLine As RSZ_X_ELTPROP
    Dim lEltPrioLine As RSZ_X_ELTPRIO
    Dim lEltPrio2Line As RSZ_X_ELTPRIO_2
    Dim lEltAttrLine As RSZ_X_ELTATTR
    Dim lCompDirLine As RSZ_X_COMPDIR
    Dim lCompICLine As RSZ_X_COMPIC
    Dim lSelectLine As RSZ_X_SELECT
    Dim lRangeLine As RSZ_X_RANGE
    Dim lCalcLine As RSZ_X_CALC
    Dim lCelLine As RSZ_X_CEL
    Dim lVarLine As RSZ_X_VAR

    Dim lElement As QDbElement = Nothing
    Dim lElementSheet As QDbSheet = Nothing
    Dim lElementQuery As QDbQuery = Nothing

    Dim lHierarchyInfo As RSZ_X_HIER_INFOTable = Nothing

    'get all relevant tables from tablelist iTables
    lEltDir = CType(iTables.Item(CType(QueryTableName.RSZ_X_ELTDIR, QueryTableName)), RSZ_X_ELTDIRTable)
    lEltXRef = CType(iTables.Item(CType(QueryTableName.RSZ_X_ELTXREF, QueryTableName)), RSZ_X_ELTXREFTable)
    lEltProp = CType(iTables.Item(CType(QueryTableName.RSZ_X_ELTPROP, QueryTableName)), RSZ_X_ELTPROPTable)
    lEltPrio = CType(iTables.Item(CType(QueryTableName.RSZ_X_ELTPRIO, QueryTableName)), RSZ_X_ELTPRIOTable)
    lEltPrio2 = CType(iTables.Item(CType(QueryTableName.RSZ_X_ELTPRIO_2, QueryTableName)), RSZ_X_ELTPRIO_2Table)
    lEltAttr = CType(iTables.Item(CType(QueryTableName.RSZ_X_ELTATTR, QueryTableName)), RSZ_X_ELTATTRTable)
    lCompDir = CType(iTables.Item(CType(QueryTableName.RSZ_X_COMPDIR, QueryTableName)), RSZ_X_COMPDIRTable)
    lCompIC = CType(iTables.Item(CType(QueryTableName.RSZ_X_COMPIC, QueryTableName)), RSZ_X_COMPICTable)
    lSelect = CType(iTables.Item(CType(QueryTableName.RSZ_X_SELECT, QueryTableName)), RSZ_X_SELECTTable)
    lRange = CType(iTables.Item(CType(QueryTableName.RSZ_X_RANGE, QueryTableName)), RSZ_X_RANGETable)
    lCalc = CType(iTables.Item(CType(QueryTableName.RSZ_X_CALC, QueryTableName)), RSZ_X_CALCTable)
    lCel = CType(iTables.Item(CType(QueryTableName.RSZ_X_CEL, QueryTableName)), RSZ_X_CELTable)
    lVar = CType(iTables.Item(CType(QueryTableName.RSZ_X_VAR, QueryTableName)), RSZ_X_VARTable)

    'for flat tables for Eltprio and EltXRef

    If iTables.Contains(QDeTableName.WhereUsed) Then
      ' The undo tables exist only in sets built by ToTables, which always adds them, so a set
      ' received from the server runs without these passes.
      lWhereUsed = CType(iTables.Item(CType(QDeTableName.WhereUsed, QDeTableName)), RSZ_X_ELTXREFTable)
    End If

    If iTables.Contains(QDeTableName.StrMemChildMembers) Then
      lStrMemChildMembers = CType(iTables.Item(CType(QDeTableName.StrMemChildMembers, QDeTableName)), RSZ_X_ELTXREFTable)
    End If

    If iTables.Contains(QDeTableName.StrMemPrio) Then
      lEltPrioStrMem = CType(iTables.Item(CType(QDeTableName.StrMemPrio, QDeTableName)), RSZ_X_ELTPRIOTable)
    End If

    If iTables.Contains(CType(QueryTableName.RSZ_X_HIER_INFO, QueryTableName)) Then
      lHierarchyInfo = CType(iTables.Item(CType(QueryTableName.RSZ_X_HIER_INFO, QueryTableName)), RSZ_X_HIER_INFOTable)
    End If

    If lHierarchyInfo IsNot Nothing Then
      ' Hierarchy metadata is created before any element row, because directory rows such as those
      ' of using hierarchies need existing hierarchies.
      For Each lHierarchyInfoLine As RSZ_X_HIER_INFO In lHierarchyInfo
        QDbHierarchyMeta.Create(lHierarchyInfoLine)
      Next
    End If

    'initialize sElementNumber to 0
    sElementNumber = 0

    sElementNumber = 0

    'deactivate events to prevent unneeded overhead
    RaiseUsingEventsForbid()

    'EltDir
    'get from all lines in Eltdir        - first loop because e.g. UsingHierarchy requires existing hierarchies
    QDgDebug.WriteTime("From EltDir prepare")
    For Each lEltDirLine In lEltDir

      ElementLookup(lEltDirLine.ELTUID, lElement, iElements)
      If lElement Is Nothing Then Continue For

      ' Each element stays in initializing state until the finalize pass, so property changes in
      ' between raise no ElementChanged event.
      lElement.BeginInit()
      lElement.FromTable(lEltDirLine, iElements)

      ' Remembers the sheet and the query met in the directory. When there are several, the last
      ' row wins. The query receives the priority rows, and the sheet receives each cell.
      If TypeOf lElement Is QDbSheet Then
        lElementSheet = DirectCast(lElement, QDbSheet)
      ElseIf TypeOf lElement Is QDbQuery Then
        lElementQuery = DirectCast(lElement, QDbQuery)
      End If
    Next

    QDgDebug.WriteTime()

    'CompDir
    QDgDebug.WriteTime("From CompDir")
    For Each lCompDirLine In lCompDir
      ElementLookup(lCompDirLine.COMPUID, lElement, iElements)

      lElement.FromTable(lCompDirLine, iElements)
    Next

    QDgDebug.WriteTime()

    'Comp_IC
    QDgDebug.WriteTime("From CompIC")
    For Each lCompICLine In lCompIC
      ElementLookup(lCompICLine.COMPUID, lElement, iElements)

      lElement.FromTable(lCompICLine, iElements)
    Next

    QDgDebug.WriteTime()

    'EltXRef (where used, undo)
    If lWhereUsed IsNot Nothing Then
      For Each lEltXRefLine In lWhereUsed
        ElementLookup(lEltXRefLine.SELTUID, lElement, iElements)

        lElement.FromUndoTable(lEltXRefLine, iElements)

      Next
    End If

    If lStrMemChildMembers IsNot Nothing Then
      For Each lEltXRefLine In lStrMemChildMembers
        ElementLookup(lEltXRefLine.SELTUID, lElement, iElements)

        lElement.FromUndoStrMemChildTable(lEltXRefLine, iElements)

      Next
    End If

    'EltPrio
    If lElementQuery IsNot Nothing Then
      ' Priority rows are applied only to the query element, whatever element a row names.
      lElement = lElementQuery

      For Each lEltPrioLine In lEltPrio
        lElement.FromTable(lEltPrioLine, iElements)
      Next

      ' The second priority table is used only when the capability is on and the table is present.
      If QDgCapabilities.IsPropertyPrio_New AndAlso lEltPrio2 IsNot Nothing Then
        For Each lEltPrio2Line In lEltPrio2
          lElement.FromTable(lEltPrio2Line, iElements)
        Next
      End If

    End If

    If lEltPrioStrMem IsNot Nothing Then
      For Each lEltPrioLine In lEltPrioStrMem
        ElementLookup(lEltPrioLine.ELTUID, lElement, iElements)

        lElement.FromUndoStrMemPrioTable(lEltPrioLine, iElements)

      Next
    End If

    'Select
    QDgDebug.WriteTime("From Select")
    ' Sorts ascending by SORT, so select rows reach their elements in that order.
    lSelect.SortBy("SORT", "A")
    For Each lSelectLine In lSelect
      ElementLookup(lSelectLine.ELTUID, lElement, iElements)

      ' When a select row names an unknown uid and a debugger is attached, execution stops here.
      If lElement Is Nothing AndAlso Debugger.IsAttached Then
        Debugger.Break()
      End If

      lElement.FromTable(lSelectLine, iElements)
    Next

    QDgDebug.WriteTime()

    'Range
    QDgDebug.WriteTime("From Range")
    For Each lRangeLine In lRange
      ElementLookup(lRangeLine.ELTUID, lElement, iElements)

      lElement.FromTable(lRangeLine, iElements)
    Next

    QDgDebug.WriteTime()

    'EltAttr
    QDgDebug.WriteTime("From EltAttr")
    For Each lEltAttrLine In lEltAttr
      ElementLookup(lEltAttrLine.ATTRUID, lElement, iElements)

      lElement.FromTable(lEltAttrLine, iElements)
    Next

    QDgDebug.WriteTime()

    'Calc
    QDgDebug.WriteTime("From Calc prepare")
    For Each lCalcLine In lCalc
      ElementLookup(lCalcLine.ELTUID, lElement, iElements)

      ' Two passes over the calculation rows: every element gets FromTableInit for all its rows
      ' before any element gets FromTable, so a calculation can rely on the preparation of the
      ' others.
      lElement.FromTableInit(lCalcLine, iElements)
    Next
    QDgDebug.WriteTime()

    QDgDebug.WriteTime("From Calc")

    For Each lCalcLine In lCalc
      ElementLookup(lCalcLine.ELTUID, lElement, iElements)

      lElement.FromTable(lCalcLine, iElements)
    Next
    QDgDebug.WriteTime()


    'Cel
    QDgDebug.WriteTime("From Cell")
    For Each lCelLine In lCel
      ElementLookup(lCelLine.ELTUID, lElement, iElements)

      lElement.FromTable(lCelLine, iElements)

      ' Each cell element is also handed to the sheet, when one was found in the directory.
      If lElementSheet IsNot Nothing Then
        lElementSheet.FromTable(lElement, iElements)
      End If
    Next

    QDgDebug.WriteTime()

    'Var
    QDgDebug.WriteTime("From Var")
    For Each lVarLine In lVar
      ElementLookup(lVarLine.VARUNIID, lElement, iElements)

      lElement.FromTable(lVarLine, iElements)
    Next
    QDgDebug.WriteTime()

    'EltXRef
    QDgDebug.WriteTime("From EltXRef")
    ' Builds the Using links: each row adds its target to the source's Using through UsingAdd,
    ' which also fills the target's WhereUsed.
    For Each lEltXRefLine In lEltXRef
      ElementLookup(lEltXRefLine.SELTUID, lElement, iElements)

      lElement.FromTable(lEltXRefLine, iElements)
    Next

    QDgDebug.WriteTime()

    'EltProp
    QDgDebug.WriteTime("From EltProp")
    For Each lEltPropLine In lEltProp
      ElementLookup(lEltPropLine.ELTUID, lElement, iElements)

      lElement.FromTable(lEltPropLine, iElements)
    Next

    QDgDebug.WriteTime()

    'EltXRef - sort on POSN
    QDgDebug.WriteTime("From EltXRef (sorting)")

    ' Runs after every link exists, so UsingIndexOf can find each target. Rows go in ascending
    ' POSN, so each placement lands in its final slot after the earlier ones. Rows with POSN 0 are
    ' skipped.
    lEltXRef.SortBy("POSN", "A")
    For Each lEltXRefLine In lEltXRef
      If CType(lEltXRefLine.POSN, Integer) > 0 Then
        ElementLookup(lEltXRefLine.SELTUID, lElement, iElements)
        lElement.FromTablePosn(lEltXRefLine, iElements)
      End If
    Next

    QDgDebug.WriteTime()

    'EltXRef - sort on FLAT_POSN (only flat position)
    QDgDebug.WriteTime("From EltXRef (flat sorting)")

    ' Same idea for flat positions. In the base class FromTableFlatPosn does nothing, so only
    ' overriding types use these rows.
    lEltXRef.SortBy("FLAT_POSN", "A")
    For Each lEltXRefLine In lEltXRef
      If CType(lEltXRefLine.FLAT_POSN, Integer) > 0 Then
        ElementLookup(lEltXRefLine.SELTUID, lElement, iElements)
        lElement.FromTableFlatPosn(lEltXRefLine, iElements)
      End If
    Next

    QDgDebug.WriteTime()

    'reactivate raise events
    RaiseUsingEventsAllow()

    QDgDebug.WriteTime("From EltDir finalize")

    ' Finalize pass in directory order. It sorts child members, finishes repair, resets a text
    ' that was empty in the row, ends initialization (which replays deferred events and refreshes
    ' usings) and finally marks the element unchanged.
    For Each lEltDirLine In lEltDir
      ElementLookup(lEltDirLine.ELTUID, lElement, iElements)
      If lElement Is Nothing Then Continue For

      lElement.FromTableChildMembersSort()

      lElement.RepairFinish()  'check if repaired items got a Info-Provider

      If lElement.mClearDefaultFlag Then
        lElement.Text.Value = lElement.Text.ValueDefault()
      End If

      lElement.EndInit()
      ' Setting False after EndInit discards the change flags raised by UsingRefresh and
      ' UsingIndexOf during the load.
      lElement.Changed() = False

    Next

    'EltProp - sort on MA_POSIT
    QDgDebug.WriteTime("From Eltprop (sorting)")

    ' MA_POSIT rows go in ascending order after EndInit, and rows with a value of 0 or less are
    ' skipped.
    lEltProp.SortBy("MA_POSIT", "A")
    For Each lEltPropLine In lEltProp
      If CType(lEltPropLine.MA_POSIT, Integer) > 0 Then
        ElementLookup(lEltPropLine.ELTUID, lElement, iElements)
        lElement.FromTableMaPosit(lEltPropLine, iElements)
      End If
    Next
    QDgDebug.WriteTime()

  End Sub

  ''' <summary>
  ''' Hook called in the finalize pass; the base version does nothing.
  ''' </summary>
  Protected Overridable Sub FromTableChildMembersSort()

  End Sub

  ''' <summary>
  ''' POSN is 1-based, while the Using index is 0-based. Example: POSN 3 moves the target to index
  ''' 2. The index setter marks the element changed, which the finalize pass resets.
  ''' </summary>
  Friend Overridable Sub FromTablePosn(ByVal isEltXRef As RSZ_X_ELTXREF, ByVal iElements As QDcElement)
    Dim lElement As QDbElement = Nothing
    Dim lPosn As Integer

    lPosn = CType(isEltXRef.POSN, Integer)

    If lPosn > 0 Then

      ElementLookup(isEltXRef.TELTUID, lElement, iElements)

      'set using index
      UsingIndexOf(lElement) = System.Math.Max(0, lPosn - 1)
    End If
  End Sub

  Friend Overridable Sub FromTableMaPosit(ByVal isEltProp As RSZ_X_ELTPROP, ByVal iElements As QDcElement)

  End Sub

  Friend Overridable Sub FromTableFlatPosn(ByVal isEltXRef As RSZ_X_ELTXREF, ByVal iElements As QDcElement)

    Log.Debug.Assert(True, QDgGlobal.DisplayClassAndMethod() & "call this method only on Query (3x) or Sheet (2004s) objects")

  End Sub

  ''' <summary>
  ''' Reads the directory row: text or the default-text marker, reusable flag, map name, correction
  ''' request, element number and extension flag.
  ''' </summary>
  Friend Overridable Sub FromTable(ByVal isEltDir As RSZ_X_ELTDIR, ByVal iElements As QDcElement)

    Dim lReusable As Boolean

    'characteristics of rszx_eltdir

    'DELETED
    'ELTUID
    'DEFAULTHINTFLAG
    'DEFAULTHINT
    'DEFAULTTEXT
    'TXTLG
    'TXTSH
    'DEFTP
    'SUBDEFTP
    'REUSABLE
    'SUBDEFTPSHORTCUT
    'AREA

    pLoadedTables = pLoadedTables Or CType(QueryTableName.RSZ_X_ELTDIR, QueryTableName)

    ' "X" marks the text as default without taking TXTLG. Otherwise the long text becomes the
    ' value and the default mark is removed.
    If isEltDir.DEFAULTTEXT = "X" Then
      CType(Me.Text, QDpString).IsDefault = True
    Else
      Me.Text.Value = isEltDir.TXTLG
      CType(Me.Text, QDpString).IsDefault = False

    End If

    lReusable = ToBoolean(isEltDir.REUSABLE)
    Reusable = lReusable

    MapName.AbapValue = isEltDir.MAPNAME

    CorrectionRequest = isEltDir.TRKORR

    ' A constant hint is the element number that ToTable(EltDir) wrote. Example: rows with hints 3
    ' and 7 leave the shared counter at 7, so the next new element gets 8.
    If ToLowHighFlag(isEltDir.DEFAULTHINTFLAG) = QDeLowHighFlag.Constant Then

      ' With a debugger attached, a hint that ToInteger cannot convert stops in the debugger and
      ' loading continues. Without one, the exception propagates to the caller.
      If Debugger.IsAttached Then
        Try
          mElementNumber = ToInteger(isEltDir.DEFAULTHINT)
        Catch ex As Exception
          If Debugger.IsAttached Then Debugger.Break()
        End Try
      Else
        mElementNumber = ToInteger(isEltDir.DEFAULTHINT)
      End If

      sElementNumber = Math.Max(sElementNumber, mElementNumber)
    End If

    mClearDefaultFlag = (isEltDir.DEFAULTTEXT = "" AndAlso
        isEltDir.TXTLG = "")

    pIsExtended = (isEltDir.DELETED = "E")

  End Sub

  ''' <summary>
  ''' The target must already be in iElements; otherwise only the assertion is logged. UsingAdd also
  ''' records Me in the target's WhereUsed, and LAYTP then sets the target's single area type.
  ''' </summary>
  Friend Overridable Sub FromTable(ByVal isEltXRef As RSZ_X_ELTXREF, ByVal iElements As QDcElement)
    Dim lElement As QDbElement

    pLoadedTables = pLoadedTables Or CType(QueryTableName.RSZ_X_ELTXREF, QueryTableName)

    lElement = iElements.Item(isEltXRef.TELTUID)
    Log.Trace.Assert(lElement IsNot Nothing, QDgGlobal.DisplayClassAndMethod() & " isWhereUsed.TELTUID not found")
    If lElement IsNot Nothing Then
      UsingAdd(lElement)

      lElement.AreaType = ToAreaType(isEltXRef.LAYTP)
    End If
  End Sub

  ''' <summary>
  ''' Restores undo links written by ToUndoTable. Only rows with the WhereUsedInfo area are used.
  ''' WhereUsedAdd also adds Me to the target's Using, and OPTIONAL carries the expanded state.
  ''' </summary>
  Friend Overridable Sub FromUndoTable(ByVal isWhereUsed As RSZ_X_ELTXREF, ByVal iElements As QDcElement)
    Dim lElement As QDbElement

    lElement = iElements.Item(isWhereUsed.TELTUID)
    Log.Debug.Assert(lElement IsNot Nothing, QDgGlobal.DisplayClassAndMethod() & " isWhereUsed.TELTUID not found")
    If lElement IsNot Nothing Then
      If ToAreaType(isWhereUsed.LAYTP) = QDeAreaType.WhereUsedInfo Then
        WhereUsedAdd(lElement)
        ' restore the expanded state
        Expanded(QDeAreaType.Nil) = ToBoolean(isWhereUsed.OPTIONAL)
      End If
    End If

  End Sub

  Protected Overridable Sub FromUndoStrMemChildTable(ByVal isStrMemChild As RSZ_X_ELTXREF, ByVal iElements As QDcElement)

  End Sub

  ''' <summary>
  ''' Reads the component row: technical name, version, timestamp, creation and change data, and the
  ''' allowed access.
  ''' </summary>
  Protected Overridable Sub FromTable(ByVal isCompDir As RSZ_X_COMPDIR, ByVal iElements As QDcElement)

    'characteristics of rszx_compdir

    'DELETED
    'OWNER
    'CREATEDDAT
    'CREATEDTIM
    'TSTPNM
    'TSTPDAT
    'TSTPTIM
    'COMPUID
    'COMPID
    'VERSION
    'COMPDIM
    'ACCESS

    pLoadedTables = pLoadedTables Or CType(QueryTableName.RSZ_X_COMPDIR, QueryTableName)

    Me.Name.AbapValue = isCompDir.COMPID

    mVersion = ToInteger(isCompDir.VERSION)

    ' A missing timestamp is stored as an empty string, so Reload and ToTable(CompDir) never get
    ' Nothing.
    If isCompDir.TIMESTMP Is Nothing Then
      mTimeStamp = ""
    Else
      mTimeStamp = isCompDir.TIMESTMP
    End If

    Dim lChangedData As QDsChangeData

    lChangedData.Name = isCompDir.OWNER
    lChangedData.Date = ToDate(isCompDir.CREATEDDAT)
    lChangedData.Time = ToTime(isCompDir.CREATEDTIM)
    Created = lChangedData
    lChangedData.Name = isCompDir.TSTPNM
    lChangedData.Date = ToDate(isCompDir.TSTPDAT)
    lChangedData.Time = ToTime(isCompDir.TSTPTIM)

    ' Only the last-change data carries the tool the element was changed with. ToTable(CompDir)
    ' writes it back for queries only.
    lChangedData.ChangedWith = ToChangedWith(isCompDir.CHANGED_WITH)

    LastChanged = lChangedData


    ' A version above VersionMax limits the element to Display. The field is set directly, not
    ' through pAccessAllowed, and the ACCESS column is ignored.
    If Me.VersionLoaded > Me.VersionMax Then
      'highest version known by this client
      mAccessAllowed = QDeAccess.Display
    Else
      pAccessAllowed = ToAccess(isCompDir.ACCESS)
    End If


  End Sub

  Protected Overridable Sub FromTable(ByVal isCompIc As RSZ_X_COMPIC, ByVal iElements As QDcElement)
    Dim lVersion As Integer

    'characteristics of rszx_compic

    'INFOCUBE
    'COMPUID
    'COMPID

    pLoadedTables = pLoadedTables Or CType(QueryTableName.RSZ_X_COMPIC, QueryTableName)

    lVersion = Me.VersionLoaded


    ' The info provider is resolved by its name in INFOCUBE, which replaces any provider cached
    ' for this element.
    InfoProvider = QDbInfoProvider.Create(isCompIc.INFOCUBE, False)

    InfoProviderFolder = isCompIc.FOLDER
  End Sub

  Protected Overridable Sub FromTable(ByVal isEltProp As RSZ_X_ELTPROP, ByVal iElements As QDcElement)
    Dim lSwitch As String

    'characteristics of rszx_eltprop

    'ELTUID
    'NUM_SCALE
    'NUM_PREC
    'EMPHASIS
    'FORMULACOLLSN
    'HIDDEN
    'SIGNINV
    'TCUR
    'TCURFLAG
    'UNIT_CONV
    'INPUT_MODE
    'STRMEM_LAGGR
    'STRMEM_PLEVEL
    'STRMEM_CUMUL
    'STRMEM_DIS
    'NSUBR
    'PLEVEL
    'LAGGR_DIR
    'DRILLSTATE
    'MA_POSIT

    pLoadedTables = pLoadedTables Or CType(QueryTableName.RSZ_X_ELTPROP, QueryTableName)

    mScalingFactor.AbapValue = isEltProp.NUM_SCALE
    mDecimalPlaces.AbapValue = isEltProp.NUM_PREC
    mHighlight.AbapValue = isEltProp.EMPHASIS
    mFormulaCollision.AbapValue = isEltProp.FORMULACOLLSN
    mHidden.AbapValue = isEltProp.HIDDEN
    mSignInversion.AbapValue = isEltProp.SIGNINV

    ' The currency conversion type always gets the Value flag. The target currency uses the flag
    ' stored in TCURFLAG, so a target can also come from elsewhere than a constant. Units follow
    ' the same pattern.
    mConversionTypeCurrency.Value = QDgGlobal.CreateValue(QDeLowHighFlag.Value,
                                                isEltProp.CTTNM,
                                                QDmMetaBase.MetaTranslationTypeCurrency)
    mTargetCurrency.Value = QDgGlobal.CreateValue(isEltProp.TCURFLAG,
                                        isEltProp.TCUR,
                                        QDmMetaBase.MetaCurrency)

    mConversionTypeUnit.Value = QDgGlobal.CreateValue(QDeLowHighFlag.Value,
                                            isEltProp.UOMNM,
                                            QDmMetaBase.MetaTranslationTypeUnit)
    mTargetUnit.Value = QDgGlobal.CreateValue(isEltProp.TUOMFLAG,
                                    isEltProp.TUOM,
                                    QDmMetaBase.MetaUnit)

    pInputMode.AbapValue = isEltProp.INPUT_MODE
    mLocalAggregationOnResult.AbapValue = isEltProp.STRMEM_LAGGR
    mLocalAggregationOnItems.AbapValue = isEltProp.STRMEM_PLEVEL
    mLocalAggregationAxis.AbapValue = isEltProp.LAGGR_DIR

    ' "#" marks the default. Otherwise the column converts to a boolean. The NSUBR column holds
    ' the inverse of WithSubResults, which ToTable(EltProp) writes back negated.
    If isEltProp.STRMEM_CUMUL = "#" Then
      mLocalAggregationCumulated.IsDefault = True
    Else
      mLocalAggregationCumulated.Value = ToBoolean(isEltProp.STRMEM_CUMUL)
    End If

    If isEltProp.NSUBR = "#" Then
      mLocalAggregationWithSubResults.IsDefault = True
    Else
      mLocalAggregationWithSubResults.Value = Not ToBoolean(isEltProp.NSUBR)
    End If

    If QDgCapabilities.IsDrillState() Then
      ' Comparing a string with Nothing in VB also matches "", so an empty execution column falls
      ' back to the older DRILLSTATE column, which keeps "E" and turns anything else into "C".
      If isEltProp.DRILLSTATE_EXEC = Nothing Then
        If isEltProp.DRILLSTATE = "E" Then
          mDrillState.AbapValue = "E"
        Else
          mDrillState.AbapValue = "C"
        End If
      Else
        mDrillState.AbapValue = isEltProp.DRILLSTATE_EXEC
      End If

    End If

    If QDgCapabilities.IsDisaggregation() Then
      ' Both disaggregation properties take the same column, and ToTable(EltProp) picks one of
      ' them by aggregation type. The reference is filled from STRMEM_DISREF only when the
      ' function read from that column is THIS or FOLLOWING.
      mDisaggregation.AbapValue = isEltProp.STRMEM_DIS
      mDisaggregationNO2.AbapValue = isEltProp.STRMEM_DIS
      mDisaggregationFunction.AbapValue = isEltProp.STRMEM_DISREF
      'note: RKZ000 not supported (already integrated in RSZ_X_ELTPROP)

      If mDisaggregationFunction.Value = "THIS" OrElse
          mDisaggregationFunction.Value = "FOLLOWING" Then
        mDisaggregationReference.AbapValue = isEltProp.STRMEM_DISREF
      End If
    End If

    ' Any non-empty switch id is normalized before it is stored. An empty id leaves the switch
    ' unchanged.
    If isEltProp.SWITCHID <> Nothing Then
      lSwitch = QDgGlobal.Normalize(isEltProp.SWITCHID)
      mSwitch.Value = lSwitch
    End If

  End Sub

  ''' <summary>
  ''' Base versions of these overloads only record their table in pLoadedTables. Overrides that skip
  ''' MyBase leave the bit out, and IsInconsistent then reads true.
  ''' </summary>
  Protected Overridable Sub FromTable(ByVal isSelect As RSZ_X_SELECT, ByVal iElements As QDcElement)

    pLoadedTables = pLoadedTables Or CType(QueryTableName.RSZ_X_SELECT, QueryTableName)

  End Sub

  Protected Overridable Sub FromTable(ByVal isRange As RSZ_X_RANGE, ByVal iElements As QDcElement)
    'characteristics of rszx_Range

    'ELTUID
    'POSIT
    'SPACE
    'DIMENSION
    'IOBJNM
    'NAME
    'VERSION
    'OPERAND
    'OPT
    'LOW
    'HIGH

    pLoadedTables = pLoadedTables Or CType(QueryTableName.RSZ_X_RANGE, QueryTableName)

  End Sub

  Protected Overridable Sub FromTable(ByVal isEltAttr As RSZ_X_ELTATTR, ByVal iElements As QDcElement)

    pLoadedTables = pLoadedTables Or CType(QueryTableName.RSZ_X_ELTATTR, QueryTableName)

  End Sub

#Region "FromTable (Calc)"

  ''' <summary>
  ''' Hook called for every calculation row before any FromTable(Calc) call; the base version does
  ''' nothing.
  ''' </summary>
  Protected Overridable Sub FromTableInit(ByVal isCalc As RSZ_X_CALC, ByVal iElements As QDcElement)
  End Sub

  Protected Overridable Sub FromTable(ByVal isCalc As RSZ_X_CALC, ByVal iElements As QDcElement)

    pLoadedTables = pLoadedTables Or CType(QueryTableName.RSZ_X_CALC, QueryTableName)

  End Sub

#End Region

  Protected Overridable Sub FromTable(ByVal isCel As RSZ_X_CEL, ByVal iElements As QDcElement)

    pLoadedTables = pLoadedTables Or CType(QueryTableName.RSZ_X_CEL, QueryTableName)

  End Sub

  Protected Overridable Sub FromTable(ByVal isVar As RSZ_X_VAR, ByVal iElements As QDcElement)
    pLoadedTables = pLoadedTables Or CType(QueryTableName.RSZ_X_VAR, QueryTableName)

  End Sub


  Friend Overridable Sub FromTable(ByVal isEltPrio As RSZ_X_ELTPRIO, ByVal iElements As QDcElement)

    pLoadedTables = pLoadedTables Or CType(QueryTableName.RSZ_X_ELTPRIO, QueryTableName)

  End Sub

  Friend Overridable Sub FromTable(ByVal isEltPrio2 As RSZ_X_ELTPRIO_2, ByVal iElements As QDcElement)

    pLoadedTables = pLoadedTables Or CType(QueryTableName.RSZ_X_ELTPRIO_2, QueryTableName)

  End Sub

  Protected Overridable Sub FromUndoStrMemPrioTable(ByVal isStrMemPrio As RSZ_X_ELTPRIO, ByVal iElements As QDcElement)

  End Sub

#End Region

  ''' <summary>
  ''' Runs in the finalize pass of FromTables. An element repaired with the "AddToRKF" marker is
  ''' given a provider (the current one if none), a generated technical name if its name is empty,
  ''' and the first slot in the provider's restricted key figures, which is expanded. An information
  ''' message is posted, and removing the marker keeps this from running again.
  ''' </summary>
  Public Overrides Sub RepairFinish()

    MyBase.RepairFinish()

    If IsRepaired AndAlso ErrorBag.Contains("AddToRKF") Then
      If Me.InfoProvider Is Nothing Then
        Me.InfoProvider = QDbInfoProvider.CurrentInfoProvider
      End If

      If Name.Value = String.Empty Then
        Name.Value = QDpName.TechnicalNameGenerate(Me.InfoProvider, Me)
      End If

      With Me.InfoProvider.RestrictedKeyfigures
        .ExpandOnNextRefresh = True
        .Expanded(QDeAreaType.Nil) = True

        .Insert(0, Me)
      End With

      MessageList.Add(Me, QDeAreaType.InfoProvider, QDeMessageType.Information, 57, Me.Description(QDeDescriptionType.ObjectName), Me.Name.Value)

      ErrorBag.Remove("AddToRKF")

    End If

  End Sub

#End Region

#End Region

#Region "Save"

  ''' <summary>
  ''' Pre-order list of this element and everything it uses, directly or not. Save, ToUndo and the
  ''' HTML dump serialize this list.
  ''' </summary>
  Protected Overridable Function ElementsToSave() As QDcElement
    Return Me.UsingDeep()
  End Function

  ''' <summary>
  ''' Saves the element and its subtree in one server call. It needs at least Edit access and a
  ''' non-empty technical name, and every element must pass SavePreProcess. Success maps virtual
  ''' uids to server uids and marks everything unchanged. Failure shows a message box or server
  ''' messages, restores Reusable and returns False.
  ''' </summary>
  Public Function Save(Optional ByVal iRole As String = Nothing,
                       Optional ByVal iNode As String = "0000000000",
                       Optional ByVal iCopyInfo As QDbCopyInfo = Nothing) As Boolean

    Dim lTables As Hashtable
    Dim lUidServers As RSZ_X_UID_SERVERTable
    Dim lTransaction As String
    Dim lReturnValue As Integer
    Dim lReusing As Boolean

    lTables = New Hashtable
    lUidServers = New RSZ_X_UID_SERVERTable

    lTransaction = ""
    lReusing = Reusable

    Dim lElements As QDcElement = ElementsToSave()
    Dim lNotSaveList As QDcElement
    Dim lMessageBoxBuilder As StringWriter = New StringWriter()

    Dim lResult As Boolean

    If IsChangeGranted Then
      OnServerAccess(New QDaServerAccessEventArgs(True))         ' added because OnServerAccess in Enqueue may create a problem

      ' Setting Changed to True also runs UsingRefresh while events are allowed, so variable
      ' usings are up to date before serialization.
      Changed() = True

      ' Only takes effect when ReusableAllowed holds. The old value is restored below if the save
      ' fails.
      Reusable = True    ' flag true, to learn that this element is going to be saved (i.e.: for using)

      Dim lContinue As Boolean
      If Name.Value = String.Empty Then
        lContinue = False
      Else
        lContinue = True
      End If

      If lContinue Then
        lNotSaveList = New QDcElement(QDgGlobal.DisplayClassAndMethod())

        ' Every element is checked even after one fails, so the message box can list all elements
        ' that cannot be saved.
        lContinue = SavePreProcess(lElements, lNotSaveList)

        If lContinue Then

          If ToTables(lTables, lElements, iCopyInfo) Then
            ' The server call is expected to fill this table with virtual-to-actual uid pairs.
            ' SavePostProcess reads the same table object afterwards.
            lTables.Add(CType(QueryTableName.RSZ_X_UID_SERVER, QueryTableName), lUidServers)

            QDgDebug.WriteTime("FunctionModule ComponentSet")

            Dim lEx As BExRfcException = Nothing
            Dim lSaveRequired As Boolean = False

            Try
              CommunicationFactory.RZX0.rszxComponentSetNew(Uid, Nothing, Nothing, iRole, iNode, lTables, lSaveRequired,
                                                         lTransaction, lReturnValue)
            Catch ex As BExRfcException
              lEx = ex
              lReturnValue = 20000
            End Try

            If lReturnValue = 0 Then
              If lSaveRequired Then
                If QDgCapabilities.WithEasyQuery() OrElse QDgCapabilities.WithODATA() Then
                  lContinue = QDbMessageManager.GetMessages("I")
                End If
              End If
            End If

            lContinue = QDbMessageManager.GetServerError(lReturnValue, lEx)

          Else
            lContinue = False
          End If
        Else
          'message that not everything could be saved
          lMessageBoxBuilder.WriteLine("The following elements can not be saved:")
          lMessageBoxBuilder.WriteLine()
          Dim lFailedElement As QDbElement
          For Each lFailedElement In lNotSaveList
            lMessageBoxBuilder.WriteLine("  - {0} {1}", lFailedElement.Description(QDeDescriptionType.ObjectName), lFailedElement.Text.ValueResolvedPlain)
          Next
          lMessageBoxBuilder.WriteLine()
          lMessageBoxBuilder.WriteLine("Saving was cancelled!")

          QDgGlobal.MessageBox(lMessageBoxBuilder.ToString(), QDgGlobal.TextPool("031", "Save"),
                                MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1,
                                MessageBoxOptions.DefaultDesktopOnly)

        End If
      Else
        'don't save because of empty name
        lMessageBoxBuilder.WriteLine("Cannot save without a technical name for:")
        lMessageBoxBuilder.WriteLine()
        lMessageBoxBuilder.WriteLine("  - {0} {1}", Me.Description(QDeDescriptionType.ObjectName), Me.Text.ValueResolvedPlain)
        lMessageBoxBuilder.WriteLine()
        QDgGlobal.MessageBox(lMessageBoxBuilder.ToString(), QDgGlobal.TextPool("031", "Save"),
                                MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1,
                                MessageBoxOptions.DefaultDesktopOnly)

        lContinue = False
      End If


      If lContinue Then
        'save next element only if previous went ok
        lContinue = (lReturnValue <> 4)

        If lContinue Then
          SavePostProcess(lTransaction, lUidServers)

          ' Passing True also resets the repair state of each child while the change flags are
          ' cleared.
          Changed(True) = False

          QDgDebug.WriteTime()

        End If
      End If

      ' Closes the ServerAccess(True) notification raised at the start, on every path that had
      ' change permission.
      OnServerAccess(New QDaServerAccessEventArgs(False))  ' added because OnServerAccess in Enqueue may create a problem


      lResult = lContinue
    Else
      lMessageBoxBuilder.WriteLine("Not saved because the object:")
      lMessageBoxBuilder.WriteLine()
      lMessageBoxBuilder.WriteLine("  - {0} {1}", Me.Description(QDeDescriptionType.ObjectName), Me.Text.ValueResolvedPlain)
      lMessageBoxBuilder.WriteLine()
      lMessageBoxBuilder.WriteLine("is not changeable.")

      QDgGlobal.MessageBox(lMessageBoxBuilder.ToString, QDgGlobal.TextPool("031", "Save"),
                                MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1,
                                MessageBoxOptions.DefaultDesktopOnly)

      lResult = False
    End If

    If Not lResult Then
      Reusable = lReusing    '  restore reusable flag, because something went wrong
    End If

    Return lResult

  End Function

  ''' <summary>
  ''' Iterates over an array snapshot, so an element's hook may change the list. The result is False
  ''' as soon as any element fails, but the loop still visits every element to collect the failures.
  ''' </summary>
  Protected Function SavePreProcess(ByVal iSaveList As QDcElement, ByVal iNotSaveList As QDcElement) As Boolean

    Dim lContinue As Boolean = True
    Dim lElement As QDbElement

    For Each lElement In iSaveList.ToArray()

      Dim lSavable As Boolean = lElement.SavePreProcess()
      If Not lSavable Then
        iNotSaveList.Add(lElement)
      End If

      lContinue = If(lContinue = False, False, lSavable)
    Next

    Return lContinue
  End Function

  ''' <summary>
  ''' Hook for one element; returning False keeps the whole save from going to the server.
  ''' </summary>
  Protected Overridable Function SavePreProcess() As Boolean

    Return True

  End Function

  ''' <summary>
  ''' For each returned pair whose first uid is still virtual, the element found under that uid in
  ''' the global registry takes the actual uid, and every exception that uses it is told to swap the
  ''' old uid for the new one. The first parameter is not used here.
  ''' </summary>
  Protected Overridable Sub SavePostProcess(ByVal iGenUniId As String,
                      ByVal itUidServer As RSZ_X_UID_SERVERTable)

    Dim lUidServer As RSZ_X_UID_SERVER
    Dim lUid As String
    Dim lElement As QDbElement
    Dim lUsing As QDbElement

    For Each lUidServer In itUidServer
      lUid = lUidServer.VIRTUAL

      If QDgGlobal.IsVirtualUid(lUid) Then
        lElement = QDgGlobal.Elements(lUid)
        lElement.Uid = lUidServer.ACTUAL

        For Each lUsing In lElement.WhereUsed
          If TypeOf lUsing Is QDbException Then
            CType(lUsing, QDbException).ExchangeElementUID(lUid, lElement.Uid)
          End If
        Next

      End If

    Next

  End Sub

#Region "ToTables"

  ''' <summary>
  ''' In copy mode the uid comes from the copy map built by Copy. CStr(Nothing) yields "", so
  ''' elements outside the map fall back to their own uid. Example: a copied element writes its new
  ''' virtual uid, while a referenced original keeps its own.
  ''' </summary>
  Public Overridable Function UidGet(ByVal iToTableInfo As QDbCopyInfo) As String
    Dim lUid As String = ""

    If iToTableInfo.IsCopyMode Then
      lUid = CStr(iToTableInfo.CopyHash.Item(Me))
    End If

    If lUid = "" Then
      lUid = Uid
    End If

    Return lUid
  End Function

  ''' <summary>
  ''' Clears iTables and fills a new table set. Rows for each element are added only when its
  ''' ToTable returns True. The table-level overloads append their own rows. The three undo tables
  ''' are always registered but filled only for undo. Always returns True.
  ''' </summary>
  Public Function ToTables(ByVal iTables As Hashtable, ByVal iElementsToSave As QDcElement,
                           Optional ByVal iCopyInfo As QDbCopyInfo = Nothing) As Boolean

    Dim lEltDir As RSZ_X_ELTDIRTable
    Dim lEltXRef As RSZ_X_ELTXREFTable
    Dim lEltProp As RSZ_X_ELTPROPTable
    Dim lEltPrio As RSZ_X_ELTPRIOTable
    Dim lEltPrio2 As RSZ_X_ELTPRIO_2Table
    Dim lEltAttr As RSZ_X_ELTATTRTable
    Dim lCompDir As RSZ_X_COMPDIRTable
    Dim lCompIC As RSZ_X_COMPICTable
    Dim lSelect As RSZ_X_SELECTTable
    Dim lRange As RSZ_X_RANGETable
    Dim lCalc As RSZ_X_CALCTable
    Dim lCel As RSZ_X_CELTable
    Dim lVar As RSZ_X_VARTable

    Dim lWhereUsed As RSZ_X_ELTXREFTable
    Dim lStrMemMembers As RSZ_X_ELTXREFTable
    Dim lEltPrioStrMem As RSZ_X_ELTPRIOTable

    Dim lEltDirLine As RSZ_X_ELTDIR
    Dim lEltPropLine As RSZ_X_ELTPROP
    Dim lCompDirLine As RSZ_X_COMPDIR
    Dim lCompICLine As RSZ_X_COMPIC
    Dim lCelLine As RSZ_X_CEL
    Dim lVarLine As RSZ_X_VAR

    Dim lElement As QDbElement

    lEltDir = New RSZ_X_ELTDIRTable
    lEltXRef = New RSZ_X_ELTXREFTable
    lEltProp = New RSZ_X_ELTPROPTable
    lEltPrio = New RSZ_X_ELTPRIOTable
    lEltPrio2 = New RSZ_X_ELTPRIO_2Table
    lEltAttr = New RSZ_X_ELTATTRTable
    lCompDir = New RSZ_X_COMPDIRTable
    lCompIC = New RSZ_X_COMPICTable
    lSelect = New RSZ_X_SELECTTable
    lRange = New RSZ_X_RANGETable
    lCalc = New RSZ_X_CALCTable
    lCel = New RSZ_X_CELTable
    lVar = New RSZ_X_VARTable

    lWhereUsed = New RSZ_X_ELTXREFTable
    lStrMemMembers = New RSZ_X_ELTXREFTable
    lEltPrioStrMem = New RSZ_X_ELTPRIOTable

    iTables.Clear()

    iTables.Add(CType(QueryTableName.RSZ_X_ELTDIR, QueryTableName), lEltDir)
    iTables.Add(CType(QueryTableName.RSZ_X_ELTXREF, QueryTableName), lEltXRef)
    iTables.Add(CType(QueryTableName.RSZ_X_ELTPROP, QueryTableName), lEltProp)
    iTables.Add(CType(QueryTableName.RSZ_X_ELTPRIO, QueryTableName), lEltPrio)
    iTables.Add(CType(QueryTableName.RSZ_X_ELTPRIO_2, QueryTableName), lEltPrio2)
    iTables.Add(CType(QueryTableName.RSZ_X_ELTATTR, QueryTableName), lEltAttr)
    iTables.Add(CType(QueryTableName.RSZ_X_COMPDIR, QueryTableName), lCompDir)
    iTables.Add(CType(QueryTableName.RSZ_X_COMPIC, QueryTableName), lCompIC)
    iTables.Add(CType(QueryTableName.RSZ_X_SELECT, QueryTableName), lSelect)
    iTables.Add(CType(QueryTableName.RSZ_X_RANGE, QueryTableName), lRange)
    iTables.Add(CType(QueryTableName.RSZ_X_CALC, QueryTableName), lCalc)
    iTables.Add(CType(QueryTableName.RSZ_X_CEL, QueryTableName), lCel)
    iTables.Add(CType(QueryTableName.RSZ_X_VAR, QueryTableName), lVar)

    'for undo
    iTables.Add(CType(QDeTableName.WhereUsed, QDeTableName), lWhereUsed)
    iTables.Add(CType(QDeTableName.StrMemChildMembers, QDeTableName), lStrMemMembers)
    iTables.Add(CType(QDeTableName.StrMemPrio, QDeTableName), lEltPrioStrMem)

    If iCopyInfo Is Nothing Then
      ' Without copy info a plain one with no copy map is used, so UidGet returns each element's
      ' own uid.
      iCopyInfo = New QDbCopyInfo(Nothing)
    End If

    For Each lElement In iElementsToSave
      ' Private elements get no rows of their own. The cross-reference writer lifts their used
      ' elements onto their parent instead.
      If Not lElement.IsPrivate Then
        'don't save private elements which shall be at some point integrated to the normal elements
        lEltDirLine = New RSZ_X_ELTDIR
        lEltDirLine.ELTUID = lElement.UidGet(iCopyInfo)
        If lElement.ToTable(lEltDirLine, iCopyInfo) Then
          lEltDir.Add(lEltDirLine)
        End If

        lEltPropLine = New RSZ_X_ELTPROP
        lEltPropLine.ELTUID = lElement.UidGet(iCopyInfo)
        If lElement.ToTable(lEltPropLine, iCopyInfo) Then
          lEltProp.Add(lEltPropLine)
        End If

        lCelLine = New RSZ_X_CEL
        lCelLine.ELTUID = lElement.UidGet(iCopyInfo)
        If lElement.ToTable(lCelLine, iCopyInfo) Then
          lCel.Add(lCelLine)
        End If

        lVarLine = New RSZ_X_VAR
        lVarLine.VARUNIID = lElement.UidGet(iCopyInfo)
        If lElement.ToTable(lVarLine, iCopyInfo) Then
          lVar.Add(lVarLine)
        End If
        ' Component and provider rows exist only for reusable elements. Their ToTable overloads
        ' return Reusable as well.
        If lElement.Reusable Then
          lCompDirLine = New RSZ_X_COMPDIR
          lCompDirLine.COMPUID = lElement.UidGet(iCopyInfo)
          If lElement.ToTable(lCompDirLine, iCopyInfo) Then
            lCompDir.Add(lCompDirLine)
          End If

          lCompICLine = New RSZ_X_COMPIC
          lCompICLine.COMPUID = lElement.UidGet(iCopyInfo)
          If lElement.ToTable(lCompICLine, iCopyInfo) Then
            lCompIC.Add(lCompICLine)
          End If
        End If

        lElement.ToTable(lEltXRef, iCopyInfo)
        lElement.ToTable(lSelect, iCopyInfo)
        lElement.ToTable(lRange, iCopyInfo)
        lElement.ToTable(lEltAttr, iCopyInfo)
        lElement.ToTable(lCalc, iCopyInfo)

        lElement.ToTable(lEltPrio, iCopyInfo)

        If QDgCapabilities.IsPropertyPrio_New Then
          lElement.ToTable(lEltPrio2, iCopyInfo)
        End If

        If iCopyInfo.IsToUndo Then
          lElement.ToUndoTable(lWhereUsed, iCopyInfo)
          lElement.ToUndoStrMemTable(lStrMemMembers, iCopyInfo)
          lElement.ToUndoStrMemPrioTable(lEltPrioStrMem, iCopyInfo)
        End If

      End If
    Next
    Return True
  End Function

  ''' <summary>
  ''' Fills the directory row. A copied element (Item(Me) true) is saved as non-reusable with no map
  ''' name. The hint records where the default text comes from: this element's own number, an info
  ''' object or another object's value and flag.
  ''' </summary>
  Protected Overridable Function ToTable(ByVal isEltDir As RSZ_X_ELTDIR, ByVal iToTableInfo As QDbCopyInfo) As Boolean
    'complete all columns of isEltDir with the object properties
    Dim lCopy As Boolean = iToTableInfo.Item(Me)
    Dim lTextInput As QDpText

    'now only the following columns are filled-in:
    'DELETED
    'ELTUID
    'DEFAULTHINTFLAG
    'DEFAULTHINT
    'DEFAULTTEXT
    'TXTLG
    'TXTSH
    'DEFTP
    'SUBDEFTP
    'REUSABLE

    lTextInput = Me.Text

    isEltDir.DELETED = ToAbap(False)

    isEltDir.REUSABLE = ToAbap(Reusable AndAlso Not lCopy)

    isEltDir.DEFTP = ToAbap(Me.ElementType)

    isEltDir.ISCELL = ToAbap(False)

    If lCopy Then
      isEltDir.MAPNAME = ""
    Else
      isEltDir.MAPNAME = MapName.AbapValue
    End If

    isEltDir.TRKORR = CorrectionRequest

    Dim lTextObject As IQDNamedObject = lTextInput.GetDefaultObject

    ' When the text defaults from the element itself, the element number is assigned now if
    ' needed. FromTable(EltDir) reads it back as mElementNumber.
    If lTextObject Is Me Then
      isEltDir.DEFAULTHINT = GetElementNumber()    'Hint
      isEltDir.DEFAULTHINTFLAG = ToAbap(QDeLowHighFlag.Constant)
    ElseIf TypeOf lTextObject Is QDbInfoObject Then
      isEltDir.DEFAULTHINT = QDgGlobal.GetValue(lTextObject)
      isEltDir.DEFAULTHINTFLAG = ToAbap(QDeLowHighFlag.InfoObject)
    Else
      isEltDir.DEFAULTHINT = QDgGlobal.GetValue(lTextObject)
      isEltDir.DEFAULTHINTFLAG = ToAbap(QDgGlobal.GetValueFlag(lTextObject))
    End If


    ' A default text is saved with an empty long text and the marker "X" set, matching what
    ' FromTable(EltDir) expects.
    If CType(lTextInput, QDpString).IsDefault Then
      'language neutral default text requested from user
      isEltDir.DEFAULTTEXT = ToAbap(True)
      isEltDir.TXTLG = ""

    Else
      isEltDir.DEFAULTTEXT = ToAbap(False)
      isEltDir.TXTLG = lTextInput.Value()

    End If

    isEltDir.TXTSH = ""


    isEltDir.SUBDEFTP = ToAbap(Me.ElementSubType)
    Return True
  End Function

  ''' <summary>
  ''' A copy gets new ownership data: the current user upper-cased, the current date and time, and
  ''' empty name and timestamp. A saved element keeps its loaded creation and change data.
  ''' NOT_CHANGED is true only when the element is neither changed nor new.
  ''' </summary>
  Protected Overridable Function ToTable(ByVal isCompDir As RSZ_X_COMPDIR, ByVal iToTableInfo As QDbCopyInfo) As Boolean
    'complete all columns of isCompDir with the object properties
    Dim lVersion As Integer

    If iToTableInfo.Item(Me) Then
      'reusing not requested
      isCompDir.COMPID = ""
      isCompDir.CHANGED_WITH = ""
      isCompDir.NOT_CHANGED = ToAbap(False)

      isCompDir.OWNER = QDgGlobal.UserName.ToUpper

      isCompDir.CREATEDDAT = ToAbap(DateTime.Now.Date)
      isCompDir.CREATEDTIM = ToAbap(DateTime.Now.TimeOfDay)

      isCompDir.TIMESTMP = ""

      isCompDir.TSTPNM = QDgGlobal.UserName.ToUpper
      isCompDir.TSTPDAT = ToAbap(Now.Date)
      isCompDir.TSTPTIM = ToAbap(Now.TimeOfDay)
      isCompDir.ACCESS = ToAbap(AccessAllowed())

    Else
      'reusing requested
      isCompDir.COMPID = Me.Name().AbapValue

      If TypeOf Me Is QDbQuery Then
        isCompDir.CHANGED_WITH = ToAbap(LastChanged.ChangedWith)
      Else
        isCompDir.CHANGED_WITH = ""
      End If

      isCompDir.NOT_CHANGED = ToAbap(Not Changed AndAlso Not IsNew)

      isCompDir.OWNER = Created.Name
      isCompDir.CREATEDDAT = ToAbap(Created.Date)
      isCompDir.CREATEDTIM = ToAbap(Created.Time)
      isCompDir.TIMESTMP = mTimeStamp
      isCompDir.TSTPNM = LastChanged.Name
      isCompDir.TSTPDAT = ToAbap(LastChanged.Date)
      isCompDir.TSTPTIM = ToAbap(LastChanged.Time)
      isCompDir.ACCESS = ToAbap(AccessAllowed())

    End If

    isCompDir.COMPDIM = CStr(0)
    isCompDir.OBJSTAT = "ACT"

    'delivery of version of new elements
    lVersion = Me.VersionToSave
    isCompDir.VERSION = ToAbap(lVersion)

    Return Reusable

  End Function

  ''' <summary>
  ''' Needs an info provider, since its Name is read. ToTables calls this only for reusable
  ''' elements.
  ''' </summary>
  Protected Overridable Function ToTable(ByVal isCompIc As RSZ_X_COMPIC, ByVal iToTableInfo As QDbCopyInfo) As Boolean

    isCompIc.INFOCUBE = Me.InfoProvider.Name.Value

    isCompIc.FOLDER = Me.InfoProviderFolder

    Return Reusable

  End Function

  ''' <summary>
  ''' Writes the property row, mirroring FromTable(EltProp). Dependent columns are emptied when what
  ''' they depend on is missing.
  ''' </summary>
  Protected Overridable Function ToTable(ByVal isEltProp As RSZ_X_ELTPROP, ByVal iToTableInfo As QDbCopyInfo) As Boolean
    'complete all columns of isEltProp with the object properties

    'ELTUID
    'NUM_SCALE
    'NUM_PREC
    'EMPHASIS
    'FORMULACOLLSN
    'SIGNINV
    'TCUR
    'TCURFLAG
    'UNIT_CONV
    'INPUT_MODE
    'STRMEM_LAGGR
    'STRMEM_PLEVEL
    'STRMEM_CUMUL
    'STRMEM_DIS
    'NSUBR
    'PLEVEL
    'LAGGR_DIR
    'DRILLSTATE

    isEltProp.NUM_SCALE = mScalingFactor.AbapValue
    isEltProp.NUM_PREC = mDecimalPlaces.AbapValue
    isEltProp.EMPHASIS = mHighlight.AbapValue
    isEltProp.FORMULACOLLSN = mFormulaCollision.AbapValue
    isEltProp.HIDDEN = mHidden.AbapValue
    isEltProp.SIGNINV = mSignInversion.AbapValue

    ' A conversion type that cannot be determined or is empty writes "". The target columns are
    ' then emptied as well.
    If QDgConstants.Values.IsDefaultNotDeterminable(mConversionTypeCurrency.Value) OrElse
        QDgConstants.Values.IsEmpty(mConversionTypeCurrency.Value) Then
      isEltProp.CTTNM = ""
    Else
      isEltProp.CTTNM = QDgGlobal.GetValue(mConversionTypeCurrency.Value)
    End If

    If isEltProp.CTTNM <> "" Then
      ' A target is written only for a set conversion type and only when it is a constant, that
      ' is, not from a variable, not from an info object and not empty. Example: conversion type
      ' set with a variable target gives TCUR "" and TCURFLAG "".
      If QDgConstants.Values.IsFromVariable(mTargetCurrency.Value) OrElse
                QDgConstants.Values.IsFromInfoObject(mTargetCurrency.Value) OrElse
                QDgConstants.Values.IsEmpty(mTargetCurrency.Value) Then
        isEltProp.TCUR = ""
        isEltProp.TCURFLAG = ""
      Else
        isEltProp.TCUR = QDgGlobal.GetValue(mTargetCurrency.Value, iToTableInfo)
        isEltProp.TCURFLAG = ToAbap(QDgGlobal.GetValueFlag(mTargetCurrency.Value))
      End If
    Else
      isEltProp.TCUR = ""
      isEltProp.TCURFLAG = ""
    End If


    If QDgConstants.Values.IsDefaultNotDeterminable(mConversionTypeUnit.Value) OrElse
        QDgConstants.Values.IsEmpty(mConversionTypeUnit.Value) Then
      isEltProp.UOMNM = ""
    Else
      isEltProp.UOMNM = QDgGlobal.GetValue(mConversionTypeUnit.Value)
    End If

    If isEltProp.UOMNM <> "" Then
      If QDgConstants.Values.IsFromVariable(mTargetUnit.Value) OrElse
              QDgConstants.Values.IsFromInfoObject(mTargetUnit.Value) OrElse
              QDgConstants.Values.IsEmpty(mTargetUnit.Value) Then
        isEltProp.TUOM = ""
        isEltProp.TUOMFLAG = ""
      Else
        isEltProp.TUOM = QDgGlobal.GetValue(mTargetUnit.Value, iToTableInfo)
        isEltProp.TUOMFLAG = ToAbap(QDgGlobal.GetValueFlag(mTargetUnit.Value))
      End If

    Else
      isEltProp.TUOM = ""
      isEltProp.TUOMFLAG = ""
    End If

    isEltProp.INPUT_MODE = pInputMode.AbapValue

    'RSZ_X_ELTPROP
    isEltProp.STRMEM_LAGGR = mLocalAggregationOnResult.AbapValue

    isEltProp.STRMEM_PLEVEL = mLocalAggregationOnItems.AbapValue

    ' The "#" default marker goes back unchanged. Otherwise the boolean is written; NSUBR is
    ' written negated.
    If mLocalAggregationCumulated.AbapValue = "#" Then
      isEltProp.STRMEM_CUMUL = mLocalAggregationCumulated.AbapValue
    Else
      isEltProp.STRMEM_CUMUL = ToAbap(mLocalAggregationCumulated.Value)
    End If

    If mLocalAggregationWithSubResults.AbapValue = "#" Then
      isEltProp.NSUBR = mLocalAggregationWithSubResults.AbapValue
    Else
      isEltProp.NSUBR = ToAbap(Not mLocalAggregationWithSubResults.Value)
    End If


    'PLEVEL (obsolete) always initial
    isEltProp.LAGGR_DIR = mLocalAggregationAxis.AbapValue
    isEltProp.PLEVEL = ""

    If QDgCapabilities.IsDrillState() Then
      isEltProp.DRILLSTATE_EXEC = mDrillState.AbapValue
    End If

    If QDgCapabilities.IsDisaggregation() Then

      ' Selections with NO2 aggregation save the NO2 disaggregation property. All other elements
      ' save the plain one.
      If TypeOf Me Is QDbSelection Then
        If CType(Me, QDbSelection).AggregationType = QDeAggregationType.NO2 Then
          isEltProp.STRMEM_DIS = mDisaggregationNO2.AbapValue
        Else
          isEltProp.STRMEM_DIS = mDisaggregation.AbapValue
        End If
      Else
        isEltProp.STRMEM_DIS = mDisaggregation.AbapValue
      End If

      ' A disaggregation other than "0" writes a reference: the function value when it is default
      ' or all zeros, this element's possibly copied uid for THIS, or the uid of the referenced
      ' element for FOLLOWING. When that element is not in the global registry the column stays as
      ' it was.
      If mDisaggregation.Value <> "0" Then
        If mDisaggregationFunction.IsDefault OrElse
           mDisaggregationFunction.AbapValue = "0000000000000000000000000" Then
          isEltProp.STRMEM_DISREF = mDisaggregationFunction.Value
        ElseIf mDisaggregationFunction.Value = "THIS" Then
          isEltProp.STRMEM_DISREF = UidGet(iToTableInfo)
        ElseIf mDisaggregationFunction.Value = "FOLLOWING" Then
          Dim lElement As QDbElement = QDgGlobal.Elements.Item(mDisaggregationReference.Value)
          If lElement IsNot Nothing Then
            isEltProp.STRMEM_DISREF = lElement.UidGet(iToTableInfo)
          End If
        End If
      End If
      'note: RKZ000 not supported (already integrated in RSZ_X_ELTPROP)
    End If

    If QDgCapabilities.IsPropertyPrio_New Then
      If QDgCapabilities.IsNewPropertyDefaultValue Then
        isEltProp.PROPVERS = "3"
      Else
        isEltProp.PROPVERS = "1"
      End If
    End If

    isEltProp.SWITCHID = Switch.Value

    Return True
  End Function

  ''' <summary>
  ''' The base element writes no cell or variable row. Subtypes return True after filling the row.
  ''' </summary>
  Protected Overridable Function ToTable(ByVal isCel As RSZ_X_CEL, ByVal iToTableInfo As QDbCopyInfo) As Boolean

    Return False

  End Function

  Protected Overridable Function ToTable(ByVal isVar As RSZ_X_VAR, ByVal iToTableInfo As QDbCopyInfo) As Boolean

    Return False

  End Function


  ''' <summary>
  ''' Each source element numbers its used elements from 1, independent of any other source.
  ''' </summary>
  Protected Overridable Function ToTable(ByVal itEltXRef As RSZ_X_ELTXREFTable, ByVal iToTableInfo As QDbCopyInfo) As Boolean
    Return ToTable(Me, 0, itEltXRef, iToTableInfo)
  End Function

  ''' <summary>
  ''' Walks Using in order and writes one cross-reference row per target. cPosition is shared ByRef,
  ''' so positions continue across the call.
  ''' </summary>
  Protected Friend Overridable Function ToTable(ByVal iSource As QDbElement,
                                                ByRef cPosition As Integer,
                                                ByVal itEltXRef As RSZ_X_ELTXREFTable,
                                                ByVal iToTableInfo As QDbCopyInfo) As Boolean

    Dim lUsed As QDbElement

    For Each lUsed In [Using]
      ToTable(iSource, lUsed, cPosition, itEltXRef, iToTableInfo)
    Next

    Return True

  End Function

  Protected Friend Overridable Function ToTable(ByVal iSource As QDbElement, ByVal iTarget As QDbElement,
                                                ByRef cPosition As Integer,
                                                ByVal itEltXRef As RSZ_X_ELTXREFTable,
                                                ByVal iToTableInfo As QDbCopyInfo) As Boolean

    Dim lLine As RSZ_X_ELTXREF = Nothing

    ' A private target gets no row of its own. Its used elements are written with iSource as
    ' source and numbered from 1 again.
    If iTarget.IsPrivate Then
      'don't write private elements (like empty attribute)
      iTarget.ToTable(iSource, 0, itEltXRef, iToTableInfo)

    Else
      ' CreateXREFLine returns the existing row when the pair already has one, so repeated links
      ' collapse into one row and only its position is overwritten.
      lLine = CreateXREFLine(itEltXRef, iSource, iTarget, iToTableInfo)
      cPosition += 1
      lLine.POSN = ToAbap(cPosition, 10)

      iTarget.ToTable(iSource, lLine, iToTableInfo)

      Dim lFlatPosition As Integer

      ' For undo within a query, a target that also appears in the sheet's flat list gets a second
      ' row from the sheet with FLAT_POSN set to its flat index plus 1, which FromTableFlatPosn
      ' reads back.
      If iToTableInfo.IsToUndo AndAlso
        iToTableInfo.Query IsNot Nothing Then
        'special case writing flat hierarchy
        lFlatPosition = iToTableInfo.Query.Sheet.Flat.Using.IndexOf(iTarget)
        If lFlatPosition > -1 Then
          lFlatPosition += 1
          lLine = CreateXREFLine(itEltXRef, iToTableInfo.Query.Sheet, iTarget, iToTableInfo)
          lLine.FLAT_POSN = ToAbap(lFlatPosition, 10)
          iTarget.ToTable(iToTableInfo.Query.Sheet, lLine, iToTableInfo)
        End If
      End If

    End If

    Return True

  End Function

  ''' <summary>
  ''' The target fills its own uid and its single area type into the row.
  ''' </summary>
  Protected Friend Overridable Function ToTable(ByVal iSource As QDbElement,
                  ByVal isEltXRef As RSZ_X_ELTXREF, ByVal iToTableInfo As QDbCopyInfo) As Boolean

    isEltXRef.TELTUID = UidGet(iToTableInfo)
    isEltXRef.LAYTP = ToAbap(AreaType)

    Return True

  End Function

  ''' <summary>
  ''' Writes one undo row per where-used element unless an equal pair is already present. The
  ''' existence check scans the whole table, so the cost grows with its size. FromUndoTable restores
  ''' these links and the expanded state.
  ''' </summary>
  Protected Overridable Function ToUndoTable(ByVal itWhereUsed As RSZ_X_ELTXREFTable, ByVal iToTableInfo As QDbCopyInfo) As Boolean
    Dim lExists As Boolean
    Dim lLine As RSZ_X_ELTXREF
    Dim lWhereUsed As QDbElement

    For Each lWhereUsed In WhereUsed()


      lExists = False
      For Each lLine In itWhereUsed
        If lLine.SELTUID = Uid AndAlso
                  lLine.TELTUID = lWhereUsed.Uid Then
          lExists = True
          Exit For
        End If
      Next
      If Not lExists Then

        lLine = New RSZ_X_ELTXREF
        itWhereUsed.Add(lLine)

        lLine.SELTUID = Uid
        lLine.TELTUID = lWhereUsed.Uid
        lLine.LAYTP = ToAbap(QDeAreaType.WhereUsedInfo)
        lLine.OPTIONAL = ToAbap(pUndoExpanded)

      End If
    Next

  End Function

  Protected Overridable Function ToUndoStrMemTable(ByVal itStrMemChildMembers As RSZ_X_ELTXREFTable, ByVal iToTableInfo As QDbCopyInfo) As Boolean
    Return True
  End Function

  ''' <summary>
  ''' Base elements write no select, range, attribute, calculation or priority rows. ToTables
  ''' ignores the return values of these table-level overloads.
  ''' </summary>
  Protected Overridable Function ToTable(ByVal itSelect As RSZ_X_SELECTTable, ByVal iToTableInfo As QDbCopyInfo) As Boolean
    Return False
  End Function

  Protected Overridable Function ToTable(ByVal itRange As RSZ_X_RANGETable, ByVal iToTableInfo As QDbCopyInfo) As Boolean
    Return False
  End Function

  Protected Overridable Function ToTable(ByVal itEltAttr As RSZ_X_ELTATTRTable, ByVal iToTableInfo As QDbCopyInfo) As Boolean
    Return False
  End Function

  Protected Overridable Function ToTable(ByVal itCalc As RSZ_X_CALCTable, ByVal iToTableInfo As QDbCopyInfo) As Boolean
    Return False
  End Function

  Protected Overridable Function ToTable(ByVal itEltPrio As RSZ_X_ELTPRIOTable, ByVal iToTableInfo As QDbCopyInfo) As Boolean
    Return False
  End Function

  Protected Overridable Function ToTable(ByVal itEltPrio2 As RSZ_X_ELTPRIO_2Table, ByVal iToTableInfo As QDbCopyInfo) As Boolean
    Return False
  End Function

  Protected Overridable Function ToUndoStrMemPrioTable(ByVal itStrMemPrio As RSZ_X_ELTPRIOTable, ByVal iToTableInfo As QDbCopyInfo) As Boolean
    Return True
  End Function

#End Region

#End Region

#Region "RaiseUsingEvents"

  ''' <summary>
  ''' Nesting counter shared by all elements: 0 allows using refreshes, any higher value holds them
  ''' back. Example: Forbid, Forbid, Allow leaves 1, so refreshes stay off.
  ''' </summary>
  Private Shared msRaiseUsingEvents As Integer = 0

  Protected Shared ReadOnly Property RaiseUsingEvents() As Boolean
    Get
      Return msRaiseUsingEvents = 0
    End Get
  End Property

  ''' <summary>
  ''' Clamps at 0, so an extra Allow cannot leave the counter negative, which would otherwise need
  ''' an extra Forbid before a Forbid took effect.
  ''' </summary>
  Protected Shared Sub RaiseUsingEventsAllow()
    msRaiseUsingEvents -= 1

    If msRaiseUsingEvents < 0 Then
      msRaiseUsingEvents = 0
    End If

  End Sub

  Protected Shared Sub RaiseUsingEventsForbid()
    msRaiseUsingEvents += 1

  End Sub

  ''' <summary>
  ''' Drops every hold at once, whatever its nesting.
  ''' </summary>
  Public Shared Sub RaiseUsingEventsClear()
    msRaiseUsingEvents = 0
  End Sub

#End Region

#Region "Using relationshp"

  ''' <summary>
  ''' A change reported by the Using list becomes a UsingOnly change notification, but not while
  ''' refreshes are held back.
  ''' </summary>
  Private Sub RedisplayNecessaryHandler(ByVal iSender As Object, ByVal iEventArgs As QDaChangeDetailEventArgs) Handles mUsing.RedisplayNecessary

    If RaiseUsingEvents() Then
      OnElementChanged(QDaChangeDetailEventArgs.UsingOnly)
    End If

  End Sub

#Region "Method UsingAdd"

  Private mUsingAddRecursion As Boolean
  ''' <summary>
  ''' Links both directions. Adding the child, raising ElementAdd, marking this element changed and
  ''' calling WhereUsedAdd happen under a guard, since WhereUsedAdd calls back into UsingAdd(Me). A
  ''' child already in Using is ignored. The guard is cleared before UsingRefresh so that the
  ''' refresh can add further usings.
  ''' </summary>
  Public Overridable Sub UsingAdd(ByVal iElement As QDbElement)
    If Not mUsingAddRecursion AndAlso Not [Using].Contains(iElement) Then
      mUsingAddRecursion = True

      [Using].IsReadOnly = False
      [Using].Add(iElement)
      OnElementAdd(New QDaElementEventArgs(iElement))

      UsingChanged(iElement)
      iElement.WhereUsedAdd(Me)

      mUsingAddRecursion = False

      If RaiseUsingEvents() Then
        UsingRefresh()
      End If

    End If
  End Sub

#End Region

#Region "Method UsingClear"

  Private mUsingClearRecursion As Boolean
  ''' <summary>
  ''' Removes from a copy of the list, because each UsingRemove changes Using while it is iterated.
  ''' </summary>
  Public Overridable Sub UsingClear()
    Dim lUsing As ArrayList = New ArrayList([Using])
    Dim lThisElement As QDbElement

    If Not mUsingClearRecursion Then
      mUsingClearRecursion = True
      For Each lThisElement In lUsing
        UsingRemove(lThisElement)
      Next
      mUsingClearRecursion = False
    End If

  End Sub
#End Region

#Region "Method UsingRemove"

  Private mUsingRemoveRecursion As Boolean
  ''' <summary>
  ''' Mirror of UsingAdd. The guard stops the call back from WhereUsedRemove, and ElementRemove
  ''' carries the removed child.
  ''' </summary>
  Public Overridable Sub UsingRemove(ByVal iElement As QDbElement)
    If Not mUsingRemoveRecursion AndAlso UsingContains(iElement) Then
      mUsingRemoveRecursion = True

      [Using].IsReadOnly = False
      If [Using].Contains(iElement) Then
        [Using].Remove(iElement)
      End If
      OnElementRemove(New QDaElementEventArgs(iElement))

      UsingChanged(iElement)
      iElement.WhereUsedRemove(Me)

      mUsingRemoveRecursion = False
      If RaiseUsingEvents() Then
        UsingRefresh()
      End If
    End If

  End Sub

#End Region

  ''' <summary>
  ''' Sets the own flag directly, not through the Changed setter, so linking does not start a
  ''' UsingRefresh of its own.
  ''' </summary>
  Protected Overridable Sub UsingChanged(ByVal iElement As QDbElement)
    mChanged = True
  End Sub

#Region "Method WhereUsedAdd"

  Private mWhereUsedAddRecursion As Boolean

  ''' <summary>
  ''' The other half of the link. Whether the link starts from UsingAdd or from here, the two guards
  ''' stop the mutual calls after one round, and both lists end up holding the pair.
  ''' </summary>
  Public Overridable Sub WhereUsedAdd(ByVal iElement As QDbElement)
    If Not mWhereUsedAddRecursion AndAlso Not WhereUsed.Contains(iElement) Then
      mWhereUsedAddRecursion = True
      WhereUsed.IsReadOnly = False
      WhereUsed.Add(iElement)
      iElement.UsingAdd(Me)

      mWhereUsedAddRecursion = False
    End If
  End Sub

#End Region

#Region "Method WhereUsedClear"

  Private mWhereUsedClearRecursion As Boolean = False
  ''' <summary>
  ''' Always removes the first entry, because each removal shrinks the list. Refreshes are held back
  ''' meanwhile, so the using elements do not refresh once per removal.
  ''' </summary>
  Public Overridable Sub WhereUsedClear()
    If Not mWhereUsedClearRecursion Then
      mWhereUsedClearRecursion = True
      RaiseUsingEventsForbid()
      While WhereUsed.Count > 0
        WhereUsedRemove(WhereUsed(0))
      End While
      RaiseUsingEventsAllow()
      mWhereUsedClearRecursion = False
    End If
  End Sub

#End Region

#Region "Method WhereUsedRemove"

  Private mWhereUsedRemoveRecursion As Boolean
  ''' <summary>
  ''' Also removes Me from the user's Using list. The guard stops that call from coming back here.
  ''' </summary>
  Public Overridable Sub WhereUsedRemove(ByVal iElement As QDbElement)
    If Not mWhereUsedRemoveRecursion Then
      mWhereUsedRemoveRecursion = True
      If WhereUsed.Contains(iElement) Then
        WhereUsed.IsReadOnly = False
        WhereUsed.Remove(iElement)
        iElement.UsingRemove(Me)
      End If

      mWhereUsedRemoveRecursion = False
    End If
  End Sub

#End Region

#End Region

#Region "UsingDeep"

  ''' <summary>
  ''' Pre-order walk: the element comes before what it uses, so ElementsToSave starts with the root.
  ''' A query's QDbAreaQueryVariable child is not walked; that branch calls Debugger.Break instead.
  ''' </summary>
  Protected Overridable Sub UsingDeep(ByVal cElements As QDcElement)
    Dim lElement As QDbElement

    If Not cElements.Contains(Me) Then
      cElements.Add(Me)
    End If

    For Each lElement In [Using].ToArray()
      If TypeOf Me Is QDbQuery AndAlso TypeOf lElement Is QDbAreaQueryVariable Then
        Debugger.Break()
      Else
        lElement.UsingDeep(cElements)
      End If
    Next

  End Sub

  Public Function UsingDeep() As QDcElement
    Dim lElements As QDcElement

    lElements = New QDcElement("QDbElement::UsingDereferenced")

    UsingDeep(lElements)

    Return lElements
  End Function

#End Region

#Region "Method UsingIndexOf"

  ''' <summary>
  ''' Reads or moves a used element's position. Moving sets Changed, which runs UsingRefresh while
  ''' refreshes are allowed.
  ''' </summary>
  Public Overridable Property UsingIndexOf(ByVal iElement As QDbElement) As Integer
    Get

      Return [Using].IndexOf(iElement)

    End Get
    Set(ByVal Value As Integer)

      [Using].IndexOf(iElement) = Value

      Changed() = True

    End Set
  End Property

#End Region

#Region "Method UsingIndexOf (FlatPosition)"

  Public Overridable Property UsingIndexOf(ByVal iUid As String) As Integer
    Get

      Return [Using].IndexOf(iUid)

    End Get
    Set(ByVal Value As Integer)

      [Using].IndexOf(iUid) = Value

      Changed() = True

    End Set
  End Property

#End Region

#Region "Method UsingReplace"

  ''' <summary>
  ''' Keeps the old element's slot: UsingAdd appends the new element and the index setter moves it
  ''' back. Example: old at index 2, so the new element ends at index 2. When the old element is not
  ''' used, nothing changes.
  ''' </summary>
  Public Overridable Function UsingReplace(ByVal iElementOld As QDbElement, ByVal iElementNew As QDbElement) As Boolean

    Dim lPosition As Integer

    lPosition = UsingIndexOf(iElementOld)

    If lPosition >= 0 Then
      UsingRemove(iElementOld)
      UsingAdd(iElementNew)
      UsingIndexOf(iElementNew) = lPosition
    End If

  End Function

#End Region

#Region "Method UsingContains"

  Public Overridable Function UsingContains(ByVal iElement As QDbElement) As Boolean
    Return [Using].Contains(iElement)
  End Function

#End Region

#Region "Method UsingRefresh"

  ''' <summary>
  ''' Applies a difference: elements in both lists are dropped from both, then the remaining old
  ''' ones are unlinked and the remaining new ones linked. Example: old {V1,V2}, new {V2,V3} removes
  ''' V1 and adds V3. Refreshes are held back so the links made here do not refresh again, and one
  ''' UsingOnly change is raised at the end when anything changed.
  ''' </summary>
  Protected Function UsingRefreshSet(ByVal iOldElements As QDcElement, ByVal iNewElements As QDcElement) As Boolean

    Dim lElement As QDbElement
    Dim lPosition As Integer
    Dim lChanged As Boolean

    RaiseUsingEventsForbid()

    lPosition = 0
    While lPosition < iNewElements.Count
      lElement = iNewElements(lPosition)

      If iOldElements.Contains(lElement) Then
        'so not new Using to add
        iOldElements.Remove(lElement)
        iNewElements.Remove(lElement)
        ' Removing the current element shifts the next one into this slot, so the index steps back
        ' before the increment.
        lPosition -= 1
      End If
      lPosition += 1
    End While

    'now iOldElements contains all Usings to be deleted
    For Each lElement In iOldElements
      UsingRemove(lElement)
      lChanged = True
    Next

    'now iNewElements contains all new Usings to be added
    For Each lElement In iNewElements
      UsingAdd(lElement)
      lChanged = True
    Next

    If lChanged Then
      OnElementChanged(QDaChangeDetailEventArgs.UsingOnly)
    End If

    RaiseUsingEventsAllow()

    Return lChanged

  End Function

  ''' <summary>
  ''' Builds the wanted variables (from the text when parsing is on, target currency or unit
  ''' variables, and conversion-type target variables) and the managed current ones. Usings outside
  ''' the managed kinds never appear in the old list, so the refresh leaves them in place.
  ''' </summary>
  Protected Overridable Sub UsingRefreshGet(ByVal eElementsOld As QDcElement,
                                            ByVal eElementsNew As QDcElement)
    Dim lElement As QDbElement
    Dim lVariable As QDbVariable
    Dim lConversionTypeCurrencyValue As QDbValueTranslationTypeCurrency
    Dim lConversionTypeUnitValue As QDbValueTranslationTypeUnit

    eElementsOld.Clear()
    eElementsNew.Clear()

    If pParseTextForVariables Then
      eElementsNew.AddRange(
        CType(QDbVariable.Parse(Text.ValueResolved, "3"), QDcElement), True)
    End If

    If TypeOf TargetCurrency.Value Is QDbVariable Then
      eElementsNew.Add(TargetCurrency.Value)
    End If

    If TypeOf TargetUnit.Value Is QDbVariable Then
      eElementsNew.Add(TargetUnit.Value)
    End If

    If TypeOf ConversionTypeCurrency.Value Is QDbValueTranslationTypeCurrency Then
      lConversionTypeCurrencyValue = CType(ConversionTypeCurrency.Value, QDbValueTranslationTypeCurrency)

      If lConversionTypeCurrencyValue.TargetCurrencyVariables.Count > 0 Then
        eElementsNew.AddRange(CType(
          lConversionTypeCurrencyValue.TargetCurrencyVariables, QDcElement), True)
      End If
    End If

    If TypeOf ConversionTypeUnit.Value Is QDbValueTranslationTypeUnit Then
      lConversionTypeUnitValue = CType(ConversionTypeUnit.Value, QDbValueTranslationTypeUnit)

      If lConversionTypeUnitValue.TargetUnitVariables.Count > 0 Then
        eElementsNew.AddRange(CType(
          lConversionTypeUnitValue.TargetUnitVariables, QDcElement), True)
      End If
    End If


    For Each lElement In [Using]

      If TypeOf lElement Is QDbVariable Then
        lVariable = CType(lElement, QDbVariable)
        ' Only formula variables and value variables on a currency or unit characteristic count as
        ' managed. Any other used variable stays untouched.
        If lVariable.VariableType.ValueResolved = "3" Then      '- formula variable
          eElementsOld.Add(lVariable)                           'not needed
        End If

        If lVariable.VariableType.ValueResolved = "1" Then      'only relevant for value variables
          'Variable with value
          If TypeOf lVariable.Characteristic.BaseCharacteristic Is QDmCurrency Then
            eElementsOld.Add(lVariable)     'old value
          End If
          If TypeOf lVariable.Characteristic.BaseCharacteristic Is QDmUnit Then
            eElementsOld.Add(lVariable)     'old value
          End If
        End If

      End If

    Next
  End Sub

  Private mRefreshOldElements As QDcElement
  Private mRefreshNewElements As QDcElement
  ''' <summary>
  ''' Skipped while initializing or disposing. The two lists are member fields reused on each call,
  ''' and UsingRefreshGet clears them first.
  ''' </summary>
  Public Sub UsingRefresh()

    If Not mInitializing AndAlso Not pIsDisposing Then
      If mRefreshOldElements Is Nothing Then
        mRefreshOldElements = New QDcElement(QDgGlobal.DisplayClassAndMethod() & "- old Elements")
      End If

      If mRefreshNewElements Is Nothing Then
        mRefreshNewElements = New QDcElement(QDgGlobal.DisplayClassAndMethod() & "- new Elements")
      End If

      UsingRefreshGet(mRefreshOldElements, mRefreshNewElements)

      'generate difference
      UsingRefreshSet(mRefreshOldElements, mRefreshNewElements)
    End If

  End Sub

#End Region

#End Region

#Region "WhereUsed relationship"

  ''' <summary>
  ''' Hands the Using list to the base class as this element's dependencies.
  ''' </summary>
  Protected Overrides ReadOnly Property Deps() As QDcCollectionBase
    Get
      Return mUsing
    End Get
  End Property

#End Region

#Region "Method Copy"

  ''' <summary>
  ''' Collects the copy set, gives each member a new virtual uid (cells keep theirs unless
  ''' CopyWithCells), serializes the set with ToTables and rebuilds it with FromTables against the
  ''' global registry, so references to elements outside the set resolve to the existing instances.
  ''' Returns the copy of Me. The ByRef copy info gives the caller the old-to-new map that Exchange
  ''' uses.
  ''' </summary>
  Public Function Copy(ByVal iCopyMode As QDeMode,
                       Optional ByRef eCopyInfo As QDbCopyInfo = Nothing) As QDbElement
    Dim lCopyList As QDcElement
    Dim lCopied As Hashtable
    Dim lTables As Hashtable

    Dim lCopiedElement As QDbElement
    Dim lCopiedUid As String

    lCopyList = New QDcElement(QDgGlobal.DisplayClassAndMethod() & "- CopyList")
    lCopied = New Hashtable

    If eCopyInfo Is Nothing Then
      lTables = New Hashtable
      eCopyInfo = New QDbCopyInfo(lTables)
    Else
      lTables = eCopyInfo.CopyHash
    End If

    CopyListGetCore(iCopyMode, lCopyList)

    'generate new uids
    For Each lCopiedElement In lCopyList
      If TypeOf lCopiedElement Is IQDCell AndAlso
         Not eCopyInfo.CopyWithCells Then
        'reuse cell uid if no new cells have to be created
        lTables.Add(lCopiedElement, lCopiedElement.Uid)
      Else
        lTables.Add(lCopiedElement, QDgGlobal.NewVirtualUid())
      End If

    Next

    ToTables(lCopied, lCopyList, eCopyInfo)

    lCopiedUid = CStr(lTables.Item(Me))

    lCopiedElement = FromTables(lCopied, lCopiedUid,
                                QDgGlobal.Elements)

    Return lCopiedElement

  End Function


#Region "Method CopyListGet"

  Private mCopyListRecursion As Boolean

  ''' <summary>
  ''' A reusable element is copied only in Deep or FlatWithRoot mode. FlatWithRoot copies the root
  ''' and then walks the children in Flat mode, so reusable children are referenced, not copied.
  ''' Example: FlatWithRoot on reusable Q that uses reusable R and non-reusable F copies Q and F.
  ''' Single mode copies no children.
  ''' </summary>
  Protected Sub CopyListGetCore(ByVal iCopyMode As QDeMode,
                                ByVal cCopyList As QDcElement)
    Dim lChildCopyMode As QDeMode
    Dim lChild As QDbElement

    If Not mCopyListRecursion AndAlso Not cCopyList.Contains(Me) Then
      mCopyListRecursion = True

      Log.Debug.Assert(cCopyList IsNot Nothing,
                QDgGlobal.DisplayClassAndMethod() & "- cCopyList can't be nothing")

      If Not Reusable OrElse
         iCopyMode = QDeMode.Deep OrElse
         iCopyMode = QDeMode.FlatWithRoot Then

        If CopyListAdd(iCopyMode, cCopyList) Then

          If iCopyMode = QDeMode.FlatWithRoot Then
            lChildCopyMode = QDeMode.Flat
          Else
            lChildCopyMode = iCopyMode
          End If

          If lChildCopyMode <> QDeMode.Single Then
            For Each lChild In [Using]
              'component copying leads to copying of all subcomponents
              lChild.CopyListGetCore(lChildCopyMode, cCopyList)
            Next
          End If

        End If
      End If

      mCopyListRecursion = False
    End If

  End Sub


#End Region

  ''' <summary>
  ''' Hook that adds the element. Returning False keeps its children out of the copy.
  ''' </summary>
  Protected Overridable Function CopyListAdd(ByVal iCopyMode As QDeMode,
                                             ByVal cCopyList As QDcElement) As Boolean

    cCopyList.Add(Me)

    Return True

  End Function

#End Region

#Region "Exchange"

  ''' <summary>
  ''' Two passes over the copy map. Sources of the same type as Me are exchanged first, then all
  ''' others. In the second pass a missing target makes the result False, except for an inverse
  ''' formula, which is skipped.
  ''' </summary>
  Public Function Exchange(ByVal iElementTarget As QDbElement, ByVal iCopyInfo As QDbCopyInfo) As Boolean

    Dim lContinue As Boolean = True
    Dim lSource As QDbElement
    Dim lTarget As QDbElement
    Dim lKeyValuePair As DictionaryEntry

    Dim lEnumerator As IDictionaryEnumerator = iCopyInfo.CopyHash.GetEnumerator

    While lEnumerator.MoveNext

      lKeyValuePair = CType(lEnumerator.Current, DictionaryEntry)

      lSource = CType(lKeyValuePair.Key, QDbElement)
      lTarget = QDgGlobal.Elements(lKeyValuePair.Value.ToString)

      If lSource.GetType Is Me.GetType Then
        lSource.ExchangeElement(lTarget, iCopyInfo)
      End If

    End While

    lEnumerator = iCopyInfo.CopyHash.GetEnumerator()

    While lEnumerator.MoveNext
      lKeyValuePair = CType(lEnumerator.Current, DictionaryEntry)

      lSource = CType(lKeyValuePair.Key, QDbElement)

      lTarget = QDgGlobal.Elements(lKeyValuePair.Value.ToString)

      'avoid corrupting inverse Formulas
      If lTarget Is Nothing AndAlso TypeOf lSource Is IQDFormulaInverse AndAlso CType(lSource, IQDFormulaInverse).IsInverse Then
        Continue While
      ElseIf lTarget Is Nothing Then
        lContinue = False
        Continue While
      End If

      If lSource.GetType IsNot Me.GetType Then
        lContinue = lContinue AndAlso lSource.ExchangeElement(lTarget, iCopyInfo)
      End If
    End While

    Return lContinue

  End Function

  ''' <summary>
  ''' Each user of this element that is not itself in the copy map switches to the target. The
  ''' snapshot is needed because switching changes WhereUsed.
  ''' </summary>
  Protected Overridable Function ExchangeElement(ByVal iElementTarget As QDbElement,
                                                 ByVal iCopyInfo As QDbCopyInfo) As Boolean

    Dim lWhereUsed As QDbElement

    For Each lWhereUsed In WhereUsed.ToArray()
      If Not iCopyInfo.Item(lWhereUsed) Then     'do not exchange from where used copies
        lWhereUsed.ExchangeElementDetail(Me, iElementTarget, iCopyInfo)
      End If
    Next

    Return True

  End Function

  ''' <summary>
  ''' Remove then add, so the target is appended at the end of Using and does not keep the source's
  ''' position, unlike UsingReplace.
  ''' </summary>
  Protected Overridable Sub ExchangeElementDetail(ByVal iElementSource As QDbElement, ByVal iElementTarget As QDbElement,
                                                  ByVal iCopyInfo As QDbCopyInfo)

    UsingRemove(iElementSource)
    UsingAdd(iElementTarget)

  End Sub

#End Region

#Region "Remove"

  ''' <summary>
  ''' Deep mode skips the checks. A reusable non-query element is only unlinked from users outside
  ''' the remove list. Any other element goes through DeleteInternal, which calls the server only
  ''' when IsDelete is set. eWhereUsed collects the blocking users.
  ''' </summary>
  Public Overridable Function Remove(ByVal iRemoveInfo As QDbDeleteInfo,
                                     Optional ByRef eWhereUsed As QDcWhereUsedInfo = Nothing) As Boolean
    Dim lRemoveList As QDcElement
    Dim lStatus As Boolean

    lRemoveList = New QDcElement(QDgGlobal.DisplayClassAndMethod() & "- RemoveList")

    lStatus = iRemoveInfo.DeleteType = QDeMode.Deep OrElse
              DeletePrepare(iRemoveInfo, lRemoveList, eWhereUsed)

    If lStatus Then

      If Reusable AndAlso Not (TypeOf Me Is QDbQuery) Then

        RemoveInternal(iRemoveInfo, lRemoveList)

        Return lStatus

      Else
        'component-usage in delete context means real delete
        DeleteInternal(iRemoveInfo, lRemoveList)
      End If

    End If

    Return lStatus
  End Function


#Region "Delete"

  ''' <summary>
  ''' Unlinks this element from all users, then each listed element drops the users outside the
  ''' list, so links inside the removed subgraph remain.
  ''' </summary>
  Private Sub RemoveInternal(ByVal iRemoveInfo As QDbDeleteInfo, ByVal iRemoveList As QDcElement)

    Dim lRemoveElement As QDbElement
    Dim lRemoveList As ArrayList

    lRemoveList = New ArrayList(iRemoveList)

    WhereUsedClear()

    For Each lRemoveElement In lRemoveList
      lRemoveElement.RemoveInternalSingle(iRemoveInfo, iRemoveList)
    Next

    lRemoveList.Clear()

  End Sub

  Protected Overridable Sub RemoveInternalSingle(ByVal iDeleteInfo As QDbDeleteInfo, ByVal iRemoveList As QDcElement)
    Dim lWhereUsed As QDbElement

    If Not mRemoveInternalRecursion Then
      mRemoveInternalRecursion = True

      For Each lWhereUsed In WhereUsed.ToArray()
        If Not iRemoveList.Contains(lWhereUsed) Then
          WhereUsedRemove(lWhereUsed)
        End If
      Next
      mRemoveInternalRecursion = False
    End If
  End Sub

  Private mRemoveInternalRecursion As Boolean

#End Region

#Region "Delete"

  ''' <summary>
  ''' Supported only for reusable elements in FlatWithRoot mode; otherwise the assertion is logged.
  ''' Setting IsDelete makes DeletePrepare check external references and DeleteInternal delete on
  ''' the server.
  ''' </summary>
  Public Function Delete(ByVal iDeleteInfo As QDbDeleteInfo,
                         Optional ByRef eWhereUsed As QDcWhereUsedInfo = Nothing) As Boolean

    Dim lDeleteList As QDcElement
    Dim lStatus As Boolean

    lDeleteList = New QDcElement(QDgGlobal.DisplayClassAndMethod() & "- DeleteList")


    Log.Trace.Assert(Reusable,
                         QDgGlobal.DisplayClassAndMethod() & "- DELETE on non reusable object is not supported!")

    Log.Trace.Assert(iDeleteInfo.DeleteType = QDeMode.FlatWithRoot,
                           QDgGlobal.DisplayClassAndMethod() & "- DELETE mode " & iDeleteInfo.DeleteType.ToString & " not supported yet")

    iDeleteInfo.IsDelete = True

    lStatus = DeletePrepare(iDeleteInfo, lDeleteList, eWhereUsed)

    If lStatus Then
      DeleteInternal(iDeleteInfo, lDeleteList)
    End If

    Return lStatus
  End Function

  ''' <summary>
  ''' The parent area for the requested area type is ignored as a blocker. Builds the delete list,
  ''' checks every user outside it and, for a real delete, fails when the where-used manager finds
  ''' external references.
  ''' </summary>
  Protected Overridable Function DeletePrepare(ByVal iDeleteInfo As QDbDeleteInfo,
                                               ByRef cDeleteList As QDcElement,
                                               ByRef eWhereUsed As QDcWhereUsedInfo) As Boolean

    Dim lStatus As Boolean
    Dim lIgnoreList As QDcElement


    lIgnoreList = New QDcElement(QDgGlobal.DisplayClassAndMethod() & "- IgnoreList")

    If iDeleteInfo.AreaType <> QDeAreaType.Nil Then
      Dim lParentarea As QDbArea

      lParentarea = ParentArea(iDeleteInfo.AreaType)
      If lParentarea IsNot Nothing Then
        lIgnoreList.Add(lParentarea)
      End If
    End If

    DeleteListGetCore(iDeleteInfo, cDeleteList)

    If eWhereUsed Is Nothing Then
      eWhereUsed = New QDcWhereUsedInfo(QDgGlobal.DisplayClassAndMethod() & "- WhereUsed return")
    End If

    lStatus = DeleteCheck(iDeleteInfo, cDeleteList, lIgnoreList, eWhereUsed)

    If lStatus AndAlso iDeleteInfo.IsDelete Then
      lStatus = Not QDbWhereUsedManager.ExternalReferencesGet(Me, eWhereUsed, lIgnoreList)
    End If

    Return lStatus
  End Function

  Public Function DeleteAllowed(ByVal iDeleteInfo As QDbDeleteInfo,
                                ByRef cDeleteList As QDcElement,
                                ByRef eWhereUsed As QDcWhereUsedInfo) As Boolean

    Return DeletePrepare(iDeleteInfo, cDeleteList, eWhereUsed)

  End Function

#Region "Method DeleteListGet"

  ''' <summary>
  ''' Chooses which users do not block: areas in general, or flat areas only for an info-provider
  ''' area. When removing from a report (not deleting), every user is ignored.
  ''' </summary>
  Protected Overridable Sub DeleteIgnoreListGet(ByVal iDeleteInfo As QDbDeleteInfo,
                                                ByVal cIgnoreList As QDcElement)
    Dim lWhereUsed As QDbElement


    Log.Debug.Assert(cIgnoreList IsNot Nothing,
               QDgGlobal.DisplayClassAndMethod() & "- cIgnoreList can't be nothing")

    If iDeleteInfo.AreaType <> QDeAreaType.InfoProvider Then
      For Each lWhereUsed In WhereUsed()
        If TypeOf lWhereUsed Is QDbArea Then
          cIgnoreList.Add(lWhereUsed, True)
        End If
      Next
    Else
      For Each lWhereUsed In WhereUsed()
        If TypeOf lWhereUsed Is QDbAreaFlat Then
          cIgnoreList.Add(lWhereUsed, True)
        End If
      Next
    End If

    If iDeleteInfo.AreaType = QDeAreaType.Report AndAlso
                                Not iDeleteInfo.IsDelete Then
      For Each lWhereUsed In WhereUsed()
        If lWhereUsed IsNot Nothing Then
          cIgnoreList.Add(lWhereUsed, True)
        End If
      Next

    End If

  End Sub

  ''' <summary>
  ''' Collects elements breadth-first into the growing list: i walks the list while each entry
  ''' appends what it uses. Example: R uses A, A uses B gives [R], [R,A], [R,A,B]. FlatWithRoot
  ''' switches to Flat for this walk. Single adds only the root. i starts at VB's default 0.
  ''' </summary>
  Protected Overridable Sub DeleteListGetCore(ByVal iDeleteInfo As QDbDeleteInfo,
                                              ByVal cDeleteList As QDcElement)
    Dim i As Integer
    Dim lDeleteInfo As QDbDeleteInfo

    Log.Debug.Assert(cDeleteList IsNot Nothing,
               QDgGlobal.DisplayClassAndMethod() & "- cDeleteList can't be nothing")
    If Not Reusable OrElse
                iDeleteInfo.DeleteType = QDeMode.Deep OrElse
                iDeleteInfo.DeleteType = QDeMode.FlatWithRoot Then
      cDeleteList.Add(Me, True)

      If iDeleteInfo.DeleteType = QDeMode.FlatWithRoot Then
        lDeleteInfo = CType(iDeleteInfo.Clone, QDbDeleteInfo)
        lDeleteInfo.DeleteType = QDeMode.Flat
      Else
        lDeleteInfo = iDeleteInfo
      End If

      If lDeleteInfo.DeleteType <> QDeMode.Single Then
        While i < cDeleteList.Count
          cDeleteList(i).DeleteListGet(lDeleteInfo, cDeleteList)
          i += 1
        End While
      End If
    End If

    'if reusable object is deleted, then its all children will be found even if children can't be deleted

  End Sub

  ''' <summary>
  ''' Adds every used element, reusable or not. DeleteCheck later decides whether each may go.
  ''' </summary>
  Protected Overridable Sub DeleteListGet(ByVal iDeleteInfo As QDbDeleteInfo, ByVal cDeleteList As QDcElement)

    cDeleteList.AddRange([Using], True)
  End Sub

#End Region

#Region "Method FlatHierarchy"

  ''' <summary>
  ''' Reports every user outside the delete and ignore lists, then checks the children that are in
  ''' the delete list. The non-short-circuit And keeps checking after a failure, so cWhereUsed
  ''' collects every blocker.
  ''' </summary>
  Protected Overridable Function DeleteCheck(ByVal iDeleteInfo As QDbDeleteInfo,
                                             ByVal iDeleteList As QDcElement,
                                             ByVal iIgnoreList As QDcElement,
                                             ByRef cWhereUsed As QDcWhereUsedInfo) As Boolean
    Dim lWhereUsed As QDbElement
    Dim lChild As QDbElement
    Dim lStatus As Boolean

    lStatus = True

    DeleteIgnoreListGet(iDeleteInfo, iIgnoreList)

    For Each lWhereUsed In WhereUsed()
      If Not iDeleteList.Contains(lWhereUsed) AndAlso
                  Not iIgnoreList.Contains(lWhereUsed) Then
        lStatus = lStatus And DeleteCheckFailed(lWhereUsed, iDeleteInfo,
                                                 iDeleteList, iIgnoreList, cWhereUsed)
      End If
    Next

    If lStatus Then
      For Each lChild In [Using]()
        If iDeleteList.Contains(lChild) Then
          lStatus = lStatus And lChild.DeleteCheck(iDeleteInfo, iDeleteList,
                                              iIgnoreList, cWhereUsed)


        End If
      Next
    End If

    Return lStatus
  End Function


#End Region

  ''' <summary>
  ''' A user blocks unless this is a deep delete of a reusable element. When it blocks, it is
  ''' recorded as an internal using node.
  ''' </summary>
  Protected Overridable Function DeleteCheckFailed(ByVal iElement As QDbElement,
                                                   ByVal iDeleteInfo As QDbDeleteInfo,
                                                   ByVal iDeleteList As QDcElement,
                                                   ByVal iIgnoreList As QDcElement,
                                                   ByRef cWhereUsed As QDcWhereUsedInfo) As Boolean


    Dim lStatus As Boolean = True

    If iDeleteInfo.DeleteType <> QDeMode.Deep OrElse
                Not Reusable Then

      cWhereUsed.Add(iElement, QDeWhereUsedType.UsingNodeInternal)
      lStatus = False

    End If

    Return lStatus
  End Function

#Region "Method DeleteInternal"

  ''' <summary>
  ''' A new element is removed locally without a server call. A real delete asks the server first.
  ''' Only when that succeeds are all listed elements marked as disposing and then cleared of users
  ''' and disposed. Marking them all first makes UsingRefresh skip work during the teardown.
  ''' </summary>
  Private Sub DeleteInternal(ByVal iDeleteInfo As QDbDeleteInfo, ByVal iDeleteList As QDcElement)
    Dim lRemoveList As ArrayList
    Dim lDeleteElement As QDbElement
    Dim lStatusDelete As Boolean = True              'removing of element from server is successful
    Dim lReturnCode As Integer
    Dim lEx As BExRfcException

    lRemoveList = New ArrayList(iDeleteList)


    If IsNew Then
      'element doesn't exist and therefore must not be deleted
      lStatusDelete = True

    ElseIf iDeleteInfo.IsDelete Then
      lStatusDelete = False

      lEx = Nothing

      Try
        CommunicationFactory.RZX0.rszxComponentDelete(Uid, "E", TypeOf Me Is QDbVariable, lReturnCode)
      Catch ex As BExRfcException
        lEx = ex
        lReturnCode = 20000
      End Try

      'delete possible?
      If QDbMessageManager.GetServerError(lReturnCode, lEx) Then
        lStatusDelete = True
      End If

      If lReturnCode = 0 AndAlso
          QDgCapabilities.WithEasyQuery() Then               'workaround because of easy query
        lStatusDelete = QDbMessageManager.GetMessages("I")
      End If

      ' ODATA message checks are combined with the earlier status.
      If lReturnCode = 0 AndAlso
              QDgCapabilities.WithODATA() Then
        lStatusDelete = lStatusDelete AndAlso QDbMessageManager.GetMessages("I")
      End If

    End If


    If lStatusDelete Then
      For Each lDeleteElement In lRemoveList
        lDeleteElement.pIsDisposing = True
      Next

      For Each lDeleteElement In lRemoveList
        lDeleteElement.DeleteInternalSingle(iDeleteInfo)
      Next

    End If

    lRemoveList.Clear()

  End Sub

  Protected Overridable Sub DeleteInternalSingle(ByVal iDeleteInfo As QDbDeleteInfo)
    pIsDisposing = True

    WhereUsedClear()
    Dispose()
  End Sub

#End Region

#End Region

#Region "Method Clone"

  ''' <summary>
  ''' The clone gets a fresh virtual uid, empty link lists and its own entry in the global registry.
  ''' </summary>
  Public Overrides Function Clone() As Object
    Dim lClone As QDbElement

    lClone = DirectCast(MyBase.Clone, QDbElement)
    lClone.Init()

    Return lClone
  End Function

#End Region


#End Region

#End Region

#End Region

#Region "IQDNamedObject Implementation"

#Region "Method LowHighFlag"

  Public Overridable ReadOnly Property LowHighFlag() As QDeLowHighFlag Implements IQDNamedObject.LowHighFlag
    Get
      Return QDeLowHighFlag.UID
    End Get
  End Property

#End Region


#Region "Property Name"

  Private Property IQDNamedObject_Name() As String Implements IQDNamedObject.Name
    Get
      Return pName.Value
    End Get
    Set(ByVal Value As String)
      pName.Value = Value
    End Set
  End Property

#End Region

#Region "Property Text"

  Public Overridable ReadOnly Property Text() As QDpText Implements IQDNamedObject.Text
    Get
      Return pText
    End Get
  End Property


#Region "Method Set_Text"

  ''' <summary>
  ''' While refreshes are allowed, a text change is reported. Usings are refreshed when the text
  ''' contains an ampersand or the element already uses a variable, since text variables may have
  ''' changed.
  ''' </summary>
  Private Sub TextChangedHandler(ByVal source As Object, ByVal e As QDaEventArgs) Handles pText.ValueChanged

    If RaiseUsingEvents Then

      OnElementChanged(QDaChangeDetailEventArgs.TextOnly)

      If (pText.Value.IndexOf("&") <> -1 OrElse
        [Using].Contains(QDeElementType.Variable)) Then
        UsingRefresh()
      End If
    End If

  End Sub

  ''' <summary>
  ''' Name changes are reported even while using refreshes are held back.
  ''' </summary>
  Private Sub NameChangedHandler(ByVal source As Object, ByVal e As QDaEventArgs) Handles pName.NameChanged
    OnElementChanged(QDaChangeDetailEventArgs.TextOnly)
  End Sub

  Protected Overrides ReadOnly Property _Text() As String
    Get
      Return Text.ValueResolved()
    End Get
  End Property

#End Region

#End Region

#Region "ToString"

  Public Overrides Function ToString() As String
    If QDgCapabilities.IsTechnicalNamePresentationUID() Then
      Return QDgGlobal.GetDisplayText(Name.Value, Text.ValueResolved(), Uid,
                                     QDeTechnicalNamePresentation.Nil)
    Else
      Return QDgGlobal.GetDisplayText(Name.Value, Text.ValueResolved(),
                                     QDeTechnicalNamePresentation.Nil)
    End If
  End Function

#End Region

#Region "ToDisplay"

  ''' <summary>
  ''' An area type equal to the enum's zero value (what Nothing means for an enum) falls back to the
  ''' element's own AreaType.
  ''' </summary>
  Public Overridable Overloads Function ToDisplay(Optional ByVal iAreaType As QDeAreaType = QDeAreaType.Nil) As IQDView
    Dim lAreaType As QDeAreaType
    Dim lDispContext As QDbDisplayContext

    lAreaType = iAreaType
    If lAreaType = Nothing Then
      lAreaType = AreaType
    End If

    lDispContext = New QDbDisplayContext(lAreaType)

    Return ToDisplay(lDispContext)

  End Function

  Public Overridable Overloads Function ToDisplay(ByVal iDisplayContext As QDbDisplayContext) As IQDView
    Dim lView As IQDView

    lView = ToDisplayViewGet(iDisplayContext, String.Empty)

    ToDisplay(lView, iDisplayContext)

    Return lView

  End Function


#Region "ToDisplay - Header"
  ''' <summary>
  ''' Below Edit the view is read-only. Without Display access the text is a placeholder and details
  ''' are suppressed. In the property selector, a property that the main window cannot display is
  ''' shown inactive.
  ''' </summary>
  Public Overrides Function ToDisplayHeader(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
    Dim lResult As QDeToDisplayResult

    lResult = MyBase.ToDisplayHeader(cView, iDisplayContext)

    cView.Name = Name.Value

    cView.ReadOnly = AccessAchieved() < QDeAccess.Edit

    If AccessAllowed() >= QDeAccess.Display Then
      If QDgConstants.InstanceDebug Then
        cView.Text = Text.ValueResolved & "-" & cView.Key
      Else
        If iDisplayContext.AreaType = QDeAreaType.PropertySelector Then
          cView.Text = Me.Description(QDeDescriptionType.PropertySelector)
        Else
          cView.Text = Text.ValueResolved
        End If

      End If

    Else
      cView.Text = QDgGlobal.TextPool("ZWD", "(Display not allowed)")
      lResult = QDeToDisplayResult.NoDetails
    End If

    If iDisplayContext.AreaType = QDeAreaType.PropertySelector Then
      Dim lPropertyIsVisible As Boolean = QDbElement.CanDisplayProperty(cView)
      cView.IsInactive = Not lPropertyIsVisible
    End If

    Return lResult
  End Function

  ''' <summary>
  ''' The view's redisplay control must be a Control for the command manager lookup.
  ''' </summary>
  Private Shared Function CanDisplayProperty(ByVal iView As IQDView) As Boolean

    Dim lMainWindow = QDgGlobal.CommandManager(CType(iView.RedisplayControl, Control)).ApplicationData.MainWindow
    Return lMainWindow.CanDisplayProperty(iView.ModelObject)

  End Function
#End Region

#Region "ToDisplay - Detail"
  ''' <summary>
  ''' In the property selector, while the current query is initial, all used elements are left out
  ''' of the detail display.
  ''' </summary>
  Public Overrides Function ToDisplayDetail(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
    Dim lMainWindow As QDfMain

    If iDisplayContext.AreaType = QDeAreaType.PropertySelector Then
      Dim lCommandManager As QDbCommandManager

      lCommandManager = QDgGlobal.CommandManager(CType(cView.RedisplayControl, Control))

      lMainWindow = lCommandManager.ApplicationData.MainWindow

      Dim lElement As QDbElement
      For Each lElement In [Using]
        If lCommandManager.ApplicationData.Query.IsInitial Then
          iDisplayContext.SkipElementAdd(lElement, True)
        End If
      Next
    End If

    Return MyBase.ToDisplayDetail(cView, iDisplayContext)
  End Function
#End Region

#End Region

#End Region

#Region "ContextMenu"

  Public Overrides Sub ContextMenu(ByVal iCommandContext As QDbCommandContext, ByRef cPopupMenu As QDePopupMenu)

    cPopupMenu = cPopupMenu Or QDePopupMenu.Clipboard

    ' The document entry needs document integration and a reusable element that is already saved.
    If QDgCapabilities.IsDocumentIntegration AndAlso Reusable AndAlso Not IsNew Then
      cPopupMenu = cPopupMenu Or QDePopupMenu.Document
    End If

    MyBase.ContextMenu(iCommandContext, cPopupMenu)

  End Sub

#End Region

#Region "IQDDisplayable Implementation"


  Public Overrides ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
    Get
      Dim lDescription As String = Nothing

      Select Case iDescriptionType
        Case QDeDescriptionType.Text
          Return Text.ValueResolvedPlain

        Case QDeDescriptionType.TaskBarDetails
          Return QDgGlobal.DetailsEntry("130", "Selected", Me.Description(QDeDescriptionType.ObjectName)) &
                     Me.Description(QDeDescriptionType.TaskBarNameAndText) &
                     QDgGlobal.DetailsEntry("133", "Reusable", Me.Reusable)

        Case QDeDescriptionType.TaskBarNameAndText
          Return QDgGlobal.DetailsEntry("131", "Name", Name.Value) &
                  QDgGlobal.DetailsEntry("132", "Text", Text.ValueResolved)

        Case QDeDescriptionType.PropertySelector
          Return Text.ValueResolved & " (" & Me.Description(QDeDescriptionType.ObjectName) & ")"

        Case QDeDescriptionType.EditorTitle
          Return QDgGlobal.TextPool("ZZE", "Edit &1", Me.Description(QDeDescriptionType.ObjectName))

        Case QDeDescriptionType.EditorDisplayTitle
          Return QDgGlobal.TextPool("588", "Display &1 '&2'",
                                                  Description(QDeDescriptionType.ObjectName),
                                                  Description(QDeDescriptionType.Text))

        Case QDeDescriptionType.LastChanged
          ' The change description has three lines (owner, last changer, date and time). Queries
          ' on servers at 740 or higher get a fourth line with the tool.
          Const cFormat As String = "{0}: {1}" & vbCrLf & "{2}: {3}" & vbCrLf & "{4}: {5}"
          lDescription = String.Format(cFormat,
                                          QDgGlobal.TextPool("435", "Owner"),
                                          Created.Name,
                                          QDgGlobal.TextPool("436", "Last Changed By"),
                                          LastChanged.Name,
                                          QDgGlobal.TextPool("437", "Date/Time"),
                                          LastChanged.DateTime.ToString)

          If (TypeOf Me Is QDbQuery) AndAlso QDgCapabilities.IsServerRelease740orHigher() Then

            lDescription = $"{lDescription}{vbCrLf}{QDgGlobal.TextPool("628", "Tool")}: {QDgEnum.ToChangedWithText(LastChanged.ChangedWith)}"

          End If
          Return lDescription

        Case QDeDescriptionType.SaveCommandText
          Return QDgGlobal.TextPool("031", "Save")
        Case QDeDescriptionType.SaveAsCommandText
          Return QDgGlobal.TextPool("032", "Save as...")

        Case Else
          Return MyBase.Description(iDescriptionType)

      End Select

    End Get
  End Property

#End Region

#Region "IQDModel Implementation"

#Region "Property AccessAllowed"

  ''' <summary>
  ''' Rules are applied in layers: base result, then no commands without Display, then display-mode
  ''' commands for non-reusable elements in a query without Edit, then per-command rules. The
  ''' per-command rules apply when the query has more than Display access or the element is
  ''' reusable. AskArea hands the decision to the parent area, or to Nil when there is none.
  ''' </summary>
  Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase,
                                      ByVal iCommandContext As QDbCommandContext,
                                      ByRef cResult As QDeCommandAllowed)

    MyBase.CommandAllowed(iCommand, iCommandContext, cResult)

    If AccessAchieved() < QDeAccess.Display Then
      ToCommandAllowed(False, cResult)
    End If


    If iCommand.CurrentQuery.AccessAchieved() < QDeAccess.Edit AndAlso
         Not Reusable Then
      'all commands on formulas are allowed for a formulas in queries for which the user has no EDIT
      ToCommandAllowed(iCommand.IsQueryDisplayModeEnabled, cResult)
    End If

    If iCommand.CurrentQuery.AccessAchieved() > QDeAccess.Display OrElse
         Reusable Then


      Select Case True
        Case iCommand.Name = "ChangeEditDisplay"
          ToCommandAllowed(Reusable AndAlso IsChangeAllowed, cResult)

        Case iCommand.Name = "SaveElement"
          Dim lEnabled As Boolean
          lEnabled = False

          ' Example: a reusable element with change permission and some usings may be saved, and
          ' so may a new reusable non-query element even while it is still empty.
          If (Reusable AndAlso IsChangeGranted AndAlso
              Not IsInitial) OrElse
              (Reusable AndAlso IsNew AndAlso Not TypeOf Me Is QDbQuery) Then
            lEnabled = True
          End If
          ToCommandAllowed(lEnabled, cResult)

        Case iCommand.Name = "SaveAsElement"
          If Reusable AndAlso VersionLoaded > VersionMax Then
            ToCommandAllowed(False, cResult)
          Else
            ToCommandAllowed(Not IsInitial, cResult)
          End If


        Case iCommand.Name = "EditText"
          ToCommandAllowed(IsChangeGranted AndAlso
                            QDgGlobal.AreaChecks.AreaIsInfoProvider(iCommandContext.AreaType), cResult)

        Case iCommand.Name = "NewCalculated", iCommand.Name = "NewRestricted"
          ToCommandAllowed(True, cResult)

        Case TypeOf iCommand Is QDbCommandNewBase
          ToCommandAllowed(IsDisplayAllowed, cResult)

        Case TypeOf iCommand Is QDbCommandEdit
          ToCommandAllowed(AccessAchieved() >= QDeAccess.Display, cResult)

        Case iCommand.Name = "WhereUsed"
          ToCommandAllowed(True, cResult)

        Case iCommand.Name = "Document"
          ToCommandAllowed(Reusable AndAlso Not IsNew, cResult)

        Case iCommand.Name = "Cut", iCommand.Name = "Copy"
          ToCommandAllowed(True, cResult)
        Case iCommand.Name = "RemoveModelObject"
          ToCommandAllowed(Not QDgGlobal.AreaChecks.AreaIsInfoProvider(iCommandContext.AreaType), cResult)
        Case iCommand.Name = "Delete"
          ToCommandAllowed(AccessAllowed() >= QDeAccess.Delete, cResult)
        Case iCommand.Name = "DeleteQuery"
          ToCommandAllowed(AccessAllowed() >= QDeAccess.Delete, cResult)

        Case iCommand.Name = "CreateInverseFormulas"
          ToCommandAllowed(False, cResult)

        Case Else
          ToCommandAllowed(IsDisplayAllowed, cResult)


      End Select

      If cResult = QDeCommandAllowed.AskArea Then
        Dim lParent As QDbArea

        lParent = ParentArea(iCommandContext.AreaType)
        If lParent Is Nothing Then
          cResult = QDeCommandAllowed.Nil
          Return
        Else
          lParent.CommandAllowed(iCommand, iCommandContext, cResult)
        End If

      End If
    End If

  End Sub

#End Region

#Region "Undo and Redo"

  ''' <summary>
  ''' Fills a buffer only when it is empty. The same method builds undo and redo buffers. The
  ''' snapshot is the ElementsToSave set serialized in undo mode with the owning query, so
  ''' where-used links, structure data and flat positions are captured too.
  ''' </summary>
  Public Overridable Sub ToUndo(ByRef cUndoBuffer As QDbUndoRedoBuffer,
                                Optional ByVal iCommandContext As QDbCommandContext = Nothing) Implements IQDModel.ToUndo
    Dim lUndoBuffer As QDbUndoRedoBuffer
    Dim lIXTableSaveList As QDcElement
    Dim lSerializedContent As Hashtable
    Dim lToTableInfo As QDbCopyInfo

    If cUndoBuffer Is Nothing Then   'necessary because redo and undo both buffers build on same method

      lUndoBuffer = New QDbUndoRedoBuffer(Me)

      If iCommandContext IsNot Nothing Then
        lUndoBuffer.CommandContext = iCommandContext

        'restore expanded/collapsed state for structures
        Dim lView As IQDView
        lView = FindMyView(iCommandContext.AreaType)
        If lView IsNot Nothing Then
          lView.PrepareUndo()
        End If
      End If

      lSerializedContent = New Hashtable
      lIXTableSaveList = ElementsToSave()

      ElementsToUndo(lIXTableSaveList)

      lToTableInfo = New QDbCopyInfo(Nothing)
      lToTableInfo.IsToUndo = True

      If TypeOf Me Is QDbQuery Then
        lToTableInfo.Query = CType(Me, QDbQuery)
      Else
        lToTableInfo.Query = CType(Parent(QDeElementType.Query), QDbQuery)
      End If

      ToTables(lSerializedContent, lIXTableSaveList, lToTableInfo)

      lUndoBuffer.SerializedContent = lSerializedContent
      cUndoBuffer = lUndoBuffer
    End If

  End Sub

  Protected Overridable Sub ElementsToUndo(ByVal lElements As QDcElement)
  End Sub

  ''' <summary>
  ''' Captures the current state as redo first. Then Using is cleared, an instance is created for
  ''' each saved directory row so that every uid resolves, and FromTables refills them from the
  ''' snapshot against the global registry.
  ''' </summary>
  Public Overrides Function Undo(ByVal cUndoBuffer As QDbUndoRedoBuffer,
                                  ByRef cRedoBuffer As QDbUndoRedoBuffer) As Boolean

    ToUndo(cRedoBuffer, cUndoBuffer.CommandContext)

    UsingClear()

    Dim lSerializedContent As Hashtable


    lSerializedContent = cUndoBuffer.SerializedContent

    Dim lEltDir As RSZ_X_ELTDIRTable
    Dim lEltDirLine As RSZ_X_ELTDIR
    Dim lElement As QDbElement

    lEltDir = CType(lSerializedContent.Item(CType(QueryTableName.RSZ_X_ELTDIR, QueryTableName)), RSZ_X_ELTDIRTable)

    For Each lEltDirLine In lEltDir
      lElement = Create(lEltDirLine, lSerializedContent, False)
    Next

    QDbElement.FromTables(cUndoBuffer.SerializedContent, QDgGlobal.Elements)

    OnElementChanged(QDaChangeDetailEventArgs.TextAndUsing)

    Return True
  End Function

#Region "ToDisplay"


  ''' <summary>
  ''' Returns the element's views except those in the debug, where-used, property-selector and
  ''' message areas. Removal iterates over a snapshot.
  ''' </summary>
  Public Overridable Function FindMessageViews() As QDcView

    Dim lView As QDcView
    Dim lChild As IQDView

    lView = Nothing
    OnViewsGet(lView)

    For Each lChild In lView.ToArray()
      Select Case lChild.DisplayContext.AreaType
        Case QDeAreaType.DebugView, QDeAreaType.WhereUsedInfo,
          QDeAreaType.PropertySelector, QDeAreaType.Message
        Case Else
          Continue For
      End Select
      lView.Remove(lChild)
    Next

    Return lView

  End Function

#End Region

  ''' <summary>
  ''' Returns the first view whose area matches, or Nothing.
  ''' </summary>
  Public Overridable Function FindMyView(ByVal iAreaType As QDeAreaType) As IQDView

    Dim lView As QDcView
    Dim lChild As IQDView
    Dim lMyView As IQDView

    lMyView = Nothing
    lView = Nothing
    OnViewsGet(lView)

    For Each lChild In lView
      If lChild.DisplayContext.AreaType = iAreaType Then
        lMyView = lChild
        Exit For
      End If
    Next

    Return lMyView
  End Function

#End Region

  ''' <summary>
  ''' Pastes entries into Using at iPosition. New entries are linked first, moved ones already are.
  ''' Each entry is placed in turn, and structure members are then attached to the target structure
  ''' or member according to iRelativePosition. Always returns True.
  ''' </summary>
  Public Function PasteEntries(ByVal iPasteInfo As QDbPasteInfo,
                               ByVal iEntries As QDcElement,
                               ByVal iPosition As Integer,
                               ByVal iRelativePosition As QDeRelativePositions,
                               ByVal iMove As Boolean,
                               ByVal iFocusOnNextRefresh As QDeAreaType) As Boolean

    Dim lEntry As QDbElement
    Dim lLastPosition As Integer
    Dim lElementTarget As QDbElement
    Dim lStructureMember As IQDStructureMember
    Dim lChildMembers As QDcElement
    Dim lRelativePosition As Integer
    Dim lChildMember As QDbElement
    Dim lTargetMember As IQDStructureMember

    If iMove Then 'entries already contained
      ' A move is anchored on the first element at or after iPosition that is not itself moved.
      ' All entries are pushed to the end and the anchor's new index becomes the position.
      ' Example: moving A to position 2 in [A,B,C,D] anchors on C, which sits at index 1 once A is
      ' at the end, so A lands in front of C.
      Dim lPositionFirst As QDbElement   ' Positions as QDbElement because if the first entry is the last one the first entry is after insertion the last one and therefore wrong
      lPositionFirst = Nothing

      lLastPosition = [Using].Count
      If iPosition < [Using].Count Then

        Do
          lPositionFirst = [Using]().Item(iPosition)
          iPosition += 1
        Loop While iEntries.Contains(lPositionFirst) AndAlso iPosition < lLastPosition

      End If
      iPosition = lLastPosition

      For Each lEntry In iEntries     ' Make place for new entries Set last Position add entries
        UsingIndexOf(lEntry) = iPosition
      Next

      If lPositionFirst IsNot Nothing Then
        iPosition = UsingIndexOf(lPositionFirst)     ' Reset Position
      End If
    Else
      For Each lEntry In iEntries
        ' A pasted drilldown takes this element's area type when that area is a sheet.
        If TypeOf lEntry Is QDbDrilldown Then
          If QDgGlobal.AreaChecks.AreaIsSheet(AreaType) Then
            lEntry.AreaType = AreaType
          End If
        End If
        UsingAdd(lEntry)
      Next
    End If

    lRelativePosition = -1
    lChildMembers = New QDcElement("PasteEntries-HierarchicalChildren")    'collect member whose parents are moved.


    For Each lEntry In iEntries
      UsingIndexOf(lEntry) = iPosition
      lEntry.FocusOnNextRefresh = iFocusOnNextRefresh

      iPosition += 1

      If TypeOf lEntry Is IQDStructureMember Then
        lStructureMember = DirectCast(lEntry, IQDStructureMember)

        'check if entries shall replace elements in the structure or in the list
        If TypeOf iPasteInfo.Target Is QDbStructure Then
          lStructureMember.ParentMember = Nothing
          iPasteInfo.Target.Expanded(QDeAreaType.Nil) = True

        ElseIf iPasteInfo.TargetIsStructureMember() Then
          'if a member from structure is pasted, then set it into the structure
          lElementTarget = DirectCast(iPasteInfo.Target, QDbElement)
          Dim lPositionReplaceTarget As IQDStructureMember
          lPositionReplaceTarget = DirectCast(lElementTarget, IQDStructureMember)

          ' OnItem makes entries children of the target at positions 0, 1 and so on. Above and
          ' Below make them siblings. Entries that were already siblings under the same parent are
          ' first pushed to the end of the parent's children and collected, so the final loop can
          ' place them.
          Select Case iRelativePosition
            Case QDeRelativePositions.OnItem ' in Filters
              lStructureMember.ParentMember = lPositionReplaceTarget
              lPositionReplaceTarget.Expanded(QDeAreaType.Nil) = True
              lRelativePosition += 1
              lPositionReplaceTarget.ChildMembers().IndexOf(lEntry) = lRelativePosition

            Case QDeRelativePositions.Above ' move alternative hierarhy members with parent
              If lPositionReplaceTarget.ParentMember IsNot Nothing AndAlso
                           lStructureMember.ParentMember Is lPositionReplaceTarget.ParentMember Then
                lPositionReplaceTarget.ParentMember.ChildMembers.IndexOf(lEntry) = lPositionReplaceTarget.ParentMember.ChildMembers.Count
                lChildMembers.Add(lEntry)
              Else
                lStructureMember.ParentMember = lPositionReplaceTarget.ParentMember
              End If
              If (lChildMembers.Count = 0 AndAlso Not lPositionReplaceTarget.ParentMember Is Nothing) Then
                ' Above inserts at the target's index and then counts up, keeping the entries in
                ' order in front of the target. Below counts up first, so they follow it.
                If lRelativePosition < 0 Then lRelativePosition = lPositionReplaceTarget.ParentMember.ChildMembers.IndexOf(lElementTarget)
                lPositionReplaceTarget.ParentMember.ChildMembers.IndexOf(lEntry) = lRelativePosition
                lRelativePosition += 1
              End If

            Case QDeRelativePositions.Below
              If lPositionReplaceTarget.ParentMember IsNot Nothing AndAlso
                           lStructureMember.ParentMember Is lPositionReplaceTarget.ParentMember Then
                lPositionReplaceTarget.ParentMember.ChildMembers.IndexOf(lEntry) = lPositionReplaceTarget.ParentMember.ChildMembers.Count
                lChildMembers.Add(lEntry)
              Else
                lStructureMember.ParentMember = lPositionReplaceTarget.ParentMember
              End If
              If (lChildMembers.Count = 0 AndAlso Not lPositionReplaceTarget.ParentMember Is Nothing) Then
                If lRelativePosition < 0 Then lRelativePosition = lPositionReplaceTarget.ParentMember.ChildMembers.IndexOf(lElementTarget)
                lRelativePosition += 1
                lPositionReplaceTarget.ParentMember.ChildMembers().IndexOf(lEntry) = lRelativePosition
              End If
          End Select
        End If

        ' A freshly created member raises the priority of its non-default properties. Moved
        ' members keep theirs.
        If lEntry.IsNew AndAlso Not iMove Then
          DirectCast(lEntry, IQDStructureMember).IncreasePrioForAllNonDefalutProperties()
        End If


        If lStructureMember IsNot Nothing Then
          lStructureMember.ParentStructure.Expanded(QDeAreaType.Nil) = True
        End If

      End If

    Next

    'change position of hierarhy childmembers if their parents are moved.
    lRelativePosition = -1
    For Each lChildMember In lChildMembers
      lTargetMember = DirectCast(iPasteInfo.Target, IQDStructureMember)
      Select Case iRelativePosition
        Case QDeRelativePositions.Above ' move alternative hierarhy members with parent
          If lTargetMember.ParentMember IsNot Nothing Then
            If lRelativePosition < 0 Then lRelativePosition = lTargetMember.ParentMember.ChildMembers.IndexOf(DirectCast(lTargetMember, QDbElement))
            lTargetMember.ParentMember.ChildMembers.IndexOf(lChildMember) = lRelativePosition
            lRelativePosition += 1
          End If

        Case QDeRelativePositions.Below
          If lTargetMember.ParentMember IsNot Nothing Then
            If lRelativePosition < 0 Then lRelativePosition = lTargetMember.ParentMember.ChildMembers.IndexOf(DirectCast(lTargetMember, QDbElement))
            lRelativePosition += 1
            lTargetMember.ParentMember.ChildMembers.IndexOf(lChildMember) = lRelativePosition
          End If
      End Select

    Next
    Return True
  End Function

#End Region

#Region "Events"

  ''' <summary>
  ''' Starts initialization. While it lasts, change events and using refreshes are held back.
  ''' </summary>
  Public Overridable Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit

    mInitializing = True

    BeforeInitializePrepareEvents()

  End Sub

  ''' <summary>
  ''' The flag is cleared before the deferred events are replayed, so they are raised, and then
  ''' usings are refreshed.
  ''' </summary>
  Public Overridable Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit

    mInitializing = False

    AfterInitializePrepareEvents()

    UsingRefresh()

  End Sub

#End Region

#Region "Debug"


  ''' <summary>
  ''' Class name first, then text, name and uid. Used by DebuggerDisplay and as the HTML dump
  ''' header.
  ''' </summary>
  Public Overrides ReadOnly Property _Debug() As String
    Get
      Return String.Format("{3:10}: {0} ({1}) [{2}]",
              Text.Value, Name.Value, Uid,
              QDgDebug.DebugClassName(Me.GetType()))
    End Get
  End Property

#End Region

#Region "ParentArea"

  ''' <summary>
  ''' Returns the first direct user that is an area passing the check. Otherwise it searches upward
  ''' through users that are not areas, sheets, filters or queries. Unlike Parent(type) it has no
  ''' recursion guard.
  ''' </summary>
  Public Overridable Function ParentArea(ByVal iAreaCheckDelegate As QDgGlobal.DelegateForAreaCheck) As QDbArea
    Dim lWhereUsed As QDbElement
    Dim lArea As QDbArea

    lArea = Nothing

    For Each lWhereUsed In WhereUsed()
      If TypeOf lWhereUsed Is QDbArea AndAlso
                 iAreaCheckDelegate(lWhereUsed.AreaType) Then
        lArea = CType(lWhereUsed, QDbArea)
        Exit For
      End If
    Next

    If lArea Is Nothing Then
      For Each lWhereUsed In WhereUsed()
        If Not TypeOf lWhereUsed Is QDbArea AndAlso
           Not TypeOf lWhereUsed Is QDbSheet AndAlso
           Not TypeOf lWhereUsed Is QDbFilter AndAlso
           Not TypeOf lWhereUsed Is QDbQuery Then
          lArea = lWhereUsed.ParentArea(iAreaCheckDelegate)
          If lArea IsNot Nothing Then
            Exit For
          End If
        End If
      Next
    End If

    Return lArea
  End Function


  ''' <summary>
  ''' Looks only at direct users. The last matching area wins because the loop does not exit early.
  ''' A zero area type matches any area.
  ''' </summary>
  Public Overridable Function ParentArea(Optional ByVal iAreaType As QDeAreaType = Nothing) As QDbArea
    Dim lWhereUsed As QDbElement
    Dim lArea As QDbArea

    lArea = Nothing

    For Each lWhereUsed In WhereUsed()
      If TypeOf lWhereUsed Is QDbArea AndAlso
         (iAreaType = Nothing OrElse iAreaType = lWhereUsed.AreaType) Then

        lArea = CType(lWhereUsed, QDbArea)
      End If
    Next

    Return lArea
  End Function

#End Region

  ''' <summary>
  ''' The first user, or Nothing when the element is used nowhere.
  ''' </summary>
  Public Overridable Function Parent() As QDbElement
    Dim lParent As QDbElement

    lParent = Nothing

    If WhereUsed.Count > 0 Then
      lParent = WhereUsed.Item(0)
    End If

    Return lParent
  End Function

#Region "Parent"

  Private mParentRecursion As Boolean

  ''' <summary>
  ''' Depth-first search for a user of the given type, in WhereUsed order. The guard returns Nothing
  ''' when a cycle comes back to this element.
  ''' </summary>
  Public Overridable Function Parent(ByVal iElementType As QDeElementType) As QDbElement
    Dim lWhereUsed As QDbElement
    Dim lParent As QDbElement

    lParent = Nothing


    If Not mParentRecursion Then
      mParentRecursion = True

      If WhereUsed.Count = 0 Then
        lParent = Nothing

      Else

        For Each lWhereUsed In WhereUsed
          If lWhereUsed.ElementType = iElementType Then
            lParent = lWhereUsed
          Else
            lParent = lWhereUsed.Parent(iElementType)
          End If

          If lParent IsNot Nothing Then
            Exit For
          End If

        Next
      End If
      mParentRecursion = False
    End If
    Return lParent
  End Function

#End Region

#Region "CreateXREFLine"

  ''' <summary>
  ''' Returns the existing row for the source and target pair. Otherwise it appends a new row with
  ''' OPTIONAL False and both positions 0, for the caller to fill. The lookup scans the whole table.
  ''' </summary>
  Protected Overridable Function CreateXREFLine(ByVal itEltXRef As RSZ_X_ELTXREFTable,
                                                 ByVal iSource As QDbElement,
                                                 ByVal iTarget As QDbElement,
                                                 ByVal iToTableInfo As QDbCopyInfo) As RSZ_X_ELTXREF
    Dim lLine As RSZ_X_ELTXREF = Nothing
    Dim lUid As String
    Dim lTeltUid As String
    Dim lExists As Boolean

    lUid = iSource.UidGet(iToTableInfo)
    lTeltUid = iTarget.UidGet(iToTableInfo)
    lExists = False
    For Each lLine In itEltXRef
      If lLine.SELTUID = lUid AndAlso
                 lLine.TELTUID = lTeltUid Then
        lExists = True
        Exit For
      End If
    Next
    If Not lExists Then

      lLine = New RSZ_X_ELTXREF
      itEltXRef.Add(lLine)

      lLine.SELTUID = lUid
      lLine.TELTUID = lTeltUid

      lLine.OPTIONAL = ToAbap(False)
      lLine.POSN = ToAbap(0, 10)
      lLine.FLAT_POSN = ToAbap(0, 10)
    End If

    Return lLine

  End Function

#End Region

#Region "Clear"

  Public Overridable Sub Clear() Implements IQDOwner.Clear
    UsingClear()
  End Sub

#End Region

#Region "Enqueue/Dequeue"

#Region "Method Enqueue"

  ''' <summary>
  ''' Locks reusable elements on the server. Each returned task row sets the correction request of
  ''' the element found under its uid in the global registry. pIsEnqueued follows GetServerError.
  ''' Non-reusable elements are not locked and report True through IsEnqueued.
  ''' </summary>
  Protected Overridable Function Enqueue() As Boolean

    Dim lLockSuccess As Boolean
    Dim lEltTaskTable As RSZ_X_ELTTASKTable
    Dim lEltTaskLine As RSZ_X_ELTTASK
    Dim lElement As QDbElement
    Dim lTask As String
    Dim lReturnValue As Integer

    Dim lEx As BExRfcException

    If Reusable Then

      lEltTaskTable = New RSZ_X_ELTTASKTable

      lEx = Nothing

      Try
        CommunicationFactory.RZX0.rszxComponentEnqueue(Name.Value, Uid, "", "E", lLockSuccess, lEltTaskTable, lReturnValue)
      Catch ex As BExRfcException
        lEx = ex
        lReturnValue = 20000
      End Try

      If QDbMessageManager.GetServerError(lReturnValue, lEx) Then
        lElement = Nothing

        For Each lEltTaskLine In lEltTaskTable
          lTask = lEltTaskLine.TASK

          If lTask <> String.Empty Then
            ElementLookup(lEltTaskLine.ELTUID, lElement, QDgGlobal.Elements)

            lElement.CorrectionRequest = lTask
          End If
        Next
        pIsEnqueued = True
      Else
        pIsEnqueued = False
      End If
    End If
    Return IsEnqueued
  End Function

#End Region

#Region "Method Dequeue"

  ''' <summary>
  ''' When the server call fails, pIsEnqueued stays true, so the lock still counts as held.
  ''' </summary>
  Protected Overridable Sub Dequeue()
    Dim lReturnValue As Integer

    If pIsEnqueued Then

      Dim lEx As BExRfcException = Nothing
      Try
        CommunicationFactory.RZX0.rszxComponentDequeue("", Uid, "", "E", lReturnValue)
      Catch ex As BExRfcException
        lEx = ex
        lReturnValue = 20000
      End Try

      'remember the dequeue state
      pIsEnqueued = Not QDbMessageManager.GetServerError(lReturnValue, lEx)

    End If

  End Sub

#End Region

#End Region

#Region "Method Reload"

  ''' <summary>
  ''' Refetches a reusable element. With the beta capability, the server's timestamp check decides;
  ''' a server error still allows the reload so its messages can be fetched. Always returns True.
  ''' </summary>
  Protected Function Reload() As Boolean

    Dim lTransaction As String = ""
    Dim lReSelectPossible As Boolean
    Dim lReturnValue As Integer

    If Reusable Then

      If QDgCapabilities.IsApolloBeta() Then
        Dim lEx As BExRfcException = Nothing
        Try
          CommunicationFactory.RZX0.rszxComponentTimestampChk(Name.Value, Uid, "",
                mTimeStamp, lTransaction, lReSelectPossible, lReturnValue)
        Catch ex As BExRfcException
          lEx = ex
          lReturnValue = 20000
        End Try

        If Not QDbMessageManager.GetServerError(lReturnValue, lEx) Then
          lReSelectPossible = True 'grant re-access to obtain the messages from server
        End If
      Else
        lReSelectPossible = True
      End If

      If lReSelectPossible Then
        Load(ElementType, "", Uid, "")

        OnReloaded(QDaEventArgs.Empty)
      End If
    End If

    Return True

  End Function

#End Region

#Region "ModelParent "

  Protected Overridable Function ModelParent() As QDbElement
    Return ParentComponent()
  End Function

#End Region

#Region "AccessAchieved / AccessAllowed / RequestAccessLevel / ReleaseAccessLevel"

#Region "Access Levels"

  Protected mAccessAllowed As QDeAccess
  ''' <summary>
  ''' Offline, an unset mask reads as full access. When the capability mode is 0, anything above
  ''' Display reads as Display. Example: a stored Edit reads as Display.
  ''' </summary>
  Protected Overridable Property pAccessAllowed() As QDeAccess
    Get
      'for cell references

      If QDgGlobal.IsOfflineMode AndAlso
                  mAccessAllowed = QDeAccess.Nil Then
        Return (QDeAccess.Display Or QDeAccess.Use Or QDeAccess.Edit Or QDeAccess.Delete)
      End If

      Select Case QDgCapabilities.B4HanaMode()
        Case 0  'No B4Hana
          Return CType(IIf(mAccessAllowed > QDeAccess.Display, QDeAccess.Display, mAccessAllowed), QDeAccess)
        Case Else
          Return mAccessAllowed
      End Select
    End Get
    Set(ByVal Value As QDeAccess)
      mAccessAllowed = Value
    End Set
  End Property

#Region "Method GrantAccess"

  ''' <summary>
  ''' Grants the full mask whichever level is requested, but only while nothing is stored. The
  ''' getter may still cap it.
  ''' </summary>
  Private Sub GrantAccess(ByVal iRequestedAuthority As QDeAccess)

    'for all reusable objects EDIT by default
    If pAccessAllowed = QDeAccess.Nil Then
      pAccessAllowed = QDeAccess.Display Or QDeAccess.Use Or QDeAccess.Edit Or QDeAccess.Delete
    End If

  End Sub

#End Region

#End Region


#Region "Property AccessAllowed"

  ''' <summary>
  ''' Reusable elements use their own mask, filled on the first request. Others take their parent
  ''' component's level, or Delete without a parent. Any result above Display drops to Display when
  ''' the element is not editable.
  ''' </summary>
  Public Overridable Function AccessAllowed() As QDeAccess

    Dim lModelParent As QDbElement

    AccessAllowed = pAccessAllowed
    If Reusable Then
      'reusable items

      'set the default value on the first request

      If AccessAllowed = QDeAccess.Nil Then
        GrantAccess(QDeAccess.Delete)
      End If
      AccessAllowed = pAccessAllowed

    Else
      lModelParent = ModelParent()

      If lModelParent Is Nothing Then
        'direct access on infoprovider

        AccessAllowed = QDeAccess.Delete
      Else
        AccessAllowed = lModelParent.AccessAllowed
      End If
    End If

    If AccessAllowed > QDeAccess.Display AndAlso
       Not IsEditable Then
      AccessAllowed = QDeAccess.Display
    End If

  End Function

#End Region

  Protected pIsEnqueued As Boolean

  Protected mAccessAchieved As QDeAccess

#Region "Method AccessAchieved"

  ''' <summary>
  ''' A saved reusable element starts at Display, or at None when it is not allowed or is a
  ''' non-editable calculated key figure. RequestAccessLevel raises it later. New or non-reusable
  ''' elements take their parent component's level, or Delete without a parent.
  ''' </summary>
  Public Overridable Function AccessAchieved() As QDeAccess
    Dim lModelParent As QDbElement

    If Reusable AndAlso
       Not IsNew Then
      'reusable item

      'set the default value on the first request
      If mAccessAchieved = QDeAccess.Nil Then

        If AccessAllowed() > QDeAccess.None Then
          'changable reusable items can achieve change|display access
          If TypeOf Me Is QDbCalculatedKeyfigure AndAlso
               Not IsEditable() Then

            mAccessAchieved = QDeAccess.None
          Else
            mAccessAchieved = QDeAccess.Display
          End If
        Else
          'not changeable, may not be displayable at all
          mAccessAchieved = QDeAccess.None
        End If

      End If

      Return mAccessAchieved
    Else
      lModelParent = ModelParent()

      If lModelParent Is Nothing Then
        Return QDeAccess.Delete
      Else
        Return lModelParent.AccessAchieved
      End If
    End If
  End Function

#End Region

#Region "RequestAccessLevel"

  ''' <summary>
  ''' Raises the achieved level when allowed. Edit and above need the server lock and a reload, and
  ''' a failed lock falls back to Use. Example: at Display with full permission, a request for Edit
  ''' enqueues, reloads and reaches Edit. A request above the allowed level posts an error naming
  ''' the next level. Returns whether the level is now reached.
  ''' </summary>
  Public Overridable Function RequestAccessLevel(ByVal iLevel As QDeAccess) As Boolean
    Dim lAccessText As String
    Dim lObjectName As String
    Dim lText As String

    If iLevel > AccessAchieved() Then
      If iLevel <= AccessAllowed() Then
        If iLevel >= QDeAccess.Edit Then
          If IsEnqueued Then
            mAccessAchieved = iLevel
          Else
            If Enqueue() Then
              If Reload() Then
                mAccessAchieved = iLevel
                OnRedisplayNecessary(QDaChangeDetailEventArgs.AllChanged)
              End If
            Else
              'locking not possible, so downgrade to USE
              mAccessAchieved = QDeAccess.Use
            End If
          End If
        Else
          'don't download
          mAccessAchieved = iLevel
        End If
      Else
        lAccessText = ""
        'Write Log
        lObjectName = Description(QDeDescriptionType.ObjectName)
        lText = Description(QDeDescriptionType.Text)
        Select Case mAccessAchieved
          Case QDeAccess.None
            'not displayed
            lAccessText = QDgGlobal.TextPool("ZUD", "Display")
          Case QDeAccess.Display, QDeAccess.Use
            'displayed
            lAccessText = QDgGlobal.TextPool("ZUC", "Change")
          Case QDeAccess.Edit
            'used so far for display but still unchanged
            lAccessText = QDgGlobal.TextPool("ZUB", "Delete")
          Case QDeAccess.None Or QDeAccess.Display
        End Select

        If Not ((TypeOf Me Is QDbQuery) AndAlso VersionLoaded > VersionMax) Then

          ' A new message list replaces the old one, so only this error is shown.
          QDbMessageManager.MessageList = New QDcMessage("")

          QDbMessageManager.Message(QDeAreaType.Nil, QDeMessageType.Error, 48,
                                    "R9E", lAccessText, lObjectName, lText, "", False)
        End If
      End If
    End If

    Return AccessAchieved() >= iLevel
  End Function

#End Region

#Region "Method ReleaseAccessLevel"

  ''' <summary>
  ''' Dropping below Edit while locked reloads a changed, non-initial element to discard its edits,
  ''' then unlocks and redisplays. The level is set in every case.
  ''' </summary>
  Public Overridable Function ReleaseAccessLevel(ByVal iLevel As QDeAccess) As Boolean

    If iLevel < AccessAchieved() AndAlso
        iLevel < QDeAccess.Edit AndAlso
        IsEnqueued Then
      'downgrading from CHANGE/USE to DISPLAY
      If Changed() AndAlso Not IsInitial() Then
        Reload()
      End If

      mAccessAchieved = iLevel

      Dequeue()

      OnRedisplayNecessary(QDaChangeDetailEventArgs.AllChanged)
    End If
    mAccessAchieved = iLevel
    Return True
  End Function

#End Region

#Region "ReleaseAccessLevelDeep"

  ''' <summary>
  ''' Releases every reusable element in the subtree, the root included.
  ''' </summary>
  Public Sub ReleaseAccessLevelDeep(ByVal iLevel As QDeAccess)
    Dim lElement As QDbElement

    For Each lElement In UsingDeep()
      If lElement.Reusable Then
        lElement.ReleaseAccessLevel(iLevel)
      End If
    Next
  End Sub

#End Region

#End Region

#Region "InputMode handler"

  ''' <summary>
  ''' Outside initialization, each non-inverse formula using this element whose own input mode is
  ''' "U" creates an inverse formula when this element also turns "U", or drops an empty inverse
  ''' otherwise. Such users are cast to QDbFormula.
  ''' </summary>
  Private Sub InputModeChangedHandler(ByVal iSource As Object, ByVal iE As QDaEventArgs) Handles pInputMode.ValueChanged
    Dim lWhereUsed As QDbElement
    If Not Initializing Then

      For Each lWhereUsed In WhereUsed
        If TypeOf lWhereUsed Is IQDFormulaInverse AndAlso Not CType(lWhereUsed, IQDFormulaInverse).IsInverse AndAlso
        CBool(lWhereUsed.InputMode.ValueResolved = "U") Then
          If Me.InputMode.ValueResolved = "U" Then

            CType(lWhereUsed, QDbFormula).CreateInverseFormula()
          Else
            CType(lWhereUsed, QDbFormula).RemoveEmptyInverseFormula(False)
          End If
        End If
      Next
    End If
  End Sub


#End Region

#Region "Switch"

  Private WithEvents mSwitch As QDpString
  Public ReadOnly Property Switch() As QDpString
    Get
      Return mSwitch
    End Get
  End Property

  Protected ReadOnly Property InputModeDefault() As String
    Get
      Return "N"
    End Get
  End Property

  Public ReadOnly Property LocalAggregationOnResultDefault() As String
    Get
      Return "00"
    End Get
  End Property

  Public ReadOnly Property LocalAggregationCumulatedDefault() As Boolean
    Get
      Return False
    End Get
  End Property

  Public ReadOnly Property LocalAggregationWithSubResultsDefault() As Boolean
    Get
      Return False
    End Get
  End Property

  Public ReadOnly Property LocalAggregationAxisDefault() As String
    Get
      Return "0"
    End Get
  End Property

  Public ReadOnly Property DisaggregationDefault() As String
    Get
      Return "0"
    End Get
  End Property

  Public ReadOnly Property DisaggregationNO2Default() As String
    Get
      Return "0"
    End Get
  End Property

  Public ReadOnly Property DisaggregationFunctionDefault() As String
    Get
      Return "0000000000000000000000000"
    End Get
  End Property


  ''' <summary>
  ''' Base elements have no switch dependencies, so the returned list is empty unless an override
  ''' fills it.
  ''' </summary>
  Public Overridable Function GetSwitchDependencies() As QDcElement
    Dim lSwitchDependencies As QDcElement = New QDcElement("QDbElement::GetSwitchDependencies")

    GetSwitchDependencies(lSwitchDependencies)

    Return lSwitchDependencies
  End Function

  Protected Overridable Sub GetSwitchDependencies(ByVal cElements As QDcElement)

  End Sub

  Private mSwitchChangedRecursion As Boolean


  ''' <summary>
  ''' Outside initialization, a new switch value marks the element changed, triggers a redisplay and
  ''' is pushed to each dependency whose value differs. Their own handlers pass it further. The
  ''' guard ignores a change that comes back to this element.
  ''' </summary>
  Private Sub SwitchValueChangedHandler(ByVal source As Object, ByVal e As QDaEventArgs) Handles mSwitch.ValueChanged
    Dim lSwitchDependencies As QDcElement
    Dim lSwitchValue As String
    Dim lElement As QDbElement

    If Not mSwitchChangedRecursion Then
      mSwitchChangedRecursion = True

      If Not Initializing Then

        lSwitchDependencies = GetSwitchDependencies()
        lSwitchValue = Switch.Value

        Changed() = True
        OnRedisplayNecessary(QDaChangeDetailEventArgs.TextAndUsing)

        For Each lElement In lSwitchDependencies
          If lElement.Switch.Value <> lSwitchValue Then
            lElement.Switch.Value = lSwitchValue
          End If
        Next

      End If
      mSwitchChangedRecursion = False
    End If

  End Sub

  ''' <summary>
  ''' An element with no switch takes the value of the first used element that has one and lists
  ''' this element among its dependencies.
  ''' </summary>
  Public Overridable Sub SwitchValueUpdate()

    If Not WithSwitch Then
      Dim lElement As QDbElement = Nothing

      For Each lElement In [Using]
        If lElement.WithSwitch AndAlso
            lElement.GetSwitchDependencies().Contains(Me) Then
          Switch.Value = lElement.Switch.Value
          Exit Sub
        End If
      Next
    End If
  End Sub

  ''' <summary>
  ''' With iDeep and no own value, any element in the subtree with a switch makes this true.
  ''' Otherwise only the own value counts.
  ''' </summary>
  Public Overridable ReadOnly Property WithSwitch(Optional ByVal iDeep As Boolean = False) As Boolean
    Get
      Dim lStatus As Boolean = False

      If Switch.Value = "" AndAlso iDeep Then
        For Each lElement As QDbElement In [UsingDeep]()
          If lElement.Switch.Value <> "" Then
            lStatus = True
            Exit For
          End If
        Next
      Else
        lStatus = Switch.Value <> ""
      End If

      Return lStatus
    End Get
  End Property
#End Region


#Region "Table2HTML"

  Public ReadOnly Property Table2HtmlHeader() As String
    Get
      Return _Debug
    End Get
  End Property
  ''' <summary>
  ''' Debug aid: serializes the subtree as a save would and writes the tables as HTML under the
  ''' debug header.
  ''' </summary>
  Public Sub Table2HtmlPrepare()
    Dim lTables As Hashtable
    Dim lElements As QDcElement

    lTables = New Hashtable
    lElements = UsingDeep()

    If ToTables(lTables, lElements, Nothing) Then
      QDgDebug.Table2HTML(lTables, Table2HtmlHeader)
    End If

  End Sub

#End Region

End Class
