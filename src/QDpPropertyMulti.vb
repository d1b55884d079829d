Imports System.Windows.Forms

''' --------------------------------------------------------------------------------------
''' <summary>
''' This class provides the ability to show multiple properties on a property-window.
''' It contains general information, e.g. the name of the properties as well as
''' specific information; the value of all properties... see further description in the
''' property sections.
''' </summary>
Friend Class QDpPropertyMulti
    Implements IDisposable

    '--------------------------------------------------------------------------------------
    ' Class events
    Public Event RedisplayNecessary(ByVal iSource As Object, ByVal iE As QDaEventArgs)

    ''' <summary>
    ''' Listeners are told with QDaEventArgs.Empty, so a handler gets no detail about which
    ''' property changed.
    ''' </summary>
    Protected Sub OnRedisplayNecessary()
        RaiseEvent RedisplayNecessary(Me, QDaEventArgs.Empty)
    End Sub

    '--------------------------------------------------------------------------------------
    ' Member-variables
    Private mPropertyName As String                                     ' Name of the property
    ''' <summary>
    ''' True until a property has seeded the merged fields. Until then the next Add replaces the
    ''' fields instead of merging into them.
    ''' </summary>
    Private mIsInitial As Boolean                                       ' Is this the initial Property-Multi
    Private mValue As Object                                            ' Current value      (Common value of all Properties)
    Private mValueResolved As Object                                    ' Current value      (Common value of all Properties)
    Private mValueDefault As Object                                     ' Default-value      (Common value of all Properties)
    Private mIsDefault As CheckState = CheckState.Unchecked             ' Is current value  => default-value? (Unchecked, Checked, Indeterminate = different)
    Private mCanProvideDefault As Boolean                               ' could a default value be provided (see QDpPropertyBase description)
    Private mUndoBuffer As New Hashtable()                              ' contains values of the parent object (e.g structure, ...)
    '  (parents are the keys of the hashtable and the values the corresp. values of this prop. before the change)

    Private mValuesAllowed As QDcValue                                  ' Values allowed for these properties
    Private mValuesAllowedRestricted As Boolean                         ' Is the list of 'Values allowed' restricted to this list
    ''' <summary>
    ''' Starts True and, across all added properties, can only change to False. One disallowed
    ''' value marks the whole group as disallowed.
    ''' </summary>
    Private mIsValueAllowed As Boolean = True                           ' Is the current value of this property allowed.

    Private mMessages As QDcMessage = New QDcMessage(QDgGlobal.DisplayClassAndMethod)   ' Error messages of all properties
    Public Event MessageChanged(ByVal iSender As Object, ByVal iE As EventArgs)      ' MessageChanged-Event of the properties
    Public Event VisibleRequested(ByVal iSender As Object, ByVal iE As EventArgs)       ' VisibleRequested-Event of the properties

    Private disposedValue As Boolean = False        ' To detect redundant calls

    '--------------------------------------------------------------------------------------
    Protected Overridable Sub OnMessageChanged(ByVal iE As EventArgs)
        RaiseEvent MessageChanged(Me, iE)
    End Sub

    '--------------------------------------------------------------------------------------
    Protected Overridable Sub OnVisibleRequested(ByVal iE As EventArgs)
        RaiseEvent VisibleRequested(Me, iE)
    End Sub

#Region " Properties "
    '--------------------------------------------------------------------------------------
    Public ReadOnly Property Name() As String
        ' Provides the property name of this property
        Get
            Return (mPropertyName)
        End Get
    End Property

    '--------------------------------------------------------------------------------------
    Public ReadOnly Property Value() As Object
        ' The value of this property. (see section class description)
        Get
            Return (mValue)
        End Get
    End Property

    '------------------------------------------------------------------------------------------
    Public ReadOnly Property ValueResolved() As Object
        Get
            Return mValueResolved
        End Get
    End Property

    '--------------------------------------------------------------------------------------
    Public ReadOnly Property ValueDefault() As Object
        ' Default value. (see section class description)
        Get
            Return (mValueDefault)
        End Get
    End Property

    '--------------------------------------------------------------------------------------
    Public ReadOnly Property IsDefault() As CheckState
        ' Is default value. (see section class description)
        Get
            Return (mIsDefault)
        End Get
    End Property

    '--------------------------------------------------------------------------------------
    Public ReadOnly Property CanProvideDefault() As Boolean
        ' Can a default value be provided (see section class description)
        Get
            Return (mCanProvideDefault)
        End Get
    End Property

    '------------------------------------------------------------------------------------------
    Public ReadOnly Property IsValueAllowed() As Boolean
        Get
            Return mIsValueAllowed
        End Get
    End Property

    '--------------------------------------------------------------------------------------
    Public ReadOnly Property Messages() As QDcMessage
        Get
            Return (mMessages)
        End Get
    End Property
#End Region

#Region " Methods "
    '--------------------------------------------------------------------------------------
    Public Sub New()
        ' Default-Constructor
        mIsInitial = True
    End Sub

    '--------------------------------------------------------------------------------------
    Public Sub New(ByVal iFirstProperty As QDpPropertyBase)
        ' Adds the first property to this multi-property.
        ' Is handled separaterly because the initial-value has to be set differntly
        mIsInitial = True
        ' SetFirstProperty clears mIsInitial, so later Add calls merge into these values
        ' instead of replacing them.
        Me.SetFirstProperty(iFirstProperty)
    End Sub

    '--------------------------------------------------------------------------------------
    Public Sub Add(ByVal iProperty As QDpPropertyBase)
        ' Adds a property to this multi-property.
        ' The first property is handled separately because its values are used as initiak values
        If mIsInitial Then
            ' The default constructor leaves mIsInitial True, so the first Add after it seeds
            ' the fields the same way the seeding constructor does.
            Me.SetFirstProperty(iProperty)
        Else
            Me.AddProperty(iProperty)
        End If
    End Sub

    '--------------------------------------------------------------------------------------
    Private Sub SetFirstProperty(ByVal iProperty As QDpPropertyBase)
        Me.mPropertyName = iProperty.Name
        ' The first property's values become the common values. AddProperty later replaces any
        ' of them with Multiple when another property differs.
        Me.mValue = iProperty.Value
        Me.mValueResolved = iProperty.ValueResolved
        Me.mValueDefault = iProperty.ValueDefault
        ' CanProvideDefault is asked with Nothing both here and in AddProperty, so every
        ' property is checked the same way.
        Me.mCanProvideDefault = iProperty.CanProvideDefault(Nothing)
        Me.mIsDefault = QDgEnum.ToCheckState(iProperty.IsDefault)
        Me.mIsInitial = False
        Me.mValuesAllowedRestricted = iProperty.ValuesAllowedRestricted
        If Me.mValuesAllowedRestricted Then
            Me.mValuesAllowed = CType(iProperty.ValuesAllowed().Clone(), QDcValue)
        End If
        If Me.mIsValueAllowed Then
            Me.mIsValueAllowed = iProperty.IsValueAllowed
        End If
        ' Messages are cleared before seeding, so messages from an earlier set of properties
        ' do not survive a new first property.
        Me.mMessages.Clear()
        If Not iProperty.Message Is Nothing Then
            Me.mMessages.Add(iProperty.Message, True)
        End If
        ' Only the first property has its existing handlers removed before this multi-property
        ' subscribes. Properties added later keep theirs.
        iProperty.RemoveEventHandlers()
        AddHandler iProperty.MessageChanged, AddressOf Me.MessageChangedHandler
        AddHandler iProperty.VisibleRequested, AddressOf Me.VisibleRequestedHandler
        ' The undo buffer is read by PropertyChange, keyed by element, to get each element's
        ' own value back when the common value is Multiple.
        iProperty.ToUndo(mUndoBuffer)
    End Sub

    '--------------------------------------------------------------------------------------
    Private Sub AddProperty(ByVal iProperty As QDpPropertyBase)
        ' One mismatch is enough to show Multiple. For example, values 2, 2 and 3 give
        ' Multiple, while 2, 2 and 2 keep 2.
        If Not CompareValue(mValue, iProperty.Value) Then
            mValue = QDgConstants.Values.Multiple
        End If
        If Not CompareValue(mValueResolved, iProperty.ValueResolved) Then
            mValueResolved = QDgConstants.Values.Multiple
        End If
        If Not CompareValue(mValueDefault, iProperty.ValueDefault) Then
            mValueDefault = QDgConstants.Values.Multiple
        End If
        ' A default can be offered only if every property can provide one.
        Me.mCanProvideDefault = Me.mCanProvideDefault AndAlso iProperty.CanProvideDefault(Nothing)
        ' IsDefault stays Checked or Unchecked while all properties agree. The first
        ' disagreement makes it Indeterminate, and it stays Indeterminate for all later adds.
        If Me.mIsDefault <> CheckState.Indeterminate AndAlso Me.mIsDefault <> QDgEnum.ToCheckState(iProperty.IsDefault) Then
            Me.mIsDefault = CheckState.Indeterminate
        End If
        ' The list counts as restricted if any property restricts it. The allowed values are
        ' then the union over the properties.
        Me.mValuesAllowedRestricted = Me.mValuesAllowedRestricted OrElse iProperty.ValuesAllowedRestricted
        If Me.mValuesAllowedRestricted Then
            If Me.mValuesAllowed Is Nothing Then
                Me.mValuesAllowed = CType(iProperty.ValuesAllowed().Clone(), QDcValue)
            Else
                Me.mValuesAllowed.Union(iProperty.ValuesAllowed())
            End If
        End If
        If Me.mIsValueAllowed Then
            Me.mIsValueAllowed = iProperty.IsValueAllowed
        End If
        If Not iProperty.Message Is Nothing Then
            Me.mMessages.Add(iProperty.Message, True)
        End If
        AddHandler iProperty.MessageChanged, AddressOf Me.MessageChangedHandler
        AddHandler iProperty.VisibleRequested, AddressOf Me.VisibleRequestedHandler
        iProperty.ToUndo(mUndoBuffer)
    End Sub

    '--------------------------------------------------------------------------------------
    Public Function PropertyGet(ByVal iPropertySource As Object) As QDpPropertyBase
        ' The property is looked up on the source by this multi-property's Name.
        Return (CType(QDpPropertyBase.PropertyGet(iPropertySource, Name), QDpPropertyBase))
    End Function

    '------------------------------------------------------------------------------------------
    Public Function PropertyChange(ByVal iElement As QDbElement) As Boolean
        ' Writes the merged state back to one element's property and returns True only if
        ' something was written. Indeterminate leaves the element untouched.
        Dim lProperty As QDpPropertyBase = Me.PropertyGet(iElement)
        Dim lChanged As Boolean = False
        Dim lValue As Object = Me.Value

        Select Case Me.IsDefault
            Case CheckState.Checked
                'Default
                If Not lProperty.IsDefault Then
                    lProperty.IsDefault = True
                    lChanged = True
                End If

            Case CheckState.Unchecked
                'Not Default
                If QDgConstants.Values.IsMultiple(lValue) Then
                    ' With a Multiple value each element gets its own earlier value from the
                    ' undo buffer, so the element must have been added since the buffer was
                    ' last cleared. An element that was on default gets its default value
                    ' written as an explicit value.
                    lValue = CType(mUndoBuffer.Item(iElement), QDhPropertyUndo).Value
                    If lProperty.IsDefault Then
                        lValue = lProperty.ValueDefault
                    End If
                End If
                ' The write also happens when the value already matches but the property is
                ' still default, because the default flag has to be switched off.
                If Not CompareValue(lProperty.Value, lValue) OrElse lProperty.IsDefault Then
                    lProperty.IsDefault = False
                    lProperty.Value = lValue
                    lChanged = True
                End If
            Case Else
                'do nothing, properties marked as different, are not affected
        End Select
        Return lChanged
    End Function

    '--------------------------------------------------------------------------------------
    Private Shared Function CompareValue(ByVal iValue1 As Object, ByVal iValue2 As Object) As Boolean
        ' Compares two objects and return false if at least one of the following statements is true - otherwise return true
        ' - both objects are different
        ' - iValue1 is nothing and iVale2 is not nothing or vice versa
        ' - iValue1 is equal to iValue2 except to lower-case/capital issue (iValue1.Equals recognizes them as different)
        Dim lEqual As Boolean

        ' Equals is tried in both directions, so the values count as equal if either type's
        ' Equals accepts the other. Two Nothing values are equal.
        If iValue1 Is Nothing AndAlso iValue2 Is Nothing Then
            lEqual = True
        ElseIf Not iValue1 Is Nothing AndAlso iValue1.Equals(iValue2) Then
            lEqual = True
        ElseIf Not iValue2 Is Nothing AndAlso iValue2.Equals(iValue1) Then
            lEqual = True
        Else
            lEqual = False
        End If

        Return (lEqual)
    End Function

    '--------------------------------------------------------------------------------------
    Public Overridable ReadOnly Property ValuesAllowedRestricted() As Boolean
        Get
            Return (Me.mValuesAllowedRestricted)
        End Get
    End Property

    '--------------------------------------------------------------------------------------
    Public Overridable Function ValuesAllowed() As QDcValue
        Return (mValuesAllowed)
    End Function

    '--------------------------------------------------------------------------------------
    Private Sub MessageChangedHandler(ByVal iSender As Object, _
                                      ByVal iEventArgs As EventArgs)
        ' Handles the messageChanged-Event of the properties
        Dim lP As QDpPropertyBase = CType(iSender, QDpPropertyBase)

        ' After RemoveAt the next message shifts into index i. Stepping i back makes sure that
        ' message is checked too, so every message of the sender is removed before its current
        ' one is added.
        Dim i As Integer = 0
        Do While i < Me.Messages.Count
            If Me.Messages(i).Property Is iSender Then
                Me.Messages.RemoveAt(i)
                i = i - 1
            End If
            i = i + 1
        Loop
        If Not lP.Message Is Nothing Then
            Me.mMessages.Add(lP.Message, True)
        End If
        ' Raised after every message change of any property, even when the merged list ends up
        ' the same.
        OnMessageChanged(EventArgs.Empty)
    End Sub

    '--------------------------------------------------------------------------------------
    Private Overloads Sub VisibleRequestedHandler(ByVal iSender As Object, _
                                                  ByVal iEventArgs As EventArgs)
        ' Handles the VisibleRequested-event of the properties
        OnVisibleRequested(iEventArgs)
    End Sub

    '--------------------------------------------------------------------------------------
    Public Sub Redisplay()
        ' Redisplay the property on all property-windows
        OnRedisplayNecessary()
    End Sub

    '--------------------------------------------------------------------------------------
    Public Sub Reset(ByVal iValue As Object, _
                     ByVal iIsDefault As CheckState, _
                     Optional ByVal iClearUndo As Boolean = True)
        ' Resets this multi-property to its inital state (each property with same value which is set as parameter)
        mValue = iValue
        ' Only the value and the default state are taken from the parameters. The resolved
        ' value, the default value, the default capability and the restriction are dropped.
        ' mIsValueAllowed and the messages are kept.
        mValueResolved = Nothing
        mValueDefault = Nothing
        mCanProvideDefault = False
        mIsDefault = iIsDefault
        ' Clearing mIsInitial makes the next Add merge into the reset value instead of
        ' replacing it.
        mIsInitial = False
        mValuesAllowedRestricted = False
        ' clear undo
        If iClearUndo Then
            ' Passing iClearUndo False keeps the stored element values, so PropertyChange can
            ' still restore them for a Multiple value.
            mUndoBuffer.Clear()
        End If
    End Sub

    '--------------------------------------------------------------------------------------
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Dispose-Method to clear memory.
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    '--------------------------------------------------------------------------------------
    Protected Overridable Sub RemoveEventHandlers()
        ' Removes all handlers of the events of this multi-property
        Me.MessageChangedEvent = Nothing
        ' Setting the compiler-generated event fields to Nothing drops all subscribers at
        ' once.
        Me.VisibleRequestedEvent = Nothing
    End Sub

    '--------------------------------------------------------------------------------------
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Only the first call does any work. disposedValue is set even when disposing is
        ' False.
        If Not Me.disposedValue Then
            If disposing Then
                '------------------------------------------------------------------------------------------
                ' dispose other resources (managed)
                If Not Me.Messages Is Nothing Then
                    Me.Messages.Clear()
                End If

                '------------------------------------------------------------------------------------------
                Me.RemoveEventHandlers()

            End If
        End If
        Me.disposedValue = True
    End Sub
#End Region

End Class
