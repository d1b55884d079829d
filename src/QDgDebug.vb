Imports System.Design

Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.Communication.BExTableServices
Imports com.sap.bi.et.Communication.RZX0
Imports com.sap.bi.et.Shared


'''--------------------------------------------------------------------------
''' <summary>
'''   This class contains debug functions.
''' </summary>
'''--------------------------------------------------------------------------
Friend Class QDgDebug


#Region "Members"

  '''--------------------------------------------------------------------------
  ''' <member name="'Members'">
  '''   Declares members, types, constants and structures.
  ''' </member>
  '''--------------------------------------------------------------------------

  ' Table to store unknown uid conversion information
  Public Shared UidConversions As New Hashtable
  ' Flag, if automatic test is running
  Public Shared IsAutomaticTest As Boolean


  ' Path for RZX0 test files
  Public Shared TestFilesPath As String

  Public Shared ForceAllTests As Boolean


  '''--------------------------------------------------------------------------
  ''' <summary>
  '''   Internal object to receive debug outputs in HTML format.
  ''' </summary>
  '''--------------------------------------------------------------------------
  Public Shared DebugView As IQDView

  ''' <summary>
  '''   Element of the last click in the property pages, for Table2HTML.
  ''' </summary>
  Public Shared LastClickedElement As QDbElement


  '''--------------------------------------------------------------------------
  ''' <summary>
  '''   Structure to store duration of debug sequence.
  ''' </summary>
  '''--------------------------------------------------------------------------
  Private Class StackEntry

    '''--------------------------------------------------------------------------
    ''' <summary>
    '''   Start time of debug sequence.
    ''' </summary>
    '''--------------------------------------------------------------------------
    Public Time As Double

    '''--------------------------------------------------------------------------
    ''' <summary>
    '''   Debug message.
    ''' </summary>
    '''--------------------------------------------------------------------------
    Public Text As String

    '''--------------------------------------------------------------------------
    ''' <exclude />
    ''' <summary>
    '''   Constructor
    ''' </summary>
    '''--------------------------------------------------------------------------
    Public Sub New(ByVal iTime As Double, ByVal iText As String)

      ' Seconds since midnight from DateAndTime.Timer, taken at the start call.
      Me.Time = iTime
      Me.Text = iText

    End Sub

  End Class

#End Region


#Region "Functions"

  '''--------------------------------------------------------------------------
  ''' <member name="'Functions'">
  '''   Declares functions.
  ''' </member>
  '''--------------------------------------------------------------------------

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Constructor
  ''' </summary>
  '''----------------------------------------------------------------------
  Private Sub New()
  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Writes a time stamp in the debug output.
  ''' </summary>
  '''----------------------------------------------------------------------
  Public Shared Sub WriteTime(ByVal iText As String)

    ' Starts a timed sequence. Every call needs a later WriteTime() without arguments to close
    ' it.
    DebugWrite(iText, True)

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Writes a time stamp in the debug output.
  ''' </summary>
  '''----------------------------------------------------------------------
  Public Shared Sub WriteTime()

    ' Closes the most recently started sequence. The empty text is not used, because the end
    ' takes the text stored at the start.
    DebugWrite("", False)

  End Sub

  '''--------------------------------------------------------------------------
  ''' <summary>
  '''   Prepares the debug output text of a time measurement.
  ''' </summary>
  '''--------------------------------------------------------------------------
  Private Shared Sub DebugWrite(ByVal iText As String, _
                                ByVal iStart As Boolean)

    ' These Static locals keep their values across every call to DebugWrite, so all callers
    ' share one stack and one line state. Each start pushes one entry and each end pops the most
    ' recent one, so start and end calls must nest like brackets.
    Static s_Stack As New Stack
    ' True only right after a start. The next call then begins with a line break, unless it is
    ' the matching end, which stays on the same line.
    Static s_AtLineStart As Boolean

    Dim l_Timer As Double
    Dim l_Text As String
    Dim l_StackEntry As StackEntry
    Dim l_I As Integer
    Dim l_Unindent As Integer

    ' Get current time
    l_Timer = DateAndTime.Timer

    l_Text = ""

    ' Handle start and end of time measurement
    If iStart Then

      ' Start time measurement
      l_StackEntry = New StackEntry(l_Timer, iText)
      s_Stack.Push(l_StackEntry)
      l_Unindent = 2

    Else

      ' End time measurement
      l_StackEntry = CType(s_Stack.Pop, StackEntry)
      ' Pop on an empty stack throws InvalidOperationException, so WriteTime() without an
      ' earlier WriteTime(text) fails here. DateAndTime.Timer counts seconds since midnight, so
      ' a sequence that runs across midnight gives a negative duration.
      l_Timer = l_Timer - l_StackEntry.Time
      ' The end reuses the text given at the start, so WriteTime() needs no text of its own.
      iText = l_StackEntry.Text

      l_Unindent = 1

    End If

    ' Check current line
    If s_AtLineStart Then

      ' Add line break at the begin of output
      l_Text = vbNewLine

    End If

    ' Indent lines
    For l_I = l_Unindent To s_Stack.Count
      ' A start uses l_Unindent 2 after its push and an end uses 1 after its pop, so the start
      ' and end of a sequence get the same indent. Example: an outer start sees count 1 and gets
      ' no indent. A nested start sees count 2 and gets one step of two spaces. Ending the
      ' nested one leaves count 1 and also gets one step.
      l_Text &= "  "
    Next

    ' Output text
    If iStart Then
      ' {0} stands for the sequence text and {1:f4} for the elapsed seconds with four decimals.
      l_Text &= "Start of {0}"
    Else
      If s_AtLineStart Then
        ' A start followed directly by its own end keeps both on one line. This assignment drops
        ' the line break and indent built above and adds only the duration.
        l_Text = " ... ended after {1:f4}" & vbNewLine
      Else
        l_Text &= "End of {0} after {1:f4}" & vbNewLine
      End If
    End If

    System.Diagnostics.Debug.Write(String.Format(l_Text, iText, l_Timer))

    ' Finish line
    s_AtLineStart = iStart

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills table RSZ_X_ELTDIR to the debug output.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub TableOutput(ByVal itTable As RSZ_X_ELTDIRTable)

    ' Call TablesOutput
    BExTableServices.TablesOutput(New Hashtable From _
     {{IRZX0.QueryTableName.Element, itTable}})

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills table RSZ_X_ELTTXT_UI to the debug output.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub TableOutput(ByVal itTable As RSZ_X_ELTTXT_UITable)

    ' Call TablesOutput
    BExTableServices.TablesOutput(New Hashtable From _
     {{IRZX0.QueryTableName.Texts, itTable}})

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills table RSZ_X_ELTXREF to the debug output.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub TableOutput(ByVal itTable As RSZ_X_ELTXREFTable)

    ' Call TablesOutput
    BExTableServices.TablesOutput(New Hashtable From _
     {{IRZX0.QueryTableName.ElementRef, itTable}})

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills table RSZ_X_ELTPROP to the debug output.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub TableOutput(ByVal itTable As RSZ_X_ELTPROPTable)

    ' Call TablesOutput
    BExTableServices.TablesOutput(New Hashtable From _
     {{IRZX0.QueryTableName.ElementProper, itTable}})

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills table RSZ_X_ELTPRIO to the debug output.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub TableOutput(ByVal itTable As RSZ_X_ELTPRIOTable)

    ' Call TablesOutput
    BExTableServices.TablesOutput(New Hashtable From _
     {{IRZX0.QueryTableName.ElementPriority, itTable}})

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills table RSZ_X_ELTPRIO_2 to the debug output.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub TableOutput(ByVal itTable As RSZ_X_ELTPRIO_2Table)

    ' Call TablesOutput
    BExTableServices.TablesOutput(New Hashtable From _
     {{IRZX0.QueryTableName.ElementPriority2, itTable}})

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills table RSZ_X_ELTATTR to the debug output.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub TableOutput(ByVal itTable As RSZ_X_ELTATTRTable)

    ' Call TablesOutput
    BExTableServices.TablesOutput(New Hashtable From _
     {{IRZX0.QueryTableName.ElementAttribute, itTable}})

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills table RSZ_X_COMPDIR to the debug output.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub TableOutput(ByVal itTable As RSZ_X_COMPDIRTable)

    ' Call TablesOutput
    BExTableServices.TablesOutput(New Hashtable From _
     {{IRZX0.QueryTableName.Component, itTable}})

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills table RSZ_X_COMPIC to the debug output.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub TableOutput(ByVal itTable As RSZ_X_COMPICTable)

    ' Call TablesOutput
    BExTableServices.TablesOutput(New Hashtable From _
     {{IRZX0.QueryTableName.ComponentInputControl, itTable}})

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills table RSZ_X_SELECT to the debug output.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub TableOutput(ByVal itTable As RSZ_X_SELECTTable)

    ' Call TablesOutput
    BExTableServices.TablesOutput(New Hashtable From _
     {{IRZX0.QueryTableName.Restriction, itTable}})

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills table RSZ_X_RANGE to the debug output.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub TableOutput(ByVal itTable As RSZ_X_RANGETable)

    ' Call TablesOutput
    BExTableServices.TablesOutput(New Hashtable From _
     {{IRZX0.QueryTableName.RestrictionRange, itTable}})

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills table RSZ_X_CALC to the debug output.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub TableOutput(ByVal itTable As RSZ_X_CALCTable)

    ' Call TablesOutput
    BExTableServices.TablesOutput(New Hashtable From _
     {{IRZX0.QueryTableName.Formula, itTable}})

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills table RSZ_X_CEL to the debug output.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub TableOutput(ByVal itTable As RSZ_X_CELTable)

    ' Call TablesOutput
    BExTableServices.TablesOutput(New Hashtable From _
     {{IRZX0.QueryTableName.FormulaElement, itTable}})

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills table RSZ_X_VAR to the debug output.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub TableOutput(ByVal itTable As RSZ_X_VARTable)

    ' Call TablesOutput
    BExTableServices.TablesOutput(New Hashtable From _
     {{IRZX0.QueryTableName.Variable, itTable}})

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills table RSZ_X_UID_SERVER to the debug output.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub TableOutput(ByVal itTable As RSZ_X_UID_SERVERTable)

    ' Call TablesOutput
    BExTableServices.TablesOutput(New Hashtable From _
     {{IRZX0.QueryTableName.ElementUID, itTable}})

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills table RSZ_X_HIER_INFO to the debug output.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub TableOutput(ByVal itTable As RSZ_X_HIER_INFOTable)

    ' Call TablesOutput
    BExTableServices.TablesOutput(New Hashtable From _
     {{IRZX0.QueryTableName.HierarchyInfo, itTable}})

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills a set of tables to the debug output.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub TablesOutput(ByVal iTables As Hashtable)

    ' Call TablesOutput
    BExTableServices.TablesOutput(iTables)

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills table RSZ_X_ELTDIR to the debug output in HTML format.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub Table2HTML(ByVal itTable As RSZ_X_ELTDIRTable)

    ' Call Table2HTML
    Table2HTML(New Hashtable From _
     {{IRZX0.QueryTableName.Element, itTable}}, "")

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills table RSZ_X_ELTTXT_UI to the debug output in HTML format.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub Table2HTML(ByVal itTable As RSZ_X_ELTTXT_UITable)

    ' Call Table2HTML
    Table2HTML(New Hashtable From _
     {{IRZX0.QueryTableName.Texts, itTable}}, "")

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills table RSZ_X_ELTXREF to the debug output in HTML format.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub Table2HTML(ByVal itTable As RSZ_X_ELTXREFTable)

    ' Call Table2HTML
    Table2HTML(New Hashtable From _
     {{IRZX0.QueryTableName.ElementRef, itTable}}, "")

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills table RSZ_X_ELTPROP to the debug output in HTML format.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub Table2HTML(ByVal itTable As RSZ_X_ELTPROPTable)

    ' Call Table2HTML
    Table2HTML(New Hashtable From _
     {{IRZX0.QueryTableName.ElementProper, itTable}}, "")

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills table RSZ_X_ELTPRIO to the debug output in HTML format.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub Table2HTML(ByVal itTable As RSZ_X_ELTPRIOTable)

    ' Call Table2HTML
    Table2HTML(New Hashtable From _
     {{IRZX0.QueryTableName.ElementPriority, itTable}}, "")

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills table RSZ_X_ELTPRIO_2 to the debug output in HTML format.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub Table2HTML(ByVal itTable As RSZ_X_ELTPRIO_2Table)

    ' Call Table2HTML
    Table2HTML(New Hashtable From _
     {{IRZX0.QueryTableName.ElementPriority2, itTable}}, "")

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills table RSZ_X_ELTATTR to the debug output in HTML format.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub Table2HTML(ByVal itTable As RSZ_X_ELTATTRTable)

    ' Call Table2HTML
    Table2HTML(New Hashtable From _
     {{IRZX0.QueryTableName.ElementAttribute, itTable}}, "")

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills table RSZ_X_COMPDIR to the debug output in HTML format.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub Table2HTML(ByVal itTable As RSZ_X_COMPDIRTable)

    ' Call Table2HTML
    Table2HTML(New Hashtable From _
     {{IRZX0.QueryTableName.Component, itTable}}, "")

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills table RSZ_X_COMPIC to the debug output in HTML format.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub Table2HTML(ByVal itTable As RSZ_X_COMPICTable)

    ' Call Table2HTML
    Table2HTML(New Hashtable From _
     {{IRZX0.QueryTableName.ComponentInputControl, itTable}}, "")

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills table RSZ_X_SELECT to the debug output in HTML format.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub Table2HTML(ByVal itTable As RSZ_X_SELECTTable)

    ' Call Table2HTML
    Table2HTML(New Hashtable From _
     {{IRZX0.QueryTableName.Restriction, itTable}}, "")

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills table RSZ_X_RANGE to the debug output in HTML format.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub Table2HTML(ByVal itTable As RSZ_X_RANGETable)

    ' Call Table2HTML
    Table2HTML(New Hashtable From _
     {{IRZX0.QueryTableName.RestrictionRange, itTable}}, "")

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills table RSZ_X_CALC to the debug output in HTML format.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub Table2HTML(ByVal itTable As RSZ_X_CALCTable)

    ' Call Table2HTML
    Table2HTML(New Hashtable From _
     {{IRZX0.QueryTableName.Formula, itTable}}, "")

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills table RSZ_X_CEL to the debug output in HTML format.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub Table2HTML(ByVal itTable As RSZ_X_CELTable)

    ' Call Table2HTML
    Table2HTML(New Hashtable From _
     {{IRZX0.QueryTableName.FormulaElement, itTable}}, "")

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills table RSZ_X_VAR to the debug output in HTML format.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub Table2HTML(ByVal itTable As RSZ_X_VARTable)

    ' Call Table2HTML
    Table2HTML(New Hashtable From _
     {{IRZX0.QueryTableName.Variable, itTable}}, "")

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills table RSZ_X_UID_SERVER to the debug output in HTML format.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub Table2HTML(ByVal itTable As RSZ_X_UID_SERVERTable)

    ' Call Table2HTML
    Table2HTML(New Hashtable From _
     {{IRZX0.QueryTableName.ElementUID, itTable}}, "")

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills table RSZ_X_HIER_INFO to the debug output in HTML format.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub Table2HTML(ByVal itTable As RSZ_X_HIER_INFOTable)

    ' Call Table2HTML
    Table2HTML(New Hashtable From _
     {{IRZX0.QueryTableName.HierarchyInfo, itTable}}, "")

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills a set of tables to the debug output in HTML format.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub Table2HTML(ByVal iTables As Hashtable, Optional ByVal iHeaderText As String = "")

    Dim l_Url As String
    Dim l_Header As String

    ' Check parameter
    If (iTables Is Nothing) Then
      ' A missing table set produces no output and opens nothing.
      Exit Sub
    End If

    l_Header = iHeaderText
    ' A non-empty caller header is kept apart from the version line by an extra break. With an
    ' empty header, the output starts directly with the version line.
    If l_Header <> "" Then
      l_Header &= "<br>"
    End If
    l_Header &= "<br>QueryDesigner Version: " & QDgGlobal.VersionMajor & "." & _
                QDgGlobal.VersionMinor & "." & _
                QDgGlobal.VersionBuild & "." & _
                QDgGlobal.VersionPrivate & vbNewLine
    ' This overload names the server system in the header. The ICollection overload below shows
    ' only release and support package.
    l_Header &= "<br>" & CommunicationFactory.SAPConnection.BWSystem & " (Release/SP: " & _
                CommunicationFactory.SAPConnection.ServerRelease & "/" & _
                CommunicationFactory.SAPConnection.ServerSupportPackage & ")" & vbNewLine

    ' Call BExTableServices.Table2HTML
    l_Url = BExTableServices.Table2HTML(iTables, l_Header)

    ' Output HTML string
    If (l_Url.Trim <> "") Then

      ' Open the URL
      QDbLateBinding.CallUrl(l_Url, False, False, False)
    End If

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills a collection of tables to the debug output in HTML format.
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub Table2HTML(ByVal iCollection As ICollection)

    Dim l_Tables As Hashtable
    Dim l_Url As String
    Dim l_Title As String

    l_Tables = New Hashtable

    ' Check parameter
    If (iCollection Is Nothing OrElse iCollection.Count = 0) Then
      ' Nothing or an empty collection opens nothing. The Hashtable overload rejects only
      ' Nothing and passes an empty set on.
      Exit Sub
    End If

    l_Title = "<br>QueryDesigner Version: " & QDgGlobal.VersionMajor & "." & _
              QDgGlobal.VersionMinor & "." & _
              QDgGlobal.VersionBuild & "." & _
              QDgGlobal.VersionPrivate & vbNewLine
    l_Title &= "<br>Release/SP: " & CommunicationFactory.SAPConnection.ServerRelease & "/" & _
               CommunicationFactory.SAPConnection.ServerSupportPackage & vbNewLine

    ' Call BExTableServices.Table2HTML
    l_Url = BExTableServices.Table2HTML(iCollection, l_Title)

    ' Output HTML string
    If (l_Url.Trim <> "") Then

      ' Open the URL
      QDbLateBinding.CallUrl(l_Url, False, False, False)
    End If

  End Sub

  ''' <summary>
  ''' Does the same as the Command-Object Command_DebugTable2HTML.
  ''' </summary>
  Friend Shared Sub Table2HTML4CurrentQuery()

    Dim l_Query As QDbQuery = Nothing

    Dim l_Elm As QDbElement = Nothing

    ' Takes the first element in QDgGlobal.Elements that is a query and is not initial. Later
    ' queries are ignored.
    For Each l_Elm In QDgGlobal.Elements

      If TypeOf l_Elm Is QDbQuery AndAlso (Not l_Elm.IsInitial) Then
        l_Query = CType(l_Elm, QDbQuery)
        Exit For
      End If

    Next l_Elm

    If l_Query Is Nothing Then
      ' With no such query, this breaks into an attached debugger and otherwise does nothing.
      If System.Diagnostics.Debugger.IsAttached Then
        System.Diagnostics.Debugger.Break()
      End If
    Else
      l_Query.Table2HtmlPrepare()
    End If

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills a set of tables to the debug output in XML format.
  ''' </summary>
  '''----------------------------------------------------------------------
  Public Shared Sub TablesToXML(ByVal iFileName As String, _
                                ByVal iTables As Hashtable)

    ' Call BExTableServices.TableToXML
    BExTableServices.TablesToXML(iFileName, iTables)

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Fills a set of tables to the debug output in XML format.
  ''' </summary>
  '''----------------------------------------------------------------------
  Public Shared Sub TablesToXML(ByVal iPath As String, _
                                ByVal iFileName As String, _
                                ByVal iTables As Hashtable)

    ' Call BExTableServices.TableToXML
    BExTableServices.TablesToXML(iPath, iFileName, iTables)

  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Initializes automatic testing of RZX0 server communication
  ''' </summary>
  '''----------------------------------------------------------------------
  Public Shared Sub AutomaticTestInit(ByVal iTestFilesPath As String, _
                                      ByVal iNewFileFormat As Boolean)

    ' Set automatic test flag
    IsAutomaticTest = True

    ' Create uid conversion table
    UidConversions = New Hashtable

    ' Set test file path
    TestFilesPath = IO.Path.Combine(IO.Path.Combine("P:\dev\com.sap.bi.et.QueryDesigner\_Test", _
                                                    "AutomaticTestEnvironment"), _
                                    iTestFilesPath)

    ' Set default path for RZX0 exported tables
    QDgTableServices.DefaultPath = TestFilesPath

    ' Set RZX0file as aktive communication method
    CommunicationFactory.SetCommunicationMethod(CommunicationFactory.BExCommunicationMethod.RZX0file)

    ' Set and path and file format for RZX0file
    With CType(CommunicationFactory.RZX0, RZX0file)
      ' The cast in the With line relies on the switch to RZX0file made just before it. If
      ' CommunicationFactory.RZX0 held another type, CType would throw InvalidCastException.
      ' Both the table services default path and the RZX0file path point to the same test
      ' folder, a fixed root combined with iTestFilesPath. Path.Combine returns a rooted second
      ' argument unchanged, so a rooted iTestFilesPath replaces that root. UidConversions was
      ' replaced above, so entries from an earlier test run are dropped.
      .FileIsXML = iNewFileFormat
      .DefaultPath = TestFilesPath
    End With

  End Sub


  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Checks, if the current user is the one who is allowed to perform
  '''   debug outputs
  ''' </summary>
  ''' <returns>
  '''   True, if the current user is on of the debug users.
  ''' </returns>
  '''----------------------------------------------------------------------
  Public Shared Function IsTestUser() As Boolean

    Dim l_IsTestUser As Boolean

    l_IsTestUser = False

    ' When connected, the result comes from IsDebugUser, which returns False. Offline, it
    ' follows QDgGlobal.IsOfflineMode, so an offline session counts as a test user.
    If CommunicationFactory.Connected Then
      Dim l_UserName As String
      l_UserName = QDgGlobal.UserName
      l_IsTestUser = IsDebugUser()
    Else
      l_IsTestUser = QDgGlobal.IsOfflineMode
    End If

    Return l_IsTestUser

  End Function

  Public Shared Function IsDebugUser() As Boolean
    Return False
  End Function

  Public Shared Function IsUserPorscha() As Boolean

    Dim l_IsTestUser As Boolean

    l_IsTestUser = False

    ' When connected, only the user name testuser1 qualifies. Offline, the result follows
    ' QDgGlobal.IsOfflineMode, the same as in IsTestUser.
    If CommunicationFactory.Connected Then
      If QDgGlobal.UserName = "testuser1" Then
        l_IsTestUser = True
      End If
    Else
      l_IsTestUser = QDgGlobal.IsOfflineMode
    End If

    Return l_IsTestUser

  End Function

  Public Shared Function Version() As String

    Dim l_Version As System.Diagnostics.FileVersionInfo

    ' Reads the file version resource of the assembly that holds QDbQueryDesigner, not the
    ' QDgGlobal version parts used in the HTML headers. FileVersion is Nothing when the file has
    ' no version resource.
    l_Version = System.Diagnostics.FileVersionInfo.GetVersionInfo(GetType(QDbQueryDesigner).Assembly.Location)

    Return l_Version.FileVersion

  End Function

  Friend Shared Sub DebugOutput(ByVal iInstance As IQDDebugSupport)
    Exit Sub
  End Sub

  '''----------------------------------------------------------------------
  ''' <summary>
  '''   Prints the content of an QD object in a file and then starts the 
  '''   browser to look at the file
  ''' </summary>
  '''----------------------------------------------------------------------
  Friend Shared Sub DebugOutput(ByVal iInstance As IQDDebugSupport, ByVal iFileName As String)

    Dim l_Writer As IO.StreamWriter
    Dim l_FileName As String
    Dim l_String As String

    l_Writer = Nothing

    ' The protocol text is built before the file is opened, so an exception from the instance
    ' leaves the file untouched.
    l_String = DebugOutputGetString(iInstance)

    ' An empty file name writes DebugOutput.txt to a bw folder under the temp path, made here
    ' when missing. File.CreateText overwrites an existing file.
    If iFileName = "" Then
      l_FileName = IO.Path.Combine(IO.Path.GetTempPath, "bw")
      IO.Directory.CreateDirectory(l_FileName)
      l_FileName = IO.Path.Combine(l_FileName, "DebugOutput.txt")
    Else
      l_FileName = iFileName
    End If

    ' Any failure to create the file is swallowed. l_Writer then stays Nothing, and nothing is
    ' written or opened.
    Try
      l_Writer = IO.File.CreateText(l_FileName)
    Catch l_Ex As Exception
    End Try

    If Not l_Writer Is Nothing Then
      l_Writer.WriteLine(l_String)
      l_Writer.Close()

      l_FileName = Replace(l_FileName, "'", "\""")

      QDbLateBinding.CallUrl(l_FileName, False, False, False)
    End If

  End Sub

  Private Shared Function DebugOutputGetString(ByVal iInstance As IQDDebugSupport) As String

    Dim l_Protocol As New QDbProtocolWriter
    ' IsHierarchy is set before the instance writes to the protocol, so every entry it adds sees
    ' the setting.
    l_Protocol.IsHierarchy = True
    iInstance.DebugProtocol(l_Protocol)
    Return l_Protocol.ToString

  End Function

  Friend Shared Sub DebugTree(ByVal iInstance As IQDDebugSupport)

    Dim l_Root As New QDbProtocolNode
    Dim l_DebugWindow As New QDfDebugWindow
    l_Root.Text = "Debug root"
    ' The instance adds its nodes under the root before the window receives it.
    iInstance.DebugTreeNode(l_Root)
    Call l_DebugWindow.ShowDialog(iInstance, l_Root)

  End Sub

  ''' <summary>
  ''' Returns a formatted class name of a given type.
  ''' </summary>
  ''' <param name="iType">Class type of the object to be formatted</param>
  Public Shared Function DebugClassName(ByVal iType As Type) As String

    Dim l_ClassName As String
    Dim l_FormattedClassName As Text.StringBuilder
    Dim l_Char As Char

    l_FormattedClassName = New Text.StringBuilder(50)
    ' Drops the first three characters of the type name. A name shorter than three characters
    ' makes Substring throw ArgumentOutOfRangeException, and a name of exactly three gives an
    ' empty result.
    l_ClassName = iType.Name.Substring(3)

    For Each l_Char In l_ClassName

      ' Every upper-case letter starts a new word, so consecutive capitals are split one by one.
      ' Example: a type named QDbRestrictedKeyFigure gives "Restricted Key Figure", and one
      ' named QDbUIDMap gives "U I D Map".
      If Char.IsLetter(l_Char) AndAlso Char.IsUpper(l_Char) Then
        l_FormattedClassName.Append(" ")
      End If

      l_FormattedClassName.Append(l_Char)

    Next

    ' Trim removes the space added before the first capital.
    Return l_FormattedClassName.ToString.Trim

  End Function

  Public Shared Sub ToStackTrace()

    Dim l_Stack As System.Diagnostics.StackTrace
    Dim l_I As Integer

    l_Stack = New System.Diagnostics.StackTrace
    For l_I = 0 To l_Stack.FrameCount - 1
      l_Stack.GetFrame(l_I)

    Next

  End Sub
#End Region

End Class
