''' <summary>
''' Event-argument payloads that Query Designer objects pass with their events, all derived from
''' QDaEventArgs, which derives from EventArgs. Most are plain carriers whose public fields are set
''' by constructors and then read or overwritten by whoever holds the instance. Some, such as the
''' drag-drop and item-edit arguments, expose mutable fields like DragDropEffect, DropPosition,
''' Cancel and ContinueEditing that a handler can change for the raiser to read back.
''' QDaChangeDetailEventArgs stores text and using changes as bit flags and offers shared preset
''' instances that Merge never alters. The command and context arguments wrap a QDbCommandContext
''' that their AreaType and Views setters create on first write.
''' </summary>
Friend Class QDaPrioChangedEventArgs
    Inherits QDaEventArgs

    Public Element As QDbElement
    Public PrioProperty As QDePrioProperties

    Public Sub New(ByVal iElement As QDbElement, ByVal iPrioProperty As QDePrioProperties)
        MyBase.New()
        Me.Element = iElement
        Me.PrioProperty = iPrioProperty
    End Sub
End Class

Friend Class QDaDisposeEventArgs
    Inherits QDaEventArgs

#Region "Fields"
    Public RemoveQueryElementsOnly As Boolean
    ''' <summary>
    ''' Shared instance with RemoveQueryElementsOnly False; every holder gets the same object, so
    ''' writing its field changes it for all of them.
    ''' </summary>
    Public Shared Empty As QDaDisposeEventArgs = New QDaDisposeEventArgs()
#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal iRemoveQueryElementsOnly As Boolean)
        MyBase.New()

        RemoveQueryElementsOnly = iRemoveQueryElementsOnly
    End Sub
#End Region

End Class

Friend Class QDaMessageChangedEventArgs
    Inherits QDaEventArgs

    Public Message As QDbMessage

#Region "Constructors"
    Public Sub New(ByVal iMessage As QDbMessage)
        MyBase.New()
        Me.Message = iMessage
    End Sub

#End Region

End Class

Friend Class QDaChangeDetailEventArgs
    Inherits QDaEventArgs

#Region "Constants"
    ''' <summary>
    ''' Preset shared instances; IsShared recognises them by reference, and Merge never changes
    ''' their flags, so one instance can be handed to many handlers.
    ''' </summary>
    Public Shared TextOnly As QDaChangeDetailEventArgs = New QDaChangeDetailEventArgs(QDeChangeDetails.Text)
    Public Shared UsingOnly As QDaChangeDetailEventArgs = New QDaChangeDetailEventArgs(QDeChangeDetails.Using)
    Public Shared TextAndUsing As QDaChangeDetailEventArgs = New QDaChangeDetailEventArgs(QDeChangeDetails.Text Or QDeChangeDetails.Using)
    ''' <summary>
    ''' AllChanged is the same object as TextAndUsing, not a separate instance.
    ''' </summary>
    Public Shared AllChanged As QDaChangeDetailEventArgs = TextAndUsing
#End Region

#Region "Member variables"
    ''' <summary>
    ''' Bit set of QDeChangeDetails values: Text is 1 and Using is 2, so 3 means both changed.
    ''' </summary>
    Private mChangeDetails As QDeChangeDetails
#End Region

