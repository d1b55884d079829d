' Creates a new structure in the current area, just after the selected element, and marks it to
' open for editing on the next refresh. ExecuteCommand returns True only when the element has a
' parent area for the context's area type and the sheet returns a created structure.
Option Strict On
Option Explicit On

Friend Class QDbCommandNewStructure
    Inherits QDbCommandNewBase

#Region "Variables"
#End Region

    ' ----------------------------------------------------------------------------
    ' methods
    ' ----------------------------------------------------------------------------

    Protected Overrides Sub Init()
        Me.Init("NewStructure", QDgConstants.IconId.NewQuery, "076", "New structure")
    End Sub


    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)

        Me.pIsUndoable = False
        Me.pIsContextDependent = True
        Me.pIsThreaded = False
    End Sub


    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub


    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub
#Region "filePragma"
#End Region

    ' ----------------------------------------------------------------------------
    ' ----------------------------------------------------------------------------

    Protected Overrides Function ExecuteCommand() As Boolean
        ' The first view's model must be a QDbElement, or the cast throws.
        Dim lElement As QDbElement = DirectCast(Me.CurrentCommandContext.FirstView.ModelObject, QDbElement)
        Dim lArea As QDbArea
        Dim lIsDone As Boolean = False
        Dim lAreaType As QDeAreaType = Me.CurrentCommandContext.AreaType
        Dim lParentStructure As QDbStructure

        lArea = lElement.ParentArea(lAreaType)
        If lArea IsNot Nothing Then
            ' The new structure goes right after the element: an element at index 1 in its area
            ' gives offset 2.
            Dim lOffsetX As Integer = lArea.UsingIndexOf(lElement) + 1

            lParentStructure = Me.CurrentQuery.Sheet.StructureCreate(lAreaType, lOffsetX)
            If lParentStructure IsNot Nothing Then
                ' Editing is tied to the area type in which the command ran.
                lParentStructure.EditOnNextRefresh = lAreaType
                lIsDone = True
            End If
        End If

        ' False when the element has no parent area or StructureCreate returns Nothing.
        Return lIsDone
    End Function

End Class
