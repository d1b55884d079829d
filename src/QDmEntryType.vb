Imports com.sap.ip.bi.base.framework
Imports com.sap.ip.bi.offlinecube.groupset

''' <summary>
''' Entry requirement choices.
''' </summary>
Friend Class QDmEntryType
    Inherits QDmMetaBase

    ''' <summary>
    ''' Used both as the lookup key in QDgGlobal.InfoObjects and as the name passed to the base
    ''' constructor, so lookup and creation agree.
    ''' </summary>
    Private Const cInfoObjectName As String = "1ENTRY_TYPE"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmEntryType

        ' Reuses any object already held under this name; a new instance is built only when the
        ' lookup yields Nothing.
        Dim lOfflineCube As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lOfflineCube Is Nothing Then
            lOfflineCube = New QDmEntryType
        End If

        ' If the object held under this name is not a QDmEntryType, the CType below throws
        ' InvalidCastException.
        QDbInfoObject.CreateTypeCheck(lOfflineCube, GetType(QDmEntryType))

        Return CType(lOfflineCube, QDmEntryType)

    End Function

    ''' <summary>
    ''' Keys rise with strictness. "0" is optional, "1" is mandatory, and "2" is mandatory with
    ''' the initial value rejected as well.
    ''' </summary>
    Public Overrides Function LoadValues() As Boolean

        ' The fixed keys are added only when the base LoadValues returns False; each label is
        ' fetched from QDgGlobal.TextPool by text key, with an English text also given.
        If Not MyBase.LoadValues() Then
            CreateValue("0", QDgGlobal.TextPool("ZYN", "Optional"))
            CreateValue("1", QDgGlobal.TextPool("ZYM", "Mandatory"))
            CreateValue("2", QDgGlobal.TextPool("ZYL", "Mandatory, Initial Value not Allowed"))
            ' Set only on this fallback path, so the function returns True once the three fixed
            ' entries exist.
            Values.Loaded = True
        End If

        Return Values.Loaded
    End Function

End Class
