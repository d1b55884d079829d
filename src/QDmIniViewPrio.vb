' Supplies the fixed value list for the refresh behaviour under the registry name "1INIVIEW_PRIO".
' Create reuses the registered instance or builds one.
Option Strict On
Option Explicit On

Friend Class QDmIniViewPrio
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1INIVIEW_PRIO"
    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmIniViewPrio
        Dim lDbInfoObject As QDbInfoObject
        lDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lDbInfoObject Is Nothing Then
            lDbInfoObject = New QDmIniViewPrio()
        End If
        QDbInfoObject.CreateTypeCheck(lDbInfoObject, GetType(QDmIniViewPrio))
        Return CType(lDbInfoObject, QDmIniViewPrio)
    End Function

    Public Overrides Function LoadValues() As Boolean
        ' This fallback runs when the base load fails: "1" means refresh dynamically and "2"
        ' refresh as designed, with texts from the text pool. Setting Loaded afterwards stops a
        ' rebuild.
        If Not MyBase.LoadValues Then
            CreateValue("1", QDgGlobal.TextPool("ZUG", "Refresh dynamically"))
            CreateValue("2", QDgGlobal.TextPool("ZUF", "Refresh as designed"))
            Values.Loaded = True
        End If

        Return Values.Loaded
    End Function
End Class
