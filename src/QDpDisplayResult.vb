''' <summary>
''' DisplayResult-Property: Rows/Columns in ComponentView,Drilldown
''' </summary>
Friend Class QDpDisplayResult
    Inherits QDpEnumeratorBase

#Region "member variables"
    Private Const cPropertyName As String = "DisplayResult"

    ''' <summary>
    ''' The three stored codes offered for this property.
    ''' </summary>
    Public Const DisplayNever As String = "U"
    Public Const DisplayIfMoreThanOneEntry As String = "C"
    Public Const DisplayAlways As String = "Z"
#End Region

#Region "init"
    Protected Overrides Sub Init()
        ' The value set is not restricted here.
        pValuesAllowedRestricted = False
        pCharacteristic = QDmMetaBase.MetaDisplayResult

        pDisplayText = QDgGlobal.TextPool("346", "Display of result lines")
    End Sub
#End Region

#Region "constructors"
    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub
#End Region

#Region "checks"

    ''' <summary>
    ''' Checks run only when the owner passes the drilldown type check.
    ''' </summary>
    Public Overrides Function IsCheckAllowed() As Boolean
        Return QDgGlobal.TypeChecks.IsDrilldown(pOwner)
    End Function

#End Region

End Class
