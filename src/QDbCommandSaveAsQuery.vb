' Save-as command for the current query. It records the focused area, checks the query and shows
' the check messages. If the check fails, the user decides whether to save anyway, and the
' inherited save-as logic does the saving. The command is enabled only in one specific B4Hana mode
' and only while any demo data is in design mode.
Imports com.sap.bi.et.Communication

Friend Class QDbCommandSaveAsQuery
    Inherits QDbCommandSaveAsElement

    Protected Overrides Sub Init()
        Init("SaveAsQuery", QDgConstants.IconId.SaveAs, "538", "Save As...")
        pToolTip = QDgGlobal.TextPool("114", "Save Query As...")
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
        pContextChangedForce = True
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

    Protected Overrides Function ExecuteCommand() As Boolean
        Dim lResult As Boolean = False
        If Not View Is Nothing AndAlso Not View.DisplayContext Is Nothing AndAlso Not ApplicationData Is Nothing Then
            ApplicationData.mLastFocusArea = View.DisplayContext.AreaType
        End If
        DeselectCurrentView()

        pCustomCommandContext = CalculateContext(CurrentQuery)

        lResult = CurrentQuery.Check
        QDbMessageManager.CheckQuery(CurrentQuery, ApplicationData.MainWindow, False, True)
        If Not lResult Then
            If QDgGlobal.MessageBox(QDgGlobal.TextPool("594", "&1 '&2' is not correct.", CurrentQuery.Description(QDeDescriptionType.ObjectName), CurrentQuery.Name.Value) & QDgGlobal.TextPool("595", "Do you want to save nevertheless?"), "Save", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then
                lResult = MyBase.ExecuteCommand()
            Else
                ' Declining the prompt still returns True, so the cancelled save-as is reported as
                ' a completed command.
                lResult = True
            End If
        Else
            lResult = MyBase.ExecuteCommand
        End If
        Return lResult
    End Function

    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        Dim lEnabled As Boolean
        If CurrentQuery Is Nothing Then
            SetVisibility(True, False, iForce)
        Else
            lEnabled = Not CurrentQuery.IsInitial
            ' The mode must equal cEditDemodata, and the query must have no demo data or demo data
            ' in design mode.
            If lEnabled Then lEnabled = (QDgCapabilities.B4HanaMode = BExSAPConnection.B4HanaModeValues.cEditDemodata)
            If lEnabled Then lEnabled = CurrentQuery.DemoData Is Nothing OrElse CurrentQuery.DemoData.DesignMode
            SetVisibility(True, lEnabled, iForce)
        End If
    End Sub

    Public Overrides Sub UpdateVisibleState(ByVal iCommandContext As QDbCommandContext)
        ' The context argument is ignored, and the result depends only on the current query.
        UpdateVisibleState(False)
    End Sub

End Class
