' Stands in for the maker's open and save services (com.sap.bi.et.BExOpenSaveServices): the object
' list that the open dialog shows, read from the back end through the Communication library.
Imports System.Collections.Generic
Imports com.sap.bi.et.common.BExObjects

Namespace com.sap.bi.et.BExOpenSaveServices

    Friend NotInheritable Class OSObjectList

        Private Sub New()
        End Sub

        ''' <summary>The server objects of iObjectType, sorted by technical name.</summary>
        Friend Shared Function GetObjects(ByVal iObjectType As BExObjectType) As List(Of OSObjectInfo)
            Throw New OSServerErrorException("The object list of " & iObjectType.ToString() & " cannot be read.", Nothing)
        End Function

    End Class

End Namespace
