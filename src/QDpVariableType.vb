''' <summary>
''' Class for a single property
''' </summary>
Friend Class QDpVariableType
    Inherits QDpEnumeratorBase


#Region "member variables"
    ''' <summary>
    ''' Nil is "0", so a fresh variable type reads as "0" rather than empty.
    ''' </summary>
    Public Const Nil As String = "0"
    Public Const CharacteristicValueVariable As String = "1"
    Public Const HierarchyNodeVariable As String = "2"
    Public Const TextVariable As String = "3"
    Public Const FormulaVariable As String = "4"
    Public Const HierarchyVariable As String = "5"

    Private Const cPropertyName As String = "VariableType"

#End Region

#Region "Init"
    Protected Overrides Sub Init()
        pValuesAllowedRestricted = True
        pCharacteristic = QDmMetaBase.MetaVariableType
        pDisplayText = QDgGlobal.TextPool("ZXM", "Variable Type")
    End Sub
#End Region

#Region "constructor"
    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub
#End Region

#Region "Initial Values"
    Protected Overrides Function ValueInitial() As String
        Return Nil
    End Function
#End Region

#Region "Values"
    ''' <summary>
    ''' GetValues runs for every owner, but only variables receive entries. With no original
    ''' characteristic, every type is offered. Otherwise the original decides: a formula gives "4"
    ''' only, a text gives "3" only, and anything else gives "1", "5" and "2" in that order. The
    ''' literal keys equal the class constants FormulaVariable, TextVariable,
    ''' CharacteristicValueVariable, HierarchyVariable and HierarchyNodeVariable.
    ''' </summary>
    Public Overrides Function ValuesAllowed() As QDcValue
        Dim aCharacteristic As QDmVariableType = QDmMetaBase.MetaVariableType
        Dim aValues As New QDcValue(aCharacteristic, QDgGlobal.DisplayClassAndMethod)
        Dim aVariable As QDbVariable = Nothing

        aCharacteristic.GetValues(False)
        If TypeOf pOwner Is QDbVariable Then
            aVariable = DirectCast(pOwner, QDbVariable)
            If Not aVariable.OriginalCharacteristic Is Nothing Then
                If TypeOf aVariable.OriginalCharacteristic Is QDmFormula Then
                    aValues.Add(aCharacteristic.Values("4"), False)
                ElseIf TypeOf aVariable.OriginalCharacteristic Is QDmText Then
                    aValues.Add(aCharacteristic.Values("3"), False)
                Else 'only VALUE, NODE and HIERARCHY possible
                    aValues.Add(aCharacteristic.Values("1"), False)
                    aValues.Add(aCharacteristic.Values("5"), False)
                    aValues.Add(aCharacteristic.Values("2"), False)
                End If
            Else
                aValues.AddRange(aCharacteristic.Values, False)
            End If
        End If

        Return aValues
    End Function
#End Region

End Class
