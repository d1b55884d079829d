' Pools condition editor forms for reuse. Each new form is built between BeginInit and EndInit
' around a condition detail control, which is created as a control before Initialize receives it
' along with the application data.
Option Strict Off
Option Explicit On 
Imports System.Windows.Forms

Friend Class QDbPoolEditCondition
    Inherits QDbPoolBase
    Private mApplicationData As QDbApplicationData

    Protected Overrides Function Create() As Object
        Dim lEditCondition As QDfEditCondition = New QDfEditCondition
        lEditCondition.BeginInit()
        Dim lEditions As System.Windows.Forms.UserControl = _
            CType(CreateDetail, System.Windows.Forms.UserControl)
        lEditions.CreateControl()
        lEditCondition.Initialize(lEditions, mApplicationData)
        lEditCondition.EndInit()
        Return lEditCondition
    End Function

    ''' <summary>
    ''' Overridable so a subclass can supply a different detail; the result must be a UserControl,
    ''' or the CType in Create fails.
    ''' </summary>
    Protected Overridable Function CreateDetail() As IQDControl
        Return New QDuCondition
    End Function

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        mApplicationData = iApplicationData
    End Sub

    Public Overloads Sub Add(ByVal iItem As QDfEditCondition)
        MyBase.Add(iItem)
    End Sub

    Public Overloads Function [Get]() As QDfEditCondition
        Return CType(MyBase.[Get](), QDfEditCondition)
    End Function

End Class
