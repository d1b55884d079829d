''' <summary>
''' Stands for variables of any characteristic, when a variable is chosen as replacement source:
''' it has variables and no values.
''' </summary>
Friend Class QDmVariable
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1VARIABLE"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
        pValuesExist = False
        pVariablesExist = True
        pIsLocal = False
    End Sub

    Public Shared Function Create() As QDmVariable
        Dim lInfoObject As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lInfoObject Is Nothing Then
            lInfoObject = New QDmVariable
        End If
        QDbInfoObject.CreateTypeCheck(lInfoObject, GetType(QDmVariable))
        Return CType(lInfoObject, QDmVariable)
    End Function

End Class
