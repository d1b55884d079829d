' Holds the values of one characteristic, which is the collection parent, and loads them on
' demand. Key lookups upper-case the key unless the characteristic allows lower case. The loaded
' flag lives here or, for a referenced collection, in the referenced one. GetValues sets the flag
' by asking the characteristic to fetch values, and Clear resets it. For display it can add a
' "Loading..." placeholder child while values are not yet loaded or expanded. Its
' ISelSelectionValues members map the selector's calls onto the typed collection members.
Imports com.sap.bi.et.selector.api
Imports com.sap.bi.et.common.appl
Imports System

Friend Class QDcValue
    Inherits QDcCollectionBase
    Implements IQDLoadOnDemand
    Implements ISelSelectionValues, ICloneable


    ''' <summary>
    ''' Loaded state of a non-referenced collection; reset by Clear and by assigning False to
    ''' Loaded.
    ''' </summary>
    Protected pLoaded As Boolean
    ''' <summary>
    ''' When set, ToDisplayDetail adds a "Loading..." placeholder so the node can be expanded before
    ''' its values are present.
    ''' </summary>
    Protected mExpander As Boolean

#Region "Collection access"
    Public Overloads Function Add(ByVal iValue As QDbValue, Optional ByVal iWithDuplicates As Boolean = False) As Integer
        Return MyBase.Add(iValue, iWithDuplicates)
    End Function

    Public Overloads Sub Remove(ByVal iValue As QDbValue)
        MyBase.Remove(iValue)
    End Sub

    Public Overloads Function Contains(ByVal iValue As QDbValue) As Boolean
        Return MyBase.Contains(iValue)
    End Function

    Public Overloads Overrides Function Contains(ByVal iKey As String) As Boolean
        ' If there is no characteristic, or it rejects lower case, the key is upper-cased first,
        ' so "abc" and "ABC" both look up "ABC".
        If Characteristic Is Nothing OrElse Not Characteristic.LowerCaseAllowed Then
            iKey = iKey.ToUpper
        End If

        Return MyBase.Contains(iKey)
    End Function

    Public Overloads Sub Insert(ByVal iIndex As Integer, ByVal iValue As QDbValue)
        Insert(iIndex, iValue, False)
    End Sub

    Default Public Overloads Property Item(ByVal iIndex As Integer) As QDbValue
        Get
            Return MyBase.Item(iIndex)
        End Get
        Set(ByVal Value As QDbValue)
            MyBase.Item(iIndex) = Value
        End Set
    End Property

    Default Public Overloads Property Item(ByVal iKey As String) As QDbValue
        Get
            ' Reading follows the same case rule as Contains(String); the setter passes the key
            ' through unchanged.
            If Characteristic Is Nothing OrElse Not Characteristic.LowerCaseAllowed Then
                iKey = iKey.ToUpper
            End If

            Return MyBase.Item(iKey)
        End Get
        Set(ByVal Value As QDbValue)
            MyBase.Item(iKey) = Value
        End Set
    End Property

    Public Overloads Property IndexOf(ByVal iValue As QDbValue) As Integer
        Get
            Return MyBase.IndexOf(iValue)
        End Get
        Set(ByVal Value As Integer)
            MyBase.IndexOf(iValue) = Value
        End Set
    End Property
#End Region

#Region "Init"
    Public Sub New(ByVal iCharactersitic As QDbCharacteristic, ByVal iDebugId As String)
        MyBase.New(iCharactersitic, iDebugId)
        ' Starts unloaded.
        pLoaded = False
    End Sub
#End Region

#Region "Characteristic"
    Public Overridable ReadOnly Property Characteristic() As QDbCharacteristic
        Get
            ' The parent passed to the constructor, returned as a QDbCharacteristic. It may be
            ' Nothing, and the key-case checks allow for that.
            Return CollectionParent
        End Get
    End Property
#End Region

#Region "Expander"
    Public Property Expander() As Boolean
        Get
            Return mExpander
        End Get
        Set(ByVal Value As Boolean)
            mExpander = Value
        End Set
    End Property
#End Region

#Region "Clear"
    Public Overrides Sub Clear()
        MyBase.Clear()

        ' Reset after emptying so the next GetValues fetches again; assigning False to Loaded
        ' reaches this through Clear.
        pLoaded = False
    End Sub
#End Region

#Region "Union"
    ''' <summary>
    ''' Adds each value of iValues not found by Contains(QDbValue), leaving existing entries in
    ''' place. For example, {A, B} united with {B, C} gives {A, B, C}.
    ''' </summary>
    Public Sub Union(ByVal iValues As QDcValue)
        Dim oValue As QDbValue

        For Each oValue In iValues
            If Not Contains(oValue) Then
                Add(oValue, False)
            End If
        Next
    End Sub
#End Region

#Region "Clone"
    Public Overridable Function Clone() As Object Implements System.ICloneable.Clone
        Dim oResult As QDcValue

        ' MemberwiseClone is shallow, so reference-type fields are shared with the original. Event
        ' handlers are then removed from the copy, and it gets its own instance id.
        oResult = MemberwiseClone()
        oResult.RemoveEventHandlers()

        oResult._Instance = QDgGlobal.NewInstanceId

        Return oResult
    End Function
#End Region

