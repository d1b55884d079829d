Imports com.sap.bi.et.QueryDesigner
Imports Xunit

' The edit dialogs of job 30 come from pools: a dialog handed back is reused before a new one is made.
Public Class PoolTests

  Private Class CountingPool
    Inherits QDbPoolBase
    Public Created As Integer
    Protected Overrides Function Create() As Object
      Created += 1
      Return New Object()
    End Function
  End Class

  <Fact>
  Public Sub HandedBackItemsAreReusedOldestFirstBeforeNewOnesAreMade()
    Dim lPool As New CountingPool()
    Dim lFirst As Object = lPool.Get()
    Dim lSecond As Object = lPool.Get()
    lPool.Add(lFirst)
    lPool.Add(lSecond)
    Assert.Same(lFirst, lPool.Get())
    Assert.Same(lSecond, lPool.Get())
    Assert.Equal(2, lPool.Created)
    lPool.Get()
    Assert.Equal(3, lPool.Created)
  End Sub
End Class