#Region "Methods"
    ''' <summary>
    ''' Reference identity decides, not flag value: a new instance with both flags set is Equal to
    ''' TextAndUsing yet is not shared.
    ''' </summary>
    Public Function IsShared() As Boolean
        Return Me Is TextOnly OrElse Me Is UsingOnly OrElse Me Is TextAndUsing OrElse Me Is AllChanged
    End Function

    ''' <summary>
    ''' Compares only the flag sets; an object of another type, including Nothing, yields False.
    ''' </summary>
    Public Overrides Function Equals(ByVal iObj As Object) As Boolean
        If TypeOf iObj Is QDaChangeDetailEventArgs Then
            Return mChangeDetails = DirectCast(iObj, QDaChangeDetailEventArgs).mChangeDetails
        End If
        Return False
    End Function
#End Region

#Region "Constructors"
    Private Sub New(ByVal iChangeDetails As QDeChangeDetails)
        MyBase.New()
        mChangeDetails = iChangeDetails
    End Sub

    ''' <summary>
    ''' The setters only add bits, so passing False leaves a flag clear only because a new instance
    ''' starts with no bits set.
    ''' </summary>
    Public Sub New(ByVal iTextChanged As Boolean, _
                   ByVal iUsingChanged As Boolean)
        MyBase.New()
        TextChanged = iTextChanged
        UsingChanged = iUsingChanged
    End Sub
#End Region

#Region "Merge"
    ''' <summary>
    ''' Returns an instance whose flags are the union of both, reusing an existing object when
    ''' possible. Shared presets are never altered: a preset is returned only when its flags already
    ''' equal the union, while a private instance, whether this one or the argument, may be updated
    ''' in place and returned. Callers must use the return value and cannot assume either input is
    ''' unchanged.
    ''' </summary>
    Public Function Merge(ByVal iChangeDetail As QDaChangeDetailEventArgs) As QDaChangeDetailEventArgs
        Dim newChangeDetails As QDeChangeDetails
        Dim lResult As QDaChangeDetailEventArgs

        newChangeDetails = mChangeDetails Or iChangeDetail.mChangeDetails
        ' Keeps this instance when the union adds nothing to it, which leaves a preset untouched,
        ' or when it is a private instance that may be updated in place.
        If newChangeDetails = mChangeDetails OrElse Not IsShared() Then
            lResult = Me
        ElseIf newChangeDetails = iChangeDetail.mChangeDetails OrElse Not iChangeDetail.IsShared() Then
            lResult = iChangeDetail
        Else
            ' Both are presets and the union differs from each: TextOnly merged with UsingOnly
            ' gives 1 Or 2 = 3, so a new private instance is built.
            lResult = New QDaChangeDetailEventArgs(newChangeDetails)
        End If
        ' For a branch that picked a preset this writes the value it already holds, so presets
        ' keep their flags.
        lResult.mChangeDetails = newChangeDetails
        Return lResult
    End Function
#End Region

#Region "Properties"
    ''' <summary>
    ''' True only when the Text bit is set; the setter can set that bit but never clear it.
    ''' </summary>
    Public Property TextChanged() As Boolean
        Get
            Return (mChangeDetails And QDeChangeDetails.Text) = QDeChangeDetails.Text
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                mChangeDetails = mChangeDetails Or QDeChangeDetails.Text
            End If
        End Set
    End Property

    ''' <summary>
    ''' True only when the Using bit is set; as with TextChanged, assigning False has no effect.
    ''' </summary>
    Public Property UsingChanged() As Boolean
        Get
            Return (mChangeDetails And QDeChangeDetails.Using) = QDeChangeDetails.Using
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                mChangeDetails = mChangeDetails Or QDeChangeDetails.Using
            End If
        End Set
    End Property
#End Region

#Region "Nested types"
    <Flags()> Private Enum QDeChangeDetails
        Text = 1
        [Using] = 2
    End Enum
#End Region

End Class

Friend Class QDaCheckedStateEventArgs
    Inherits QDaEventArgs

    Public [Checked] As Boolean

    Public Sub New(ByVal iChecked As Boolean)
        Checked = iChecked
    End Sub
End Class

Friend Class QDaCommandEventArgs
    Inherits QDaEventArgs
    Implements ICloneable

