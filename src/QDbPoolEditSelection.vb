' Pools element editor forms, building each around a detail control that defaults to a double tree
' and that subclasses such as the formula pool may replace.
Option Strict Off
Option Explicit On 
Imports System.Windows.Forms

Friend Class QDbPoolEditSelection
    Inherits QDbPoolBase
    Private mApplicationData As QDbApplicationData

    Protected Overrides Function Create() As Object
        Dim lEditSelection As QDfEditElement = New QDfEditElement
        lEditSelection.BeginInit()
        Dim lEditions As System.Windows.Forms.UserControl = _
            CType(CreateDetail, System.Windows.Forms.UserControl)
        lEditions.CreateControl()
        lEditSelection.Initialize(lEditions, mApplicationData)
        lEditSelection.EndInit()
        Return lEditSelection
    End Function

    ''' <summary>
    ''' Overridden by the formula pool; any override must return a UserControl for the cast in
    ''' Create.
    ''' </summary>
    Protected Overridable Function CreateDetail() As IQDControl
        Return New QDuDoubleTree
    End Function

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        mApplicationData = iApplicationData
    End Sub

    Public Overloads Sub Add(ByVal iItem As QDfEditElement)
        MyBase.Add(iItem)
    End Sub

    Public Overloads Function [Get]() As QDfEditElement
        Dim lEditSelection As QDfEditElement = _
            CType(MyBase.[Get](), QDfEditElement)
        ' Init runs on every Get, for new and reused forms alike, so a form taken from the queue
        ' starts with a freshly initialized command manager.
        lEditSelection.CommandManager().Init()
        Return lEditSelection
    End Function

End Class
