''' <summary>
''' The members of one structure, for the structure member properties of conditions and
''' exceptions.
''' </summary>
Friend Class QDmStructure
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1STRUC"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmStructure
        Dim lInfoObject As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lInfoObject Is Nothing Then
            lInfoObject = New QDmStructure
        End If
        QDbInfoObject.CreateTypeCheck(lInfoObject, GetType(QDmStructure))
        Return CType(lInfoObject, QDmStructure)
    End Function

    Private mStructure As QDbStructure

    ''' <summary>
    ''' The structure whose members are offered. Another structure drops the values, so the next
    ''' GetValues lists its members.
    ''' </summary>
    Public Property [Structure]() As QDbStructure
        Get
            Return mStructure
        End Get
        Set(ByVal Value As QDbStructure)
            If Not Value Is mStructure Then
                mStructure = Value
                Values.Clear()
            End If
        End Set
    End Property

    ''' <summary>
    ''' One value per member of the structure, keyed by the member's uid as the exception and
    ''' condition properties store it.
    ''' </summary>
    Public Overrides Function LoadValues() As Boolean
        If Not MyBase.LoadValues() Then
            If mStructure IsNot Nothing Then
                For Each lMember As QDbElement In mStructure.Using
                    CreateValue(lMember.Uid, lMember.Text.ValueResolvedPlain())
                Next
            End If
            Values.Loaded = True
        End If
        Return Values.Loaded
    End Function

End Class
