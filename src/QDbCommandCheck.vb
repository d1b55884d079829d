' Checks the current query and opens the message area with the results, then lets the message
' manager evaluate the query again after execution. It is neither undoable nor marked as changing
' the query. It is enabled only while a non-empty query is loaded.
Option Strict On
Option Explicit On 

Imports com.sap.bi.et.common.appl


Friend Class QDbCommandCheck : Inherits QDbCommandBase

    ' Regular object, cloneable

#Region " Constructors and Initialitazion "

    ' Protected methods

#Region " Initialization "

    ' Private methods

    ' Protected methods
    Protected Overrides Sub Init()
        ' Supplies this command's name, icon and text key to the base initialization.
        Init("Check", QDgConstants.IconId.Check, "537", "Check")
    End Sub

    Protected Overrides Sub Init(ByVal iName As String, _
                                 ByVal iIconId As Integer, _
                                 ByVal iTextKey As String, _
                                 ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)

        ' Runs after the base Init, replacing the default tooltip, which equals the text.
        pToolTip = QDgGlobal.TextPool("005", "Check Query")
        pIsUndoable = False
        pIsChanging = False
    End Sub

#End Region

#Region " Public methods "

#Region " Object Creation and Initialization "

    ' Public methods
    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

#End Region

#End Region

#End Region

#Region " Behaviour "

#Region " Public methods "

#Region " Command Execution "

#End Region

#End Region

#Region " Protected methods "

#Region " Command Execution "

    ' Protected methods
    Protected Overrides Function ExecuteCommand() As Boolean
        ' Always returns False, even when the check runs, so Execute reports False.
        Dim lQuery As QDbQuery = CurrentQuery

        If lQuery IsNot Nothing Then
            lQuery.Check()
            CurrentCommandManager.DoViewCommand(QDeAreaType.Message, QDeViewOpenMode.Open)
        End If

        Return False
    End Function

    ''' <summary>
    ''' Runs after every allowed execution, including when no query is loaded.
    ''' </summary>
    Protected Overrides Sub AfterCommandExecute()
        MyBase.AfterCommandExecute()

        QDbMessageManager.CheckQuery(CurrentQuery, ApplicationData.MainWindow, False, True)
    End Sub

#End Region

#Region " Command State "

    ''' <summary>
    ''' Always visible. Enabled only for a loaded, non-empty query; with no query it is disabled.
    ''' </summary>
    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        Dim lEnabled As Boolean = False

        If CurrentQuery Is Nothing Then
            SetVisibility(True, False, iForce)
        Else
            lEnabled = Not CurrentQuery.IsEmptyQuery()
            SetVisibility(True, lEnabled, iForce)
        End If
    End Sub

#End Region

#End Region

#End Region

End Class
