' Registers the meta InfoObject named "0BUCKET" with no values of its own, leaving value loading
' entirely to the base class.
Option Strict On
Option Explicit On

Friend Class QDmValueSet
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "0BUCKET"
    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    ''' <summary>
    ''' Reuses the registered instance when present, otherwise builds one. CreateTypeCheck then
    ''' validates the type of whichever object it got.
    ''' </summary>
    Public Shared Function Create() As QDmValueSet
        Dim lDbInfoObject As QDbInfoObject
        lDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lDbInfoObject Is Nothing Then
            lDbInfoObject = New QDmValueSet()
        End If
        QDbInfoObject.CreateTypeCheck(lDbInfoObject, GetType(QDmValueSet))
        Return CType(lDbInfoObject, QDmValueSet)
    End Function
End Class
