''' <summary>
''' Saves the current model element
''' </summary>
Friend Class QDbCommandSaveElement
    Inherits QDbCommandSave

    Protected pAskForSave As Boolean = False        'prevents asking twice


    Protected Overrides Sub Init()
        Init("SaveElement", QDgConstants.IconId.Save, "031", "Save")
    End Sub

    ''' <summary>
    ''' Init for derived classes
    ''' </summary>
    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        pIsCustomCommandContext = True
        pIsUndoable = False
        pIsContextDependent = True
        pContextChangedForce = True
        pForceOldCommandContext = True
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

    ''' <summary>
    ''' Indicates that this command has a custom command context - wich is FirstViewContext in this case
    ''' </summary>
    Public Overrides ReadOnly Property IsCustomCommandContext() As Boolean
        Get
            ' A custom context counts only once one has been assigned; the init flag alone does
            ' not make this True.
            Return pCustomCommandContext IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' When True, ExecuteCommand lists the elements and asks first; answering No or Cancel saves
    ''' nothing.
    ''' </summary>
    Public Property AskForSave() As Boolean
        Get
            Return pAskForSave
        End Get
        Set(ByVal Value As Boolean)
            pAskForSave = Value
        End Set
    End Property

    ''' <summary>
    ''' Finds reusables that do not allow change rights and have been changed.
    ''' </summary>
    ''' <param name="iSearchElements">The elements that shall be checked</param>
    ''' <param name="cResults">The found changed elements</param>
    ''' <remarks></remarks>
    Public Sub FindChangedReusables(ByVal iSearchElements As QDcElement, ByVal cResults As QDcElement)
        Dim lElm As QDbElement

        ' Collects two kinds of reusable elements: changed ones the user may change, and new ones
        ' other than the query. They are added with False.
        For Each lElm In iSearchElements
            If (lElm.Changed(False) AndAlso lElm.Reusable AndAlso lElm.IsChangeGranted()) OrElse _
               (lElm.Reusable AndAlso lElm.IsNew AndAlso Not TypeOf (lElm) Is QDbQuery) Then
                cResults.Add(lElm, False)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Finds the elements to save based on the specified command context
    ''' </summary>
    Protected Function FindSaveElements(ByVal iCommandContext As QDbCommandContext) As QDcElement
        Dim lElm As QDbElement = Nothing
        Dim lView As IQDView
        ' With no selected views the empty collection is returned, so callers see Count 0.
        Dim lResult As QDcElement = QDcElement.Empty
        Const LC_PROCNAME As String = "FindSaveElements"

        If iCommandContext.ViewsCount > 0 Then  'Find elements to save
            lResult = New QDcElement(QDgGlobal.DisplayClassAndMethod)
            For Each lView In iCommandContext.Views
                '-----------------------------------------------
                'Derive the element to save from the models
                'Save Query = no selection because a formular containing other calculated keyfigures
                'is saved as calculated keyfigure at once without asking for the saving of sub-elements
                'has lesser precedence than as then follow filter stati
                lElm = Nothing

                ' Cases are tested in order. The general QDbElement case comes last so that the
                ' more specific types above it keep their own mapping.
                Select Case True
                    Case TypeOf lView.ModelObject Is QDbVariable
                        lElm = lView.ModelObject

                    Case TypeOf lView.ModelObject Is QDbRange
                        ' A range saves the filter that owns its selection.
                        lElm = CType(lView.ModelObject, QDbRange).Selection
                        lElm = lElm.Parent(QDeElementType.Filter)

                    Case TypeOf lView.ModelObject Is QDbDrilldown
                        lElm = lView.ModelObject
                        lElm = lElm.Parent(QDeElementType.Filter)

                    Case TypeOf lView.ModelObject Is QDbStructure
                        lElm = lView.ModelObject
                        ' In a filter area a structure saves its filter; elsewhere it saves
                        ' itself.
                        If QDgGlobal.AreaChecks.AreaIsFilter(iCommandContext.AreaType) Then
                            lElm = lElm.Parent(QDeElementType.Filter)
                        End If

                    Case TypeOf lView.ModelObject Is QDbAreaFilterSpace
                        ' Filter spaces and filter states both save their parent filter.
                        lElm = CType(lView.ModelObject, QDbAreaFilterSpace).ParentFilter

                    Case TypeOf lView.ModelObject Is QDbAreaFilterState
                        lElm = CType(lView.ModelObject, QDbAreaFilterState).ParentFilter

                    Case TypeOf lView.ModelObject Is QDbElement     '# must be after areacell check
                        lElm = lView.ModelObject
                End Select
                If Not lElm Is Nothing Then
                    lResult.Add(lElm, True)
                End If
            Next
        End If
        Return lResult
    End Function

    ''' <summary>
    ''' Saves model objects according to the command context
    ''' </summary>
    Protected Overrides Function ExecuteCommand() As Boolean
        Dim lElm As QDbElement
        ' Holds only the result of the last element processed, and stays False when the user
        ' declines or nothing is found.
        Dim lResult As Boolean = False   'Anything else but yes
        ' Starts as Yes so saving goes ahead without a prompt when AskForSave is False.
        Dim lReturnValue As DialogResult = DialogResult.Yes
        Dim lSaveElements As QDcElement
        Dim lText As System.IO.StringWriter
        Const LC_PROCNAME As String = "ExecuteCommand"

        lSaveElements = FindSaveElements(CurrentCommandContext)

        Dim lChangedReusables2 As New QDcElement(QDgGlobal.DisplayClassAndMethod & "- changed reusables")
        ' From here on, every element found for the context is handled, not only changed
        ' reusables.
        lChangedReusables2 = lSaveElements

        If AskForSave AndAlso lChangedReusables2.Count > 0 Then
            lText = New System.IO.StringWriter()
            lText.WriteLine(QDgGlobal.TextPool("ZVB", "Following elements were changed and not saved:"))
            For Each lElm In lChangedReusables2
                lText.WriteLine("  - {0} {1}", lElm.Description(QDeDescriptionType.ObjectName), lElm.Text.ValueResolvedPlain)
            Next
            lText.WriteLine()
            lText.WriteLine(QDgGlobal.TextPool("ZVA", "Save these elements first?"))
            lReturnValue = QDgGlobal.MessageBox(lText.ToString, QDgGlobal.TextPool("ZZQ", "Prevent data loss"), MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
        End If
        If lReturnValue = DialogResult.Yes Then
            For Each lElm In lChangedReusables2.ToArray
                ' Reusables that already exist are saved in place; new or non-reusable elements go
                ' through the save-as command.
                If lElm.Reusable AndAlso Not lElm.IsNew Then
                    lResult = Save(lElm, True)
                Else
                    'Delegate non-saved elements to save as
                    Dim lCmd As New QDbCommandSaveAsElement(Me)
                    Dim lCmdCtx As QDbCommandContext = Nothing
                    Dim lViews As New QDcView(QDgGlobal.DisplayClassAndMethod)
                    Dim lView As IQDView

                    lView = lElm.ToDisplay(QDeAreaType.Nil)
                    lViews.Add(lView, False)
                    lCmdCtx = New QDbCommandContext(CurrentCommandContext.AreaType, lViews)
                    ' The save-as command works on a context that holds only this element, not on
                    ' the current selection.
                    lCmd.pCustomCommandContext = lCmdCtx
                    lResult = lCmd.Execute()

                    ' After a successful save as, every element except the query requests edit
                    ' access.
                    If lResult AndAlso Not TypeOf (lElm) Is QDbQuery Then lElm.RequestAccessLevel(QDeAccess.Edit)
                End If
            Next

        End If

        Return lResult
    End Function

    ''' <summary>
    ''' Is called if no command context is present before executing the command
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Function Save(ByVal iElement As QDbElement, ByVal iOutputSuccess As Boolean) As Boolean
        Dim lResult As Boolean
        Dim lCopyInfo As QDbCopyInfo = Nothing

        ' Filters are saved without copying their attributes; all other elements pass no copy
        ' info.
        If TypeOf iElement Is QDbFilter Then
            lCopyInfo = New QDbCopyInfo(Nothing)
            lCopyInfo.CopyWithAttributes = False        '# temporary solution
            lResult = iElement.Save(Nothing, "0000000000", lCopyInfo)
        Else
            lResult = iElement.Save(Nothing, "0000000000", Nothing)
        End If

        If lResult Then 'Element has been saved succesfully
            ' Queries get postprocessing with their id; other elements are added to the info
            ' provider as shared elements.
            If TypeOf iElement Is QDbQuery Then
                lResult = SavePostProcess(CType(iElement, QDbQuery).GenUniId, iElement)
            Else        'Add the element to InfoProvider if it is a shared element
                ' Adding may rebuild the list that shows the element; its view is selected again.
                iElement.FocusOnNextRefresh = CurrentCommandContext.AreaType
                CurrentQuery.InfoProvider.AddElement(iElement)
            End If

        End If



        ' The success message appears only if saving and any postprocessing both succeeded and the
        ' caller asked for it.
        If lResult Then
            If iOutputSuccess Then
                MessageSuccessfulSave(iElement)
            End If
        End If
        Return lResult
    End Function

    Protected Sub MessageSuccessfulSave(ByVal iElement As QDbElement)
        Dim lSubject As String = iElement.Description(QDeDescriptionType.ObjectName)

        QDbMessageManager.Message(iElement.AreaType, _
                              QDeMessageType.Success, _
                              997, "R9E", _
                              lSubject, iElement.Description(QDeDescriptionType.Text), "", "", False)
    End Sub


    ''' <summary>
    ''' Derives the texts dependently on the specified model element or the current context
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub DeriveText(ByVal iElement As QDbElement)
        Dim lText As String = ""

        ' With no element, the generic save text is used.
        If iElement Is Nothing Then
            lText = QDgGlobal.TextPool("031", "Save")              'Generic text
        Else
            lText = iElement.Description(QDeDescriptionType.SaveCommandText)
        End If
        pToolTip = lText
        Text = lText
    End Sub

    ''' <summary>
    ''' Gets the textual description for the specified iDescriptionType
    ''' </summary>
    Default Public Overrides ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
        Get
            Select Case iDescriptionType
                Case QDeDescriptionType.StatusBar
                    Return QDgGlobal.TextPool("031", "Save")     'Status bar description
                Case Else
                    Return MyBase.Description(iDescriptionType)
            End Select
        End Get
    End Property


    Public Overrides Sub UpdateVisibleState(ByVal iCommandContext As QDbCommandContext)
        Dim lSaveElements As QDcElement
        Dim lCmdCtx As QDbCommandContext
        Dim lCmdAllowed As QDeCommandAllowed
        Const LC_PROCNAME As String = "UpdateVisibleState"

        lCmdCtx = iCommandContext
        ' A custom context, once set, replaces the one passed in.
        If IsCustomCommandContext() Then
            lCmdCtx = pCustomCommandContext
        End If
        lSaveElements = FindSaveElements(lCmdCtx)
        ' Permission and text are derived only for exactly one element. With none or several,
        ' lCmdAllowed keeps its initial value, and that decides Enabled.
        If lSaveElements.Count = 1 Then 'If the last object has been deleted
            Dim lElm As QDbElement
            lElm = lSaveElements.Item(0)
            lElm.CommandAllowed(CType(Me, QDbCommandBase), lCmdCtx, lCmdAllowed)
            DeriveText(lElm)
        End If
        Enabled = (lCmdAllowed = QDeCommandAllowed.Yes)
    End Sub
End Class
