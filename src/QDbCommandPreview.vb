' Executes the current query in a browser through the query's start URL. The class inherits the
' save command: when the query has unsaved changes, the user is asked whether to save, and Yes
' runs the inherited save unless the loaded version is above the maximum version. A new query that
' has not been saved cannot be executed. A shared counter is appended to each URL so successive
' calls differ. The command is hidden on NGAP_SYSTEM connections.
Imports System.IO

Imports com.sap.bi.et.common.BExFileServices
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.BExClient
Imports com.sap.bi.et.common.BExMsg
Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.BExSharedImageList
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.Communication.RSRA
Imports com.sap.bi.et.BExSelectorAPI
Imports appl = com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.BExObjects

Imports sap.bi.api.communication
Imports System.Windows.Forms
Imports System.ComponentModel


''' ---------------------------------------------------------------------------------------------------
''' <summary>
''' Class implements commands for preview
''' </summary>
''' ---------------------------------------------------------------------------------------------------
Friend Class QDbCommandPreview
    Inherits QDbCommandSaveQuery

#Region " Member Variables "
    ''' <summary>
    ''' Incremented before each URL is built and sent as the DUMMY parameter.
    ''' </summary>
    Private Shared msUrlCounter As Integer

#End Region 'Member Variables - region

#Region "Methods"

    Protected Overrides Sub Init()
        Init("Preview", QDgConstants.IconId.Preview, "543", "Execute...")
    End Sub

    Protected Overloads Overrides Sub init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        ' Not undoable, not changing, and independent of the selection. The tooltip is the command
        ' text.
        pIsUndoable = False
        pIsChanging = False
        pIsContextDependent = False
        pToolTip = pText
    End Sub

#Region "Constructors"
    Public Sub New(ByVal iApplicationData As QDbApplicationData) 'Constructor for application-level-Command
        MyBase.New(iApplicationData)
    End Sub
    Public Sub New(ByVal iCommand As QDbCommandBase) 'Constructor for workspace-level-Command
        MyBase.New(iCommand)
    End Sub
