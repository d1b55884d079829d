Partial Class QDuPropPageFilterState

#Region "New despite of overriding"

#End Region

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Protected Overrides Sub InitTexts()
        oGroupSort.Text = QDgGlobal.TextPool("ZTW", "Sorted display")
        oActive.Text = QDgGlobal.TextPool("255", "Active")
        oSortInfo.Text = QDgGlobal.TextPool("ZTS", "Activate this check box to get sorted display of characteristics in navigation pane")
        oSortInfo2.Text = QDgGlobal.TextPool("ZTR", "Please note that the local filter now contains also all structures contained in query to allow sorting")
        MyBase.InitTexts()
    End Sub

    Protected Overrides Sub InitUI()
        'currently no focus, no highlighting, probably keyboard too
        MyBase.InitUI()
    End Sub

    Protected Overrides Sub ToDialog()
        Dim oObject As QDbAreaFilterState

        Dim bReadOnly = False 'is there any none modifiable view?
        Dim oPropActive = New QDpPropertyMulti
        For Each oView As QDdPropPageContext.IQDView In CommandContext.Views
            oObject = oView.ModelObject
            ' Any view without change permission makes the page read-only for every selected
            ' object.
            bReadOnly = bReadOnly OrElse Not oObject.IsChangeGranted
            oPropActive.Add(oObject.SortedDisplay)
        Next

        BeginInit()
        'the information text is hidden if more of one thing selected
        'the sorted display is one of the more unimportant settings which the typicall user should not tuch too much
        If CommandContext.ViewsCount <= 1 Then
            oGroupSort.Visible = True
            ' The local filter note shows only while sorted display is on for the single
            ' selected object.
            oSortInfo2.Visible = CBool(oPropActive.ValueResolved)

        Else
            oGroupSort.Visible = False
            oSortInfo2.Visible = False
        End If
        ' Fills the check box from the combined value of all selected objects.
        oActive.FromPropertyMulti(oPropActive)
        EndInit()
        [ReadOnly] = bReadOnly
        MyBase.ToDialog()
    End Sub

    Public Overrides Function CanDisplay(ByVal iModelObject As IQDDisplayable) As Boolean
        If MyBase.CanDisplay(iModelObject) Then
            ' Offered only for filter-state objects when QDgCapabilities.IsFilterWithSortInfo
            ' holds; otherwise the default False is returned.
            Return TypeOf iModelObject Is QDbAreaFilterState AndAlso QDgCapabilities.IsFilterWithSortInfo
        End If
    End Function


    Public Overrides ReadOnly Property TabControl() As System.Windows.Forms.TabControl
        Get
            Return oTabControl
        End Get
    End Property

End Class
