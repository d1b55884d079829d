' Stands in for the maker's open and save services (com.sap.bi.et.BExOpenSaveServices): the object
' list that the open dialog shows, read from the back end through the Communication library.
Imports System.Collections.Generic
Imports com.sap.bi.et.common.BExObjects
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.Communication.RZX0

Namespace com.sap.bi.et.BExOpenSaveServices

    Friend NotInheritable Class OSObjectList

        ''' <summary>Component type of a query in the back end's element directory.</summary>
        Private Const cDeftpQuery As String = "REP"

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The server objects of iObjectType (InfoProviders, or queries for the other types),
        ''' sorted by technical name. A failing server call becomes an OSServerErrorException.
        ''' </summary>
        Friend Shared Function GetObjects(ByVal iObjectType As BExObjectType) As List(Of OSObjectInfo)
            Dim lRows As RSZ_X_WHERE_USED_INFOTable
            Try
                Dim lServer As RZX0file = CType(CommunicationFactory.RZX0, RZX0file)
                If iObjectType = BExObjectType.InfoProvider Then
                    lRows = lServer.InfoProviderList()
                Else
                    lRows = lServer.ComponentList(cDeftpQuery)
                End If
            Catch lException As Exception
                Throw New OSServerErrorException("The list of " & iObjectType.ToString() & " objects cannot be read: " & lException.Message, lException)
            End Try

            Dim lResult As List(Of OSObjectInfo) = ToObjects(iObjectType, lRows)
            lResult.Sort(Function(iFirst, iSecond) String.CompareOrdinal(iFirst.ObjTechName, iSecond.ObjTechName))
            Return lResult
        End Function

        ''' <summary>The objects in the user's role (none for InfoProviders), in the order they were put there.</summary>
        Friend Shared Function GetRoleObjects(ByVal iObjectType As BExObjectType) As List(Of OSObjectInfo)
            If iObjectType = BExObjectType.InfoProvider Then Return New List(Of OSObjectInfo)
            Return ToObjects(iObjectType, CType(CommunicationFactory.RZX0, RZX0file).RoleEntries())
        End Function

        Private Shared Function ToObjects(ByVal iObjectType As BExObjectType, ByVal iRows As RSZ_X_WHERE_USED_INFOTable) As List(Of OSObjectInfo)
            Dim lResult As New List(Of OSObjectInfo)
            For Each lRow As RSZ_X_WHERE_USED_INFO In iRows
                Dim lObject As New OSObjectInfo
                lObject.ObjType = iObjectType
                lObject.ObjTechName = lRow.TECHNAME
                lObject.ObjText = lRow.TEXT
                lObject.ObjKey = If(lRow.GUID = "", lRow.TECHNAME, lRow.GUID)
                lResult.Add(lObject)
            Next
            Return lResult
        End Function

    End Class

End Namespace
