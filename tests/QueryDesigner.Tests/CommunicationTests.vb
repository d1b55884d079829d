Imports System.IO
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.QueryDesigner
Imports Xunit

' The program against the back-end stand-in: each test logs on to a fresh copy of the sample data
' (stubs/Communication/data: InfoProvider SALES01, query SALES01_Q001), so writes stay in a temp folder.
Public Class CommunicationTests
  Implements IDisposable

  Private mFolder As String

  ''' <summary>Removes the copy of the data.</summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    If mFolder IsNot Nothing AndAlso Directory.Exists(mFolder) Then Directory.Delete(mFolder, True)
  End Sub

  <Fact>
  Public Sub InfoProviderLoadsTheSampleCharacteristicsAndKeyFigures()
    mFolder = Designer.LogonToCopy()
    Dim lProvider As QDbInfoProvider = QDbInfoProvider.Create("SALES01", True)
    Assert.True(lProvider.IsLoaded)
    Assert.IsAssignableFrom(Of QDbCharacteristic)(lProvider.InfoObjects()("REGION"))
    Assert.IsAssignableFrom(Of QDbCharacteristic)(lProvider.InfoObjects()("0CALMONTH"))
    Assert.NotNull(lProvider.KeyFigures("AMOUNT"))
    Assert.NotNull(lProvider.KeyFigures("QUANTITY"))
    Assert.Null(lProvider.KeyFigures("REGION"))
  End Sub

End Class
