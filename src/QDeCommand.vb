'''--------------------------------------------------------------------------
''' <summary>
'''   Declares the central query designer commands.
''' </summary>
'''--------------------------------------------------------------------------
Friend Class QDeCommand

  '''--------------------------------------------------------------------------
  ''' <member name="'Class members'">
  '''   Declares all identifiers for commands.
  ''' </member>
  '''--------------------------------------------------------------------------

  ' -------------------------------------------------------------------------------
  '   Command base name
  ' -------------------------------------------------------------------------------
  Public Const CommandBase As String = "CommandBase"

  ' -------------------------------------------------------------------------------
  '   Menu "File"
  ' -------------------------------------------------------------------------------

  Public Const [About] As String = "About"
  ''' <summary>
  ''' Every numbered constant in this class holds a string equal to its own name, so the value
  ''' changes only if someone edits the literal. Renaming a constant leaves its value as it was. The
  ''' square brackets let names that are Visual Basic keywords, such as Exit and New, be used as
  ''' identifiers. They are used on every name here and are not part of the value.
  ''' </summary>
  Public Const [Exit] As String = "Exit"
  ''' <summary>
  ''' Identifiers in one class must differ even when case is ignored, and each value equals its
  ''' name. So no two numbered values here collide, as long as new entries keep the value equal to
  ''' the name.
  ''' </summary>
  Public Const [Options] As String = "Options"
  Public Const [Refresh] As String = "Refresh"
  Public Const [Search] As String = "Search"
  Public Const [SearchNext] As String = "SearchNext"
  Public Const [Help] As String = "Help"

  ''' <summary>
  ''' The bare New identifier is its own value, separate from every NewX entry below it. A string
  ''' match on "New" does not match "NewQuery".
  ''' </summary>
  Public Const [New] As String = "New"
  Public Const [NewQuery] As String = "NewQuery"
  Public Const [NewFormula] As String = "NewFormula"
  Public Const [NewCalculated] As String = "NewCalculated"
  Public Const [NewRestricted] As String = "NewRestricted"
  Public Const [NewSelection] As String = "NewSelection"
  Public Const [NewCondition] As String = "NewCondition"
  Public Const [NewException] As String = "NewException"
  Public Const [NewVariable] As String = "NewVariable"
  Public Const [NewStructure] As String = "NewStructure"
  Public Const [NewFormatter] As String = "NewFormatter"
  Public Const [NewReference] As String = "NewReference"

  ''' <summary>
  ''' Document, Print and Preview are grouped here but are three separate values.
  ''' </summary>
  Public Const [Document] As String = "Document"
  Public Const [Print] As String = "Print"
  Public Const [Preview] As String = "Preview"

  ''' <summary>
  ''' DocumentQuery is a separate string from Document, not a derived form of it.
  ''' </summary>
  Public Const [DocumentQuery] As String = "DocumentQuery"

  ''' <summary>
  ''' Quit is a separate value from Exit above. Code that tests for one string will not react to the
  ''' other.
  ''' </summary>
  Public Const [Open] As String = "Open"
  Public Const [Save] As String = "Save"
  Public Const [SaveAs] As String = "SaveAs"
  Public Const [SaveAll] As String = "SaveAll"
  Public Const [Quit] As String = "Quit"

  ''' <summary>
  ''' These are the query-level counterparts of Open, Save and SaveAs. Each differs from the plain
  ''' form by its Query suffix or prefix, for example "SaveQuery" against "Save".
  ''' </summary>
  Public Const [OpenQuery] As String = "OpenQuery"
  Public Const [DeleteQuery] As String = "DeleteQuery"
  Public Const [SaveQuery] As String = "SaveQuery"
  Public Const [SaveAsQuery] As String = "SaveAsQuery"

  ''' <summary>
  ''' These are the element-level counterparts of Save and SaveAs, kept distinct from both the plain
  ''' and the Query forms.
  ''' </summary>
  Public Const [SaveElement] As String = "SaveElement"
  Public Const [SaveAsElement] As String = "SaveAsElement"

  ''' <summary>
  ''' Table2HTML and Table2HTML4Element are two separate values, and IpOutput sits between them in
  ''' the same group.
  ''' </summary>
  Public Const [Table2HTML] As String = "Table2HTML"
  Public Const [IpOutput] As String = "IpOutput"
  Public Const [Table2HTML4Element] As String = "Table2HTML4Element"


  ' -------------------------------------------------------------------------------
  '   Menu "Assistant"
  ' -------------------------------------------------------------------------------

  Public Const [RemoveModelObject] As String = "RemoveModelObject"

  ' -------------------------------------------------------------------------------
  '   Menu "Query Properties"
  ' -------------------------------------------------------------------------------

  Public Const [Properties] As String = "Properties"
  ''' <summary>
  ''' Properties and PropertiesQuery are distinct strings, just as Document and DocumentQuery are.
  ''' </summary>
  Public Const [PropertiesQuery] As String = "PropertiesQuery"
  Public Const [PropertyChange] As String = "PropertyChange"
  ''' <summary>
  ''' The two Predefined entries are separate values in the same group.
  ''' </summary>
  Public Const [PredefinedDefault] As String = "PredefinedDefault"
  Public Const [PredefinedOldQueryDesigner] As String = "PredefinedOldQueryDesigner"

  ''' <summary>
  ''' The bare Publish value is distinct from the three PublishIn values that follow it.
  ''' </summary>
  Public Const [Publish] As String = "Publish"
  Public Const [PublishInRole] As String = "PublishInRole"
  Public Const [PublishInPortal] As String = "PublishInPortal"
  Public Const [PublishInBroadcaster] As String = "PublishInBroadcaster"

  ''' <summary>
  ''' Check is the only entry in its group.
  ''' </summary>
  Public Const [Check] As String = "Check"

  ' -------------------------------------------------------------------------------
  '   Context menu "Edit" and toolbar
  ' -------------------------------------------------------------------------------

  Public Const [Edit] As String = "Edit"
  ''' <summary>
  ''' Delete and Drop are different strings, as are Paste and PasteAsChild.
  ''' </summary>
  Public Const [Cut] As String = "Cut"
  Public Const [Copy] As String = "Copy"
  Public Const [Paste] As String = "Paste"
  Public Const [PasteAsChild] As String = "PasteAsChild"
  Public Const [Delete] As String = "Delete"
  Public Const [Drop] As String = "Drop"
  Public Const [SelectAll] As String = "SelectAll"

  ' -------------------------------------------------------------------------------
  '   Context menu "View"
  ' -------------------------------------------------------------------------------

  Public Const [Expand] As String = "Expand"
  ''' <summary>
  ''' Expand and Collapse each come as a single form and an All form, four distinct values in total.
  ''' </summary>
  Public Const [ExpandAll] As String = "ExpandAll"
  Public Const [Collapse] As String = "Collapse"
  Public Const [CollapseAll] As String = "CollapseAll"
  Public Const [ChangeEditDisplay] As String = "ChangeEditDisplay"

  ''' <summary>
  ''' LevelDecrease and LevelIncrease are a pair with distinct values.
  ''' </summary>
  Public Const [LevelDecrease] As String = "LevelDecrease"

  Public Const [LevelIncrease] As String = "LevelIncrease"

  Public Const [RemoveVariableDefaultValues] As String = "RemoveVariableDefaultValues"

  ' -------------------------------------------------------------------------------
  '   Context menu "Element"
  ' -------------------------------------------------------------------------------

  Public Const [EditElement] As String = "EditElement"
  ''' <summary>
  ''' EditElement and EditText are separate from the Edit value of the Edit menu group.
  ''' </summary>
  Public Const [EditText] As String = "EditText"
  Public Const [Dereference] As String = "Dereference"
  Public Const [AssignCharacteristic] As String = "AssignCharacteristic"
  Public Const [DeselectAllChildren] As String = "DeselectAllChildren"
  Public Const [DeselectAllSiblings] As String = "DeselectAllSiblings"
  Public Const [InsertToken] As String = "InsertToken"
  Public Const [DeleteToken] As String = "DeleteToken"

  ' -------------------------------------------------------------------------------
  '   Context menu "Variable"
  ' -------------------------------------------------------------------------------

  Public Const [EditVariable] As String = "EditVariable"

  ' -------------------------------------------------------------------------------
  '   Context menu "Condition Line"
  ' -------------------------------------------------------------------------------

  Public Const [AddConditionLine] As String = "AddConditionLine"
  ''' <summary>
  ''' AddConditionLine and NewConditionLine are separate values even though both names suggest
  ''' creating a line.
  ''' </summary>
  Public Const [NewConditionLine] As String = "NewConditionLine"
  Public Const [RemoveConditionLine] As String = "RemoveConditionLine"
  Public Const [SelectConditionLine] As String = "SelectConditionLine"

  ' -------------------------------------------------------------------------------
  '   Context menu "Texts"
  ' -------------------------------------------------------------------------------

  Public Const [TechnicalNameToggle] As String = "TechnicalNameToggle"

  ''' <summary>
  ''' These five TechnicalName values follow TechnicalNameToggle and each is a distinct string.
  ''' KeyText and TextKey differ only in word order, yet they do not match each other.
  ''' </summary>
  Public Const [TechnicalNameKey] As String = "TechnicalNameKey"
  Public Const [TechnicalNameText] As String = "TechnicalNameText"
  Public Const [TechnicalNameKeyText] As String = "TechnicalNameKeyText"
  Public Const [TechnicalNameTextKey] As String = "TechnicalNameTextKey"
  Public Const [TechnicalNameUID] As String = "TechnicalNameUID"

  ' -------------------------------------------------------------------------------
  '   Exception menu (included in another menu)
  ' -------------------------------------------------------------------------------

  Public Const [AddExceptionRestriction] As String = "AddExceptionRestriction"
  ''' <summary>
  ''' The exception menu group has value and restriction variants for New and Select, and
  ''' restriction variants only for Add and Remove. The Add and Remove value variants appear later,
  ''' under the calculate block.
  ''' </summary>
  Public Const [NewExceptionValue] As String = "NewExceptionValue"
  Public Const [NewExceptionRestriction] As String = "NewExceptionRestriction"
  Public Const [RemoveExceptionRestriction] As String = "RemoveExceptionRestriction"
  Public Const [SelectExceptionValue] As String = "SelectExceptionValue"
  Public Const [SelectExceptionRestriction] As String = "SelectExceptionRestriction"

  ' -------------------------------------------------------------------------------
  '   Selector base name
  ' -------------------------------------------------------------------------------

  Public Const [SelectorBase] As String = "SelectorBase"

  ''' <summary>
  ''' These selector identifiers follow the SelectorBase name. SelectHierarchy and
  ''' SelectHierarchyForVar are distinct values.
  ''' </summary>
  Public Const [ConstantSelection] As String = "ConstantSelection"

  Public Const [SelectHierarchy] As String = "SelectHierarchy"
  Public Const [SelectHierarchyForVar] As String = "SelectHierarchyForVar"

  Public Const [SelectQuery] As String = "SelectQuery"
  Public Const [SelectValue] As String = "SelectValue"
  Public Const [SelectValues] As String = "SelectValues"
  Public Const [SelectVariable] As String = "SelectVariable"

  ' -------------------------------------------------------------------------------
  '   Message base name
  ' -------------------------------------------------------------------------------

  Public Const [MessageBase] As String = "MessageBase"

  ''' <summary>
  ''' These four message identifiers follow the MessageBase name.
  ''' </summary>
  Public Const [MessageExplain] As String = "MessageExplain"
  Public Const [MessageCorrect] As String = "MessageCorrect"
  Public Const [MessageNavigate] As String = "MessageNavigate"
  Public Const [MessageHelp] As String = "MessageHelp"

  ' -------------------------------------------------------------------------------
  '   View name
  ' -------------------------------------------------------------------------------

  Public Const [ViewBase] As String = "ViewBase"

  ' ----- Context menu -----

  Public Const [ViewQueryView] As String = "ViewQueryView"
  ''' <summary>
  ''' These are the context-menu view identifiers that follow ViewBase. All of them share the View
  ''' prefix but each has its own value.
  ''' </summary>
  Public Const [ViewInfoProvider] As String = "ViewInfoProvider"
  Public Const [ViewServerMessages] As String = "ViewServerMessages"
  Public Const [ViewSearchResults] As String = "ViewSearchResults"

  Public Const [ViewTaskBar] As String = "ViewTaskBar"

  Public Const [ViewAssistant] As String = "ViewAssistant"
  Public Const [ViewProperties] As String = "ViewProperties"
  Public Const [ViewMessages] As String = "ViewMessages"
  Public Const [ViewDocumentation] As String = "ViewDocumentation"
  Public Const [ViewWhereUsed] As String = "ViewWhereUsed"

  Public Const [ViewCells] As String = "ViewCells"

  Public Const [ViewFilter] As String = "ViewFilter"
  Public Const [ViewFlat] As String = "ViewFlat"

  ' ----- Toolbar -----

  Public Const [ViewConditions] As String = "ViewConditions"
  ''' <summary>
  ''' ViewConditions and ViewExceptions are the toolbar views, listed apart from the context-menu
  ''' views above.
  ''' </summary>
  Public Const [ViewExceptions] As String = "ViewExceptions"

  ' -------------------------------------------------------------------------------
  '   Calculate base
  ' -------------------------------------------------------------------------------

  Public Const [WhereUsed] As String = "WhereUsed"
  ''' <summary>
  ''' WhereUsed and WhereUsedQuery are distinct values. AddExceptionValue and RemoveExceptionValue
  ''' are the value forms that match the restriction forms in the exception group.
  ''' </summary>
  Public Const [WhereUsedQuery] As String = "WhereUsedQuery"
  Public Const [AddExceptionValue] As String = "AddExceptionValue"
  Public Const [RemoveExceptionValue] As String = "RemoveExceptionValue"

  ''' <summary>
  ''' VariableOrderUp and VariableOrderDown are a pair with distinct values.
  ''' </summary>
  Public Const [VariableOrderUp] As String = "VariableOrderUp"

  Public Const [VariableOrderDown] As String = "VariableOrderDown"

  ' -------------------------------------------------------------------------------
  '   Command for test toolbar
  ' -------------------------------------------------------------------------------

  Public Const [TemplateDummy] As String = "Template command"

  ''' <summary>
  ''' These three identifiers follow TemplateDummy. TemplateDummy's value, "Template command", is
  ''' the only one in the class that differs from its name and contains a space.
  ''' </summary>
  Public Const [CreateInverseFormulas] As String = "CreateInverseFormulas"
  Public Const [InverseFormulaUp] As String = "InverseFormulaUp"
  Public Const [InverseFormulaDown] As String = "InverseFormulaDown"

End Class
