' Holds a structure member's variable setting as one of three codes, NoVariable (empty),
' DynamicVariable ("5") or StaticVariable ("3"), with an empty string as its initial value.
' AbapValue turns "0" into NoVariable and hands every other code to the base AbapValue setter. A
' QDbVariable reference is kept beside the code and changes only through the Variable property.
Partial Friend Class QDpWithVariable
    Inherits QDpEnumeratorBase

#Region " Constants "
    '--------------------------------------------------------------------------------------
    Private Const cPropertyName As String = "WithVariable"
    '
    Public Const NoVariable As String = ""
    Public Const DynamicVariable As String = "5"
    Public Const StaticVariable As String = "3"

    ''' <summary>
    ''' This reference is independent of the code: changing Value or AbapValue does not change it,
    ''' and setting it does not change the code.
    ''' </summary>
    Private mVariable As QDbVariable
#End Region

#Region " Methods "
    '--------------------------------------------------------------------------------------
    Protected Overrides Sub Init()
        ' Initialises the meta-information of this property
        pDisplayText = QDgGlobal.TextPool("620", "Visibilty of Structure Members")
        ' No restriction flag is set here, so the base setting applies.
        pCharacteristic = QDmMetaBase.MetaWithVariable
    End Sub

    '--------------------------------------------------------------------------------------
    Public Sub New(ByVal iOwner As IQDNamedObject)
        ' Default-Constructor
        MyBase.New(iOwner, cPropertyName)
    End Sub

    '--------------------------------------------------------------------------------------
    Protected Overrides Function ValueInitial() As String
        ' Provides the default-Value of the property
        Return ("")
    End Function

    '------------------------------------------------------------------------------------------
    Public Overrides Overloads Property AbapValue() As String
        Get
            ' Reads go straight to the base, so a "0" written earlier reads back as an empty
            ' string.
            Return MyBase.AbapValue
        End Get
        Set(ByVal Value As String)
            If Value = "0" Then
                ' "0" is stored directly as the empty NoVariable code through Value, which skips
                ' the base AbapValue handling.
                MyBase.Value = NoVariable
            Else
                MyBase.AbapValue = Value
            End If
        End Set
    End Property

    '------------------------------------------------------------------------------------------
    ''' <summary>
    '''  Gets or sets the variable
    ''' </summary>
    Public Property Variable() As QDbVariable
        Set(ByVal iVariable As QDbVariable)
            ' The setter stores any value, Nothing included, without checks and without changing
            ' the code.
            Me.mVariable = iVariable
        End Set
        Get
            Return Me.mVariable
        End Get
    End Property

#End Region

End Class