#Region "ToDisplay"
    Public Overrides ReadOnly Property ViewPoolId(ByVal iDisplayContext As QDbDisplayContext) As String
        Get
            Dim oResult As String

            ' Prefixes the parent characteristic's pool id when the display context has one. For
            ' example, parent id P and base id V give P_V, so the same values shown under
            ' different parents get distinct ids.
            oResult = MyBase.ViewPoolId(iDisplayContext)

            If Not iDisplayContext.ParentCharacteristic Is Nothing Then
                oResult = iDisplayContext.ParentCharacteristic.ViewPoolId(iDisplayContext) & "_" & oResult
            End If

            Return oResult
        End Get
    End Property


    Public Overrides Function ToDisplayDetail(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        Dim vActionResult As QDeToDisplayResult

        ' With this capability, values are shown only when the node is expanded in the current
        ' area, and the placeholder appears while it is collapsed. Otherwise values always show,
        ' and the placeholder depends on Loaded.
        If QDgCapabilities.IsValueAddedOnlyToExpandedNode Then
            vActionResult = QDeToDisplayResult.Display

            If Expanded(iDisplayContext.AreaType) Then
                vActionResult = MyBase.ToDisplayDetail(cView, iDisplayContext)
            End If

            If Expander AndAlso Not Expanded(iDisplayContext.AreaType) Then
                cView.Add(QDgGlobal.TextPool("224", "Loading..."), QDgConstants.IconId.Wait, False, False, False, iDisplayContext, Me, True, "_Loading", -1)
            End If
        Else
            vActionResult = MyBase.ToDisplayDetail(cView, iDisplayContext)

            If Expander AndAlso Not Loaded Then
                cView.Add(QDgGlobal.TextPool("224", "Loading..."), QDgConstants.IconId.Wait, False, False, False, iDisplayContext, Me, True, "_Loading", -1)
            End If
        End If

        Return vActionResult
    End Function

#End Region

#Region "Gets all values of the prefix defined range"
    'Avoid the lazy load
    Public Overridable Property Loaded() As Boolean Implements IQDLoadOnDemand.Loaded
        Get
            ' A referenced collection reads and writes the loaded state of the collection it
            ' references, so both report the same state.
            If IsReferencedCollection Then
                Return CType(ReferencedCollection, QDcValue).Loaded
            Else
                Return pLoaded
            End If
        End Get
        Set(ByVal Value As Boolean)
            If IsReferencedCollection Then
                CType(ReferencedCollection, QDcValue).Loaded = Value
            Else
                pLoaded = Value

                ' Setting False discards the values; Clear also resets pLoaded.
                If Value = False Then
                    Clear()
                End If
            End If
        End Set
    End Property

    Public Overridable Function GetValues(Optional ByVal iReload As Boolean = False) As Boolean Implements IQDLoadOnDemand.GetValues
        ' Fetches when unloaded or when iReload forces it, and the result of
        ' Characteristic.GetValues becomes the new state. The result is written to pLoaded
        ' directly rather than through Loaded.
        If Not Loaded Or iReload Then
            pLoaded = Characteristic.GetValues(iReload)
        End If

        ' A redisplay is requested even when nothing was fetched.
        OnRedisplayNecessary(QDaChangeDetailEventArgs.TextAndUsing)
        Return pLoaded

    End Function

    Public Overridable ReadOnly Property IsAllowed() As Boolean Implements IQDLoadOnDemand.IsAllowed
        Get
            Return True
        End Get
    End Property

#End Region

#Region "ISelSelectionValues members"
    Private Sub ISelSelectionValue_SetProperty(ByVal iSelectionValue As com.sap.bi.et.selector.api.ISelSelectionValue) Implements com.sap.bi.et.selector.api.ISelSelectionValues.Add
        ' The selector is not expected to add values through this interface. The call only reports
        ' a debug failure and adds nothing.
        Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod() & "- unexpected call from Selector", "")
    End Sub


    Private Function ISelSelectionValues_Contains(ByVal iKey As String) As Boolean Implements ISelSelectionValues.Contains
        Return Contains(iKey)
    End Function

    Private ReadOnly Property ISelSelectionValues_Count() As Integer Implements ISelSelectionValues.Count
        Get
            Return Count
        End Get
    End Property

    Private Function CreateSelectionValues() As com.sap.bi.et.selector.api.ISelSelectionValues Implements com.sap.bi.et.selector.api.ISelSelectionValues.CreateSelectionValues
        ' Returns a new, empty collection for the same characteristic, not a copy of this one's
        ' values.
        Return New QDcValue(Characteristic, QDgGlobal.DisplayClassAndMethod() & "- Created by selector interface")
    End Function

    Private ReadOnly Property ISelSelectionValues_Item(ByVal iIndex As Integer) As ISelSelectionValue Implements ISelSelectionValues.Item
        Get
            Return Item(iIndex)
        End Get
    End Property

    Private ReadOnly Property ISelSelectionValues_Item(ByVal iKey As String) As ISelSelectionValue Implements ISelSelectionValues.Item
        Get
            Return Item(iKey)
        End Get
    End Property

    Private Sub ISelSelectionValues_Remove(ByVal iSelectionValue As ISelSelectionValue) Implements ISelSelectionValues.Remove
        ' Removes by the selection value's TechName used as key, without the upper-casing that
        ' Contains and Item apply.
        MyBase.Remove(iSelectionValue.TechName)
    End Sub
#End Region

End Class
