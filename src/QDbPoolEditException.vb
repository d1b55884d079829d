' Pools exception editor forms for reuse. Each new form is built between BeginInit and EndInit
' around two detail controls, one for exception values and one for cell restrictions. Both are
' created as controls before being handed to Initialize with the application data.
Option Strict Off
Option Explicit On 
Imports System.Windows.Forms

Friend Class QDbPoolEditException
    Inherits QDbPoolBase
    Private mApplicationData As QDbApplicationData

    Protected Overrides Function Create() As Object
        Dim lEditException As QDfEditException = New QDfEditException
        lEditException.BeginInit()
        Dim lEditions As System.Windows.Forms.UserControl = _
            CType(CreateDetail, System.Windows.Forms.UserControl)
        lEditions.CreateControl()
        Dim lEditions2 As System.Windows.Forms.UserControl = _
            CType(CreateDetail2, System.Windows.Forms.UserControl)
        lEditions2.CreateControl()
        ' Argument order matters: the value detail comes first and the cell-restriction detail
        ' second.
        lEditException.Initialize(lEditions, lEditions2, mApplicationData)
        lEditException.EndInit()
        Return lEditException
    End Function

    Protected Overridable Function CreateDetail() As IQDControl
        Return New QDuExceptionValue
    End Function

    ''' <summary>
    ''' Like CreateDetail, this is overridable and must return a UserControl for the cast in Create
    ''' to succeed.
    ''' </summary>
    Protected Overridable Function CreateDetail2() As IQDControl
        Return New QDuExceptionCellRestriction()
    End Function

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        mApplicationData = iApplicationData
    End Sub

    Public Overloads Sub Add(ByVal iItem As QDfEditException)
        MyBase.Add(iItem)
    End Sub

    Public Overloads Function [Get]() As QDfEditException
        Return CType(MyBase.[Get](), QDfEditException)
    End Function

End Class
