Imports System.IO
Imports System.Windows.Forms
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.QueryDesigner

' The windows share one display and the commands one registry: the tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The program as its host starts it: logged on to the back-end stand-in and, once per test run,
''' QDbApplicationData.Init (the main window and its command manager). Each QDbApplicationData
''' registers its commands in one shared list, so the tests share this one.
''' </summary>
Friend Module Designer

  Private msApplicationData As QDbApplicationData
  Private msWatchdog As Threading.Timer
  Private ReadOnly msOpenSince As New Dictionary(Of Form, Integer)
  ''' <summary>Where the xdg-open that the tests put first on PATH writes what it gets, one argument a line.</summary>
  Private ReadOnly msHanded As String = Path.Combine(Path.GetTempPath(), "handover_" & Guid.NewGuid().ToString("N"))

  ''' <summary>
  ''' A dialog that no test answers would wait for ever: after 30 s it is cancelled, so that the test
  ''' fails instead of hanging the run. The program pools its edit dialogs, so a dialog that is no
  ''' longer shown is forgotten, and its next showing counts from then.
  ''' </summary>
  Private Sub CancelForgottenDialogs(ByVal iState As Object)
    Dim lShown As New List(Of Form)
    For Each lForm As Form In New ArrayList(System.Windows.Forms.Application.OpenForms)
      If lForm.Modal AndAlso lForm.IsHandleCreated AndAlso lForm.Visible Then
        lShown.Add(lForm)
        If Not msOpenSince.ContainsKey(lForm) Then msOpenSince(lForm) = Environment.TickCount
        If Environment.TickCount - msOpenSince(lForm) > 30000 Then
          lForm.BeginInvoke(New MethodInvoker(Sub() lForm.DialogResult = DialogResult.Cancel))
        End If
      End If
    Next
    For Each lForm As Form In msOpenSince.Keys.Except(lShown).ToArray()
      msOpenSince.Remove(lForm)
    Next
  End Sub

  ''' <summary>Logs on to a fresh copy of the sample data, so that writes stay in a temp folder; returns the copy.</summary>
  Friend Function LogonToCopy() As String
    Dim lCopy As String = Path.Combine(Path.GetTempPath(), "QDStore_" & Guid.NewGuid().ToString("N"))
    Microsoft.VisualBasic.FileIO.FileSystem.CopyDirectory(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data"), lCopy)
    CommunicationFactory.Logon(lCopy)
    QDbMessageManager.MessageList.Clear()
    Return lCopy
  End Function

  ''' <summary>
  ''' Returns the started designer in the state the program has after its own start: the sample
  ''' query loaded from a fresh copy of the sample data, no check running. What an earlier test
  ''' left (a check still running, a changed or another query, a new variable) is dropped without asking.
  ''' </summary>
  Friend Function Start() As QDbApplicationData
    If msApplicationData Is Nothing Then
      msWatchdog = New Threading.Timer(AddressOf CancelForgottenDialogs, Nothing, 5000, 5000)
      ' The desktop's URL handler, as the program calls it, records instead of opening a browser.
      Directory.CreateDirectory(msHanded)
      File.WriteAllText(Path.Combine(msHanded, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" >> """ & Path.Combine(msHanded, "handed.txt") & """" & vbLf)
      Diagnostics.Process.Start("chmod", "+x " & Path.Combine(msHanded, "xdg-open")).WaitForExit()
      Environment.SetEnvironmentVariable("PATH", msHanded & ":" & Environment.GetEnvironmentVariable("PATH"))
      msApplicationData = New QDbApplicationData()
      msApplicationData.Init()
    End If
    ' After its start the program shows the main window (Quit and Exit hide it).
    msApplicationData.MainWindow.Show()
    ' Run installs the program's exception handlers (without, Mono ends the application on an
    ' exception in a window's message loop); Quit and Exit remove them.
    For Each lName As String In {"RemoveExceptionHandler", "AddExceptionHandler"}
      GetType(QDbApplicationData).GetMethod(lName, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, Nothing)
    Next
    QDbMessageManager.CheckAbort()
    If msApplicationData.Query IsNot QDbQuery.Empty Then
      ' The elements that QDbApplicationData.PreventDataLoss looks at.
      Dim lElements As New QDcElement("Designer")
      msApplicationData.InfoProvider.GetElementsDeep(lElements)
      lElements.AddRange(msApplicationData.Query.UsingDeep, True)
      lElements.Add(msApplicationData.Query, True)
      For Each lElement As QDbElement In lElements
        lElement.Changed = False
      Next
      msApplicationData.PreventDataLoss()
    End If
    ' A variable that an earlier test made stays new in its characteristic, which the program
    ' keeps for the next load (Save All would offer it); after a start there is none.
    For Each lElement As QDbElement In QDgGlobal.Elements.ToArray()
      If TypeOf lElement Is QDbVariable AndAlso lElement.IsNew AndAlso lElement IsNot QDbVariable.Empty Then lElement.Dispose()
    Next
    LogonToCopy()
    msApplicationData.SyncLoadQuery("SALES01_Q001")
    QDbMessageManager.CheckAbort()
    ' The start's check, had it run to its end, would have merged server messages an earlier test
    ' fetched and reset the flag, so that the next check replaces the list.
    QDbMessageManager.ServerErrorsFetched = False
    ' After a start the undo and redo lists are empty.
    For Each lName As String In {"mUndoStack", "mRedoStack"}
      GetType(QDbCommandManager).GetField(lName, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(msApplicationData.MainCommandManager).Clear()
    Next
    msApplicationData.MainWindow.UndoRedoViewer.UndoClear()
    msApplicationData.MainWindow.UndoRedoViewer.RedoClear()
    Return msApplicationData
  End Function

  ''' <summary>What iAction hands to the desktop's URL handler, one argument a line.</summary>
  Friend Function Handed(ByVal iAction As Action) As String
    Dim lHanded As String = Path.Combine(msHanded, "handed.txt")
    File.Delete(lHanded)
    iAction()
    Return If(File.Exists(lHanded), File.ReadAllText(lHanded), "")
  End Function

  ''' <summary>
  ''' Runs iUser on the first visible form of type T that iAction opens (the dialog is modal, so a
  ''' timer on the dialog's message loop plays the user).
  ''' </summary>
  Friend Sub WithDialog(Of T As Form)(ByVal iUser As Action(Of T), ByVal iAction As Action)
    Dim lTimer As New System.Windows.Forms.Timer()
    lTimer.Interval = 50
    AddHandler lTimer.Tick,
      Sub()
        For Each lForm As Form In System.Windows.Forms.Application.OpenForms
          Dim lDialog As T = TryCast(lForm, T)
          If lDialog IsNot Nothing AndAlso lDialog.Visible Then
            lTimer.Stop()
            iUser(lDialog)
            Return
          End If
        Next
      End Sub
    lTimer.Start()
    Try
      iAction()
    Finally
      lTimer.Dispose()
    End Try
  End Sub

  ''' <summary>Runs iAction and hands every modal dialog that opens meanwhile once to iUser.</summary>
  Friend Sub Answering(ByVal iUser As Action(Of Form), ByVal iAction As Action)
    Dim lSeen As New List(Of Form)
    Dim lTimer As New System.Windows.Forms.Timer()
    lTimer.Interval = 50
    AddHandler lTimer.Tick,
      Sub()
        lSeen.RemoveAll(Function(iForm) Not iForm.Visible)
        For Each lForm As Form In System.Windows.Forms.Application.OpenForms.Cast(Of Form).ToArray()
          If lForm.Visible AndAlso lForm.Modal AndAlso Not lSeen.Contains(lForm) Then
            lSeen.Add(lForm)
            iUser(lForm)
          End If
        Next
      End Sub
    lTimer.Start()
    Try
      iAction()
    Finally
      lTimer.Dispose()
    End Try
  End Sub

  ''' <summary>Clicks the button of a message box that gives iResult.</summary>
  Friend Sub Press(ByVal iForm As Form, ByVal iResult As DialogResult)
    For Each lButton As Button In iForm.Controls.OfType(Of Button)()
      If lButton.Visible AndAlso lButton.DialogResult = iResult Then lButton.PerformClick() : Return
    Next
  End Sub

End Module
