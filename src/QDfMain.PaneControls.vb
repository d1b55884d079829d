'@ <summary>
'@ Contains all controls of the QueryDesigner
'@ </summary>
Partial Friend Class QDfMain
    Inherits com.sap.bi.et.QueryDesigner.QDfForm

#Region "Bars"

#End Region

#Region "Context menu"

    '@ <summary>
    '@ Contains the context menus for the structure
    '@ </summary>

    '@ <summary>
    '@ Parent menu for different error messages
    '@ </summary>


#End Region

#Region "Grid"

    'Declaration of Framework components
    Public WithEvents oInfoProvider As com.sap.bi.et.QueryDesigner.QDuHeaderTree
    ''' <summary>
    ''' Public here, as on oInfoProvider above, gives no access outside this assembly, because
    ''' the enclosing class is Friend. These fields are reachable from exactly the same code as
    ''' the Friend fields around them.
    ''' </summary>
    Public WithEvents oFilter As com.sap.bi.et.QueryDesigner.QDuDoubleTree
    Public WithEvents oQueryView As com.sap.bi.et.QueryDesigner.QDuView
    Public WithEvents oConditions As com.sap.bi.et.QueryDesigner.QDuHeaderTree
    Public WithEvents oExceptions As com.sap.bi.et.QueryDesigner.QDuHeaderTree
    Public WithEvents oTabularView As com.sap.bi.et.QueryDesigner.QDuHeaderTree
#End Region

#Region "Messages"

#End Region

    '@ <summary>
    '@ ContextMenu for insert/delete coordinates directly into the formula
    '@ </summary>

End Class
