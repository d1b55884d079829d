''' --------------------------------------------------------------------------------------
''' <summary>
''' Class to define a property of type string
''' </summary>
''' <remarks>This is the parent class for all String-Properties</remarks>
Friend Class QDpString
    Inherits QDpPropertyBase

#Region " Methods "
    '--------------------------------------------------------------------------------------
    Public Sub New(ByVal iOwner As IQDCollectionEntry, ByVal iPropertyName As String)
        ' Default-Constructor
        MyBase.New(iOwner, iPropertyName)
    End Sub

    '--------------------------------------------------------------------------------------
    Private Function ToString(ByVal iValue As Object) As String
        ' Tests if the given value contains a value.
        ' If so, it returns this value as string, otherwise it calls the ValueInitial-function
        Dim lStr As String
        ' A Nothing value is replaced by ValueInitial, which subclasses may override, so unset
        ' values read as the normalized initial text.
        If iValue Is Nothing Then
            lStr = ValueInitial()
        Else
            ' CStr fails for a value that cannot be converted to a string.
            lStr = CStr(iValue)
        End If
        Return (lStr)
    End Function
#End Region

#Region " Properties "
    '--------------------------------------------------------------------------------------
    Protected Overrides Property pValue() As Object
        Get
            ' The getter converts through ToString, so it yields ValueInitial instead of Nothing
            ' when nothing is stored.
            Return (Me.ToString(MyBase.pValue))
        End Get
        Set(ByVal Value As Object)
            ' The raw object is stored without conversion; only reads are normalized.
            MyBase.pValue = Value
        End Set
    End Property

    '--------------------------------------------------------------------------------------
    Protected Overrides Function pValueDefault() As Object
        ' The default goes through the same Nothing-to-ValueInitial substitution as the value.
        Return (Me.ToString(MyBase.pValueDefault))
    End Function

    '--------------------------------------------------------------------------------------
    Protected Overridable Function ValueInitial() As String
        ' Provides the normalized Value of a property (Initialvalue): an empty string
        Return ("")
    End Function

    '--------------------------------------------------------------------------------------
    Public Overrides Property IsDefault() As Boolean
        Get
            ' An unset value counts as default, because Nothing first becomes ValueInitial: in the
            ' base class Nothing becomes "", which equals "", so the result is True.
            Return (CStr(Me.pValue) = Me.ValueInitial)
        End Get
        Set(ByVal Value As Boolean)
            ' Assigning False is ignored, and the current value stays, because only True resets
            ' the value.
            If Value Then
                ' Resetting stores ValueInitial itself, so a later IsDefault read compares equal
                ' and returns True.
                Me.pValue = Me.ValueInitial
            End If
        End Set
    End Property

    '--------------------------------------------------------------------------------------
    Public Overridable Overloads Property Value() As String
        Get
            ' The base value is narrowed to String, and it has already been normalized by the
            ' pValue getter.
            Return (CStr(MyBase.Value()))
        End Get
        Set(ByVal Value As String)
            MyBase.Value = Value
        End Set
    End Property

    '------------------------------------------------------------------------------------------
    Public Overridable Overloads Property AbapValue() As String
        Get
            ' The getter returns the same text as Value; only the setter differs.
            Return Value
        End Get
        Set(ByVal Value As String)
            ' Incoming text is passed through QDgGlobal.Normalize before it is stored through
            ' Value.
            Me.Value = QDgGlobal.Normalize(Value)
        End Set
    End Property

    '--------------------------------------------------------------------------------------
    Public Overridable Overloads Function ValueDefault() As String
        ' pValueDefault already substitutes ValueInitial for Nothing, so this returns text rather
        ' than Nothing.
        Return (CStr(Me.pValueDefault))
    End Function

    '--------------------------------------------------------------------------------------
    Public Overridable Overloads Function ValueResolved() As String
        ' The base resolved value is converted with CStr.
        Return (CStr(MyBase.ValueResolved))
    End Function
#End Region

End Class
