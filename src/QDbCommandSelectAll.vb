''' <summary>
''' Command to select all elements
''' </summary>
Friend Class QDbCommandSelectAll
    Inherits QDbCommandBase

    Protected Overrides Sub Init()
        Init("SelectAll", -1, "240", "Select all")
    End Sub


    ''' <summary>
    ''' Init for derived classes
    ''' </summary>
    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        pIsContextDependent = False       '# passing false is bugged - workaround
    End Sub


    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        ' iForce is ignored; the same fixed arguments are passed on every call.
        SetVisibility(False, False, True)
    End Sub
End Class
