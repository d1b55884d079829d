''' <summary>
''' The members of one structure and the ALL entry, for the structures an exception is defined on.
''' </summary>
Friend Class QDmStructureAll
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1STRUC_ALL"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmStructureAll
        Dim lInfoObject As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lInfoObject Is Nothing Then
            lInfoObject = New QDmStructureAll
        End If
        QDbInfoObject.CreateTypeCheck(lInfoObject, GetType(QDmStructureAll))
        Return CType(lInfoObject, QDmStructureAll)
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
    ''' condition properties store it. ALL (QDpStructureMemberAll.All) comes first.
    ''' </summary>
    Public Overrides Function LoadValues() As Boolean
        If Not MyBase.LoadValues() Then
            CreateValue(QDpStructureMemberAll.All, QDgGlobal.TextPool("512", "Everything"))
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
