Imports com.sap.bi.et.QueryDesigner
Imports Xunit

' The program's own interfaces at work: a collection holds its entries under their keys and follows
' them through IQDCollectionEntry.KeyChanged and IQDDisposable.IsDisposing.
Public Class OwnTypesTests

  <Fact>
  Public Sub AnEntryRenamedIsFoundUnderItsNewKeyOnly()
    Dim lNodes As New QDcKeyfigureHierarchy("OwnTypesTests")
    Dim lNode As New QDbKeyfigureHierarchy("OLD", "a key figure node")
    lNodes.Add(lNode)

    ' Only the entry's Name changes; the collection must react to that change by itself, with no
    ' call on it.
    lNode.Name = "NEW"

    ' The cast calls the base collection's Contains with a key string.
    Assert.True(DirectCast(lNodes, QDcCollectionBase).Contains("NEW"))
    Assert.False(DirectCast(lNodes, QDcCollectionBase).Contains("OLD"))
    Assert.Same(lNode, lNodes("NEW"))
  End Sub

  <Fact>
  Public Sub ARenameOntoAKeyTakenKeepsTheEntryHeldThere()
    Dim lNodes As New QDcKeyfigureHierarchy("OwnTypesTests")
    Dim lFirst As New QDbKeyfigureHierarchy("A", "first")
    Dim lSecond As New QDbKeyfigureHierarchy("B", "second")
    lNodes.Add(lFirst)
    lNodes.Add(lSecond)

    ' The second entry is renamed onto A, which the first entry already holds.
    lSecond.Name = "A"

    ' The entry already under A stays there, and B is gone, so the renamed entry is found under
    ' neither key.
    Assert.Same(lFirst, lNodes("A"))
    Assert.False(DirectCast(lNodes, QDcCollectionBase).Contains("B"))
  End Sub

  <Fact>
  Public Sub AnEntryDisposedLeavesTheCollection()
    Dim lNodes As New QDcKeyfigureHierarchy("OwnTypesTests")
    Dim lNode As New QDbKeyfigureHierarchy("GONE", "a key figure node")
    lNodes.Add(lNode)
    lNodes.Add(New QDbKeyfigureHierarchy("STAYS", "another node"))

    ' Dispose alone, with no Remove on the collection, has to take the entry out.
    lNode.Dispose()

    Assert.False(DirectCast(lNodes, QDcCollectionBase).Contains("GONE"))
    Assert.True(DirectCast(lNodes, QDcCollectionBase).Contains("STAYS"))
    ' A count of 1 shows that only the disposed entry was removed.
    Assert.Equal(1, lNodes.Count)
  End Sub

End Class
