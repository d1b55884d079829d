' Stands in for the maker's tool interface com.sap.bi.et.common.BExTools.IQueryDesigner: the members
' that QDbQueryDesigner implements.
Namespace com.sap.bi.et.common.BExTools

    ''' <summary>What a host uses to start the query designer.</summary>
    Public Interface IQueryDesigner
        Property QueryUid As String
        Property QueryGenUniId As String
        Property QueryName As String
        Property InfoProviderName As String
        Property TraceActive As Boolean
        Property IsAutomaticTest As Boolean
        Property OfflineMode As Boolean
        Property PresetDefaultPath As String
        Function Run() As Boolean
        Function Run(ByVal iAsApplication As Boolean) As Boolean
        Function StartQueryDeleted() As Boolean
        Sub SetOptions(ByVal iTestLayout As String, ByVal iDefaultTexts As Boolean, ByVal iAlternativeOpen As Boolean, ByVal iAlternativeSave As Boolean, ByVal iIsTestCase As Boolean)
    End Interface

End Namespace
