Imports System.IO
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

  ''' <summary>Logs on to a fresh copy of the sample data, so that writes stay in a temp folder; returns the copy.</summary>
  Friend Function LogonToCopy() As String
    Dim lCopy As String = Path.Combine(Path.GetTempPath(), "QDStore_" & Guid.NewGuid().ToString("N"))
    Microsoft.VisualBasic.FileIO.FileSystem.CopyDirectory(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data"), lCopy)
    CommunicationFactory.Logon(lCopy)
    QDbMessageManager.MessageList.Clear()
    Return lCopy
  End Function

  ''' <summary>
  ''' Logs on to a fresh copy of the sample data and returns the started designer. What an earlier
  ''' test changed in the open query is dropped, so that the next load does not ask to save it.
  ''' </summary>
  Friend Function Start() As QDbApplicationData
    LogonToCopy()
    If msApplicationData Is Nothing Then
      msApplicationData = New QDbApplicationData()
      msApplicationData.Init()
    End If
    msApplicationData.Query.Changed = False
    Return msApplicationData
  End Function

End Module
