Option Strict Off
Option Explicit On
Partial Class QDfMain
#Region "Vom Windows Form Designer generierter Code "
    Inherits QDfForm

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        OnNew()
    End Sub

	'Erforderlich für den Windows Form-Designer
	Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
            OnDispose()
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub

	Private components As System.ComponentModel.IContainer

	Friend WithEvents StatusBarAdv1 As Syncfusion.Windows.Forms.Tools.StatusBarAdv
	Friend WithEvents StatusBarAdvPanel1 As Syncfusion.Windows.Forms.Tools.StatusBarAdvPanel
	Friend WithEvents StatusBarAdvPanel2 As Syncfusion.Windows.Forms.Tools.StatusBarAdvPanel
	Friend WithEvents barSaveAs As com.sap.bi.et.QueryDesigner.QDiBarItem
	Friend WithEvents barWhereUsedQuery As com.sap.bi.et.QueryDesigner.QDiBarItem
	Friend WithEvents barDocument As com.sap.bi.et.QueryDesigner.QDiBarItem
	Friend WithEvents barDocumentQuery As com.sap.bi.et.QueryDesigner.QDiBarItem
	Friend WithEvents oParentBarContextDocument As com.sap.bi.et.QueryDesigner.QDiParentBarItem
	Friend WithEvents barQueryDelete As com.sap.bi.et.QueryDesigner.QDiBarItem
	Friend WithEvents barCut As com.sap.bi.et.QueryDesigner.QDiBarItem
	Friend WithEvents barCopy As com.sap.bi.et.QueryDesigner.QDiBarItem
    Friend WithEvents barPaste As com.sap.bi.et.QueryDesigner.QDiBarItem
    Friend WithEvents barToggleTechName As com.sap.bi.et.QueryDesigner.QDiParentBarItem
    Friend WithEvents barNew As com.sap.bi.et.QueryDesigner.QDiBarItem
    Friend WithEvents barOpen As com.sap.bi.et.QueryDesigner.QDiBarItem
    Friend WithEvents barSave As com.sap.bi.et.QueryDesigner.QDiBarItem
    Friend WithEvents barExit As com.sap.bi.et.QueryDesigner.QDiBarItem
    Friend WithEvents barAbout As com.sap.bi.et.QueryDesigner.QDiBarItem
    Friend WithEvents barAbort As com.sap.bi.et.QueryDesigner.QDiBarItem
    Friend WithEvents barViewProperties As com.sap.bi.et.QueryDesigner.QDiBarItem
    Friend WithEvents barDelete As com.sap.bi.et.QueryDesigner.QDiBarItem
    Friend WithEvents barRemove As com.sap.bi.et.QueryDesigner.QDiBarItem
	Friend WithEvents barCheck As com.sap.bi.et.QueryDesigner.QDiBarItem
    Friend WithEvents lstSearch As System.Windows.Forms.ListBox
    Friend WithEvents barSearch As QDiBarItem
    Friend WithEvents barSearchNext As QDiBarItem
    Public WithEvents barHelp As QDiBarItem
    Friend WithEvents barWeb As QDiBarItem
    Friend WithEvents barPrint As QDiBarItem
    Friend WithEvents barExpand As QDiBarItem
    Friend WithEvents barCollapse As QDiBarItem
    Friend WithEvents barExpandAll As QDiBarItem
    Friend WithEvents barCollapseAll As QDiBarItem
    Friend WithEvents oRecentQueries As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
    Friend WithEvents lbarQueriesList As Syncfusion.Windows.Forms.Tools.XPMenus.ListBarItem
    Friend WithEvents barUndo As com.sap.bi.et.QueryDesigner.QDiParentBarItem
    Friend WithEvents barRedo As com.sap.bi.et.QueryDesigner.QDiParentBarItem
    Friend WithEvents tbarMain As Syncfusion.Windows.Forms.Tools.XPMenus.Bar
    Friend WithEvents tbarView As Syncfusion.Windows.Forms.Tools.XPMenus.Bar
    Friend WithEvents tbarEdit As Syncfusion.Windows.Forms.Tools.XPMenus.Bar
    Friend WithEvents barUndoList As Syncfusion.Windows.Forms.Tools.XPMenus.ListBarItem
    Friend WithEvents barRedoList As Syncfusion.Windows.Forms.Tools.XPMenus.ListBarItem
    Friend WithEvents oAssistant As com.sap.bi.et.QueryDesigner.QDuAssistant
    Friend WithEvents oTaskBar As com.sap.bi.et.QueryDesigner.QDuTaskBar
    Friend WithEvents oDockingManager As Syncfusion.Windows.Forms.Tools.DockingManager
    Friend WithEvents oMenuManager As Syncfusion.Windows.Forms.Tools.XPMenus.MainFrameBarManager
    Friend WithEvents oPopupMenusManager As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenusManager
    Friend WithEvents oParentBarQuery As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
    Friend WithEvents oParentBarEdit As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
    Friend WithEvents oParentBarView As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
    Friend WithEvents oParentBarTools As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
    Friend WithEvents oParentBarHelp As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
    Friend WithEvents barQueryProperties As com.sap.bi.et.QueryDesigner.QDiBarItem
    Friend WithEvents barOptions As com.sap.bi.et.QueryDesigner.QDiBarItem
    Friend WithEvents barViewToolbarList As Syncfusion.Windows.Forms.Tools.XPMenus.ToolbarListBarItem
    Friend WithEvents barViewAssistant As com.sap.bi.et.QueryDesigner.QDiBarItem
    Friend WithEvents barViewTaskBar As com.sap.bi.et.QueryDesigner.QDiBarItem
    Friend WithEvents barViewInfoProvider As com.sap.bi.et.QueryDesigner.QDiBarItem
    Friend WithEvents barViewFilter As com.sap.bi.et.QueryDesigner.QDiBarItem
    Friend WithEvents barViewQueryView As com.sap.bi.et.QueryDesigner.QDiBarItem
    Friend WithEvents barViewFlat As com.sap.bi.et.QueryDesigner.QDiBarItem
    Friend WithEvents barViewCells As com.sap.bi.et.QueryDesigner.QDiBarItem
    Friend WithEvents barViewExceptions As com.sap.bi.et.QueryDesigner.QDiBarItem
#End Region

    Private mViewControlList As New System.Collections.ArrayList()
    Private mIsOnNew As Boolean = False
    Private mIsInLoad As Boolean = False
    Private Property mViewCommandUpdateTimer As System.Windows.Forms.Timer = New System.Windows.Forms.Timer()
End Class
