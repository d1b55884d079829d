Imports System.IO
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.QueryDesigner
Imports Xunit

' The element model: a query read from the back-end stand-in lands in the areas of its sheet
' (job "Open query"), elements are linked only through UsingAdd/UsingRemove, and a copy map can
' be turned round for the undo of a copy.
Public Class ElementsTests

  <Fact>
  Public Sub TheSampleQueryPutsItsDrilldownInRowsAndItsStructureInColumns()
    Designer.Start()

    Dim lQuery As QDbQuery = QDbQuery.Load("SALES01_Q001")

    Dim lRows As QDcUsingList = lQuery.Sheet.Rows.Using
    Assert.Equal(1, lRows.Count)
    Assert.Equal("REGION", CType(lRows(0), QDbDrilldown).Characteristic.Name.Value)
    Dim lStructure As QDbStructure = Assert.IsType(Of QDbStructure)(lQuery.Sheet.Columns.Using(0))
    Dim lTexts As New List(Of String)
    For Each lMember As QDbElement In lStructure.Using
      lTexts.Add(lMember.Text.Value)
    Next
    Assert.Equal(New String() {"Sales Amount", "Quantity", "Sales Amount Europe", "Average Price"}, lTexts.ToArray())
  End Sub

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
