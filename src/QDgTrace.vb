' Optional tracing to a text file in the TEMP folder. TraceActive must be set before AddListener,
' which then recreates the file and attaches a listener to System.Diagnostics.Trace; WriteLine
' forwards to Trace only while tracing is active, and DisplayTrace opens the file in Notepad.
Imports System.Diagnostics
Imports System.IO

Imports com.sap.bi.et.Common

Friend NotInheritable Class QDgTrace

#Region "Member variables"
    Private Shared msTraceActive As Boolean
    Private Shared msTraceFile As StreamWriter
    Private Const cTraceFileName As String = "BexQueryDesignerTrace.txt"
#End Region

    Private Const cTraceKey As String = "Trace\"

#Region "Properties"
    Friend Shared Property TraceActive() As Boolean
        Get
            Return msTraceActive
        End Get
        Set(ByVal Value As Boolean)
            msTraceActive = Value
        End Set
    End Property

    Public Shared ReadOnly Property TraceFileName() As String
        Get
            Return Path.Combine(Environment.GetEnvironmentVariable("TEMP"), cTraceFileName)
        End Get
    End Property

#End Region
#Region "Methods"
    Public Shared Sub WriteLine(ByVal iMessage As String)
        If msTraceActive Then
            Trace.WriteLine(iMessage)
        End If
    End Sub

    Friend Shared Sub AddListener()
        Dim lFileName As String

        lFileName = TraceFileName

        If TraceActive Then
            ' An existing file is deleted, so each session starts with an empty trace.
            If File.Exists(lFileName) Then
                File.Delete(lFileName)
            End If
            msTraceFile = File.CreateText(lFileName)
            ' Each line goes straight to disk, so the file is readable even if the writer is never
            ' closed.
            msTraceFile.AutoFlush = True
            Trace.Listeners.Add(New TextWriterTraceListener(msTraceFile))
        End If

        ' Runs even when tracing is off, in which case WriteLine drops the message.
        WriteLine(QDgGlobal.DisplayClassAndMethod() & "- Added a tracelistener for Query Designer version: " & QDgDebug.Version)
    End Sub

    Public Shared Sub DisplayTrace()
        Dim lProcessInfo As New ProcessStartInfo
        Dim lProcess As Process


        lProcessInfo.FileName = "notepad.exe"
        lProcessInfo.Arguments = TraceFileName
        lProcessInfo.WindowStyle = ProcessWindowStyle.Normal
        lProcessInfo.UseShellExecute = False
        lProcessInfo.CreateNoWindow = True
        lProcess = New Process
        lProcess.StartInfo = lProcessInfo
        lProcess.Start()
    End Sub
#End Region

End Class
