Imports System.IO
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.QueryDesigner
Imports Xunit

' The program against the back-end stand-in, on paths that show the stand-in's messages in the main
' window (QDbMessageManager.MainWindow) or save a variable (QDpInteger.AbapValue(n)).
Public Class CommunicationMessageTests

  Private mData As QDbApplicationData

  ''' <summary>Starts the designer (logged on to a fresh copy of the data); returns the copy.</summary>
  Private Function LogonToCopy() As String
    mData = Designer.Start()
    Return CType(CommunicationFactory.RZX0, RZX0file).DefaultPath
  End Function

  ''' <summary>The sample query as the start loaded it (the query open before was removed).</summary>
  Private Function LoadSampleQuery() As QDbQuery
    Return mData.Query
  End Function

  ''' <summary>Element type and text of everything the query reaches, sorted.</summary>
  Private Shared Function Describe(ByVal iQuery As QDbQuery) As List(Of String)
    Dim lResult As New List(Of String)
    For Each lElement As QDbElement In iQuery.UsingDeep()
      lResult.Add(lElement.ElementType.ToString() & " " & lElement.Text.Value)
    Next
    lResult.Sort(StringComparer.Ordinal)
    Return lResult
  End Function

  Private Shared Function HasStoreMessage(ByVal iNumber As Integer, ByVal iTextPart As String) As Boolean
    For Each lMessage As QDbMessage In QDbMessageManager.MessageList
      If lMessage.Class = "QDSTORE" AndAlso lMessage.Number = iNumber AndAlso lMessage.Text.Contains(iTextPart) Then Return True
    Next
    Return False
  End Function

  <Fact>
  Public Sub QuerySavedUnderANewNameLoadsBackWithTheSameElements()
    Dim lFolder As String = LogonToCopy()
    Dim lQuery As QDbQuery = LoadSampleQuery()
    Assert.NotNull(lQuery)
    Dim lOriginal As List(Of String) = Describe(lQuery)
    Assert.Contains(lOriginal, Function(s) s.EndsWith(" Average Price"))
    Assert.Contains(lOriginal, Function(s) s.EndsWith(" Sales Amount Europe"))
    Assert.Contains(lOriginal, Function(s) s.EndsWith(" Calendar Month (Interval)"))

    Dim lCopy As QDbQuery = lQuery.Copy(QDeMode.FlatWithRoot)
    lCopy.Name.Value = "SALES01_Q002"
    Assert.True(lCopy.Save(Nothing, "0000000000"))
    Assert.True(File.Exists(Path.Combine(Path.Combine(lFolder, "Components"), "SALES01_Q002.xml")))

    Dim lBack As QDbQuery = QDbQuery.Load("SALES01_Q002")
    Assert.NotNull(lBack)
    Assert.NotEqual(lQuery.Uid, lBack.Uid)
    Assert.Equal(lOriginal, Describe(lBack))
  End Sub

  <Fact>
  Public Sub UnknownInfoProviderStaysUnloadedWithTheStandInsMessage()
    LogonToCopy()
    Dim lProvider As QDbInfoProvider = QDbInfoProvider.Create("NOSUCH", True)
    Assert.False(lProvider.IsLoaded)
    Assert.True(HasStoreMessage(7, "NOSUCH"))
  End Sub

  ' A provider name that Create refuses (blank) leaves the views redisplaying: a renamed member shows
  ' its new text in Columns.
  <Fact>
  Public Sub ARefusedInfoProviderNameLeavesTheViewsRedisplaying()
    LogonToCopy()
    Assert.ThrowsAny(Of Exception)(Function() QDbInfoProvider.Create(" ", True))
    Dim lNode As QDbViewNode = BuildingTests.Find(mData.MainWindow.oQueryView.oColumns.Root, "Average Price")
    Dim lText As QDpText = CType(lNode.ModelObject, QDbElement).Text
    lText.Value = "Price"
    Try
      QDbViewManager.Redisplay()
      Assert.Equal("Price", lNode.Text)
    Finally
      lText.Value = "Average Price"
    End Try
  End Sub

  <Fact>
  Public Sub UnknownQueryIsNotLoadedAndTheStandInsMessageArrives()
    LogonToCopy()
    Assert.Null(QDbQuery.Load("NO_SUCH_QUERY"))
    Assert.True(HasStoreMessage(1, "NO_SUCH_QUERY"))
  End Sub

  <Fact>
  Public Sub ServerCheckOfABrokenQueryBringsTheStandInsMessage()
    LogonToCopy()
    Dim lQuery As QDbQuery = LoadSampleQuery()
    Assert.True(lQuery.Check())
    lQuery.InfoProvider = QDbInfoProvider.Create("NOSUCH")
    Assert.False(lQuery.Check())
    Assert.True(HasStoreMessage(7, "NOSUCH"))
  End Sub

  ' An element row of a type the program builds no element for (here a condition) is passed over:
  ' the query loads with the elements it had.
  <Fact>
  Public Sub QueryWithAnElementRowOfAnUnbuiltTypeLoadsWithItsOtherElements()
    Dim lFile As String = Path.Combine(Path.Combine(LogonToCopy(), "Components"), "SALES01_Q001.xml")
    Dim lOriginal As List(Of String) = Describe(LoadSampleQuery())
    File.WriteAllText(lFile, File.ReadAllText(lFile).
      Replace("</RSZ_X_ELTDIR>", "<Row ELTUID=""XDEMO00000000000000000001"" DEFTP=""CON"" TXTLG=""Top 5"" /></RSZ_X_ELTDIR>").
      Replace("</RSZ_X_ELTXREF>", "<Row SELTUID=""QDEMO00000000000000000001"" TELTUID=""XDEMO00000000000000000001"" LAYTP="""" POSN=""0000000006"" /></RSZ_X_ELTXREF>"))
    Dim lBack As QDbQuery = QDbQuery.Load("SALES01_Q001")
    Assert.NotNull(lBack)
    Assert.Equal(lOriginal, Describe(lBack))
  End Sub

  ' A message added by its text shows that text.
  <Fact>
  Public Sub MessageAddedByItsTextShowsTheText()
    LogonToCopy()
    Assert.Contains("Check the filter", QDbMessageManager.MessageList.Add("Check the filter", QDeMessageType.Warning).Text)
  End Sub

End Class
