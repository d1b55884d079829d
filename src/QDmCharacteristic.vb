' Builds its value list from the characteristics of the current info provider rather than from a
' fixed table, and offers a filtered view that keeps only the non-technical ones. LoadValues reads
' QDbInfoProvider.CurrentInfoProvider at call time, so the values reflect whichever provider is
' current then. ValuesNonTechnical uses that same provider to look each value's name back up.
Imports com.sap.ip.bi.base.framework
Imports com.sap.ip.bi.offlinecube.groupset

Friend Class QDmCharacteristic
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1CHARACTERISTIC"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmCharacteristic

        Dim lOfflineCube As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lOfflineCube Is Nothing Then
            lOfflineCube = New QDmCharacteristic
        End If

        QDbInfoObject.CreateTypeCheck(lOfflineCube, GetType(QDmCharacteristic))

        Return CType(lOfflineCube, QDmCharacteristic)

    End Function

    ''' <summary>
    ''' Unlike the fixed lists, this does not consult the base LoadValues. With a current provider
    ''' it creates one value per QDbCharacteristic, using the name as key and the plain resolved
    ''' text as text, and marks the list loaded. With no provider nothing is created and the earlier
    ''' Loaded state is returned unchanged.
    ''' </summary>
    Public Overrides Function LoadValues() As Boolean

        Dim lInfoObject As QDbInfoObject
        If QDbInfoProvider.CurrentInfoProvider IsNot Nothing Then
            For Each lInfoObject In QDbInfoProvider.CurrentInfoProvider.InfoObjects(QDeInfoObjectFilter.All)
                ' Info objects of any other type in the All list are skipped.
                If TypeOf lInfoObject Is QDbCharacteristic Then
                    Me.CreateValue(lInfoObject.Name.Value, lInfoObject.Text.ValueResolvedPlain)
                End If
            Next
            Me.Values.Loaded = True

        End If

        Return Values.Loaded

    End Function
    ''' <summary>
    ''' Default property that returns a new QDcValue holding those values whose info object, found
    ''' by value name in the current provider, is not technical.
    ''' </summary>
    Default Public ReadOnly Property ValuesNonTechnical(ByVal iFilter As QDeInfoObjectFilter) As QDcValue
        Get
            Dim lResult As New QDcValue(Me, QDgGlobal.DisplayClassAndMethod)

            Dim lValue As QDbValue = Nothing
            Dim lInfoObject As QDbInfoObject = Nothing
            ' GetValues(False) is called before the loop over Values, and its result is not used
            ' here.
            MyBase.GetValues(False)


            For Each lValue In Values

                ' Comparing an enum with Nothing tests for its zero value. The zero member
                ' therefore selects the All lookup, while InDimensions restricts the lookup to
                ' objects in dimensions.
                If iFilter = Nothing Then
                    lInfoObject = QDbInfoProvider.CurrentInfoProvider.InfoObjects(QDeInfoObjectFilter.All).Item(lValue.Name)
                ElseIf iFilter = QDeInfoObjectFilter.InDimensions Then
                    lInfoObject = QDbInfoProvider.CurrentInfoProvider.InfoObjects(QDeInfoObjectFilter.InDimensions).Item(lValue.Name)
                End If

                ' A value is dropped when its name finds no info object or when the object found
                ' has IsTechnical True.
                If Not lInfoObject Is Nothing AndAlso Not lInfoObject.IsTechnical Then
                    lResult.Add(lValue, False)
                End If

            Next
            Return lResult
        End Get

    End Property

End Class
