Partial Class QDuPropPageFilterSpace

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
        oSortInfo.Text = QDgGlobal.TextPool("ZTU", "Activate this check box to get sorted display of filter characteristics " & _
                                                   "in overview lists")
        oSortInfo2.Text = QDgGlobal.TextPool("ZTT", "Please note that the local filter now contains all characteristics " & _
                                                    "(inherited from reusable filter) to allow sorting")
        MyBase.InitTexts()
    End Sub

    Protected Overrides Sub InitUI()
        'currently no focus, no highlighting, probably keyboard too
        MyBase.InitUI()
    End Sub

    Protected Overrides Sub ToDialog()
        Dim oObject As QDbAreaFilterSpace

        Dim bReadOnly = False 'is there any none modifiable view?
        Dim oPropActive = New QDpPropertyMulti
        For Each oView As QDdPropPageContext.IQDView In CommandContext.Views
            oObject = oView.ModelObject
            ' One view that cannot be changed makes the whole page read-only; OrElse keeps
            ' True once it is set.
            bReadOnly = bReadOnly OrElse Not oObject.IsChangeGranted
            ' Each selected object's setting is collected so the check box can show one
            ' combined state for the selection.
            oPropActive.Add(oObject.SortedDisplay)
        Next

        BeginInit()
        'the information text is hidden if more of one thing selected
        'the sorted display is one of the more unimportant settings which the typicall user should not tuch too much
        If CommandContext.ViewsCount <= 1 Then
            ' Visibility follows the single selection; with several, the group and note
            ' are hidden.
            oGroupSort.Visible = True
            oSortInfo2.Visible = CBool(oPropActive.ValueResolved)
        Else
            oGroupSort.Visible = False
            oSortInfo2.Visible = False
        End If
        oActive.FromPropertyMulti(oPropActive)

        EndInit()
        [ReadOnly] = bReadOnly
        MyBase.ToDialog()
    End Sub

    Public Overrides Function CanDisplay(ByVal iModelObject As IQDDisplayable) As Boolean
        If MyBase.CanDisplay(iModelObject) Then
            ' Shown only for filter-space objects when QDgCapabilities.IsFilterWithSortInfo is
            ' set; if the base check fails, the function returns the default False.
            Return TypeOf iModelObject Is QDbAreaFilterSpace AndAlso QDgCapabilities.IsFilterWithSortInfo
        End If
    End Function


    Public Overrides ReadOnly Property TabControl() As System.Windows.Forms.TabControl
        Get
            Return oTabControl
        End Get
    End Property

End Class
