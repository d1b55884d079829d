''' <summary>
''' Opens server-side documentation for an element. ExecuteCommand asks GetName for a name, and
''' ShowDocument fetches the documentation URL for that name from the server. A non-empty URL is
''' placed on the main window before the documentation view is opened. The base command takes the
''' name from the selected views, while the query variant overrides only GetName to use the current
''' query and is not context dependent. Both do nothing unless document integration is available,
''' and an empty URL produces an error message instead of a view.
''' </summary>
Class QDbCommandDocumentQuery
    Inherits QDbCommandDocument

    '-------------------------------------------------------------------------------
    'Command name and selection data.
    Protected Overloads Overrides Sub Init()
        Init("DocumentQuery", QDgConstants.IconId.Documents, "012", "Documents")
    End Sub

    Protected Overloads Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)

        pIsUndoable = False
        pIsContextDependent = False

    End Sub

    '-------------------------------------------------------------------------------
    'Constructor.
    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    '-------------------------------------------------------------------------------
    'Copy constructor.
    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

    '-------------------------------------------------------------------------------
    Protected Overrides Function GetName() As String
        Dim lName As String = ""

        If CurrentQuery IsNot Nothing Then
            ' With no open query the name stays empty, which ExecuteCommand treats as nothing to
            ' show.
            lName = CurrentQuery.Name.Value
        End If

        Return lName
    End Function

    ''' <exclude/>	
    Public Overloads Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        Dim lVisible As Boolean
        Dim lEnabled As Boolean = False

        ' The command is visible only with document integration and a connection that does not
        ' report NGAP_SYSTEM.
        lVisible = QDgCapabilities.IsDocumentIntegration
        If lVisible Then
            lVisible = Not Communication.CommunicationFactory.SAPConnection.NGAP_SYSTEM
        End If
        If CurrentQuery Is Nothing Then
            SetVisibility(lVisible, False, iForce)
        Else
            ' The command is enabled only for a query that is neither empty nor new. With no query
            ' it is shown disabled.
            lEnabled = Not CurrentQuery.IsEmptyQuery AndAlso Not CurrentQuery.IsNew
            SetVisibility(lVisible, lEnabled, iForce)
        End If

    End Sub

End Class

Class QDbCommandDocument
    Inherits QDbCommandBase

    '-------------------------------------------------------------------------------
    'Command name and selection data.
    Protected Overloads Overrides Sub Init()
        Init("Document", QDgConstants.IconId.Documents, "012", "Documents")
    End Sub

    Protected Overloads Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)

        pIsUndoable = False
        pIsContextDependent = True

    End Sub

    '-------------------------------------------------------------------------------
    'Constructor.
    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)

    End Sub

    '-------------------------------------------------------------------------------
    'Copy constructor.
    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)

    End Sub

    '-------------------------------------------------------------------------------
    'Command execution function.
    Protected Overloads Overrides Function ExecuteCommand() As Boolean
        Dim lFound As Boolean
        Dim lName As String = ""

        ' lFound stays False when integration is off or no name is found, so the command reports
        ' failure without contacting the server.
        If QDgCapabilities.IsDocumentIntegration Then
            lName = GetName()
            If lName <> "" Then
                lFound = ShowDocument(lName)
            End If
        End If
        Return lFound

    End Function
    ''' <summary>
    ''' This is overridable so subclasses choose the element. The base version scans every selected
    ''' view, and the last reusable QDbElement wins. Example: views A (reusable), B (not reusable)
    ''' and C (reusable) give C's name; with no reusable element the result is empty.
    ''' </summary>
    Protected Overridable Function GetName() As String
        Dim lView As IQDView
        Dim lDBElement As QDbElement = Nothing
        Dim lName As String = ""

        If ViewsCount > 0 Then
            For Each lView In Views
                If TypeOf lView.ModelObject Is QDbElement Then
                    lDBElement = CType(lView.ModelObject, QDbElement)
                    If lDBElement.Reusable Then
                        lName = lDBElement.Name.Value
                    End If
                End If
            Next
        End If
        Return lName
    End Function
    Private Function ShowDocument(ByVal iName As String) As Boolean
        Dim lType As String
        Dim lURL As String = ""
        Dim result As Communication.BExRfcException = Nothing

        lType = "ELEM"
        ' A BExRfcException from the call is caught into result and not rethrown, so a failed
        ' lookup that leaves lURL empty ends in the error message below.
        Try
            Communication.CommunicationFactory.RZX0.rszxDocuUrlGet(lType, iName, lURL)
        Catch result
        End Try

        If lURL = "" Then
            QDbMessageManager.Message(QDeAreaType.Nil, QDeMessageType.[Error], 999, "R9E", "", "", "", "", False)
            Return False
        Else
            ' The URL is stored on the main window before the view command runs, so it is in place
            ' when the documentation view is opened.
            MainWindow.DocumentUrl = lURL
            CurrentCommandManager.DoViewCommand("ViewDocumentation", QDeViewOpenMode.Open)
            Return True
        End If

    End Function

End Class
