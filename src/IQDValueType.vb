''' <summary>
''' Something that stands for values of a characteristic (a value, a variable, a key figure).
''' </summary>
Friend Interface IQDValueType

    ReadOnly Property Characteristic() As QDbCharacteristic
    Function DisplayCharacteristic(ByVal iView As IQDView) As QDbCharacteristic

End Interface
