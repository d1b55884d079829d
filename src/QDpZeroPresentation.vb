''' --------------------------------------------------------------------------------------
''' <summary>
''' Determines the output format for cells containing zero values
''' </summary>
Friend Class QDpZeroPresentation
    Inherits QDpEnumeratorBase

#Region " Constants "
    '--------------------------------------------------------------------------------------
    Private Const cPropertyName As String = "ZeroPresentation"
    '
    Public Const Nil As String = ""
    ''' <summary>
    ''' The codes run from "0" to "3"; Default is the same as WithUnit, so "0" is the fallback.
    ''' </summary>
    Public Const WithUnit As String = "0"
    Public Const WithoutUnit As String = "1"
    Public Const AsSpace As String = "2"
    Public Const AsString As String = "3"
    '
    Public Const [Default] As String = WithUnit
#End Region

#Region " Methods "
    '--------------------------------------------------------------------------------------
    Protected Overrides Sub Init()
        ' Restriction is off, so codes outside the characteristic's list are still accepted.
        pValuesAllowedRestricted = False
        pCharacteristic = QDmMetaBase.MetaZeroPresentation
        ' The label comes from the text pool under key "293", with "Present zeros" given as the
        ' second argument.
        pDisplayText = QDgGlobal.TextPool("293", "Present zeros")
    End Sub

    '--------------------------------------------------------------------------------------
    Public Sub New(ByVal iOwner As IQDNamedObject)
        ' Default-Constructor
        MyBase.New(iOwner, cPropertyName)
    End Sub

    ''' <summary>
    ''' This overload lets the caller choose the property name instead of "ZeroPresentation".
    ''' </summary>
    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        ' PropertyName for structure & values to the value of the superior structure
        MyBase.New(iOwner, iPropertyName)
    End Sub

    '------------------------------------------------------------------------------------------
    Public Overrides Overloads Property AbapValue() As String
        Get
            ' The getter returns the stored code with no translation.
            Return MyBase.Value
        End Get
        Set(ByVal Value As String)
            ' The emptiness test uses the normalized text: if an incoming value normalizes to Nil,
            ' WithUnit ("0") is stored instead, through the base AbapValue.
            If QDgGlobal.Normalize(Value) = Nil Then
                'No zero presentation was set -> default value
                MyBase.AbapValue = WithUnit
            Else
                ' A non-empty value is stored as given rather than in its normalized form, and it
                ' goes through Value, not the base AbapValue.
                MyBase.Value = Value
            End If
        End Set
    End Property

    '-----------------------------------------------------------------------
    Public Overrides Function IsCheckAllowed() As Boolean
        ' Visibility-Check for this property
        Return TypeOf Me.pOwner Is QDbQuery
    End Function
    '-----------------------------------------------------------------------
#End Region

End Class
