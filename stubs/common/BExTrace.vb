' Stands in for the maker's trace file service (com.sap.bi.et.common.BExTrace).
Imports System.IO

Namespace com.sap.bi.et.common

    ''' <summary>The trace file that Log writes to.</summary>
    Public NotInheritable Class BExTrace

        Private Shared mFileName As String = ""
        Private Shared ReadOnly mLock As New Object

        Private Sub New()
        End Sub

        ''' <summary>Path of the trace file opened by Log.OpenTrace; "" before that.</summary>
        Public Shared Function GetTraceFileName() As String
            Return mFileName
        End Function

        ''' <summary>The trace file of tool iName lives in the temp folder.</summary>
        Friend Shared Sub Open(ByVal iName As String)
            SyncLock mLock
                mFileName = Path.Combine(Path.GetTempPath(), iName & "_trace.log")
            End SyncLock
        End Sub

        Friend Shared Sub Write(ByVal iKind As String, ByVal iMessage As String, ByVal iDetail As Object)
            Dim lLine As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & iKind & ": " & iMessage
            If iDetail IsNot Nothing AndAlso iDetail.ToString() <> "" Then
                lLine &= " (" & iDetail.ToString() & ")"
            End If
            System.Diagnostics.Trace.WriteLine(lLine)
            SyncLock mLock
                If mFileName <> "" Then
                    Try
                        File.AppendAllText(mFileName, lLine & Environment.NewLine)
                    Catch lException As IOException
                        ' A trace that cannot be written must not stop the tool.
                    End Try
                End If
            End SyncLock
        End Sub

    End Class

End Namespace
