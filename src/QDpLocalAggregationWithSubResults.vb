' Boolean property of an owner, built on QDpBooleanNewDefault, named
' LocalAggregationWithSubResults unless the caller supplies another name.
Option Explicit On
Friend Class QDpLocalAggregationWithSubResults
  Inherits QDpBooleanNewDefault

  Private Const cPropertyName As String = "LocalAggregationWithSubResults"
  Public Sub New(ByVal iOwner As IQDNamedObject)
    MyBase.New(iOwner, "LocalAggregationWithSubResults")
  End Sub
  Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
    MyBase.new(iOwner, iPropertyName)
  End Sub

End Class
