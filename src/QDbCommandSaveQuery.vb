' Save command for the current query. It checks the query, shows the check messages and asks
' before saving a query that fails the check. The inherited element logic does the save, and
' afterwards the current query becomes the new context model. The status-bar description announces
' the save. The command is enabled only for a non-empty query the user may change, outside the
' non-B4Hana mode.
Imports com.sap.bi.et.Communication

Friend Class QDbCommandSaveQuery
    Inherits QDbCommandSaveElement

    Protected Overrides Sub Init()
        Init("SaveQuery", QDgConstants.IconId.Save, "031", "Save")
    End Sub

    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        pToolTip = QDgGlobal.TextPool("117", "Save Query")
        ' No selection is needed because the command always works on the current query.
        pMultiselectType = QDeMultiselect.NoSelectNeeded
        IsContextDependent = False
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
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
                ' The user declined, so True is returned without saving.
                lResult = True
            End If
        Else
            lResult = MyBase.ExecuteCommand
        End If
        ' This runs on every path, a declined save included, so the new context always follows the
        ' current query.
        pNewContextModel = CurrentQuery
        Return lResult
    End Function
    Default Public Overrides ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
        Get
            Select Case iDescriptionType
                Case QDeDescriptionType.StatusBar
                    ' Only the status-bar text is customised: &1 receives the object name and &2
                    ' the query text.
                    Return QDgGlobal.TextPool("ZUQ", "&1 '&2' is beeing saved", CurrentQuery.Description(QDeDescriptionType.ObjectName), CurrentQuery.Description(QDeDescriptionType.Text))
                Case Else
                    Return MyBase.Description(iDescriptionType)
            End Select
        End Get
    End Property

    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        Dim lEnabled As Boolean = False

        If CurrentQuery Is Nothing Then
            SetVisibility(True, False, iForce)
        Else
            lEnabled = Not CurrentQuery.IsEmptyQuery AndAlso CurrentQuery.IsChangeGranted
            If lEnabled Then
                ' Unlike save-as, every mode except cNonb4HanaEnabled allows saving.
                lEnabled = QDgCapabilities.B4HanaMode <> BExSAPConnection.B4HanaModeValues.cNonb4HanaEnabled
            End If
            SetVisibility(True, lEnabled, iForce)
        End If
    End Sub

    Public Overrides Sub UpdateVisibleState(ByVal iCommandContext As QDbCommandContext)
        UpdateVisibleState(False)
    End Sub

End Class
