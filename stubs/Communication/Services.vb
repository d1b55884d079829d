' Stands in for the back-end library's helpers: the text pool, the table services (debug output,
' XML dumps, fields by position), the fallback operator list and the URLs it builds (they point at
' this machine: the UrlBase setting of the store's System.xml, http://localhost:8000/ by default).
Imports System.IO
Imports System.Text
Imports System.Reflection
Imports com.sap.bi.et.Communication.RZX0

Namespace com.sap.bi.et.Communication

  Public Class BExTextPool

    Public Enum EnumTextpools As Integer
      Report = 0
    End Enum

    Public Enum EnumMessageType As Integer
      Message = 0
      Text = 1
    End Enum

    ''' <summary>The default text with &amp;1..&amp;n replaced by the arguments.</summary>
    Public Shared Function BWTextReport(ByVal iReport As String, ByVal iKey As String, ByVal iDefault As String, ByVal ParamArray iArguments() As String) As String
      Return Fill(iDefault, iArguments)
    End Function

    ''' <summary>
    ''' A message's short text: the store's own messages from its message class, others from the
    ''' default; eDocuExists when the store holds its long text.
    ''' </summary>
    Public Shared Function BWMessage(ByVal iMessageClass As String, ByVal iNumber As Integer, ByVal iDefault As String,
                                     ByRef eDocuExists As Boolean, ByVal ParamArray iArguments() As String) As String
      eDocuExists = File.Exists(LongTextFile(EnumMessageType.Message, iMessageClass, CStr(iNumber)))
      Dim lText As String = Nothing
      If iMessageClass = RZX0file.MessageClass AndAlso RZX0file.MessageTexts.TryGetValue(iNumber, lText) Then
        Return Fill(lText, iArguments)
      End If
      Return Fill(iDefault, iArguments)
    End Function

    ''' <summary>The long text (HTML) from the store's LongTexts folder, else the default; &amp;1..&amp;n replaced by the arguments.</summary>
    Public Shared Function BWTextLong(ByVal iType As EnumMessageType, ByVal iMessageClass As String, ByVal iKey As String,
                                      ByVal iDefault As String, ByVal ParamArray iArguments() As String) As String
      Dim lFile As String = LongTextFile(iType, iMessageClass, iKey)
      If File.Exists(lFile) Then Return Fill(File.ReadAllText(lFile), iArguments)
      Return Fill(iDefault, iArguments)
    End Function

    ''' <summary>LongTexts/&lt;class&gt;/&lt;key&gt;.html in the store; a message's key is its number with three digits.</summary>
    Private Shared Function LongTextFile(ByVal iType As EnumMessageType, ByVal iMessageClass As String, ByVal iKey As String) As String
      Dim lStore As RZX0file = TryCast(CommunicationFactory.RZX0, RZX0file)
      If lStore Is Nothing OrElse iMessageClass = "" OrElse iKey = "" Then Return ""
      If iType = EnumMessageType.Message Then iKey = CInt(Val(iKey)).ToString("000")
      Return Path.Combine(Path.Combine(Path.Combine(lStore.Folder, "LongTexts"), iMessageClass), iKey & ".html")
    End Function

    Private Shared Function Fill(ByVal iText As String, ByVal iArguments() As String) As String
      If iText Is Nothing Then Return ""
      If iArguments Is Nothing Then Return iText
      For i As Integer = iArguments.Length To 1 Step -1
        iText = iText.Replace("&" & i, iArguments(i - 1))
      Next
      Return iText
    End Function

  End Class

  Public Class BExTableServices

    ''' <summary>Writes every table of the set to the trace output.</summary>
    Public Shared Sub TablesOutput(ByVal iTables As Hashtable)
      For Each lTable As IList In TableXml.QueryTables(iTables)
        Diagnostics.Trace.WriteLine(TableXml.RowType(lTable).Name & ": " & lTable.Count & " rows")
        For Each lRow As Object In lTable
          Diagnostics.Trace.WriteLine("  " & String.Join(" | ", Array.ConvertAll(TableXml.Fields(lRow.GetType()), Function(f) CStr(f.GetValue(lRow)))))
        Next
      Next
    End Sub

    ''' <summary>Writes the tables as an HTML file in the temp folder and returns its path; the header is the caller's HTML.</summary>
    Public Shared Function Table2HTML(ByVal iTables As Hashtable, ByVal iHeader As String) As String
      Dim lHtml As New StringBuilder()
      For Each lTable As IList In TableXml.QueryTables(iTables)
        AppendTable(lHtml, lTable, TableXml.RowType(lTable))
      Next
      Return WriteHtml(lHtml, iHeader)
    End Function

    Public Shared Function Table2HTML(ByVal iTable As ICollection, ByVal iHeader As String) As String
      Dim lHtml As New StringBuilder()
      Dim lType As Type = If(TypeOf iTable Is IList, TableXml.RowType(CType(iTable, IList)), Nothing)
      If lType Is Nothing Then Return ""
      AppendTable(lHtml, CType(iTable, IList), lType)
      Return WriteHtml(lHtml, iHeader)
    End Function

    Private Shared Sub AppendTable(ByVal cHtml As StringBuilder, ByVal iTable As IList, ByVal iType As Type)
      Dim lFields As FieldInfo() = TableXml.Fields(iType)
      cHtml.AppendFormat("<h2>{0}</h2><table border=""1""><tr>", iType.Name)
      For Each lField As FieldInfo In lFields
        cHtml.AppendFormat("<th>{0}</th>", lField.Name)
      Next
      cHtml.Append("</tr>")
      For Each lRow As Object In iTable
        cHtml.Append("<tr>")
        For Each lField As FieldInfo In lFields
          cHtml.AppendFormat("<td>{0}</td>", Net.WebUtility.HtmlEncode(CStr(lField.GetValue(lRow))))
        Next
        cHtml.Append("</tr>")
      Next
      cHtml.Append("</table>")
    End Sub

    Private Shared Function WriteHtml(ByVal iBody As StringBuilder, ByVal iHeader As String) As String
      Try
        Dim lFile As String = Path.Combine(Path.GetTempPath(), "Tables_" & Guid.NewGuid().ToString("N") & ".html")
        File.WriteAllText(lFile, "<html><body><h1>" & iHeader & "</h1>" & iBody.ToString() & "</body></html>")
        Return lFile
      Catch ex As IOException
        Return ""
      End Try
    End Function

    ''' <summary>Writes the tables to &lt;store folder&gt;/iFileName.xml in the store's format; never throws on I/O errors.</summary>
    Public Shared Sub TablesToXML(ByVal iFileName As String, ByVal iTables As Hashtable)
      Dim lStore As RZX0file = TryCast(CommunicationFactory.RZX0, RZX0file)
      TablesToXML(If(lStore Is Nothing, "", lStore.Folder), iFileName, iTables)
    End Sub

    Public Shared Sub TablesToXML(ByVal iPath As String, ByVal iFileName As String, ByVal iTables As Hashtable)
      Try
        If Not iFileName.EndsWith(".xml", StringComparison.OrdinalIgnoreCase) Then iFileName &= ".xml"
        TableXml.Write(Path.Combine(RZX0file.NormalizePath(iPath), iFileName), TableXml.QueryTables(iTables))
      Catch ex As IOException
      Catch ex As UnauthorizedAccessException
      End Try
    End Sub

    ''' <summary>A row's field by its position in the row (0 = the first field).</summary>
    Public Shared Property SapStructureItem(ByVal iRow As Object, ByVal iIndex As Integer) As String
      Get
        Return CStr(TableXml.Fields(iRow.GetType())(iIndex).GetValue(iRow))
      End Get
      Set(ByVal value As String)
        TableXml.Fields(iRow.GetType())(iIndex).SetValue(iRow, value)
      End Set
    End Property

  End Class

  ''' <summary>What older back ends lack: the formula operators they all understand.</summary>
  Public Class BExCompatibility

    ''' <summary>The basic operators in tree-content layout (TEXT_FROM = argument count, TEXT_TO = priority 1 to 4, TECHNAME_TO "X" = associative).</summary>
    Public Shared ReadOnly Property OperatorTable() As RSZ_X_TREECONTENTTable
      Get
        Dim lTable As New RSZ_X_TREECONTENTTable()
        For Each lEntry As String() In New String()() {
            New String() {"", "Basic Functions", "", "", ""},
            New String() {"+", "Plus", "2", "2", "X"},
            New String() {"-", "Minus", "2", "2", ""},
            New String() {"*", "Multiply", "2", "3", "X"},
            New String() {"/", "Divide", "2", "3", ""},
            New String() {"**", "Power", "2", "4", ""},
            New String() {"=", "Equal", "2", "1", ""},
            New String() {"", "Percentage Functions", "", "", ""},
            New String() {"%", "Percentage Deviation", "2", "4", ""},
            New String() {"%A", "Percentage Share", "2", "4", ""}}
          lTable.Add(New RSZ_X_TREECONTENT With {.TECHNAME = lEntry(0), .TEXT = lEntry(1), .TEXT_FROM = lEntry(2), .TEXT_TO = lEntry(3), .TECHNAME_TO = lEntry(4)})
        Next
        Return lTable
      End Get
    End Property

  End Class

  ''' <summary>URLs to this machine's web front (the UrlBase setting).</summary>
  Public Class BExURLServices

    Public Enum BExTopic As Integer
      QueryDesigner = 0
    End Enum

    Private Shared ReadOnly Property UrlBase() As String
      Get
        Dim lBase As String = CommunicationFactory.SAPConnection.UrlBase
        Return If(lBase.EndsWith("/"), lBase, lBase & "/")
      End Get
    End Property

    ''' <summary>The help page of the topic in the store's Docs folder, "" when there is none.</summary>
    Public Shared Function GetDocuUrl(ByVal iTopic As BExTopic, ByVal iQueryId As String, ByVal iMessage As RSR_XLS_RFC.BICS_PROV_T_MESSAGE) As String
      Return CType(CommunicationFactory.RZX0, RZX0file).DocuUrl(iTopic.ToString())
    End Function

    Public Shared Function ConstructStartURL(ByVal iObjectType As Object, ByVal iName As String, ByVal iParameters As String, ByVal iMode As Integer,
                                             ByVal iTarget As String, ByVal iReserved1 As Object, ByVal iReserved2 As Object) As String
      Dim lUrl As String = UrlBase & "run?type=" & Uri.EscapeDataString(iObjectType.ToString()) & "&name=" & Uri.EscapeDataString(iName)
      If iParameters <> "" Then lUrl &= "&" & iParameters
      Return lUrl
    End Function

    ''' <summary>Opens the broadcaster page for the object in the browser; False if none could be started.</summary>
    Public Shared Function LaunchBroadcasterForObjectInBrowser(ByVal iObjectType As Object, ByVal iName As String, Optional ByVal iParameters As String = "") As Boolean
      Dim lUrl As String = UrlBase & "broadcast?type=" & Uri.EscapeDataString(iObjectType.ToString()) & "&name=" & Uri.EscapeDataString(iName)
      If iParameters <> "" Then lUrl &= "&" & iParameters
      ' The desktop's URL handler xdg-open opens it; False when there is none or it ends at once with an error (no browser).
      Try
        Dim lOpen As Diagnostics.Process = Diagnostics.Process.Start("xdg-open", lUrl)
        Return Not lOpen.WaitForExit(2000) OrElse lOpen.ExitCode = 0
      Catch ex As Exception
        Return False
      End Try
    End Function

  End Class

End Namespace
