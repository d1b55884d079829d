#Region "Doku"
'#############################################################################################
'Mehrsprachigkeit: java,dotnet -> done
'############################################################################################# 
#End Region
''' <summary>
''' Properties der QDpeDisaggregation
''' </summary>
Friend Class QDpDisaggregation
    Inherits QDpEnumeratorBase
    Implements IQDPropertyPrio

    ''' <summary>
    ''' The property name used by the one-argument constructor, and the second argument passed with
    ''' the text pool key when the display text is built in Init.
    ''' </summary>
    Private Const cPropertyName As String = "Disaggregation"
    ''' <summary>
    ''' The allowed codes are "0", "1" and "2"; the AbapValue setter below folds any incoming code
    ''' that sorts above "2" back to NoDisaggregation.
    ''' </summary>
    Public Const NoDisaggregation As String = "0"
    Public Const Absolute As String = "1"
    Public Const Relative As String = "2"

    ''' <summary>
    ''' The base constructor calls Init, so these fields are set before any other member runs. The
    ''' characteristic set here is what ValuesAllowed in QDpEnumeratorBase reads its list from.
    ''' </summary>
    Protected Overrides Sub Init()
        pValuesAllowedRestricted = False
        pCharacteristic = QDmMetaBase.MetaDisaggregation
        pDisplayText = QDgGlobal.TextPool("570", cPropertyName)
    End Sub

    ''' <summary>
    ''' Registers the property under cPropertyName. The two-argument overload below lets a caller
    ''' store the same behaviour under a different property name.
    ''' </summary>
    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

    ''' <summary>
    ''' Checks run only when the owner is a structure member, a cell, a restricted key figure or a
    ''' calculated key figure; for any other owner this returns False.
    ''' </summary>
    Public Overrides Function IsCheckAllowed() As Boolean
        Return QDgGlobal.TypeChecks.IsStructureMember(pOwner) OrElse _
               QDgGlobal.TypeChecks.IsCell(pOwner) OrElse _
               QDgGlobal.TypeChecks.IsRestrictedKeyfigure(pOwner) OrElse _
               QDgGlobal.TypeChecks.IsCalculatedKeyfigure(pOwner)
    End Function

    ''' <summary>
    ''' The getter passes through unchanged; only incoming values are normalised before they reach
    ''' the base setter.
    ''' </summary>
    Public Overrides Property AbapValue() As String
        Get
            Return MyBase.AbapValue
        End Get
        Set(ByVal aValue As String)
            ' This is a string comparison, not a numeric one. For example, "3" sorts after "2" and
            ' is stored as "0", while "1" and "2" are stored as given.
            If (aValue > "2") Then
                aValue = "0"
            End If
            MyBase.AbapValue = aValue
        End Set
    End Property

    ''' <summary>
    ''' Used through IQDPropertyPrio. It gives the owning element when the owner is a QDbElement and
    ''' Nothing otherwise, so callers must handle Nothing.
    ''' </summary>
    Public ReadOnly Property Element() As QDbElement Implements IQDPropertyPrio.Element
        Get
            Dim ownerElement As QDbElement = Nothing
            If (TypeOf Me.pOwner Is QDbElement) Then
                ownerElement = CType(Me.pOwner, QDbElement)
            End If
            Return ownerElement
        End Get
    End Property

    ''' <summary>
    ''' A fixed number returned through the interface. The three disaggregation properties in this
    ''' file all return 12.
    ''' </summary>
    Public ReadOnly Property PrioIndex() As Integer Implements IQDPropertyPrio.PrioIndex
        Get
            Return 12
        End Get
    End Property
End Class

''' <summary>
''' Properties der QDpeDisaggregation2
''' </summary>
Friend Class QDpDisaggregationNO2
    Inherits QDpEnumeratorBase
    Implements IQDPropertyPrio

    ''' <summary>
    ''' This variant accepts only two states: no disaggregation ("0") and Copy ("3").
    ''' </summary>
    Private Const cPropertyName As String = "DisaggregationNO2"
    Public Const NoDisaggregation As String = "0"
    Public Const Copy As String = "3"

    Protected Overrides Sub Init()
        pValuesAllowedRestricted = False
        pCharacteristic = QDmMetaBase.MetaDisaggregationNO2
        ' Reuses the same text pool key and text as QDpDisaggregation, so both properties show the
        ' same label in the GUI.
        pDisplayText = QDgGlobal.TextPool("570", "Disaggregation")
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

    Public Overrides Function IsCheckAllowed() As Boolean
        Return QDgGlobal.TypeChecks.IsStructureMember(pOwner) OrElse _
               QDgGlobal.TypeChecks.IsCell(pOwner) OrElse _
               QDgGlobal.TypeChecks.IsRestrictedKeyfigure(pOwner) OrElse _
               QDgGlobal.TypeChecks.IsCalculatedKeyfigure(pOwner)
    End Function

    ''' <summary>
    ''' The getter passes through unchanged. The setter collapses everything to one of the two codes
    ''' before storing.
    ''' </summary>
    Public Overrides Property AbapValue() As String
        Get
            Return MyBase.AbapValue
        End Get
        Set(ByVal aValue As String)
            ' Any value other than "3", including "1", "2", an empty string or Nothing, is stored
            ' as "0". For example, "1" becomes "0" and "3" stays "3".
            If aValue <> Copy Then
                aValue = NoDisaggregation
            End If
            MyBase.AbapValue = aValue
        End Set
    End Property

    ''' <summary>
    ''' Same fixed number as QDpDisaggregation and QDpDisaggregationFunction.
    ''' </summary>
    Public ReadOnly Property PrioIndex() As Integer Implements IQDPropertyPrio.PrioIndex
        Get
            Return 12
        End Get
    End Property

    ''' <summary>
    ''' Gives the owner as a QDbElement, or Nothing when the owner is of another type.
    ''' </summary>
    Public ReadOnly Property Element() As QDbElement Implements IQDPropertyPrio.Element
        Get
            Dim ownerElement As QDbElement = Nothing
            If (TypeOf Me.pOwner Is QDbElement) Then
                ownerElement = CType(Me.pOwner, QDbElement)
            End If
            Return ownerElement
        End Get
    End Property


End Class


''' <summary>
''' Properties der QDpeCumulated
''' </summary>
Friend Class QDpCumulated
    Inherits QDpEnumeratorBase

    ''' <summary>
    ''' A two-state enumeration stored as "0" or "1"; the setter below also accepts the flag form
    ''' "X".
    ''' </summary>
    Private Const cPropertyName As String = "Cumulated"
    Public Const NonCumulated As String = "0"
    Public Const Cumulated As String = "1"

    ''' <summary>
    ''' The text pool key here is a letter code rather than a number; the label still comes from
    ''' cPropertyName.
    ''' </summary>
    Protected Overrides Sub Init()
        pValuesAllowedRestricted = False
        pCharacteristic = QDmMetaBase.MetaCumulated
        pDisplayText = QDgGlobal.TextPool("ZTD", cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

    ''' <summary>
    ''' Only the getter is plain pass-through; incoming values are mapped in the setter.
    ''' </summary>
    Public Overrides Property AbapValue() As String
        Get
            Return MyBase.AbapValue
        End Get
        Set(ByVal aValue As String)
            ' "X" is translated to "1", so a flag-style input and the numeric code end up stored
            ' the same way. Every other value, including "0" and "", is stored unchanged.
            If aValue = "X" Then
                MyBase.AbapValue = "1"
            Else
                MyBase.AbapValue = aValue
            End If
        End Set
    End Property
End Class

''' <summary>
''' An enumeration property that maps the marker "#" to the IsDefault state when the new-default
''' capability is switched on.
''' </summary>
Friend Class QDpEnumeratorBaseNewDefault
    Inherits QDpEnumeratorBase

    Public Sub New(ByVal iOwner As IQDCollectionEntry, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
        ' The base constructor has already run Init once; this call runs it a second time after
        ' the base has finished.
        Init()
    End Sub

    ''' <summary>
    ''' AbapValue reads and writes MyBase.Value directly, not MyBase.AbapValue, so no conversion
    ''' from a base AbapValue override is applied here.
    ''' </summary>
    Public Overrides Property AbapValue() As String
        Get
            ' When the capability is on, a property still at its default is exported as "#"
            ' whatever its stored value is.
            If QDgCapabilities.IsNewPropertyDefaultValue AndAlso IsDefault Then
                Return "#"
            Else
                Return MyBase.Value
            End If
        End Get
        Set(ByVal aValue As String)
            ' Incoming "#" does not become a stored value. It only sets IsDefault, and the
            ' existing value is left untouched.
            If QDgCapabilities.IsNewPropertyDefaultValue AndAlso aValue = "#" Then
                IsDefault = True
            Else
                MyBase.Value = aValue
            End If

        End Set
    End Property
End Class

''' <summary>
''' A boolean property whose default state can be carried as "#" through QDpBooleanNewDefault. It
''' also reports a priority and an owning element through IQDPropertyPrio.
''' </summary>
Friend Class QDpSignInversion
    Inherits QDpBooleanNewDefault
    Implements IQDPropertyPrio

    Private Const cPropertyName As String = "SignInversion"

    ''' <summary>
    ''' A fixed number for this property. The values used in this file are 4, 5, 8 and 12.
    ''' </summary>
    Public ReadOnly Property PrioIndex() As Integer Implements IQDPropertyPrio.PrioIndex
        Get
            Return 4
        End Get
    End Property

    ''' <summary>
    ''' Both constructors pass straight to QDpBooleanNewDefault; the one-argument form uses the name
    ''' "SignInversion".
    ''' </summary>
    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub
    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

    ''' <summary>
    ''' Gives the owner as a QDbElement, or Nothing when the owner is of another type.
    ''' </summary>
    Public ReadOnly Property Element() As QDbElement Implements IQDPropertyPrio.Element
        Get
            Dim ownerElement As QDbElement = Nothing
            If (TypeOf Me.pOwner Is QDbElement) Then
                ownerElement = CType(Me.pOwner, QDbElement)
            End If
            Return ownerElement
        End Get
    End Property
End Class

''' <summary>
''' Properties der QDpLocalAggregationCumulated
''' </summary>
Friend Class QDpLocalAggregationCumulated
    Inherits QDpBooleanNewDefault
    Implements IQDPropertyPrio

    ''' <summary>
    ''' Has the same shape as QDpSignInversion: the default can be carried as "#", and the priority
    ''' is 8.
    ''' </summary>
    Private Const cPropertyName As String = "LocalAggregationCumulated"


    ''' <summary>
    ''' A fixed number for this property, used through IQDPropertyPrio.
    ''' </summary>
    Public ReadOnly Property PrioIndex() As Integer Implements IQDPropertyPrio.PrioIndex
        Get
            Return 8
        End Get
    End Property

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

    ''' <summary>
    ''' Gives the owner cast to QDbElement, or Nothing for any other owner type.
    ''' </summary>
    Public ReadOnly Property Element() As QDbElement Implements IQDPropertyPrio.Element
        Get
            Dim ownerElement As QDbElement = Nothing
            If (TypeOf Me.pOwner Is QDbElement) Then
                ownerElement = CType(Me.pOwner, QDbElement)
            End If
            Return ownerElement
        End Get
    End Property
End Class

''' <summary>
''' Properties der QDpHighlight
''' </summary>
Friend Class QDpHighlight
    Inherits QDpBooleanNewDefault
    Implements IQDPropertyPrio

    ''' <summary>
    ''' Has the same shape as QDpSignInversion, with priority 5.
    ''' </summary>
    Private Const cPropertyName As String = "Highlight"

    Public ReadOnly Property PrioIndex() As Integer Implements IQDPropertyPrio.PrioIndex
        Get
            Return 5
        End Get
    End Property

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

    Public ReadOnly Property Element() As QDbElement Implements IQDPropertyPrio.Element
        Get
            Dim ownerElement As QDbElement = Nothing
            If (TypeOf Me.pOwner Is QDbElement) Then
                ownerElement = CType(Me.pOwner, QDbElement)
            End If
            Return ownerElement
        End Get
    End Property
End Class

''' <summary>
''' Properties der QDpVisualizationLevel
''' </summary>
Friend Class QDpVisualizationLevel
    Inherits QDpEnumeratorBase

    ''' <summary>
    ''' The codes are two-character strings ("01" to "03"), so values must keep the leading zero to
    ''' match.
    ''' </summary>
    Private Const cPropertyName As String = "VisualizationLevel"
    Public Const Simple As String = "01"
    Public Const Normal As String = "02"
    Public Const Detail As String = "03"

    ''' <summary>
    ''' The text pool fallback is a literal here, not cPropertyName.
    ''' </summary>
    Protected Overrides Sub Init()
        pValuesAllowedRestricted = False
        pCharacteristic = QDmMetaBase.MetaVisualizationLevel
        pDisplayText = QDgGlobal.TextPool("ZUA", "Visualization level")
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

    ''' <summary>
    ''' Checks apply only when the owner is a drilldown.
    ''' </summary>
    Public Overrides Function IsCheckAllowed() As Boolean
        Return QDgGlobal.TypeChecks.IsDrilldown(pOwner)
    End Function
End Class

''' <summary>
''' Properties der Query->Eigenschaft Refresh Variables PHC2224084
''' </summary>
Friend Class QDpIniViewPrio
    Inherits QDpEnumeratorBase

    ''' <summary>
    ''' A two-value enumeration whose checks, like the visualization level, apply only to drilldown
    ''' owners.
    ''' </summary>
    Private Const cPropertyName As String = "IniViewPrio"
    Public Const RefreshAsFilteredDynamically As String = "1"
    Public Const RefreshAsInQuery As String = "2"

    Protected Overrides Sub Init()
        pValuesAllowedRestricted = False
        pCharacteristic = QDmMetaBase.MetaIniViewPrio
        pDisplayText = QDgGlobal.TextPool("ZUH", "Refresh Variables")
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

    ''' <summary>
    ''' Returns False for any owner that is not a drilldown.
    ''' </summary>
    Public Overrides Function IsCheckAllowed() As Boolean
        Return QDgGlobal.TypeChecks.IsDrilldown(pOwner)
    End Function
End Class

''' <summary>
''' Properties der QDpHierarchyActive
''' </summary>
Friend Class QDpHierarchyActive
    Inherits QDpBoolean

    ''' <summary>
    ''' A plain boolean that also triggers a redisplay of its owner whenever the stored value
    ''' actually changes.
    ''' </summary>
    Private Const cPropertyName As String = "HierarchyActive"

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

    ''' <summary>
    ''' The getter passes through; the side effect lives only in the setter.
    ''' </summary>
    Protected Overrides Property pValue() As Object
        Get
            Return MyBase.pValue
        End Get
        Set(ByVal aValue As Object)

            ' This is a late-bound object comparison. Writing the value it already holds does
            ' nothing, so no redisplay is requested.
            If aValue <> MyBase.pValue Then
                MyBase.pValue = aValue
                If TypeOf Me.pOwner Is QDbElement Then
                    ' Asks only for a text-only redisplay of the owning element. Owners that are
                    ' not QDbElement get the new value without any notification.
                    CType(Me.pOwner, QDbElement).OnRedisplayNecessary(QDaChangeDetailEventArgs.TextOnly)
                End If
            End If
        End Set
    End Property
End Class

''' <summary>
''' Extends QDpBoolean with a third state, "#", which means "default". It applies only when
''' QDgCapabilities.IsNewPropertyDefaultValue is on; otherwise every member defers to QDpBoolean.
''' </summary>
Friend Class QDpBooleanNewDefault
    Inherits QDpBoolean

    Public Sub New(ByVal iOwner As IQDCollectionEntry, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

    ''' <summary>
    ''' With the capability on, default means the stored object is Nothing or its text is "#". A
    ''' stored True or False therefore counts as non-default, even when it equals the base default.
    ''' </summary>
    Public Overrides Property IsDefault() As Boolean
        Get
            'Vorlagen prüfung Ob die Anmerkung mit den Defaultwerten übereinstimmt
            'qddesign1.013986/2010
            'measureassignment    exception ,localaggregationcumulated, signinversion , Highlight , cumulated 
            Dim defaultvalue As Boolean = False
            If QDgCapabilities.IsNewPropertyDefaultValue Then
                'Default ist , wenn der Anmerkung Wert "#" war
                defaultvalue = (Me.pValue Is Nothing OrElse pValue.ToString() = "#")
            Else
                ' With the capability off, the base definition of default is used unchanged.
                defaultvalue = MyBase.IsDefault
            End If

            Return defaultvalue
        End Get
        Set(ByVal Value As Boolean)
            ' With the capability on, setting True writes "#". Setting False changes nothing, so
            ' the property stays default until a real value is written.
            If QDgCapabilities.IsNewPropertyDefaultValue Then
                'Default ist wenn aufgehoben, daher Hierfür in dieser spezial Methode
                If Value Then
                    Me.pValue = "#"
                End If
            Else
                MyBase.IsDefault = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The ABAP form of the value round-trips "#" in both directions, so a default survives export
    ''' and re-import.
    ''' </summary>
    Public Overrides Property AbapValue() As String
        Get
            ' A property that is default is exported as "#", not as its boolean text.
            If QDgCapabilities.IsNewPropertyDefaultValue AndAlso Me.IsDefault = True Then
                Return "#"
            Else
                Return MyBase.AbapValue 'prozess und Vorlage ist gleich
            End If
        End Get
        Set(ByVal aValue As String)
            ' "#" is written straight to pValue and bypasses the base AbapValue conversion. Any
            ' other value, or any value when the capability is off, goes through the base setter.
            If QDgCapabilities.IsNewPropertyDefaultValue AndAlso aValue = "#" Then
                'validation task outside Value Interval  qddesign1.011899/2010
                Me.pValue = aValue
            Else
                MyBase.AbapValue = aValue
            End If
        End Set
    End Property

    ''' <summary>
    ''' Shadows, not Overrides: code that holds this object as a QDpBoolean gets the base Value and
    ''' never sees this getter.
    ''' </summary>
    Public Shadows Property Value() As Boolean
        Get
            ' While default, and "#" is stored, this returns False instead of converting the
            ' marker to a Boolean.
            If Me.IsDefault Then
                Return False
            Else
                Return MyBase.Value
            End If
        End Get
        Set(ByVal aValue As Boolean)
            MyBase.Value = aValue
        End Set
    End Property

End Class

''' <summary>
''' Properties der QDpeDisaggregationFunction
''' </summary>
Friend Class QDpDisaggregationFunction
    Inherits QDpEnumeratorBase
    Implements IQDPropertyPrio

    ''' <summary>
    ''' Stored values are the Equal constant, an empty string, or one of the two words below; the
    ''' setter maps member uids onto those words.
    ''' </summary>
    Private Const cPropertyName As String = "DisaggregationFunction"

    ''' <summary>
    ''' An empty string and this constant are the only inputs the setter keeps as they are.
    ''' </summary>
    Public Const Equal As String = "0000000000000000000000000"
    Public Const ThisStrmem As String = "THIS"
    Public Const OtherStrMem As String = "FOLLOWING"

    Protected Overrides Sub Init()
        pValuesAllowedRestricted = False
        pCharacteristic = QDmMetaBase.MetaDisaggregationFunction
        pDisplayText = QDgGlobal.TextPool("581", "Disaggregation Function")
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

    ''' <summary>
    ''' Converts an incoming reference into one of the stored codes: a uid equal to the owner's own
    ''' uid becomes "THIS", and any other non-empty, non-Equal value becomes "FOLLOWING".
    ''' </summary>
    Public Overrides Property AbapValue() As String
        Get
            Return MyBase.AbapValue
        End Get
        Set(ByVal aValue As String)
            ' Stays "" when the owner is not a QDbElement. In that case the Case "" branch catches
            ' an empty input first, and any other input falls through to FOLLOWING.
            Dim elementUid As String = ""
            If (TypeOf Me.pOwner Is QDbElement) Then
                elementUid = CType(Me.pOwner, QDbElement).Uid
            End If

            ' Select Case takes the first matching branch. For example, with owner uid "M1": the
            ' input "M1" is stored as THIS, "M2" as FOLLOWING, and "" stays "".
            Select Case aValue
                Case "", Equal
                    MyBase.AbapValue = aValue
                Case elementUid
                    MyBase.AbapValue = ThisStrmem
                Case Else
                    MyBase.AbapValue = OtherStrMem
            End Select

        End Set
    End Property

    ''' <summary>
    ''' Before storing "THIS" on a structure member, the setter points that member's
    ''' DisaggregationReference at the member's own uid, so the two properties agree.
    ''' </summary>
    Protected Overrides Property pValue() As Object
        Get
            Return MyBase.pValue
        End Get
        Set(ByVal aValue As Object)

            ' Stays Nothing unless the owner implements IQDStructureMember.
            Dim StrucMember As IQDStructureMember = Nothing
            'Bei Referenzstrukturelemente muss das Disaggregationfunction-wert=this gesetzt werden, sonst fehler bei der Referenz. dazu gibt es die Eigenschaft DisaggregationReference
            'qddesign 033291/2010.11.24
            If aValue IsNot Nothing AndAlso aValue <> MyBase.pValue Then
                ' The reference is updated only when the new value differs from the stored one and
                ' equals ThisStrmem; other values only reach the store below.
                If aValue IsNot Nothing AndAlso aValue.ToString = QDpDisaggregationFunction.ThisStrmem Then 'PHC2147889
                    If TypeOf (Me.pOwner) Is IQDStructureMember Then
                        StrucMember = CType(Me.pOwner, IQDStructureMember)
                        If StrucMember IsNot Nothing Then
                            ' Casts the structure member to QDbElement to reach
                            ' DisaggregationReference, so the owner must be both types.
                            CType(StrucMember, QDbElement).DisaggregationReference.Value = StrucMember.Uid
                        End If
                    End If

                End If
            End If

            ' Runs on every path, including when the value is unchanged or Nothing.
            MyBase.pValue = aValue
        End Set
    End Property

    ''' <summary>
    ''' Checks run only for structure members, cells, restricted key figures and calculated key
    ''' figures.
    ''' </summary>
    Public Overrides Function IsCheckAllowed() As Boolean
        Return QDgGlobal.TypeChecks.IsStructureMember(pOwner) OrElse _
               QDgGlobal.TypeChecks.IsCell(pOwner) OrElse _
               QDgGlobal.TypeChecks.IsRestrictedKeyfigure(pOwner) OrElse _
               QDgGlobal.TypeChecks.IsCalculatedKeyfigure(pOwner)
    End Function

    Public ReadOnly Property PrioIndex() As Integer Implements IQDPropertyPrio.PrioIndex
        Get
            Return 12
        End Get
    End Property

    Public ReadOnly Property Element() As QDbElement Implements IQDPropertyPrio.Element
        Get
            Dim ownerElement As QDbElement = Nothing
            If (TypeOf Me.pOwner Is QDbElement) Then
                ownerElement = CType(Me.pOwner, QDbElement)
            End If
            Return ownerElement
        End Get
    End Property
End Class

''' <summary>
''' Properties der QDpeHierarchyDisaggregation
''' </summary>
Friend Class QDpHierarchyDisaggregation
    Inherits QDpEnumeratorBase

    ''' <summary>
    ''' A four-value enumeration with no priority, no check restriction and no value mapping of its
    ''' own; everything else comes from QDpEnumeratorBase.
    ''' </summary>
    Private Const cPropertyName As String = "HierarchyDisaggregation"
    Public Const NoDisaggregation As String = "0"
    Public Const BottomUp As String = "1"
    Public Const TopDownNear As String = "2"
    Public Const TopDownFar As String = "3"

    ''' <summary>
    ''' The label comes from text pool key "577" with a literal fallback, not from the property
    ''' name.
    ''' </summary>
    Protected Overrides Sub Init()
        pValuesAllowedRestricted = False
        pCharacteristic = QDmMetaBase.MetaHierarchyDisaggregation
        pDisplayText = QDgGlobal.TextPool("577", "Planning On Hierarchy Nodes")
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

End Class


''' <summary>
''' Properties der Query->Eigenschaft Lead Drilldown (PHC1094152) radiobuttons
''' </summary>
Friend Class QDpDrillstate
    Inherits QDpEnumeratorBase

    ''' <summary>
    ''' The single-letter codes below are the only ones ValuesAllowed offers to structure members.
    ''' </summary>
    Private Const cPropertyName As String = "DrillState"
    Public Const Expanded As String = "E"
    Public Const Collapsed As String = "C"
    Public Const Leaf As String = "L"

    ''' <summary>
    ''' Unlike most enumerations here, this one sets the restricted flag; the offered list comes
    ''' from the ValuesAllowed override below.
    ''' </summary>
    Protected Overrides Sub Init()
        'Unterscheidung in dimension modellieren und testen ob geschrieben wird, daher keine allowedvalues. die Defaultwerten sind allowed values.
        pValuesAllowedRestricted = True
        pCharacteristic = QDmMetaBase.MetaDrillState
        pDisplayText = QDgGlobal.TextPool("564", "Drill State")
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

    ''' <summary>
    ''' For structure members, the value read back depends on whether the member currently has child
    ''' members, not only on what was stored.
    ''' </summary>
    Protected Overrides Property pValue() As Object
        Get
            ' Owners that are not structure members skip the block and get the stored value as is.
            If TypeOf Me.pOwner Is IQDStructureMember Then
                If CType(pOwner, IQDStructureMember).ChildMembers.Count > 0 Then
                    ' A member with children never reports Leaf. A stored "L" reads as "E", while
                    ' Nothing, "E" or "C" are returned as stored.
                    If MyBase.pValue Is Nothing OrElse MyBase.pValue.ToString() <> Leaf Then
                        Return MyBase.pValue
                    Else
                        Return Expanded
                    End If
                Else
                    ' A member without children always reads as Leaf, whatever was stored.
                    Return Leaf
                End If
            End If
            Return MyBase.pValue
        End Get
        Set(ByVal aValue As Object)
            MyBase.pValue = aValue
        End Set
    End Property

    ''' <summary>
    ''' Builds a new list on each call, so this does not use the cached collection in
    ''' QDpEnumeratorBase.
    ''' </summary>
    Public Overrides Function ValuesAllowed() As QDcValue
        Dim characteristic As QDmDrillstate = QDmMetaBase.MetaDrillState
        Dim values As New QDcValue(Me.pCharacteristic, QDgGlobal.DisplayClassAndMethod)

        ' Loads the characteristic's values before they are looked up by key below.
        characteristic.GetValues(False)

        ' For a member with children the choice is Expanded or Collapsed; for a member without
        ' children only Leaf is offered. This matches what the pValue getter returns.
        If TypeOf Me.pOwner Is IQDStructureMember Then
            If CType(pOwner, IQDStructureMember).ChildMembers.Count > 0 Then
                values.Add(characteristic.Values(Expanded), False)
                values.Add(characteristic.Values(Collapsed), False)
            Else
                values.Add(characteristic.Values(Leaf), False)
            End If
        Else
            ' For other owners the only allowed entry is built from the current value itself, so
            ' IsValueAllowed can accept it.
            values.Add(New QDbValue(Me.Value, Me.Value), False)
        End If

        Return values
    End Function

    Public Overrides Function IsCheckAllowed() As Boolean
        Return QDgGlobal.TypeChecks.IsStructureMember(pOwner)
    End Function

End Class

''' <summary>
''' Abstraktion für Value's mit Values als Enumeration auf Characteristics
''' </summary>
Friend MustInherit Class QDpEnumeratorBase
    Inherits QDpString

    ' Properties
    Protected pCharacteristic As QDbCharacteristic = Nothing 'als property value
    ''' <summary>
    ''' Read through DisplayText. Subclasses set it in Init from the text pool.
    ''' </summary>
    Protected pDisplayText As String 'für den Text in der GUI.

    ''' <summary>
    ''' One collection is reused across ValuesAllowed calls; it is created on the first call and
    ''' cleared at the start of every later one.
    ''' </summary>
    Private mValuesAllowed As QDcValue = Nothing

    ''' <summary>
    ''' Empty here. Subclasses override it to set pCharacteristic, pDisplayText and
    ''' pValuesAllowedRestricted, and the constructor below calls it once the base constructor has
    ''' returned.
    ''' </summary>
    Protected Overridable Sub Init()
    End Sub

    ''' <summary>
    ''' Fields are set in Init, not in this constructor, so overrides must not depend on their own
    ''' constructor arguments having been stored unless they call Init again.
    ''' </summary>
    Public Sub New(ByVal iOwner As IQDCollectionEntry, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
        Init()
    End Sub

    Public ReadOnly Property DisplayText() As String
        Get
            Return pDisplayText
        End Get
    End Property

    ''' <summary>
    ''' A value is allowed when the property is default or its value is in the list from
    ''' ValuesAllowed. With no list, the result is False.
    ''' </summary>
    Public Overrides ReadOnly Property IsValueAllowed() As Boolean
        Get
            Dim allowed As Boolean = False
            Dim allowedValues As QDcValue = Nothing

            ' Calls the overridable ValuesAllowed, so QDpDrillstate and QDpReplaceObject get their
            ' own lists checked here.
            allowedValues = ValuesAllowed()

            If allowedValues IsNot Nothing Then
                ' IsDefault is evaluated first, so a default property is allowed even when its
                ' value is not in the list.
                allowed = IsDefault OrElse _
                                 allowedValues.Contains(Value)
                ' Empties the list after the check, so the cached collection does not keep entries
                ' between calls.
                allowedValues.Clear()
            End If

            Return allowed
        End Get
    End Property

    ''' <summary>
    ''' liefert den Liste der Attribute, die als Values angeboten sind
    ''' QDV: findet z. B. bei der Enumeration Cumulated zum Kennzeichen in der Berechnung Verwendung
    ''' </summary>
    Public Overrides Function ValuesAllowed() As QDcValue

        ' Lazy creation: the collection is bound to pCharacteristic as it is at the first call.
        If (Me.mValuesAllowed Is Nothing) Then
            Me.mValuesAllowed = New QDcValue(Me.pCharacteristic, QDgGlobal.DisplayClassAndMethod)
        End If
        ' Clearing first means entries from an earlier call are never duplicated when the list is
        ' filled again.
        Me.mValuesAllowed.Clear()

        If (Me.pCharacteristic IsNot Nothing) Then
            ' Loads the characteristic's values and copies all of them. When pCharacteristic is
            ' Nothing, an empty list is returned rather than Nothing.
            Me.pCharacteristic.GetValues(False)
            Me.mValuesAllowed.AddRange(pCharacteristic.Values, True) 'qddesign1.013926
        End If

        Return mValuesAllowed
    End Function

    ''' <summary>
    ''' Subclasses narrow this to specific owner types; by default checks are allowed for every
    ''' owner.
    ''' </summary>
    Public Overridable Function IsCheckAllowed() As Boolean
        Return True
    End Function
End Class

''' <summary>
''' Properties der QDpeHighlightOnTuple
''' </summary>
Friend Class QDpExceptionDisplayOnTuple
    Inherits QDpBoolean

    ''' <summary>
    ''' A boolean whose False value also clears the owner exception's tuple presentation, and whose
    ''' ABAP input accepts numeric codes.
    ''' </summary>
    Private Const cPropertyName As String = "DisplayOnTuple"

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub


    Protected Overrides Property pValue() As Object
        Get
            Return MyBase.pValue
        End Get
        Set(ByVal aValue As Object)
            ' Only filled when the owner is a QDbException.
            Dim ownerException As QDbException
            'Verwerfen logik für exceptionhighlightontuple (Mantis:3455)
            Dim displayOnTuple As Boolean = Convert.ToBoolean(aValue)
            ' The new value is stored before the follow-up, so the clearing below runs even when
            ' the value did not change.
            MyBase.pValue = aValue
            ' Only False clears anything; setting True leaves PresentationOnTuple as it is.
            If Not displayOnTuple Then
                ownerException = Nothing
                If TypeOf Me.pOwner Is QDbException Then
                    ownerException = CType(Me.pOwner, QDbException)
                    If ownerException IsNot Nothing Then
                        If (ownerException.PresentationOnTuple IsNot Nothing) Then
                            ' Blanks the dependent property so that no tuple presentation stays
                            ' set once display on tuple is off.
                            ownerException.PresentationOnTuple.Value = ""
                        End If
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Maps incoming codes to flag form: "" and "0" become a single space, "1" to "3" become "X",
    ''' and anything else, such as "X", is passed on unchanged.
    ''' </summary>
    Public Overrides Property AbapValue() As String
        Get
            Return MyBase.AbapValue
        End Get
        Set(ByVal aValue As String)
            Select Case aValue
                Case ""
                    MyBase.AbapValue = " "
                Case "0"
                    MyBase.AbapValue = " "  ' Änderung, dass die Property beim Abap-Export trotz Defaultwert (0=False) übergeben wird.
                ' All three numeric codes mean True here. For example, "2" is stored through the
                ' base setter as "X".
                Case "1", "2", "3"
                    MyBase.AbapValue = "X"
                Case Else
                    MyBase.AbapValue = aValue
            End Select
        End Set
    End Property
End Class

''' <summary>
''' Properties D.A.V.E
''' </summary>
Friend Class QDpMemberAccessMode
    Inherits QDpEnumeratorBase

    ''' <summary>
    ''' A single-letter code enumeration whose checks apply only to drilldown owners.
    ''' </summary>
    Private Const cPropertyName As String = "MemberAccessMode"
    Public Const MasterData As String = "M"
    Public Const FactTable As String = "Q"
    Public Const DimensionTable As String = "D"    'qddesign1.012667
    Public Const CharacteristicRelations As String = "P"    'qddesign1.019028

    Protected Overrides Sub Init()
        pValuesAllowedRestricted = False
        pCharacteristic = QDmMetaBase.MetaMemberAccessMode
        pDisplayText = QDgGlobal.TextPool("556", "Design Time - Member access read mode")
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

    ''' <summary>
    ''' Returns False for any owner that is not a drilldown.
    ''' </summary>
    Public Overrides Function IsCheckAllowed() As Boolean
        Return QDgGlobal.TypeChecks.IsDrilldown(pOwner)
    End Function

End Class

''' <summary>
''' Properties IsEmpty
''' </summary>
Friend Class QDpIsEmpty
    Inherits QDpEnumeratorBase

    ''' <summary>
    ''' A three-value enumeration with codes "0" to "2"; as with the other drilldown properties,
    ''' checks run only for drilldowns.
    ''' </summary>
    Private Const cPropertyName As String = "IsEmpty"
    Public Const OnlyBookedValues As String = "0"
    Public Const DeriveFromCharacteristicRelations As String = "1"
    Public Const DeriveFromMasterData As String = "2"

    Protected Overrides Sub Init()
        pValuesAllowedRestricted = False
        pCharacteristic = QDmMetaBase.MetaIsEmpty
        pDisplayText = QDgGlobal.TextPool("551", "Result set access mode")
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

    ''' <summary>
    ''' Returns False for any owner that is not a drilldown.
    ''' </summary>
    Public Overrides Function IsCheckAllowed() As Boolean
        Return QDgGlobal.TypeChecks.IsDrilldown(pOwner)
    End Function
End Class

''' <summary>
''' An enumeration on variables whose value depends on sibling properties passed in at construction,
''' and which resets dependent variable fields when it changes.
''' </summary>
Friend Class QDpReplaceObject
    Inherits QDpEnumeratorBase

    Private Const cPropertyName As String = "ReplaceObject"
    Public Const Nil As String = ""
    Public Const InfoObject As String = "I" 'Für Bapi: HIER-PARAMETER
    Public Const Query As String = "Q" 'Für Bapi: HIER-QUERY
    Public Const Variable As String = "V" 'Für Bapi: HIER-VAR
    Public Const CurrentMember As String = "CM" 'Für Bapi: HIER-CURR
    ''' <summary>
    ''' These fields are filled only by the seven-argument constructor. With the one-argument
    ''' constructor they stay Nothing, and the getter then returns the stored value.
    ''' </summary>
    Private mProcessingType As QDpProcessingType = Nothing
    Private mReplaceSource As QDpText = Nothing
    Private mReplaceWith As QDpReplaceWith = Nothing
    Private mReplaceAttribute As QDpReplaceAttribute = Nothing
    Private mParameterSelection As QDpParameterSelection = Nothing
    Private mInputAllowed As QDpBoolean = Nothing


    ''' <summary>
    ''' Sets the restricted flag; the offered codes come from the ValuesAllowed override below.
    ''' </summary>
    Protected Overrides Sub Init()
        pValuesAllowedRestricted = True
        pCharacteristic = QDmMetaBase.MetaReplaceObject
        pDisplayText = QDgGlobal.TextPool("531", "Replace from")
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    ''' <summary>
    ''' Stores the related properties so that pValue can read the processing type and clear the
    ''' replace source.
    ''' </summary>
    Public Sub New(ByVal iOwner As IQDNamedObject _
                   , ByVal iProcessingType As QDpProcessingType _
                   , ByVal iReplaceSource As QDpText _
                   , ByVal iReplaceWith As QDpReplaceWith _
                   , ByVal iReplaceAttribute As QDpReplaceAttribute _
                   , ByVal iParameterSelection As QDpParameterSelection _
                   , ByVal iInputAllowed As QDpBoolean)
        MyBase.New(iOwner, cPropertyName)
        mProcessingType = iProcessingType
        mReplaceSource = iReplaceSource
        mReplaceWith = iReplaceWith
        mReplaceAttribute = iReplaceAttribute
        mParameterSelection = iParameterSelection
        mInputAllowed = iInputAllowed
        ' The base constructor has already run Init; this call sets the same fields again after
        ' the related properties are stored.
        Init()
    End Sub

    ''' <summary>
    ''' Builds a new list on each call. Owners that are not QDbVariable get an empty list.
    ''' </summary>
    Public Overrides Function ValuesAllowed() As QDcValue
        Dim characteristic As QDmReplaceObject = QDmMetaBase.MetaReplaceObject
        Dim values As New QDcValue(Me.pCharacteristic, QDgGlobal.DisplayClassAndMethod)
        Dim ownerVariable As QDbVariable = Nothing

        characteristic.GetValues(False)

        ' For a variable, the list depends on its VariableType. Variable ("V") is always offered,
        ' either Query or InfoObject is added, and CurrentMember is added only under the
        ' conditions below.
        If TypeOf Me.pOwner Is QDbVariable Then
            ownerVariable = CType(pOwner, QDbVariable)

            'qddesign-3321-Disable current member in selector    2013.10.21
            'Wenn die Anmerkung in Merkmal hinzufügen Funktion ausgewählt ist, lassen wir den aktuellen Mitglied nicht zu.
            '"angepassung von qddesign1.017553 " 
            'Wenn in der Vorlage Erstellter Variable Status als 1 ist, wird von BW  nur Q und V geschickt.und in der prozess kommt aktuelles Mitglied nicht dazu, Erstellt Variabel von prozess hat immer Status als 0
            If ownerVariable.VariableType.Value = "1" Then
                'qddesign-qddesign1. 13168 currentmember in output param , when create queryargument, all values of quer
                values.Add(characteristic.Values(QDpReplaceObject.Query), False)
                '#qddesign-current member  quf 17553/2014  (git mantis3779)
                If QDgCapabilities.IsCurrentMember AndAlso ownerVariable.VariableType.Value = "1" AndAlso ownerVariable.CurrentMemberAllow AndAlso ownerVariable.CreatedViaSelectorCalledFromFilterArea = False Then values.Add(characteristic.Values(QDpReplaceObject.CurrentMember), False)
            Else
                ' Any VariableType other than "1" gets InfoObject instead of Query, and never
                ' CurrentMember.
                values.Add(characteristic.Values(QDpReplaceObject.InfoObject), False)
            End If

            ' Added for every variable owner, whatever its type.
            values.Add(characteristic.Values(QDpReplaceObject.Variable), False)
        End If

        Return values
    End Function

    ''' <summary>
    ''' The getter hides the stored value while a processing type is attached and it is not "1".
    ''' </summary>
    Protected Overrides Property pValue() As Object
        Get
            ' For example, with a processing type of "2" this reads as "" even when "Q" was
            ' stored.
            If mProcessingType IsNot Nothing AndAlso mProcessingType.Value <> "1" Then
                Return ""
            End If
            Return MyBase.pValue
        End Get
        'für Angabe Comp und Info werden beoide max. hierarchie Werte benötigt. bei inhalt andern wird ereignis behandelt.
        Set(ByVal aValue As Object)
            ' Stays Nothing unless the owner is a QDbVariable.
            Dim ownerVariable As QDbVariable = Nothing
            ' Compares against Me.Value, which goes through the getter above. Writing the same
            ' code again therefore skips the resets, and so does writing Nothing.
            If aValue IsNot Nothing AndAlso aValue.ToString <> Me.Value Then
                ' Any change of the replace object empties the replace source text.
                If mReplaceSource IsNot Nothing Then
                    mReplaceSource.Value = ""
                End If

                If TypeOf Me.pOwner Is QDbVariable Then
                    ownerVariable = CType(Me.pOwner, QDbVariable)
                    ' The variable's own ProcessingType is checked here, not mProcessingType.
                    If ownerVariable.ProcessingType.Value = "1" Then
                        ' Query selects Query as the parameter selection and blanks the three
                        ' query identifiers. Variable and CurrentMember both select "P", and only
                        ' Variable also blanks the reference fields.
                        If aValue.ToString = QDpReplaceObject.Query Then
                            ownerVariable.ParameterSelection.Value = QDpReplaceObject.Query
                            ownerVariable.QueryCompId = ""
                            ownerVariable.QueryInfoCube = ""
                            ownerVariable.QueryGenUniId = ""
                        ElseIf aValue.ToString = QDpReplaceObject.Variable Then
                            ownerVariable.ParameterSelection.Value = "P"
                            ownerVariable.ReferenceUID = ""
                            ownerVariable.ReferenceAction = ""
                        ElseIf aValue.ToString = QDpReplaceObject.CurrentMember Then
                            ownerVariable.ParameterSelection.Value = "P"
                        End If
                    End If
                End If
            End If
            ' Stores the value on every path, after the resets above have run.
            MyBase.pValue = aValue
        End Set
    End Property

End Class


''' <summary>
''' A text property whose default flag is tracked locally for structure members when the empty-text
''' capability is on. It also raises a change event even when the same text is written again.
''' </summary>
Friend Class QDpTextStructureMember
    Inherits QDpText

    ''' <summary>
    ''' Starts True, so a structure-member text counts as default until something sets it otherwise.
    ''' </summary>
    Private mIsDefault As Boolean = True

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)

    End Sub

    Public Sub New(ByVal iPropertyName As String)
        MyBase.New(CType(Nothing, IQDNamedObject), iPropertyName)

    End Sub

    ''' <summary>
    ''' The local flag is used only for structure-member owners while
    ''' QDgCapabilities.IsEmptyStrMemText() is on; in every other case the base decides.
    ''' </summary>
    Public Overrides Property IsDefault() As Boolean
        Get
            If (TypeOf Me.pOwner Is IQDStructureMember) AndAlso QDgCapabilities.IsEmptyStrMemText() Then
                Return mIsDefault
            Else
                Return MyBase.IsDefault
            End If
        End Get
        Set(ByVal aValue As Boolean)
            ' The base flag is always updated, and the local copy only under the same condition
            ' the getter uses, so switching the capability keeps both readable.
            MyBase.IsDefault = aValue
            If (TypeOf Me.pOwner Is IQDStructureMember) AndAlso QDgCapabilities.IsEmptyStrMemText() Then
                mIsDefault = aValue
            End If
        End Set
    End Property

    ''' <summary>
    ''' Writing a value that differs from the stored one stores it. Writing an equal value stores
    ''' nothing and only raises the change event.
    ''' </summary>
    Protected Overrides Property pValue() As Object
        Get
            Return MyBase.pValue
        End Get
        Set(ByVal aValue As Object)
            'Text-Übernahme soll keinen neuen Dirtyflag erzeugen, wenn keine Änderung in der Eigenschaft stattgefunden hat
            If Not aValue.Equals(MyBase.pValue) Then 'Mantis:0003596 Auch null-Texte übernehmen 
                ' Only a real change reaches the base store.
                MyBase.pValue = aValue
            Else
                ' Notifies listeners without changing the stored text.
                Me.OnValueChanged() 'Text wird durch anwenderdefault überschrieben
            End If
        End Set
    End Property
End Class

''' <summary>
''' A computed text built from a format string and the current texts of other elements. It reports
''' itself as default at all times and ignores attempts to change that.
''' </summary>
Friend Class QDpTextReadOnly
    Inherits QDpTextStructureMember

    ''' <summary>
    ''' Used as the format for String.Format in pValueDefault; it is only set by the format
    ''' constructor.
    ''' </summary>
    Private mFormat As String 'Format wie pDisplayName, bei Allgemeinpool darf aber auch ein text ohne format hinterlegt werden. für Textversionen
    ''' <summary>
    ''' Holds the elements whose texts are filled into the format, in the order they were passed.
    ''' </summary>
    Private mElements As New QDcElement(QDgGlobal.DisplayClassAndMethod)
    ''' <summary>
    ''' A cache of the elements' plain resolved texts, kept aligned with mElements by
    ''' CalculateTextArray.
    ''' </summary>
    Private mTexts As New List(Of String)
    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)

    End Sub

    Public Sub New(ByVal iPropertyName As String)
        MyBase.New(CType(Nothing, IQDNamedObject), iPropertyName)

    End Sub

    ''' <summary>
    ''' Subscribes to each element's text changes, so the cached texts follow later edits.
    ''' Placeholder {0} refers to the first element, {1} to the second, and so on.
    ''' </summary>
    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String, ByVal iFormatString As String, ByVal ParamArray iElements As QDbElement())
        MyBase.New(iOwner, iPropertyName)
        mFormat = iFormatString
        For Each element As QDbElement In iElements
            mElements.Add(element, False)
            ' The handler stays attached for the lifetime of the element's text, and nothing in
            ' this class removes it.
            AddHandler element.Text.ValueChanged, AddressOf TextChangedEvent
        Next
        ' Fills the cache once up front, so pValueDefault works before any change event has
        ' arrived.
        CalculateTextArray()
    End Sub

    ''' <summary>
    ''' Rebuilds the whole list instead of patching one entry, so order always matches mElements.
    ''' </summary>
    Private Sub CalculateTextArray()
        mTexts.Clear()
        For Each element As QDbElement In mElements
            mTexts.Add(element.Text.ValueResolvedPlain)
        Next
    End Sub

    ''' <summary>
    ''' When any source element's text changes, the cache is rebuilt and then this property's own
    ''' change event is raised, in that order.
    ''' </summary>
    Private Sub TextChangedEvent(ByVal source As Object, ByVal e As QDaEventArgs)
        CalculateTextArray()
        Me.OnValueChanged()
    End Sub


    ''' <summary>
    ''' Immer default damit es den Ursprungstext nicht überschreibt und abap nicht übergibt
    ''' </summary>
    Public Overrides Property IsDefault() As Boolean
        Get
            'Immer Default, daher kein abapexport und getExportText
            Return True
        End Get
        Set(ByVal aValue As Boolean)
            'Set ignorieren, daher Text wird nicht verändert ursprung bleibt
        End Set
    End Property

    ''' <summary>
    ''' Example: with format "{0} - {1}" and cached texts "Sales" and "Cost", the result is "Sales -
    ''' Cost".
    ''' </summary>
    Protected Overrides Function pValueDefault() As Object
        Return String.Format(mFormat, mTexts.ToArray)
    End Function
End Class
