''' --------------------------------------------------------------------------------------
''' <summary>
''' Generic class to define a property of type text
''' </summary>
''' <remarks>Use this generic class for properties of type 'character not default' (ABAP DOMAINs exists 
''' for the property's value). If the property is of type 'Short Text' this class is not
''' recommended (Value length is to short (30 characters) and ABAP characters are not allowed).
''' In this case it is recommended to use the Class IQDNameProperty or derive a new class from
''' the PPString property.
''' In addition to that this class facilitates the 'Normalization' of the properties value and
''' provides a function to get the 'Default'-Characterstic of the property's value
''' </remarks>
Friend Class QDpText
    Inherits QDpString

#Region " Methods "
    '--------------------------------------------------------------------------------------
    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        ' Default-Constructor
        MyBase.New(iOwner, iPropertyName)
    End Sub

    '--------------------------------------------------------------------------------------
    Public Sub New(ByVal iPropertyName As String)
        ' Default-Constructor with parameter
        MyBase.New(Nothing, iPropertyName)
    End Sub
#End Region

#Region " Properties "
    '--------------------------------------------------------------------------------------
    Protected Overrides Property pValue() As Object
        Get
            Return (MyBase.pValue)
        End Get
        Set(ByVal Value As Object)
            ' Value must not be Nothing, because Equals is called on it. An equal value is not
            ' written again.
            If Not Value.Equals(MyBase.pValue) Then
                MyBase.pValue = Value
            End If
        End Set
    End Property

    '--------------------------------------------------------------------------------------
    Public Overrides Function ValueResolved() As String
        ' An empty resolved text is shown as the owner's name, provided the owner is a named
        ' object.
        Return (Me.GetTextOrTechnicalName(MyBase.ValueResolved))
    End Function

    '--------------------------------------------------------------------------------------
    Public Overrides Function ValueDefault() As String
        Return (Me.GetTextOrTechnicalName(MyBase.ValueDefault))
    End Function

    '--------------------------------------------------------------------------------------
    Public Overridable Function ValuePlain() As String
        ' Only CR+LF pairs are replaced, each by one space. For example "A" & vbCrLf & "B"
        ' becomes "A B". A lone LF stays in the text.
        Return (Me.GetPlainText(Value))
    End Function

    '--------------------------------------------------------------------------------------
    Public Overridable Function ValueResolvedPlain() As String
        Return (Me.GetPlainText(ValueResolved))
    End Function

    '--------------------------------------------------------------------------------------
    Public Overridable Function ValueDefaultPlain() As String
        Return (Me.GetPlainText(ValueDefault))
    End Function

    '--------------------------------------------------------------------------------------
    Private Function GetPlainText(ByVal iText As String) As String
        'So we guarantee that the text shown in a one row text box contains in fact only one row
        Return (iText.Replace(vbCrLf, " "))
    End Function

    Private Function GetTextOrTechnicalName(ByVal iText As String) As String
        ' If text is not given and the owner is a named object returns this name
        ' otherwise return original text (in any case).
        ' This is important for functionality like copy and paste, when the text-with-variable field is empty
        ' and the owner's name is used instead of it
        ' Important: If iText is "" and Owner is not a named object the returned value is ""
        Dim lText As String
        ' In VB string comparison Nothing equals "", so a Nothing text also falls back to the
        ' owner's name.
        If iText = "" AndAlso TypeOf (pOwner) Is IQDNamedObject Then
            lText = CType(pOwner, IQDNamedObject).Name
        Else
            lText = iText
        End If
        Return (lText)
    End Function

    '--------------------------------------------------------------------------------------
    Public Function GetDefaultObject() As IQDNamedObject
        ' Get the characteristic that represents the 'default'-value of this property (according to the given value and IsDefault)
        Dim lOwner As Object
        Dim lObject As IQDNamedObject = Nothing, lLine As QDbSelectionLine
        ' Only a property on default looks at its parent. For a selection line that is the
        ' first range's Low, or the line's characteristic when there are no ranges. Any other
        ' parent is cast to IQDNamedObject.
        If Me.IsDefault Then
            lOwner = Me.GetParent
            If TypeOf (lOwner) Is QDbSelectionLine Then
                lLine = CType(lOwner, QDbSelectionLine)
                If lLine.Ranges.Count > 0 Then
                    lObject = lLine.Ranges(0).Low
                Else
                    lObject = lLine.Characteristic
                End If
            Else
                ' Here comes the element object (Structure, Structure-Item, Keyfigure, ...)
                lObject = CType(lOwner, IQDNamedObject)
            End If
        End If
        ' If the parent gave nothing but a default can be provided, the owner is returned
        ' instead.
        If lObject Is Nothing AndAlso Me.CanProvideDefault(Nothing) Then
            ' In this case the owner is used instead of the parent
            lObject = CType(pOwner, IQDNamedObject)
        End If
        ' Returns Nothing when the property is not on default and no default can be provided.
        Return (lObject)
    End Function

#End Region

End Class
