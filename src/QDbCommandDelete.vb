' Deletes the model elements behind the selected views. It first filters out elements the user may
' not delete and reports them, then asks for confirmation when stored reusable elements are
' involved. Each remaining element is deleted one by one. Failures are gathered into the
' where-used manager and can be displayed, and any failure makes the command return False. On full
' success, focus moves to the previous sibling or the parent of the first selected view.
' UpdateVisibleState shows the command only in info-provider areas, or for variables in the
' formula operands area.
Option Explicit On
Option Strict On


Imports System.IO


'-------------------------------------------------------------------------------
Friend Class QDbCommandDelete
  Inherits QDbCommandBase

  '================================================================================
  '= Managed Data
  '================================================================================

  '================================================================================
  '= Private/Protected methods and properties
  '================================================================================


  '================================================================================
  '= Overridable Methods/Properties
  '================================================================================
  Protected Overrides Sub Init()
    Init("Delete", -1, "011", "Delete")
  End Sub

  Protected Overrides Sub Init(ByVal iName As String, _
                               ByVal iIconId As Integer, _
                               ByVal iTextKey As String, _
                               ByVal iDefaultText As String)
    MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
    pIsContextDependent = True
    pMultiselectType = QDeMultiselect.Multiselect
    pIsUndoable = False
  End Sub

  Sub New(ByVal iApplicationData As QDbApplicationData)
    MyBase.New(iApplicationData)
  End Sub

  Sub New(ByVal iCommand As QDbCommandBase)
    MyBase.New(iCommand)
  End Sub


  Protected Overrides Function ExecuteCommand() As Boolean

    Dim lView As IQDView
    Dim lElement As QDbElement = Nothing
    Dim lParentElement As QDbElement = Nothing
    Dim lDo As Boolean
    Dim lReason As QDcWhereUsedInfo = Nothing
    Dim lInitWhereUsed As Boolean = False
    Dim lFocusObject As IQDDisplayable = Nothing

    Dim lList As ArrayList

    Const cProcName As String = "ExecuteCommand"
    Const cFileName As String = "QDbCommandDelete.vb"

    'get the list
    lList = New ArrayList(CurrentCommandContext.Views)

    'Delete called with empty list -> not allowed
    com.sap.bi.et.common.appl.Log.Debug.AssertShouldNotHappen(lList.Count <> 0, cFileName, "QDbCommandDelete.ExecuteCommand")

    ' Collects the deletable elements. Views whose model object is not a QDbElement are skipped
    ' without any message.
    Dim lListAllowed As New QDcElement(QDgGlobal.DisplayClassAndMethod)
    Dim lNotAllowedStringWriter As New StringWriter()
    Dim lIsNotAllowed As Boolean = False

    Dim lDoStringWriter As New StringWriter()
    Dim lIsDo As Boolean = False

    Dim lFailStringWriter As New StringWriter
    Dim lIsFail As Boolean = False

    lNotAllowedStringWriter.WriteLine(QDgGlobal.TextPool("566", "You do not have the authorization to delete:"))
    For Each lView In lList
      If TypeOf lView.ModelObject Is QDbElement Then

        lElement = CType(lView.ModelObject, QDbElement)

        ' An element qualifies when its allowed access reaches at least the Delete level.
        ' Otherwise it is listed in the authorization error text.
        If lElement.AccessAllowed >= QDeAccess.Delete Then
          lListAllowed.Add(lElement)
        Else
          lIsNotAllowed = True
          lNotAllowedStringWriter.WriteLine("  - {0} {1}", lElement.Description(QDeDescriptionType.ObjectName), lElement.Text.ValueResolvedPlain)
        End If

      End If
    Next
    ' The error box is informational only, and the permitted elements still go ahead below.
    If lIsNotAllowed Then
      QDgGlobal.MessageBox(lNotAllowedStringWriter.ToString(), QDgGlobal.TextPool(QDgTextPoolEntry.Command_Delete), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
    End If

    If lListAllowed.Count > 0 Then

      For Each lElement In lListAllowed
        ' Only elements that are already stored and reusable are listed for confirmation. New or
        ' non-reusable elements are deleted without asking.
        If Not lElement.IsNew AndAlso lElement.Reusable Then

          lIsDo = True
          lDoStringWriter.WriteLine("  - {0} {1}", lElement.Description(QDeDescriptionType.ObjectName), lElement.Text.ValueResolvedPlain)

        End If

      Next


      If lIsDo Then
        lDoStringWriter.WriteLine()
        lDoStringWriter.WriteLine(QDgGlobal.TextPool("567", "will be deleted from database and cannot be undone! Continue with delete?"))

        ' Button2 makes No the default, so pressing Enter cancels the delete.
        lDo = QDgGlobal.MessageBox(lDoStringWriter.ToString(), QDgGlobal.TextPool(QDgTextPoolEntry.Command_Delete), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2, MessageBoxOptions.DefaultDesktopOnly) = DialogResult.Yes
      Else
        lDo = True
      End If
    Else
      ' When no element passed the access check, nothing is deleted and the command returns False.
      lDo = False
    End If


    If lDo Then
      For Each lElement In lListAllowed.ToArray
        ' The parent is read before Delete, and it is marked changed only if the delete succeeds.
        lParentElement = lElement.ParentComponent


        'Delete will not set the modified flag in order for Undo/Redo to work
        'Setting the modification flag should be called from outside.
        If lElement.Delete(New QDbDeleteInfo(QDeMode.FlatWithRoot, CurrentCommandContext.AreaType), lReason) Then
          lElement.UsingRefresh()

          If Not lParentElement Is Nothing Then
            lParentElement.Changed(False) = True
          End If
        Else
          ' A single failure makes the whole command return False even if other elements were
          ' deleted, which also skips the focus move below.
          lDo = False
          lIsFail = True

          lFailStringWriter.WriteLine("  - {0} {1}", lElement.Description(QDeDescriptionType.ObjectName), lElement.Text.ValueResolvedPlain)

          ' The where-used manager is initialised only once per execution, on the first failing
          ' element.
          If Not lInitWhereUsed Then
            QDbWhereUsedManager.InitWhereUsed(True)
            lInitWhereUsed = True
          End If
          QDbWhereUsedManager.AddDeleteInfo(lElement, lReason)

          Dim lNbInverseDependencies As Integer = lReason.Count

          ' lReason is reused for the next element, so it is emptied after its entries are handed
          ' to AddDeleteInfo.
          lReason.Clear()

        End If

      Next
    End If


    If lIsFail Then

      lFailStringWriter.WriteLine()
      lFailStringWriter.WriteLine(QDgGlobal.TextPool("ZUN", "Deleting this element is not possible, it is still in use! Do you want to see details?"))

      ' Here Button1 makes Yes the default, and answering Yes opens the where-used view.
      If QDgGlobal.MessageBox(lFailStringWriter.ToString(), QDgGlobal.TextPool(QDgTextPoolEntry.Command_Delete), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly) = DialogResult.Yes Then
        QDgGlobal.DoEvents()
        QDbWhereUsedManager.Display(MainWindow)
        CurrentCommandManager.DoViewCommand(QDeAreaType.WhereUsedInfo, QDeViewOpenMode.Open)
      End If
    End If

    If lDo Then

      ' Focus is derived from the first selected view only. Example: deleting the second child of
      ' a node focuses the first child, while deleting the first child falls back to the parent.
      lView = CType(lList.Item(0), IQDView)

      'now search for 
      lFocusObject = Nothing
      If Not lView.Previous Is Nothing Then
        'take the next node at the same level
        lFocusObject = lView.Previous.ModelObject
      End If
      If lFocusObject Is Nothing AndAlso Not lView.Parent Is Nothing Then
        lFocusObject = lView.Parent.ModelObject
      End If

      'make sure we got something to focus on
      If Not lFocusObject Is Nothing Then
        ' The area type is stored so the focus applies on that area's next refresh.
        ' pNewContextModel also carries the object as the new context.
        lFocusObject.FocusOnNextRefresh = CurrentCommandContext.AreaType
        pNewContextModel = lFocusObject
      End If

    End If
    Return lDo
  End Function

  Public Overrides Sub UpdateVisibleState(ByVal iCommandContext As QDbCommandContext)

    Const cProcName As String = "UpdateVisibleState"

    Dim lIsNew As Boolean
    Dim lNode As IQDView
    Dim lElement As QDbElement


    lNode = iCommandContext.FirstView
    If Not lNode Is Nothing Then

      If TypeOf lNode.ModelObject Is QDbElement Then
        lElement = CType(lNode.ModelObject, QDbElement)


        ' Visibility needs a first view that holds a QDbElement in an info-provider area. The one
        ' exception is a QDbVariable, which also qualifies in the formula operands area.
        lIsNew = QDgGlobal.AreaChecks.AreaIsInfoProvider(iCommandContext.AreaType)

        If Not lIsNew AndAlso TypeOf lElement Is QDbVariable Then
          'If allowed than it must be from formula editor
          lIsNew = iCommandContext.AreaType = QDeAreaType.FormulaOperands
        End If

      End If

    End If

    Visible = lIsNew
    ' Enabled is evaluated only when the command is visible. A hidden command keeps its previous
    ' enabled value.
    If lIsNew Then
      CommandAllowed(iCommandContext)
    End If

  End Sub

  '================================================================================
  '= Methods which can be customized
  '================================================================================

  '================================================================================
  '= Standard Implementation
  '================================================================================
End Class
