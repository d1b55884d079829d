' Stands in for the maker's object type list (com.sap.bi.et.common.BExObjects.BExObjectType).
Namespace com.sap.bi.et.common.BExObjects

    ''' <summary>Kinds of server objects that the open and save services handle.</summary>
    Public Enum BExObjectType As Integer
        Query = 1
        RELERUNDocument = 2
        ''' <summary>QDbCommandNewQuery asks for an InfoProvider with CType(9, BExObjectType).</summary>
        InfoProvider = 9
    End Enum

End Namespace
