''' <summary>
''' The attributes a variable's replacement path may read: the fixed entries of QDpReplaceAttribute
''' and the attributes of the characteristic that is replaced.
''' </summary>
Friend Class QDmReplaceAttribute
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1REPLACE_ATTRIBUTE"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmReplaceAttribute
        Dim lInfoObject As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lInfoObject Is Nothing Then
            lInfoObject = New QDmReplaceAttribute
        End If
        QDbInfoObject.CreateTypeCheck(lInfoObject, GetType(QDmReplaceAttribute))
        Return CType(lInfoObject, QDmReplaceAttribute)
    End Function

    Private mCharacteristic As QDbCharacteristic

    ''' <summary>
    ''' The characteristic whose attributes are offered. Another characteristic drops the values,
    ''' so the next GetValues lists its attributes.
    ''' </summary>
    Public Property Characteristic() As QDbCharacteristic
        Get
            Return mCharacteristic
        End Get
        Set(ByVal Value As QDbCharacteristic)
            If Not Value Is mCharacteristic Then
                mCharacteristic = Value
                Values.Clear()
            End If
        End Set
    End Property

    Public Overrides Function LoadValues() As Boolean
        If Not MyBase.LoadValues() Then
            CreateValue(QDpReplaceAttribute.CharacteristicReference, QDgGlobal.TextPool("ZXK", "Referenced Characteristic"))
            CreateValue(QDpReplaceAttribute.AttrKey, QDgGlobal.TextPool("214", "Key"))
            CreateValue(QDpReplaceAttribute.SignInversion, "Sign inversion")
            If mCharacteristic IsNot Nothing Then
                For Each lAttribute As QDbAttributeMeta In mCharacteristic.Attributes
                    CreateValue(lAttribute.Name, lAttribute.Text.ValueResolvedPlain())
                Next
            End If
            Values.Loaded = True
        End If
        Return Values.Loaded
    End Function

End Class
