Imports com.sap.bi.et.QueryDesigner
Imports Xunit

' The element model: elements are linked only through UsingAdd/UsingRemove, and a copy map can be
' turned round for the undo of a copy. (Where the sample query's elements land: StartTests.)
Public Class ElementsTests

  <Fact>
  Public Sub UsingListsRefuseDirectChangesAndUsingAddLinksBothSides()
    Dim lUser As New QDbAttribute()
    Dim lUsed As New QDbAttribute()

    Assert.Throws(Of Data.ReadOnlyException)(Sub() lUser.Using.Add(lUsed))

    lUser.UsingAdd(lUsed)
    Assert.True(lUser.Using.Contains(lUsed))
    Assert.True(lUsed.WhereUsed.Contains(lUser))

    lUser.UsingRemove(lUsed)
    Assert.False(lUser.Using.Contains(lUsed))
    Assert.False(lUsed.WhereUsed.Contains(lUser))
  End Sub

  <Fact>
  Public Sub AnInvertedCopyMapLeadsFromTheOriginalToItsCopy()
    Dim lOriginal As New QDbAttribute()
    Dim lCopy As New QDbAttribute()
    Dim lMap As New Hashtable()
    lMap.Add(lCopy, lOriginal.Key)
    Dim lInfo As New QDbCopyInfo(lMap)
    lInfo.Query = QDbQuery.Empty

    Dim lInverse As QDbCopyInfo = lInfo.Invert()

    Assert.True(lInverse(lOriginal))
    Assert.False(lInverse(lCopy))
    Assert.Equal(lCopy.Key, lInverse.CopyHash(lOriginal))
    Assert.Same(QDbQuery.Empty, lInverse.Query)
  End Sub

End Class
