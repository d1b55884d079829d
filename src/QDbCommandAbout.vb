Option Explicit On 

Imports System

Imports System.Reflection

Imports com.sap.bi.et.common.BExControls

''' <summary>
'''   Command to show the About-Box
''' </summary>
Friend Class QDbCommandAbout
  Inherits QDbCommandBase

#Region " Construction and Inititalization "

  ''' <summary>
  '''   Initialize the instance to the default values
  ''' </summary>
  Protected Overrides Sub Init()
    Init("About", -1, "092", "About...")
  End Sub

  ''' <summary>
  '''   Initialize the instance with special values
  ''' </summary>
  Protected Overrides Sub Init(ByVal iName As String, _
      ByVal iIconId As Integer, _
      ByVal iTextKey As String, _
      ByVal iDefaultText As String)
    MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
    ' These are set after MyBase.Init, so they override whatever the base assigns.
    pIsUndoable = False
    pIsChanging = False
  End Sub

  ''' <param name="iApplicationData">ApplicationData</param>
  Public Sub New(ByVal iApplicationData As QDbApplicationData)
    MyBase.New(iApplicationData)
  End Sub

  ''' <param name="iCommand">Command</param>
  Public Sub New(ByVal iCommand As QDbCommandBase)
    MyBase.New(iCommand)
  End Sub

#End Region ' Construction and Initialization

  Public  Overrides Sub _
  UpdateVisibleState(Optional ByVal iForce As Boolean = False)
    ' Both flags are always True, so visibility never depends on application state; only iForce
    ' is passed through.
    SetVisibility(True, True, iForce)
  End Sub
  
  ''' <summary>
  '''   Command should be executed
  ''' </summary>
  ''' <returns>Command was executed successfully</returns>
  Protected  Overloads Overrides Function ExecuteCommand() As Boolean
    Dim LRC As Boolean = True
    ' Version data comes from the assembly that contains QDbQueryDesigner. If no assembly is
    ' found, Nothing is passed to the About box.
    Dim lAssembly As Assembly = System.Reflection.Assembly.GetAssembly(GetType(QDbQueryDesigner))
    Dim lFileVersion As FileVersionInfo = Nothing
    If Not lAssembly Is Nothing Then
      lFileVersion = FileVersionInfo.GetVersionInfo(lAssembly.Location)
    End If
    BExSplashScreen.ShowAboutBox(BExControls.BExApps.QueryDesigner, lFileVersion, "", Nothing, Nothing, Communication.CommunicationFactory.CommunicationMethod.ToString())

    ' This always returns True; failures inside ShowAboutBox are not caught here.
    Return LRC
  End Function
End Class
