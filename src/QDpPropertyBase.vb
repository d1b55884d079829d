'note: the QueryDesigner uses the property management in two different ways (and that creates difficulties)
'a) single properties
'   setting a property state triggers online changes (eg more text in the Designer)
'   you set a value but set a modification also without value (e.g. IsDefault = true)
' b)  collection of properties is transmitted in a group (e.g. clipboard operations, undo, ABAP statement)
'     setting a property state does not start online updates nor isnamedobjectmodified
'     only a modified value is registered, not the default state
'     also often a transmitted collection contains properties in default state (do not know the defaultvalue - e.g. query property DefaultRestResultValue

''' <summary>
''' Nothing in the stored value means "at default"; the default comes from the same-named property
''' of a parent, or else from a "&lt;Name&gt;Default" member of the owner, both found by reflection.
''' </summary>
Friend MustInherit Class QDpPropertyBase

    'thrown when a property value was changed
    Public Event ValueChanged(ByVal source As Object, ByVal e As QDaEventArgs)

    Private mValue As Object

    Protected ReadOnly pPropertyName As String
    Public pOwner As IQDCollectionEntry
    Protected pValuesAllowedRestricted As Boolean

    Protected Sub New(ByVal iOwner As IQDCollectionEntry, ByVal iPropertyName As String)
        pPropertyName = iPropertyName
        pOwner = iOwner
    End Sub

    Protected Sub OnValueChanged()
        RaiseEvent ValueChanged(Me, QDaEventArgs.Empty)
    End Sub

    Overrides Function Equals(ByVal iProperty As Object) As Boolean
        If TypeOf iProperty Is QDpPropertyBase Then
            Dim lPropery As QDpPropertyBase = CType(iProperty, QDpPropertyBase)
            ' Values are compared by value and the owner by reference, so two properties holding
            ' equal but distinct value objects are equal.
            Return Object.Equals(pValue, lPropery.pValue) AndAlso
                   pPropertyName = lPropery.pPropertyName AndAlso
                   pOwner Is lPropery.pOwner
        Else
            Return False
        End If
    End Function

    Public Function ToUndo() As QDhPropertyUndo
        ' Captures the raw Value, which is Nothing at default, not the resolved one.
        Return New QDhPropertyUndo(Name, Value, IsDefault)
    End Function

    Public Sub ToUndo(ByRef cUndo As System.Collections.Hashtable)
        Dim lUndo As QDhPropertyUndo = ToUndo()

        ' The table is keyed by owner, so the first snapshot for an owner wins and later
        ' properties of that owner are not recorded.
        If Not cUndo.Contains(pOwner) Then
            cUndo.Add(pOwner, lUndo)
        End If
    End Sub

    Public Sub FromUndo(ByVal iUndo As QDhPropertyUndo)
        ' A snapshot of another property is silently ignored. IsDefault = True clears the value;
        ' False does nothing, so a non-default restore depends on the Value assignment.
        If Name = iUndo.Name Then
            IsDefault = iUndo.IsDefault
            If Not iUndo.IsDefault Then
                Value = iUndo.Value
            End If
        End If
    End Sub

    Public Sub FromUndo(ByVal iNamedObject As IQDNamedObject, ByVal iUndo As Hashtable)
        Dim lUndo As QDhPropertyUndo
        ' The table must hold an entry for iNamedObject; otherwise Nothing is passed on and
        ' reading its Name fails.
        lUndo = CType(iUndo.Item(iNamedObject), QDhPropertyUndo)
        FromUndo(lUndo)
    End Sub

    Protected Overridable Property pValue() As Object
        Get
            Return mValue
        End Get
        Set(ByVal iValue As Object)
            ' ValueChanged fires only on a real change, judged by Equals, so storing an equal
            ' value raises nothing.
            If iValue Is Nothing Then
                If Not mValue Is Nothing Then
                    mValue = Nothing
                    OnValueChanged()
                End If
            Else
                If Not iValue.Equals(mValue) Then
                    mValue = iValue
                    OnValueChanged()
                End If
            End If
        End Set
    End Property

    Protected Overridable Function pValueDefault() As Object
        Dim lParent As Object = GetParent()
        Dim lValueDefault As Object = Nothing

        Dim lPropertyParent As QDpPropertyBase = Nothing

        If lParent IsNot Nothing Then
            lPropertyParent = Me.PropertyGet(lParent)
        End If

        ' A parent property wins over the owner's default member; with neither, the default is
        ' Nothing.
        If lPropertyParent IsNot Nothing Then
            lValueDefault = lPropertyParent.ValueResolved
        ElseIf CanProvideDefault(lParent) Then
            lValueDefault = ValueGetDefault(pOwner)
        End If
        Return lValueDefault
    End Function

    'a message is thrown when the message object attached to the property was changed
    Public Event MessageChanged(ByVal iSender As Object, ByVal iE As EventArgs)

    Protected Overridable Sub OnMessageChanged(ByVal iE As EventArgs)
        RaiseEvent MessageChanged(Me, iE)
    End Sub

    'this event is thrown when the property should be set visible; 
    'this happens when the key property is modified, while another property is in error state
    Public Event VisibleRequested(ByVal iSender As Object, ByVal iE As EventArgs)

    Protected Overridable Sub OnVisibleRequested(ByVal iE As EventArgs)
        RaiseEvent VisibleRequested(Me, iE)
    End Sub


    Public ReadOnly Property Name() As String
        Get
            Return pPropertyName
        End Get
    End Property

    Public Overridable Property IsDefault() As Boolean
        Get
            Return (pValue Is Nothing)
        End Get
        Set(ByVal iValue As Boolean)
            ' A property leaves the default state only by receiving a value.
            If Not iValue Then Return
            pValue = Nothing

        End Set
    End Property

    Public Overridable Property Value() As Object
        Set(ByVal Value As Object)
            pValue = Value
        End Set
        Get
            Return pValue
        End Get
    End Property

    Public Overridable Function ValueDefault() As Object
        Return pValueDefault()
    End Function

    ''' <summary>
    ''' If resolving the default leads back to this property, the nested call returns the raw Value
    ''' (Nothing at default) instead of recursing endlessly.
    ''' </summary>
    Dim mbValueResolvedReentrance As Boolean
    Public Overridable Function ValueResolved() As Object
        If Not mbValueResolvedReentrance Then
            mbValueResolvedReentrance = True
            If IsDefault Then
                ValueResolved = ValueDefault()
            Else
                ValueResolved = [Value]
            End If
            mbValueResolvedReentrance = False
        Else
            ValueResolved = [Value]
        End If
    End Function

    Private mMessage As QDbMessage
    Public Overridable Property Message() As QDbMessage
        Get
            Return mMessage
        End Get
        Set(ByVal iMessage As QDbMessage)
            ' Reassigning the same instance raises no MessageChanged.
            If iMessage Is mMessage Then Return
            mMessage = iMessage
            OnMessageChanged(EventArgs.Empty)

        End Set
    End Property

    Public Sub EnsureVisible()
        OnVisibleRequested(QDaEventArgs.Empty)
    End Sub

    Public Sub RemoveEventHandlers()
        ' ValueChanged subscribers are kept.
        MessageChangedEvent = Nothing
        VisibleRequestedEvent = Nothing
    End Sub

    Protected Function GetParent() As Object
        Dim lParent As Object = Nothing
        'if the owner is a collection entry (e.g. structure member), then there could be a parent
        'in case of RK KF - Default / Property relation is inverted
        If TypeOf pOwner Is IQDPropertyProvider Then
            lParent = CType(pOwner, IQDPropertyProvider).PropertyParent(Me)

            'treat case of pownerequalsarent (In case of RK KF)
            If lParent Is pOwner Then
                lParent = Nothing
            End If
        End If


        Return lParent
    End Function

    'returns true, if the parent (or - in case there is no parent - the owner) has a propertygetter 
    '  that can deliver a default (eg if the owner does not have a cellvisualisation, 
    '  but a column (the parent), the QfxCellVisualisationPatternStyle will return a default)
    'just return true, if you are sure, that there is at least a defaultvalue too
    '  that is true for: maxheight, minheight, negative, currency, decimals and also the color properties
    'then you can just call valueresolved instead of valuedefault
    Public Overridable Function CanProvideDefault(Optional ByVal iParent As Object = Nothing) As Boolean
        Dim lCanProvideDefault As Boolean
        Dim lFlags As System.Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.GetProperty
        If iParent Is Nothing Then
            iParent = GetParent()
        End If
        If iParent IsNot Nothing Then
            'test which properties do exist
            lCanProvideDefault = iParent.GetType.GetMember(pPropertyName, lFlags).Length > 0
        End If
        'if thereis no parent, we take the owner
        If Not lCanProvideDefault Then
            ' E.g. property "DecimalPlaces" looks for "DecimalPlacesDefault" on the owner.
            lCanProvideDefault = pOwner.GetType.GetMember(pPropertyName & "Default", lFlags).Length > 0
        End If
        Return lCanProvideDefault
    End Function

    Public Shared Function PropertyGet(ByVal iPropertySource As Object, ByVal iPropertyName As String) As Object
        Dim lType As Type = iPropertySource.GetType
        Dim lValue As Object = Nothing
        Dim lFlags As System.Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.GetProperty
        ' A missing member yields Nothing instead of an exception.
        If lType.GetMember(iPropertyName, lFlags).Length > 0 Then
            lValue = lType.InvokeMember(iPropertyName, lFlags, Nothing, iPropertySource, Nothing)
        End If
        Return lValue
    End Function

    Private Function ValueGetDefault(ByVal iPropertySource As Object) As Object
        Return PropertyGet(iPropertySource, Name & "Default")
    End Function

    Public Function PropertyGet(ByVal iPropertySource As Object) As QDpPropertyBase
        ' Excluded because the result is cast to QDpPropertyBase, and a member called Name on the
        ' source need not return a property object.
        If Name = "Name" Then Return Nothing Else Return PropertyGet(iPropertySource, Name)
    End Function

    Public Overridable ReadOnly Property ValuesAllowedRestricted() As Boolean
        Get
            Return pValuesAllowedRestricted
        End Get
    End Property

    'pValue will only be checked if this is false
    Public Overridable Function ValuesAllowed() As QDcValue
        Return Nothing
    End Function

    'pValue will always be checked if this is false
    Public Overridable ReadOnly Property IsValueAllowed() As Boolean
        Get
            Return True
        End Get
    End Property

End Class
