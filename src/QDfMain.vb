Imports com.sap.Configuration
Imports com.sap.bi.Connection
Imports com.sap.Event.Tracing
Imports com.sap.bi.et.QueryDesigner.Properties

Partial Friend Class QDfMain
Inherits QDfForm

#Region "Private Variables"

''' <summary>
''' Each field declared WithEvents acts as a property in Visual Basic. Assigning a new object
''' detaches the Handles-clause handlers from the previous object and attaches them to the new one.
''' Assigning Nothing leaves those handlers attached to nothing. A handler in any part of this
''' partial class can name these fields in a Handles clause.
''' </summary>
Friend WithEvents barViewConditions As QDiBarItem
Friend WithEvents barViewMessages As QDiBarItem
Friend WithEvents barViewWhereUsed As QDiBarItem
Friend WithEvents barViewDocumetation As QDiBarItem
Friend WithEvents barViewSearchResults As QDiBarItem
Friend WithEvents barWhereUsed As QDiBarItem
''' <summary>
''' The context menu is a Syncfusion PopupMenu. The ParentBarItem fields that follow are Syncfusion
''' items that group child items under a single parent entry.
''' </summary>
Friend WithEvents oContextMenu As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu
Friend WithEvents barNewStructure As QDiBarItem
Friend WithEvents barSelectAllChildren As QDiBarItem
Friend WithEvents barDeselectAllChildren As QDiBarItem
Friend WithEvents barSelectAllSiblings As QDiBarItem
Friend WithEvents barDeselectAllSiblings As QDiBarItem
Friend WithEvents oParentBarContextStructure As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
Friend WithEvents oParentBarContextVariable As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
Friend WithEvents barNewVariable As QDiBarItem
Friend WithEvents barEditVariable As QDiBarItem
''' <summary>
''' oParentBarContext is typed as QDiParentBarItem, while several neighbouring context parents use
''' Syncfusion's ParentBarItem directly. Members that exist only on QDiParentBarItem therefore need
''' a cast when reached through those Syncfusion-typed fields.
''' </summary>
Friend WithEvents oParentBarContext As QDiParentBarItem
Friend WithEvents oParentBarContextCommon As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
Friend WithEvents oParentBarContextContainer As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
Friend WithEvents oParentBarContextFilter As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
''' <summary>
''' The five barTechnicalName fields are separate items, so each raises its own events, and one
''' Handles clause can list several of them.
''' </summary>
Friend WithEvents barTechnicalNameKey As QDiBarItem
Friend WithEvents barTechnicalNameKeyText As QDiBarItem
Friend WithEvents barTechnicalNameText As QDiBarItem
Friend WithEvents barTechnicalNameTextKey As QDiBarItem
Friend WithEvents barTechnicalNameUID As QDiBarItem
Friend WithEvents barNewSelection As QDiBarItem
Friend WithEvents barNewFormula As QDiBarItem
Friend WithEvents barCreateInverseFormulas As QDiBarItem
Friend WithEvents barNewFormatter As QDiBarItem
Friend WithEvents oParentBarContextStructureMember As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
Friend WithEvents oParentBarContextRange As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
Friend WithEvents barRestrict As QDiBarItem
Friend WithEvents barConstantSelection As QDiBarItem
Friend WithEvents oParentBarContextError As QDiParentBarItem
Friend WithEvents oParentBarContextErrorHelp As QDiParentBarItem
''' <summary>
''' If one of these controls is re-created, its handlers follow it only when the new instance is
''' assigned to this field and not just to a local variable.
''' </summary>
Friend WithEvents oDocuments As QDuHTML
Friend WithEvents oProperties As QDuPropPages
Friend WithEvents oHostProperties As QDuHostControl
Friend WithEvents barDereference As QDiBarItem
'Views
Friend WithEvents oWhereUsed As QDuHeaderTree
''' <summary>
''' Dispatcher events reach Handles clauses in this class only while this field holds the
''' dispatcher. An instance that is never assigned here raises its events to no handler in this
''' class.
''' </summary>
Friend WithEvents oEventDispatcher As QDdEventDispatcher
''' <summary>
''' oMessageList and oWhereUsed share the QDuHeaderTree type, so one handler can name both fields in
''' its Handles clause.
''' </summary>
Friend WithEvents oMessageList As QDuHeaderTree
Friend WithEvents barMessageNavigate As QDiBarItem
Friend WithEvents barMessageExplain As QDiBarItem
Friend WithEvents oParentBarMessageCorrect As QDiParentBarItem
Friend WithEvents oParentBarContextRowsCols As QDiParentBarItem
''' <summary>
''' oCell and oCellExternal are separate QDiGrid fields, and a Handles clause bound to one does not
''' receive events raised by the other.
''' </summary>
Friend WithEvents oCell As QDiGrid
Friend WithEvents oCells As QDiPanel
Friend WithEvents oCellExternal As QDiGrid
Friend WithEvents barEditElement As QDiBarItem
Friend WithEvents oParentBarContextNewCell As QDiParentBarItem
Friend WithEvents barNewReference As QDiBarItem
Friend WithEvents barSelectAll As QDiBarItem
Friend WithEvents oParentBarContextNewCalculated As QDiParentBarItem
Friend WithEvents oParentBarContextNewRestricted As QDiParentBarItem
Friend WithEvents barNewCalculated As QDiBarItem
Friend WithEvents barNewRestricted As QDiBarItem
Friend WithEvents oParentBarContextEditElement As QDiParentBarItem
''' <summary>
''' tbarQuery, tbarExtras, tbarStandard, tBarEditElement and tBarExit are Syncfusion Bar objects
''' declared WithEvents. mExitToolbar further down is a CommandBar held in a plain private field
''' instead.
''' </summary>
Friend WithEvents tbarQuery As Syncfusion.Windows.Forms.Tools.XPMenus.Bar
Friend WithEvents tbarExtras As Syncfusion.Windows.Forms.Tools.XPMenus.Bar
Friend WithEvents tbarStandard As Syncfusion.Windows.Forms.Tools.XPMenus.Bar
Friend WithEvents oPropertySelector As QDuDropDownTree
Friend WithEvents oParentBarContextInsertIntoFormula As QDiParentBarItem
Friend WithEvents oParentBarContextDeleteFromFormula As QDiParentBarItem
Friend WithEvents barInsertToken As QDiBarItem
Friend WithEvents barDeleteToken As QDiBarItem
Friend WithEvents barChangeEditDisplay As QDiBarItem
Friend WithEvents barSaveElement As QDiBarItem
Friend WithEvents barSaveAsElement As QDiBarItem
Friend WithEvents barSaveAll As QDiBarItem
Friend WithEvents tBarEditElement As Syncfusion.Windows.Forms.Tools.XPMenus.Bar
Friend WithEvents barPasteAsChild As QDiBarItem
Friend WithEvents oParentBarPredefined As QDiParentBarItem
Friend WithEvents oParentBarPublish As QDiParentBarItem
''' <summary>
''' The three publish items are distinct fields, so a handler can name exactly the ones it serves.
''' </summary>
Friend WithEvents oBarPublishInBroadcaster As QDiBarItem
Friend WithEvents oBarPublishInPortal As QDiBarItem
Friend WithEvents oBarPublishInRole As QDiBarItem
Friend WithEvents barPredefinedOldQueryDesinger As QDiBarItem
Friend WithEvents barPredefinedDefault As QDiBarItem
Friend WithEvents oButtonRestoreDefault As QDiButtonCommand
Friend WithEvents oTextRestoreHint As QDiLabel
Friend WithEvents tBarExit As Syncfusion.Windows.Forms.Tools.XPMenus.Bar
Friend WithEvents oParentBarContextProperties As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
Friend WithEvents barNewCondition As QDiBarItem
Friend WithEvents oParentBarContextConditionArea As QDiParentBarItem
Friend WithEvents barNewException As QDiBarItem
Friend WithEvents oParentBarContextExceptionArea As QDiParentBarItem
Friend WithEvents oParentBarContextSave As QDiParentBarItem
''' <summary>
''' barRefresh and the output items after it follow the same WithEvents rule, so replace them only
''' by assigning the field itself.
''' </summary>
Friend WithEvents barRefresh As QDiBarItem
Friend WithEvents barTable2HTML As QDiBarItem
Friend WithEvents barIpOutput As QDiBarItem
Friend WithEvents barTable2HTML4Element As QDiBarItem

#End Region

''' <summary>
''' This field is not WithEvents, so a Handles clause cannot name it. Its events need AddHandler,
''' with a matching RemoveHandler before the viewer is replaced.
''' </summary>
Private mUndoRedoViewer As QDbUndoRedoViewer
''' <summary>
''' Boolean fields start as False when the form is constructed, and none of these declarations gives
''' a different starting value.
''' </summary>
Private mIsDisposing As Boolean

#Region "BEx Broadcaster-Events"

#End Region

#Region "MDI-Frame"

#End Region

#Region "ToolBars (binary)"
''' <summary>
''' This field is not WithEvents either, so its events can only be wired with AddHandler. A Handles
''' clause naming it does not compile.
''' </summary>
Private mExitToolbar As Syncfusion.Windows.Forms.Tools.CommandBar
''' <summary>
''' This flag is a private field of the form, so each QDfMain instance keeps its own value, and a
''' second form does not see the first form's setting.
''' </summary>
Private mToolbarsInitialized As Boolean


#End Region

End Class
