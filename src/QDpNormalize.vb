''' <summary>
''' Property for normalization
''' </summary>
Friend Class QDpNormalize
    Inherits QDpString

#Region "Const"
    Private Const mcPropertyName As String = "Normalize"
    ''' <summary>
    ''' Nil is "0" here, not the empty string.
    ''' </summary>
    Private Const mcNil As String = "0"
    Private Const mcNormalize As String = "1"
    Private Const mcNormalizeView As String = "2"
    Private Const mcNormalizeQuery As String = "3"

#End Region

#Region "constructor"
    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, mcPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub
#End Region


    ''' <summary>
    ''' The getter returns the base Value directly. The setter keeps only the four known codes "0"
    ''' to "3" and stores "0" for anything else. Example: setting "2" stores "2", while "", "4" or
    ''' "X" all store "0".
    ''' </summary>
    Public Overrides Property AbapValue As String
        Get
            Return MyBase.Value
        End Get
        Set(Value As String)
            Select Case Value
                Case mcNil
                    MyBase.Value = mcNil
                Case mcNormalize
                    MyBase.Value = mcNormalize
                Case mcNormalizeView
                    MyBase.Value = mcNormalizeView
                Case mcNormalizeQuery
                    MyBase.Value = mcNormalizeQuery
                Case Else
                    MyBase.Value = mcNil
            End Select
        End Set
    End Property


End Class
