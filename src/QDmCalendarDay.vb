' Provides the calendar-day meta object under "0CALDAY". Create reuses the instance held in
' QDgGlobal.InfoObjects or constructs one, and the constructor ties it to the shared date meta
' object.
Imports com.sap.ip.bi.base.framework
Imports com.sap.ip.bi.offlinecube.groupset

Friend Class QDmCalendarDay
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "0CALDAY"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
        ' The inherited pBaseInfoObject is pointed at QDmMetaBase.MetaDate, and the object is
        ' marked non-technical.
        pBaseInfoObject = CType(QDmMetaBase.MetaDate, QDbInfoObject)
        pIsTechnical = False
    End Sub

    Public Shared Function Create() As QDmCalendarDay

        Dim lOfflineCube As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lOfflineCube Is Nothing Then
            lOfflineCube = New QDmCalendarDay
        End If

        QDbInfoObject.CreateTypeCheck(lOfflineCube, GetType(QDmCalendarDay))

        Return CType(lOfflineCube, QDmCalendarDay)

    End Function

End Class
