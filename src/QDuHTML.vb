''' <summary>
''' The Documents pane of the main window. It shows an address or an HTML text as plain text.
''' </summary>
Friend Class QDuHTML
    Inherits System.Windows.Forms.UserControl

    Private oText As New System.Windows.Forms.TextBox

    Public Sub New()
        MyBase.New()
        oText.Multiline = True
        oText.ReadOnly = True
        oText.ScrollBars = System.Windows.Forms.ScrollBars.Both
        oText.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Controls.Add(oText)
    End Sub

    Private mUrl As String = ""
    ''' <summary>
    ''' Setting an address shows it and drops the HTML text.
    ''' </summary>
    Public Property Url() As String
        Get
            Return mUrl
        End Get
        Set(ByVal Value As String)
            mUrl = Value
            mDocumentHTML = ""
            oText.Text = Value
        End Set
    End Property

    Private mDocumentHTML As String = ""
    ''' <summary>
    ''' Setting a text shows it without its tags and drops the address.
    ''' </summary>
    Public Property DocumentHTML() As String
        Get
            Return mDocumentHTML
        End Get
        Set(ByVal Value As String)
            mDocumentHTML = Value
            mUrl = ""
            oText.Text = System.Text.RegularExpressions.Regex.Replace(Value & "", "<[^>]*>", " ").Trim()
        End Set
    End Property
End Class
