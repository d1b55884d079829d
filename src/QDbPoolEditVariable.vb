' Pools variable editor forms. Unlike the other edit pools, a new form needs no detail control and
' is initialized from the application data alone, between BeginInit and EndInit.
Option Strict Off
Option Explicit On 
Imports System.Windows.Forms

Friend Class QDbPoolEditVariable
    Inherits QDbPoolBase
    Private mApplicationData As QDbApplicationData

    Protected Overrides Function Create() As Object
        Dim lEditVariable As QDfEditVariable = New QDfEditVariable
        lEditVariable.BeginInit()
        lEditVariable.Initialize(mApplicationData)
        lEditVariable.EndInit()
        Return lEditVariable
    End Function

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        mApplicationData = iApplicationData
    End Sub

    Public Overloads Sub Add(ByVal iItem As QDfEditVariable)
        MyBase.Add(iItem)
    End Sub

    ''' <summary>
    ''' A queued form is returned as it was added, without being initialized again.
    ''' </summary>
    Public Overloads Function [Get]() As QDfEditVariable
        Return CType(MyBase.[Get](), QDfEditVariable)
    End Function

End Class
