Imports Syncfusion.Windows.Forms.Tools

''' <summary>
''' Command to create the window layout, which is the query designer 4.0 default layout
''' </summary>
Friend Class QDbCommandPredefinedDefault
    Inherits QDbCommandBase


    Protected Overrides Sub Init()
        Init("PredefinedDefault", -1, "124", "Query Designer default")
    End Sub

    ''' <summary>
    ''' Init for derived classes
    ''' </summary>
    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        ' A layout change is not undoable and runs on the calling thread.
        pIsUndoable = False
        pIsThreaded = False
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

    Protected Overrides Function ExecuteCommand() As Boolean
        Dim lMainForm As QDfMain

        lMainForm = MainWindow
        ' Existing docks are removed first, so DoDocking always starts from an empty layout.
        lMainForm.ResetDocking()        'Remove existing docks
        ' Derived layouts override only this step; the reset before it and the postprocessing
        ' after it stay shared.
        DoDocking(lMainForm)

        'Restore visibility states and minimum sizes
        lMainForm.InitDockingPostprocessing()
    End Function


    ''' <summary>
    ''' Gets the textual description for the specified iDescriptionType
    ''' </summary>
    Default Public Overrides ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
        Get
            Select Case iDescriptionType
                Case QDeDescriptionType.ButtonText
                    Return QDgGlobal.TextPool("ZWG", "Press this button to return to standard window layout")
                Case Else
                    Return MyBase.Description(iDescriptionType)
            End Select
        End Get
    End Property

    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        SetVisibility(True, True, iForce)
    End Sub

    ''' <summary>
    ''' Sub command to open the QDE40 default docking
    ''' </summary>
    Protected Overridable Sub DoDocking(ByVal iMainForm As QDfMain)

        ' Delegates to the shared routine of the main form, which builds the default layout.
        QDfMain.DoDocking(iMainForm)
    End Sub
End Class
