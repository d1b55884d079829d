' Declares the new-formatter command on top of QDbCommandNewBase with its name and text, and keeps
' it hidden and disabled.
Option Strict On
Option Explicit On

Friend Class QDbCommandNewFormatter
    Inherits QDbCommandNewBase

    ' ----------------------------------------------------------------------------
    ' methods
    ' ----------------------------------------------------------------------------

    Protected Overrides Sub Init()
        Me.Init("NewFormatter", -1, "102", "New formatter...")
    End Sub

    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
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

    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        ' Visibility and enablement are both False whatever the context, so the command never
        ' shows.
        Me.SetVisibility(False, False, iForce)
    End Sub

End Class
