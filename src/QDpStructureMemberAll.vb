' Supplies the choices for a structure member property that also accepts the constant "ALL". The
' choices come from the structure-all metadata for a structure assigned through the Structure
' property, and ValuesAllowed reloads that metadata only when a structure has been set.
Imports BEx = com.sap.ip.bi.xml.generated
Imports BExIL = com.sap.ip.bi.xml.informationloader.generated

''' -----------------------------------------------------------------------------
''' Project	 : com.sap.bi.et.QueryDesigner
''' Class	 : QDpStructureMember
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Query property for characteristic structure ALL property.
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Friend Class QDpStructureMemberAll

    Inherits QDpString

    Private Const cPropertyName As String = "StructureMember"
    Public Const All As String = "ALL"

#Region "Members"

    Private mStructure As QDbStructure = Nothing

#End Region

#Region "Construction"

    Private Sub Init()
        pValuesAllowedRestricted = True
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)

        Init()
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)

        Init()
    End Sub

#End Region

#Region "Read Operations"

    Public Overrides Function ValuesAllowed() As QDcValue

        Dim mTemp As QDmStructureAll = QDmMetaBase.MetaStructureAll

        ' With no structure set, the metadata's current Values are returned as they stand, without
        ' a reload, so they reflect whatever was last loaded into it.
        If Not mStructure Is Nothing Then
            mTemp.[Structure] = mStructure
            mTemp.GetValues(False)
        End If

        Return mTemp.Values
    End Function

    Public Property [Structure]() As QDbStructure
        Get
            Return mStructure
        End Get
        Set(Value As QDbStructure)
            ' Assigning the same instance again returns early. Setting a structure does not reload
            ' values; the reload happens on the next ValuesAllowed call.
            If mStructure Is Value Then
                Return
            End If

            mStructure = Value
        End Set
    End Property

#End Region

End Class
