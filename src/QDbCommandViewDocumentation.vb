' View command for the documents pane, which is hidden entirely on an NGAP_SYSTEM connection.
Imports com.sap.bi.et.Communication

Friend Class QDbCommandViewDocumentation
    Inherits QDbCommandViewBase

    Protected Overrides Sub Init()
        Init("ViewDocumentation", QDgConstants.IconId.Documents, "012", "Documents", QDeAreaType.Documents)
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        Dim lCurrentVisibility = Not CommunicationFactory.SAPConnection.NGAP_SYSTEM
        If CurrentQuery Is Nothing Then
            SetVisibility(lCurrentVisibility, False, iForce)
        Else
            Dim lEnabled As Boolean = False

            ' The command is enabled only for a query that is neither empty nor new. Without a
            ' query it is disabled.
            lEnabled = Not CurrentQuery.IsEmptyQuery AndAlso Not CurrentQuery.IsNew
            SetVisibility(lCurrentVisibility, lEnabled, iForce)
        End If
    End Sub
End Class
