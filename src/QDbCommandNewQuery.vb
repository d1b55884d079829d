' Starts a new query. ExecuteCommand lets the user choose an InfoProvider in the open dialog
' inherited from QDbCommandOpen, then runs a server authorization check on it with the query
' element type. When QDbMessageManager.GetServerError returns True, it loads the provider and
' resets the window's areas and assistant to a starting layout. Description supplies a status bar
' text, and the command is enabled only in one B4HanaMode value.
Option Strict On
Option Explicit On

Imports com.sap.bi.et.common.BExObjects
Imports com.sap.bi.et.Communication

Friend Class QDbCommandNewQuery
    Inherits QDbCommandOpen

#Region "Variables"
#End Region

    ' ----------------------------------------------------------------------------
    ' methods
    ' ----------------------------------------------------------------------------

    Protected Overrides Sub Init()
        'use 535 'New Query' instead of "New Query..."
        Me.Init("NewQuery", QDgConstants.IconId.NewQuery, "535", "New Query...")
        ' The menu text comes from key 535 and the tooltip from key 104, each with its own default
        ' text.
        Me.pToolTip = QDgGlobal.TextPool("104", "New Query...")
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
        Dim lApplicationData As QDbApplicationData = Me.ApplicationData
        Dim lTitle As String = QDgGlobal.TextPool("128", "New query: Choose an InfoProvider first")
        ' Starts from the application's current provider name. The same variable goes to
        ' OpenDialog and is then used for the check and the load.
        Dim lInfoProviderName As String = lApplicationData.InfoProviderName
        Dim lResult As Boolean

        lResult = Me.OpenDialog(lTitle, "", lInfoProviderName, CType(9, BExObjectType))

        Dim lMessageState As Integer
        If lResult Then
            Dim lServerError As BExRfcException = Nothing
            Try
                ' A BExRfcException sets message state 20000 and is kept, so GetServerError sees
                ' both the state and the exception.
                CommunicationFactory.RZX0.rszxComponentAuthtyCheck(lInfoProviderName, "", "", "", QDgEnum.ToAbap(QDeElementType.Query), "01", lMessageState)
            Catch lServerError
                lMessageState = 20000
            End Try

            ' Everything below runs only when GetServerError returns True for this state and
            ' exception.
            If QDbMessageManager.GetServerError(lMessageState, lServerError, 1, "") Then
                lApplicationData.SyncLoadInfoProvider(lInfoProviderName)

                ' -- I have an impression, this object is write protected and corrupt the
                ' -- Saved Flag, don't know the real reason but suppose it's only at
                ' -- NewQuery
                lApplicationData.Query.RequestAccessLevel(QDeAccess.Delete)
                ' The assistant is put back on its start page for the new query.
                Me.MainWindow.oAssistant.CurrentPageIndex = QDeAssistantPage.Start

                'we introduced SAP note 1703539, so we need those areas for those new Cell Normal popup to work
                CurrentCommandManager.DoViewCommand(QDeAreaType.Flat, QDeViewOpenMode.Close)
                CurrentCommandManager.DoViewCommand(QDeAreaType.CellNormal, QDeViewOpenMode.Close)
                CurrentCommandManager.DoViewCommand(QDeAreaType.Condition, QDeViewOpenMode.Close)
                CurrentCommandManager.DoViewCommand(QDeAreaType.Exception, QDeViewOpenMode.Close)

                ' After the four other areas are closed, the sheet, filter and InfoProvider areas
                ' are opened, in that order.
                CurrentCommandManager.DoViewCommand(QDeAreaType.Sheet, QDeViewOpenMode.Open)
                CurrentCommandManager.DoViewCommand(QDeAreaType.Filter, QDeViewOpenMode.Open)
                CurrentCommandManager.DoViewCommand(QDeAreaType.InfoProvider, QDeViewOpenMode.Open)
                'For availability of interactive display options for query after loading a query having grid format,
                'needed to reset counters for new query
                QDbPriority.ResetCounters()
            End If
        End If

        ' The result reflects the dialog only. After the dialog returns True, the command returns
        ' True even when GetServerError returned False.
        Return lResult
    End Function

    ' ----------------------------------------------------------------------------
    ' returns a description
    ' ----------------------------------------------------------------------------

    Default Public Overrides ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
        Get
            Select Case iDescriptionType
                ' Only the status bar text differs; every other description comes from
                ' QDbCommandOpen.
                Case QDeDescriptionType.StatusBar
                    Return QDgGlobal.TextPool("232", "Opening InfoProvider...")
                Case Else
                    Return MyBase.Description(iDescriptionType)
            End Select
        End Get
    End Property
#Region "filePragma"
#End Region

    ' ----------------------------------------------------------------------------
    ' ----------------------------------------------------------------------------

    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        ' Always visible, and enabled only when B4HanaMode equals enumeration value 2.
        Dim lIs4HANA As Boolean = QDgCapabilities.B4HanaMode() = CType(2, BExSAPConnection.B4HanaModeValues)
        Me.SetVisibility(True, lIs4HANA, iForce)
    End Sub
End Class
