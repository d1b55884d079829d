Option Explicit On 

Imports System
Imports com.sap.bi.et.common.BExTools

''' <summary>The Query Designer can be started via this class.</summary>
Public Class QDbQueryDesigner
  Implements com.sap.bi.et.common.BExTools.IQueryDesigner
  Implements IDisposable


  ''' <summary>The event for Initialized</summary>
  Public Event Initialized(ByVal iSender As Object, ByVal iE As EventArgs)

  ''' <summary>Raise Initialized</summary>
  Protected  _
  Overridable  Sub OnInitialized(ByVal iE As EventArgs)
    RaiseEvent Initialized(Me, iE)
  End Sub
  

  ''' <summary>
  ''' WithEvents is what lets InitializedHandler use its Handles clause. The instance exists from
  ''' construction, so the properties below can read it before Run.
  ''' </summary>
  Private WithEvents mApplicationData As New QDbApplicationData

  ''' <summary>
  ''' Get and set QueryUid
  ''' </summary>
  Public Property QueryUid As String Implements IQueryDesigner.QueryUid
    Get
      QueryUid = mApplicationData.LoadInfo.QueryUid
    End Get
    Set(ByVal Value As String)
      ' Each load setter replaces LoadInfo with a new object that holds only this value. Setting
      ' QueryUid and then QueryName leaves only QueryName set.
      Dim lLoadInfo As New QDsLoadInfo
      lLoadInfo.QueryUid = Value
      mApplicationData.LoadInfo = lLoadInfo
    End Set
  End Property

  ''' <summary>
  ''' Get and set QueryGenUniId
  ''' </summary>
  Public Property QueryGenUniId As String Implements IQueryDesigner.QueryGenUniId
    Get
      QueryGenUniId = mApplicationData.LoadInfo.QueryGenUniId
    End Get
    Set(ByVal Value As String)
      ' This replaces any query identifier or name set earlier; only this value survives.
      Dim lLoadInfo As New QDsLoadInfo
      lLoadInfo.QueryGenUniId = Value
      mApplicationData.LoadInfo = lLoadInfo
    End Set
  End Property

  ''' <summary>
  ''' Get and set QueryName
  ''' </summary>
  Public Property QueryName As String Implements IQueryDesigner.QueryName
    Get
      QueryName = mApplicationData.LoadInfo.QueryName
    End Get
    Set(ByVal Value As String)
      ' This replaces any query identifier or name set earlier; only this value survives.
      Dim lLoadInfo As New QDsLoadInfo
      lLoadInfo.QueryName = Value
      mApplicationData.LoadInfo = lLoadInfo
    End Set
  End Property

  ''' <summary>
  ''' Get and set InfoProvider
  ''' </summary>
  Public Property InfoProviderName As String Implements IQueryDesigner.InfoProviderName
    Get
      InfoProviderName = mApplicationData.LoadInfo.InfoProviderName
    End Get
    Set(ByVal Value As String)
      ' This replaces any query identifier or name set earlier; only this value survives.
      Dim lLoadInfo As New QDsLoadInfo
      lLoadInfo.InfoProviderName = Value
      mApplicationData.LoadInfo = lLoadInfo
    End Set
  End Property

  ''' <summary>
  '''   Get and set TraceActive
  ''' </summary>
  Public Property TraceActive As Boolean Implements IQueryDesigner.TraceActive
    Get
      ' Trace state lives on QDgTrace, not on this instance, so it applies to every designer in
      ' the process.
      TraceActive = QDgTrace.TraceActive
    End Get
    Set(ByVal value As Boolean)
      QDgTrace.TraceActive = value
    End Set
  End Property

  ''' <summary>Version check</summary>
  Public Shared Function VersionCheck() As Boolean
    ' When the check fails, the message is shown and the function returns its default value,
    ' False.
    If QDgCapabilities.IsApollo = True Then
      VersionCheck = True
    Else
      QDgGlobal.MessageBox(QDgGlobal.TextPool("ZVZ", _
          "The server is too old, this version of Query Designer requires at least support package 5!"), _
        QDgGlobal.TextPool("ZVY", "Version check"), _
        MessageBoxButtons.OK, _
        MessageBoxIcon.None, _
        MessageBoxDefaultButton.Button1, _
        MessageBoxOptions.DefaultDesktopOnly)
    End If
  End Function

  ''' <summary>
  '''   Start the Query Designer.
  '''   The event Initialized is raised when designer is ready to use.
  ''' </summary>
  ''' <returns>
  '''   True, if selected data should be used for further processing
  ''' </returns>
  Public Function Run() As Boolean Implements IQueryDesigner.Run
    ' Without an argument the designer runs embedded, without Close, Save and Exit.
    Return Run(False)
  End Function

  ''' <summary>
  '''   Start the Query Designer.
  '''   The event Initialized is raised when designer is ready to use.
  ''' </summary>
  ''' <param name="iAsApplication">
  '''   True, if the Query Designer is used as an application (Close, Save, Exit is available)
  ''' </param>
  ''' <returns>
  '''   True, if selected data should be used for further processing
  ''' </returns>
  Public Function Run(ByVal iAsApplication As Boolean) As Boolean _
    Implements IQueryDesigner.Run

    Dim lReturnValue As Boolean = Nothing

    ' Trace log
    QDgTrace.WriteLine(QDgGlobal.DisplayClassAndMethod & _
      "- Start of Query Designer")

    ' Run application
    lReturnValue = mApplicationData.Run(iAsApplication)

    ' Trace log
    QDgTrace.WriteLine(QDgGlobal.DisplayClassAndMethod & _
                       "- End of Query Designer")

    Return lReturnValue
  End Function

  ''' <summary>
  '''   Returns whether the loaded query was deleted
  ''' </summary>
  Public Function StartQueryDeleted() As Boolean Implements IQueryDesigner.StartQueryDeleted
    ' This reads the current LoadInfo, so a load setter called after Run replaces it and the
    ' flag is lost.
    Return mApplicationData.LoadInfo.Deleted
  End Function

  ''' <summary>
  '''   Dispose calls Dispose on the QDfMainWindow
  ''' </summary>
  ''' <remarks>
  ''' Finalization of the application class is not necessary as the
  ''' existence of the QDfMainWindow instance manages its own lifetime.
  ''' </remarks>
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Only the main window is disposed. Any exception is discarded, so Dispose never throws.
    Try
      If mApplicationData Is Nothing = False Then
        If mApplicationData.MainWindow Is Nothing = False Then
          mApplicationData.MainWindow.Dispose()
        End If
      End If
    Catch lException As Exception
      ' don't propagate exceptions when disposing
    End Try
  End Sub

  ''' <summary>
  ''' Sets whether the Query Designer is running in automated test mode.
  ''' </summary>
  Public Property IsAutomaticTest As Boolean Implements IQueryDesigner.IsAutomaticTest
    Get
      ' Test mode is held on QDgDebug, not per instance.
      IsAutomaticTest = QDgDebug.IsAutomaticTest
    End Get
    Set(ByVal Value As Boolean)
      QDgDebug.IsAutomaticTest = Value
    End Set
  End Property

  ''' <summary>
  ''' Sets whether the Query Designer is running in offline mode
  ''' </summary>
  Public Property OfflineMode As Boolean Implements IQueryDesigner.OfflineMode
    Get
      ' Offline mode is held on QDgGlobal, not per instance, and the selector provider reads it
      ' too.
      OfflineMode = QDgGlobal.IsOfflineMode
    End Get
    Set(ByVal Value As Boolean)
      QDgGlobal.IsOfflineMode = Value
    End Set
  End Property

  ''' <summary>
  ''' Sets the path where Query Designer searches for files in offline mode.
  ''' </summary>
  Public Property PresetDefaultPath As String Implements IQueryDesigner.PresetDefaultPath
    Get
      PresetDefaultPath = QDgTableServices.DefaultPath
    End Get
    Set(ByVal Value As String)
      ' One path serves both table lookups and test files, but the getter returns only the table
      ' path.
      QDgTableServices.DefaultPath = Value
      QDgDebug.TestFilesPath = Value
    End Set
  End Property

  ''' <summary>
  '''   Run test dialog (only for developer purposes)
  ''' </summary>
  Public Shared Sub TestFormExecute()
    Using lTestForm As New QDfTest
      lTestForm.ShowDialog()
    End Using
  End Sub

  ''' <summary>Handle event Initialized from QDbApplicationData</summary>
  ''' <param name="iSender">Sender</param>
  ''' <param name="iE">Parameters</param>
  Private  Sub _
  InitializedHandler(ByVal iSender As Object, _
                                   ByVal iE As EventArgs) _
    Handles mApplicationData.Initialized
    OnInitialized(iE)
  End Sub
  
  ''' <summary>
  '''   Sets the command properties to the setting in iTestFile
  ''' </summary>
  Public Sub SetOptions(iTestLayout As String, iDefaultTexts As Boolean, _
    iAlternativeOpen As Boolean, iAlternativeSave As Boolean, _
    iIsTestCase As Boolean) _
      Implements IQueryDesigner.SetOptions
    ' These options are global, so they affect every designer instance in the process.
    QDgGlobal.Options.AlternativeOpen = iAlternativeOpen
    QDgGlobal.Options.AlternativeSave = iAlternativeSave
    QDgGlobal.Options.DefaultTexts = iDefaultTexts
    QDgGlobal.Options.IsTestCase = iIsTestCase
    QDgGlobal.Options.TestLayout = iTestLayout
  End Sub

End Class
