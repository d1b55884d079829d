' Ends the designer by calling ApplicationData.Quit. The command is neither undoable nor changing,
' and execution is forced. It is always visible and enabled. When the designer runs as a
' standalone application, every description type shows the text-pool "Exit" text instead of the
' discard wording.
Imports System.ComponentModel

Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.BExSharedImageList
Imports com.sap.bi.bics
Imports System.Windows.Forms

''' ---------------------------------------------------------------------------------------------------
''' <summary>
''' Class implements command for designer closing
''' </summary>
''' ---------------------------------------------------------------------------------------------------
Friend Class QDbCommandQuit
    Inherits QDbCommandBase

#Region "Methods"

    Protected Overrides Sub Init()
        Init("Quit", QDgConstants.IconId.Abort, "002", "Exit and discard all changes")
    End Sub

    Protected Overloads Overrides Sub init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        pIsUndoable = False
        pIsChanging = False
        ' Forces execution, so the command runs even where the base class would otherwise hold it
        ' back.
        pIsForcingExecution = True
    End Sub

#Region "Constructors"
    Public Sub New(ByVal iApplicationData As QDbApplicationData) 'Constructor for application-level-Command
        MyBase.New(iApplicationData)
    End Sub
    Public Sub New(ByVal iCommand As QDbCommandBase) 'Constructor for workspace-level-Command
        MyBase.New(iCommand)
    End Sub
#End Region

    Protected Overrides Function ExecuteCommand() As Boolean
        ApplicationData.Quit()
        Return True
    End Function

    ''' ----------------------------------------------------------------------------------------------------------------                      
    ''' <summary>
    ''' Sets the visibility of the command or the control element made from it
    ''' </summary>
    ''' <param name="iForce">Force visibility-update (commands always update, controls only when forced)</param>
    ''' ----------------------------------------------------------------------------------------------------------------
    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        ' Always visible and enabled. iForce is ignored and False is passed.
        SetVisibility(True, True, False)
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Returns Description of command.
    ''' </summary>
    ''' <param name="iDescriptionType">Type of requested text</param>
    ''' -----------------------------------------------------------------------------
    Default Public Overrides ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
        Get
            Dim lText As String = MyBase.Description(iDescriptionType)
            ' Overrides every description type, including tooltip and status bar, when the
            ' designer was started as an application.
            If ApplicationData.StartedAsApplication Then
                lText = QDgGlobal.TextPool("18444", "Exit")
            End If
            Return lText
        End Get
    End Property

#End Region

End Class
