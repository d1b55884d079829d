' Stands in for the maker's file services (com.sap.bi.et.common.BExFileServices): a scratch folder
' for temporary files.
Imports System.IO

Namespace com.sap.bi.et.common

    ''' <summary>Temporary files of the tools, kept in one scratch folder under the temp path.</summary>
    Public NotInheritable Class BExFileServices

        Private Shared mCounter As Integer

        Private Sub New()
        End Sub

        Private Shared ReadOnly Property ScratchDirectory() As String
            Get
                Return Path.Combine(Path.GetTempPath(), "BExScratch")
            End Get
        End Property

        ''' <summary>A new, unused file name in the scratch folder, ending in iExtension.</summary>
        Public Shared Function GetScratchFilename(ByVal iExtension As String) As String
            Directory.CreateDirectory(ScratchDirectory)
            Dim lNumber As Integer = Threading.Interlocked.Increment(mCounter)
            Return Path.Combine(ScratchDirectory, Process.GetCurrentProcess().Id & "_" & lNumber & iExtension)
        End Function

        ''' <summary>Writes iText into iFileName, replacing the file.</summary>
        Public Shared Sub StringToFile(ByVal iFileName As String, ByVal iText As String)
            File.WriteAllText(iFileName, iText)
        End Sub

        ''' <summary>The file: URL of iFileName.</summary>
        Public Shared Function ResolveFilenameAsURL(ByVal iFileName As String) As String
            Return New Uri(Path.GetFullPath(iFileName)).AbsoluteUri
        End Function

        ''' <summary>Deletes the scratch files; files still in use stay.</summary>
        Public Shared Sub CleanUpScratchDirectory()
            If Not Directory.Exists(ScratchDirectory) Then Return
            For Each lFile As String In Directory.GetFiles(ScratchDirectory)
                Try
                    File.Delete(lFile)
                Catch lException As IOException
                Catch lException As UnauthorizedAccessException
                End Try
            Next
        End Sub

    End Class

End Namespace
