' Stands in for the maker's assert popup (com.sap.bi.et.common.BExMsg.BExAssertMessagePopup).
Imports System.Windows.Forms

Namespace com.sap.bi.et.common.BExMsg

    ''' <summary>
    ''' Shows a failed runtime assert to the user, once the tool has called Init. Before Init
    ''' (a host that never started the tool) the assert is only traced.
    ''' </summary>
    Public NotInheritable Class BExAssertMessagePopup

        Private Shared mInitialized As Boolean
        Private Shared mTitle As String = ""
        Private Shared mTraceFileName As String = ""
        Private Shared mToolInfo As String = ""

        Private Sub New()
        End Sub

        ''' <summary>True: the popup also shows iToolInfo from Init.</summary>
        Public Shared Property DisplayToolInfo As Boolean

        ''' <param name="iTitle">Caption of the popup</param>
        ''' <param name="iTraceFileName">The trace file the popup points to</param>
        ''' <param name="iOwner">Owner window, or Nothing</param>
        ''' <param name="iToolInfo">Version text of the tool</param>
        Public Shared Sub Init(ByVal iTitle As String, ByVal iTraceFileName As String, ByVal iOwner As Object, ByVal iToolInfo As String)
            mTitle = iTitle
            mTraceFileName = iTraceFileName
            mToolInfo = iToolInfo
            mInitialized = True
        End Sub

        Friend Shared Sub Show(ByVal iMessage As String)
            If Not mInitialized Then Return
            Dim lText As String = iMessage
            If DisplayToolInfo Then
                lText &= Environment.NewLine & Environment.NewLine & mToolInfo
            End If
            If mTraceFileName <> "" Then
                lText &= Environment.NewLine & "Trace: " & mTraceFileName
            End If
            MessageBox.Show(lText, mTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Sub

    End Class

End Namespace
