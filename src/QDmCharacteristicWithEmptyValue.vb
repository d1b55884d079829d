' Builds a value list of every characteristic in the current InfoProvider, led by one empty value,
' and offers a filtered view of it. LoadValues fills the list. The default property
' ValuesNonTechnical triggers loading, then keeps entries whose InfoObject is still in the
' provider and not technical, plus the empty entry.
Option Strict On
Option Explicit On

Friend Class QDmCharacteristicWithEmptyValue
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1CHARACTERISTIC_EMPTY"
    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmCharacteristicWithEmptyValue
        Dim lDbInfoObject As QDbInfoObject
        lDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lDbInfoObject Is Nothing Then
            lDbInfoObject = New QDmCharacteristicWithEmptyValue()
        End If
        QDbInfoObject.CreateTypeCheck(lDbInfoObject, GetType(QDmCharacteristicWithEmptyValue))
        Return CType(lDbInfoObject, QDmCharacteristicWithEmptyValue)
    End Function

    Public Overrides Function LoadValues() As Boolean
        ' Without a current InfoProvider nothing is added, and the earlier Loaded state is
        ' returned.
        If QDbInfoProvider.CurrentInfoProvider IsNot Nothing Then
            ' The empty value goes in first, so a blank choice sits alongside the characteristics.
            CreateValue("", "")

            Dim loInfoObject As QDbInfoObject
            Dim loEntry As Object

            ' Non-characteristic InfoObjects are skipped. Each value uses the object's name as key
            ' and its plain resolved text.
            For Each loEntry In QDbInfoProvider.CurrentInfoProvider.InfoObjects.ToArray
                loInfoObject = CType(loEntry, QDbInfoObject)
                If TypeOf loInfoObject Is QDbCharacteristic Then
                    CreateValue(loInfoObject.Name.Value, loInfoObject.Text.ValueResolvedPlain)
                End If
            Next

            Values.Loaded = True
        End If

        Return Values.Loaded

    End Function

    Default Public ReadOnly Property ValuesNonTechnical(ByVal iFilter As QDeInfoObjectFilter) As QDcValue
        Get
            ' A fresh collection is built on each read, and nothing is cached between calls.
            Dim lCollection As New QDcValue(Me, QDgGlobal.DisplayClassAndMethod)
            Dim loNonTechValue As QDbValue = Nothing
            Dim loInfoObject As QDbInfoObject = Nothing

            ' laden
            GetValues()

            For Each loNonTechValue In Values.ToArray

                Select Case iFilter
                    Case QDeInfoObjectFilter.All
                        ' filtern auf Objekte, die noch im Infotopf stehen
                        loInfoObject = QDbInfoProvider.CurrentInfoProvider.InfoObjects.Item(loNonTechValue.Name)
                    Case QDeInfoObjectFilter.InDimensions
                        ' filtern auf Objekte, die noch im Infotopf stehen
                        loInfoObject = QDbInfoProvider.CurrentInfoProvider.InfoObjects(QDeInfoObjectFilter.InDimensions).Item(loNonTechValue.Name)
                End Select

                ' For All and InDimensions the lookup is redone per value. A value found is kept
                ' only if non-technical, and one not found is kept only if it is the empty value.
                If Not loInfoObject Is Nothing Then
                    ' auch nur nicht technische
                    If Not loInfoObject.IsTechnical Then
                        lCollection.Add(loNonTechValue, False)
                    End If
                Else
                    ' Leeren Wert immer aufnehmen
                    If loNonTechValue.InternalValue = "" Then
                        lCollection.Add(loNonTechValue, False)
                    End If
                End If
            Next

            Return lCollection

        End Get
    End Property
End Class
