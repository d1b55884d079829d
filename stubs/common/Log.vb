' Stands in for the maker's application log (com.sap.bi.et.common.appl.Log): trace lines, and the
' Debug and Trace asserts, written to the trace file that OpenTrace opens (see BExTrace).
Namespace com.sap.bi.et.common.appl

    ''' <summary>
    ''' The application log. Every entry goes to the trace listeners and, once OpenTrace has run,
    ''' to the trace file. A failed Trace assert also shows the assert popup (BExMsg).
    ''' </summary>
    Public NotInheritable Class Log

        ''' <summary>Level of a pushed entry.</summary>
        Public Enum Level As Integer
            Info = 0
        End Enum

        Private Sub New()
        End Sub

        ''' <summary>Opens the trace file of the tool iName; later entries are appended to it.</summary>
        Public Shared Sub OpenTrace(ByVal iName As String)
            BExTrace.Open(iName)
        End Sub

        ''' <summary>Writes iMessage at iLevel. iContext is written too when given.</summary>
        Public Shared Sub Push(ByVal iLevel As Level, ByVal iMessage As String, ByVal iContext As Object)
            BExTrace.Write(iLevel.ToString(), iMessage, iContext)
        End Sub

        ''' <summary>Developer asserts: a failure is only written to the trace.</summary>
        Public NotInheritable Class Debug

            Private Sub New()
            End Sub

            Public Shared Sub Assert(ByVal iCondition As Boolean, ByVal iMessage As String, Optional ByVal iDetail As String = "")
                If Not iCondition Then
                    Fail(iMessage, iDetail)
                End If
            End Sub

            Public Shared Sub Fail(ByVal iMessage As String, Optional ByVal iDetail As String = "")
                BExTrace.Write("Debug assert", iMessage, iDetail)
            End Sub

            ''' <summary>Fails when iCondition is False, naming the file and method.</summary>
            Public Shared Sub AssertShouldNotHappen(ByVal iCondition As Boolean, ByVal iFileName As String, ByVal iMethod As String)
                If Not iCondition Then
                    Fail("Should not happen: " & iMethod, iFileName)
                End If
            End Sub

        End Class

        ''' <summary>Runtime asserts: a failure is written to the trace and shown in the assert popup.</summary>
        Public NotInheritable Class Trace

            Private Sub New()
            End Sub

            Public Shared Sub Assert(ByVal iCondition As Boolean, ByVal iMessage As String, Optional ByVal iDetail As String = "")
                If Not iCondition Then
                    Fail(iMessage, iDetail)
                End If
            End Sub

            Public Shared Sub Fail(ByVal iMessage As String, Optional ByVal iDetail As String = "")
                BExTrace.Write("Assert", iMessage, iDetail)
                BExMsg.BExAssertMessagePopup.Show(iMessage)
            End Sub

            ''' <summary>Writes an exception that nobody caught, with its stack.</summary>
            Public Shared Sub Exception(ByVal iException As System.Exception, ByVal iContext As Object)
                BExTrace.Write("Exception", iException.ToString(), iContext)
                BExMsg.BExAssertMessagePopup.Show(iException.Message)
            End Sub

        End Class

    End Class

End Namespace