#Region "Fields"
    ''' <summary>
    ''' Set only by the two constructors that take a command; the parameterless and undo-redo
    ''' constructors leave it Nothing.
    ''' </summary>
    Public ReadOnly Command As QDbCommandBase
    Public CommandContext As QDbCommandContext
    ''' <summary>
    ''' Set only by the undo-redo constructor; the other constructors leave it 0.
    ''' </summary>
    Public UndoRedoIndex As Integer
#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase, _
                   ByVal iCommandContext As QDbCommandContext)
        MyBase.New()
        Me.Command = iCommand
        Me.CommandContext = iCommandContext
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase, _
                  ByVal iAreaType As QDeAreaType, ByVal iViews As QDcView)
        MyBase.New()
        Me.Command = iCommand
        Me.CommandContext = New QDbCommandContext(iAreaType, iViews)
    End Sub

    Public Sub New(ByVal iUndoRedoIndex As Integer)
        MyBase.New()
        Me.UndoRedoIndex = iUndoRedoIndex
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Reads as QDeAreaType.Nil while no context exists; writing creates an empty QDbCommandContext
    ''' on demand to hold the value.
    ''' </summary>
    Public Property AreaType() As QDeAreaType
        Get
            If (Me.CommandContext Is Nothing) Then
                Return QDeAreaType.Nil
            End If
            Return Me.CommandContext.AreaType
        End Get
        Set(ByVal Value As QDeAreaType)
            If (Me.CommandContext Is Nothing) Then
                Me.CommandContext = New QDbCommandContext
            End If
            Me.CommandContext.AreaType = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads Nothing while no context exists; writing creates the context first, like AreaType.
    ''' </summary>
    Public Property Views() As QDcView
        Get
            If (Me.CommandContext Is Nothing) Then
                Return Nothing
            End If
            Return Me.CommandContext.Views
        End Get
        Set(ByVal Value As QDcView)
            If (Me.CommandContext Is Nothing) Then
                Me.CommandContext = New QDbCommandContext
            End If
            Me.CommandContext.Views = Value
        End Set
    End Property
#End Region

#Region "ICloneable Members"
    ''' <summary>
    ''' MemberwiseClone is shallow: clone and original share the same Command and CommandContext
    ''' objects, so setting AreaType or Views on the clone also changes the original whenever a
    ''' context already existed.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Return Me.MemberwiseClone
    End Function
#End Region

End Class

Friend Class QDaContextEventArgs
    Inherits QDaEventArgs

#Region "Fields"
    Public CommandContext As QDbCommandContext
    Public ContextMenu As QDePopupMenu
#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal iCommandContext As QDbCommandContext)
        MyBase.New()
        Me.CommandContext = iCommandContext
    End Sub

    Public Sub New(ByVal iAreaType As QDeAreaType, ByVal iViews As QDcView)
        MyBase.New()
        Me.CommandContext = New QDbCommandContext(iAreaType, iViews)
    End Sub

#End Region

#Region "Properties"
    ''' <summary>
    ''' Same lazy-context rule as in QDaCommandEventArgs: Nil while empty, context created on first
    ''' write.
    ''' </summary>
    Public Property AreaType() As QDeAreaType
        Get
            If (Me.CommandContext Is Nothing) Then
                Return QDeAreaType.Nil
            End If
            Return Me.CommandContext.AreaType
        End Get
        Set(ByVal Value As QDeAreaType)
            If (Me.CommandContext Is Nothing) Then
                Me.CommandContext = New QDbCommandContext
            End If
            CommandContext.AreaType = Value
        End Set
    End Property

    Public Property Views() As QDcView
        Get
            If (Me.CommandContext Is Nothing) Then
                Return Nothing
            End If
            Return Me.CommandContext.Views
        End Get
        Set(ByVal Value As QDcView)
            If (Me.CommandContext Is Nothing) Then
                Me.CommandContext = New QDbCommandContext
            End If
            Me.CommandContext.Views = Value
        End Set
    End Property
#End Region

End Class

Friend Class QDaDragDropEventArgs
    Inherits QDaEventArgs

#Region "Fields"
    Public Sources As QDcView
    Public Target As IQDView
    Public Button As System.Windows.Forms.MouseButtons
    Public KeyState As Integer
    Public DragDropEffect As System.Windows.Forms.DragDropEffects
    Public DropPosition As QDeRelativePositions
    Public AllowedDropPositions As QDeRelativePositions
    Public AllowedDragDropEffects As System.Windows.Forms.DragDropEffects
    Public AlternateTarget As IQDView
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Resets every field to its empty value; each constructor runs it first and then sets only the
    ''' fields it receives, leaving the rest at None, Nil, zero or Nothing.
    ''' </summary>
    Private Sub Init()
        Me.Sources = Nothing
        Me.Target = Nothing
        Me.Button = System.Windows.Forms.MouseButtons.None
        Me.KeyState = 0
        Me.DragDropEffect = System.Windows.Forms.DragDropEffects.None
        Me.DropPosition = QDeRelativePositions.Nil
        Me.AllowedDropPositions = QDeRelativePositions.Nil
        Me.AllowedDragDropEffects = System.Windows.Forms.DragDropEffects.None
        Me.AlternateTarget = Nothing
    End Sub

    Public Sub New(ByVal iSources As QDcView, ByVal iButton As System.Windows.Forms.MouseButtons)
        MyBase.New()
        Init()
        Me.Sources = iSources
        Me.Button = iButton
    End Sub

    Public Sub New(ByVal iTarget As IQDView)
        MyBase.New()
        Init()
        Me.Target = iTarget
    End Sub

    Public Sub New(ByVal iTarget As IQDView, _
                   ByVal iDropPosition As QDeRelativePositions)
        MyBase.New()
        Init()
        Me.Target = iTarget
        Me.DropPosition = iDropPosition
    End Sub
