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

  ' A filter stored on the InfoProvider comes into its list of all filters, which then counts as loaded.
  <Fact>
  Public Sub SelectionObjectsLoadTheInfoProvidersFilters()
    mFolder = Designer.LogonToCopy()
    File.WriteAllText(Path.Combine(mFolder, "Components", "SALES01_F001.xml"),
      "<Tables><RSZ_X_ELTDIR><Row ELTUID=""LDEMO1"" DEFTP=""FLT"" TXTLG=""Europe"" REUSABLE=""X"" /></RSZ_X_ELTDIR>" &
      "<RSZ_X_COMPDIR><Row COMPUID=""LDEMO1"" COMPID=""SALES01_F001"" VERSION=""11"" /></RSZ_X_COMPDIR>" &
      "<RSZ_X_COMPIC><Row COMPUID=""LDEMO1"" INFOCUBE=""SALES01"" /></RSZ_X_COMPIC></Tables>")
    Dim lProvider As QDbInfoProvider = QDbInfoProvider.Create("SALES01", True)
    Assert.True(lProvider.GetSelectionObjects(False))
    Dim lAll As QDcElementMeta = CType(GetType(QDbInfoProvider).GetField("mFilterAll", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(lProvider), QDcElementMeta)
    Assert.True(lAll.Loaded)
    Assert.Contains(lAll.Cast(Of QDbElement), Function(e) e.Name.Value = "SALES01_F001")
  End Sub

End Class
