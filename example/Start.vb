' The host's part and no more: logs on to the back-end stand-in and starts the query designer as an
' application. Arguments: [data folder] [query name] or [data folder] --infoprovider NAME.
Imports System.Collections.Generic
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.QueryDesigner

Module Start

  <STAThread()>
  Sub Main(ByVal iArgs As String())
    Dim lArgs As New List(Of String)(iArgs)
    Dim lInfoProvider As String = Nothing
    Dim lAt As Integer = lArgs.IndexOf("--infoprovider")
    If lAt >= 0 AndAlso lAt + 1 < lArgs.Count Then
      lInfoProvider = lArgs(lAt + 1)
      lArgs.RemoveRange(lAt, 2)
    End If
    Dim lData As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")
    If lArgs.Count > 0 Then lData = lArgs(0)
    CommunicationFactory.Logon(lData)
    Using lDesigner As New QDbQueryDesigner()
      If lInfoProvider IsNot Nothing Then
        lDesigner.InfoProviderName = lInfoProvider
      ElseIf lArgs.Count > 1 Then
        lDesigner.QueryName = lArgs(1)
      End If
      lDesigner.Run(True)
    End Using
  End Sub

End Module