#End Region

End Class

Friend Class QDaElementEventArgs
    Inherits QDaEventArgs

    Public Element As QDbElement

    Public Sub New(ByVal iElement As QDbElement)
        MyBase.New()
        Element = iElement
    End Sub
End Class

Friend Class QDaEventArgs
    Inherits EventArgs

#Region "Constants"
    ''' <summary>
    ''' Shared read-only instance for events that carry no data.
    ''' </summary>
    Public Shared ReadOnly Empty As QDaEventArgs = New QDaEventArgs()
#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

End Class

Friend Class QDaGilbertEventArgs
    Inherits QDaEventArgs

    Public ForceChange As Boolean = False
    Public Sub New(ByVal iForceChange As Boolean)
        ForceChange = iForceChange
    End Sub
End Class

Friend Class QDaItemEditEventArgs
    Inherits QDaEventArgs
#Region "Member variables"
    Public Cancel As Boolean
    Public ContinueEditing As Boolean
    Public View As IQDView
#End Region
#Region "Constructors"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region
#Region "Instance methods"
    ''' <summary>
    ''' Baseline reset: not cancelled, editing continues, no view. Calling an Init overload lets one
    ''' instance be reused between edits.
    ''' </summary>
    Public Sub Init()
        Me.Cancel = False
        Me.ContinueEditing = True
        Me.View = Nothing
    End Sub

    Public Sub Init(ByVal iView As IQDView)
        Me.Init()
        Me.View = iView
    End Sub

    Public Sub Init(ByVal iCancel As Boolean, ByVal iView As IQDView)
        Me.Init(iView)
        Me.Cancel = iCancel
    End Sub

    ''' <summary>
    ''' Each overload calls the next smaller one and then sets one more field: Init(True, False, v)
    ''' runs Init(True, v), then Init(v), then Init(), giving Cancel True, ContinueEditing False,
    ''' View v.
    ''' </summary>
    Public Sub Init(ByVal iCancel As Boolean, ByVal iContinueEditing As Boolean, ByVal iView As IQDView)
        Me.Init(iCancel, iView)
        Me.ContinueEditing = iContinueEditing
    End Sub
#End Region
End Class

Friend Class QDaKeyChangedEventArgs
    Inherits QDaEventArgs

#Region "Fields"
    Public OldKey As String
    Public NewKey As String
#End Region

#Region "Constructors"
    Public Sub New(ByVal iOldKey As String, ByVal iNewKey As String)
        MyBase.New()
        Me.OldKey = iOldKey
        Me.NewKey = iNewKey
    End Sub
#End Region

End Class

Friend Class QDaPropertyItemChangedEventArgs
    Inherits QDaEventArgs

#Region "Fields"
    Public PropertyItem As QDuPropItemBase
#End Region

#Region "Constructors"
    Public Sub New(ByVal iPropertyItem As QDuPropItemBase)
        MyBase.New()
        PropertyItem = iPropertyItem
    End Sub
#End Region

End Class

Friend Class QDaServerAccessEventArgs
    Inherits QDaEventArgs

#Region "Constructors"
    Public Sub New(ByVal iStart As Boolean)
        MyBase.New()
        Start = iStart
    End Sub
#End Region

#Region "Fields"
    Public Start As Boolean
#End Region

End Class