#End Region 'Constructors - region

    ''' <summary>
    ''' When the query is unchanged, lResult keeps its default value and the URL is called directly.
    ''' With changes, Yes saves and then calls the URL, Cancel stops, and No calls the URL for the
    ''' server version of an existing query. For a new query No calls nothing, because it is still
    ''' new.
    ''' </summary>
    Protected Overrides Function ExecuteCommand() As Boolean
        Dim lSaveRetval As Boolean = True
        Dim lResult As DialogResult
        If CurrentQuery.Changed Then
            Dim lMessage As String = QDgGlobal.TextPool("ZUW", "This command accesses the server version of the query. You should save the query first.") & vbCrLf
            Dim lButtons As MessageBoxButtons
            If CurrentQuery.IsNew Then
                lMessage = lMessage & QDgGlobal.TextPool("ZUX", "If you don't save, this command can't continue.") & " " & _
                QDgGlobal.TextPool("ZUU", "Save query first?")
                ' A new query is offered only Yes or No, since skipping the save cannot lead to
                ' execution.
                lButtons = MessageBoxButtons.YesNo
            Else
                lMessage = lMessage & QDgGlobal.TextPool("ZUV", "If you don't save, your changes are not visible.")
                lButtons = MessageBoxButtons.YesNoCancel
            End If
            lResult = QDgGlobal.MessageBox( _
             lMessage, QDgGlobal.TextPool("558", "Execute Query"), _
                lButtons, _
                MessageBoxIcon.Question, _
              MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
            If lResult = DialogResult.Yes Then
                ' When the loaded version is greater than VersionMax, the save is skipped and
                ' treated as successful.
                If Not CurrentQuery Is Nothing AndAlso CurrentQuery.VersionLoaded > CurrentQuery.VersionMax Then
                    lSaveRetval = True
                Else
                    lSaveRetval = MyBase.ExecuteCommand()
                End If
            End If
        End If

        ' All three conditions must hold: the save succeeded or was not needed, the query exists
        ' on the server, and the user did not cancel.
        If lSaveRetval AndAlso Not CurrentQuery.IsNew AndAlso lResult <> DialogResult.Cancel Then
            CallUrl()
        End If
    End Function

    ''' <summary>
    ''' The resource page is read, its placeholder is replaced, and the scratch file name is chosen
    ''' once per process in static locals. The file is rewritten on every call before the browser
    ''' opens it.
    ''' </summary>
    Private Sub DisplayWaitPage()
        Static sWaitReader As StreamReader = Nothing
        Static sWaitHtml As String
        Static sFilename As String
        Dim lNoIeReuse As Boolean
        Dim lTryIeFirst As Boolean
        Dim lNoIeAutomation As Boolean
        If sWaitReader Is Nothing Then
            sWaitReader = QDgGlobal.GetFileFromResources("QDPreLogon.htm")
            sWaitHtml = sWaitReader.ReadToEnd
            sWaitHtml = sWaitHtml.Replace("%REPLACE%", QDgGlobal.TextPool("ZUT", "Please wait until query is displayed..."))
            ' The scratch name gets ".htm" appended to a name requested with ".html".
            sFilename = GetScratchFilename(".html") & ".htm"
        End If
        StringToFile(sFilename, sWaitHtml)
        lNoIeReuse = ApplicationData.CallUrlNoIeReuse
        lTryIeFirst = ApplicationData.CallUrlTryIeFirst
        lNoIeAutomation = ApplicationData.CallUrlNoIeAutomation
        QDbLateBinding.CallUrl(ResolveFilenameAsURL(sFilename), lNoIeAutomation, lNoIeReuse, lTryIeFirst)
    End Sub

    Private Sub CallUrl()
        ' Without a connection nothing is opened.
        If CommunicationFactory.Connected Then
            Dim lStartURL As String
            msUrlCounter += 1
            ' Query names with this prefix get a fixed portal URL with a map template instead of
            ' the standard start URL.
            If ApplicationData.QueryName.StartsWith("WPQ_MAP_DEMO") Then
                'Allow calling back MapExplorer from query designer with maps mode (for demo)
                lStartURL = String.Format("http://bi-portal.example:53000/irj/servlet/prt/portal/prtroot/pcd!3aportal_content!2fcom.sap.pct!2fplatform_add_ons!2fcom.sap.ip.bi!2fiViews!2fcom.sap.ip.bi.bex?TEMPLATE=WP_MAP_TEMPLATE&QUERY={0}&SYSTEM=BRACLNT000&BLOCK_COLUMNS_SIZE=0&BLOCK_ROWS_SIZE=0&VARIABLE_SCREEN=X&LANGUAGE=DE&DUMMY={1}", ApplicationData.QueryName, msUrlCounter)
            Else
                ' The standard start URL asks for the variable screen and carries the counter.
                lStartURL = BExURLServices.ConstructStartURL(BExObjectType.QUERY, ApplicationData.QueryName, "VARIABLE_SCREEN=X&DUMMY=" & msUrlCounter, 0, "", Nothing, Nothing)
            End If
            Try
                Dim lNoIeReuse As Boolean = ApplicationData.CallUrlNoIeReuse
                Dim lTryIeFirst As Boolean = ApplicationData.CallUrlTryIeFirst
                Dim lNoIeAutomation As Boolean = ApplicationData.CallUrlNoIeAutomation
                QDbLateBinding.CallUrl(lStartURL, lNoIeAutomation, lNoIeReuse, lTryIeFirst)
            Catch lCom As System.Runtime.InteropServices.COMException
                Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod & lCom.Message, "")
            End Try
        End If
    End Sub

    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        Dim lVisible As Boolean = False
        ' Hidden on NGAP_SYSTEM connections. It is enabled only when a query exists and is not
        ' initial.
        lVisible = Not (CommunicationFactory.SAPConnection.NGAP_SYSTEM)

        If CurrentQuery Is Nothing Then
            SetVisibility(lVisible, False, iForce)
        Else
            SetVisibility(lVisible, Not CurrentQuery.IsInitial, iForce)
        End If
    End Sub

#End Region 'Methods - region

End Class
