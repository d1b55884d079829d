' Opens the help documentation. ExecuteCommand asks BExURLServices for the documentation URL, then
' either opens it through QDbLateBinding.CallUrl or shows it in the main window's documentation
' view, depending on a user setting. A failed lookup or an empty URL ends in a single error
' message instead.
Option Strict On

Imports com.sap.bi.et.common.BExObjects
Imports com.sap.bi.et.Communication.BExURLServices
Imports com.sap.bi.et.Communication.App_Lib.BExException
Imports com.sap.bi.et.Communication.RSR_XLS_RFC
Imports com.sap.bi.et.Communication.RFC_TRANS_HEADER
Imports com.sap.bi.et.Communication.RSR_SYSTEM_INFO_ALTERNATIVE_CALL
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.common.utils.UtilsLib.BExString

Friend Class QDbCommandHelp
    Inherits QDbCommandBase

    ' ----------------------------------------------------------------------------
    ' ----------------------------------------------------------------------------

    Protected Overrides Sub Init()
        Me.Init("Help", QDgConstants.IconId.Help, "019", "Help...")
    End Sub


    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)

        Me.pIsUndoable = False
        Me.pIsChanging = False
    End Sub


    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub


    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub
#Region "filePragma"
#End Region

    ' ----------------------------------------------------------------------------
    ' ----------------------------------------------------------------------------

    Protected Overrides Function ExecuteCommand() As Boolean
        'Catch all exceptions so it won't crash. SAP note 1417502 'Help View' crashes Query Designer
        ' also introduce fix for SAP note 1663301 Must check if the default document URL is empty
        Dim lDocuUrl As String
        ' Every exception from the lookup is caught and turned into an empty URL, so a failed
        ' lookup and an empty result reach the same error message below.
        Try
            ' The lookup is given topic value 0, an empty query ID and no message.
            Dim lTopic As BExTopic = CType(0, BExTopic)
            Dim lQueryID As String = ""
            Dim lMessage As BICS_PROV_T_MESSAGE = Nothing

            lDocuUrl = BExURLServices.GetDocuUrl(lTopic, lQueryID, lMessage)

        Catch lException As Exception
            lDocuUrl = ""

        End Try

        If lDocuUrl = "" Then
            QDbMessageManager.Message(QDeAreaType.Nil, QDeMessageType.Error, 999, "R9E", "", "", "", "", False)
        Else
            ' A LaunchHelp value of 1 passes the URL to CallUrl along with the application's
            ' browser call options. Any other value stores the URL as the main window's
            ' DocumentUrl and opens the ViewDocumentation view.
            If QDgUserSettings.LaunchHelp = 1 Then
                QDbLateBinding.CallUrl(lDocuUrl, Me.ApplicationData.CallUrlNoIeAutomation, Me.ApplicationData.CallUrlNoIeReuse, Me.ApplicationData.CallUrlTryIeFirst)
            Else
                Me.MainWindow.DocumentUrl = lDocuUrl
                Me.CurrentCommandManager.DoViewCommand("ViewDocumentation", QDeViewOpenMode.Open)
            End If
        End If
        ' Returns True even when only the error message was shown.
        Return True
    End Function

#Region "filePragma"
#End Region

    ' ----------------------------------------------------------------------------
    ' ----------------------------------------------------------------------------

    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        ' Always visible and enabled, whatever the context.
        Me.SetVisibility(True, True, iForce)
    End Sub
End Class
