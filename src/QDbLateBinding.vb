' Opens URLs in a browser, preferring to drive one Internet Explorer instance through late-bound
' COM automation and falling back to the shell's URL handler. StartExplorer creates the shared
' automation object, CallUrl reuses it across calls, and EndExplorer releases it. CallUrl probes
' the object before use and restarts it once when it stops responding; every path that ends
' without a live object hands the URL to LaunchWebBrowser instead. Automation errors are
' swallowed, so callers get neither an exception nor any sign of which path was taken.
Imports System.Runtime.InteropServices

Class QDbLateBinding

    ' This class encapsulates the IE-binding.

#Region "late binding: INTERNET EXPLORER"
    ''' <summary>
    ''' The single automation instance shared by all calls; Nothing means none has been started or
    ''' it has been dropped.
    ''' </summary>
    Private Shared mInternetExplorer              As Object = Nothing

#Region "WIN32-API"
    ''' <summary>
    ''' Navigation flags for Navigate; only navNoHistory, navNoReadFromCache and navNoWriteToCache
    ''' are combined below, giving &amp;HE.
    ''' </summary>
    Private Enum BrowserNavConstants
        navOpenInNewWindow = &H1
        navNoHistory = &H2
        navNoReadFromCache = &H4
        navNoWriteToCache = &H8
        navAllowAutosearch = &H10
        navBrowserBar = &H20
        navHyperlink = &H40
    End Enum

    'System-proc um eine URL/Datei im Browser anzuzeigen
    Private Declare Ansi Function ShellExecute Lib "shell32" Alias "ShellExecuteA" (ByVal hWnd As Integer, _
                                         ByVal iOperation As String, _
                                         ByVal iFile As String, _
                                         ByVal iParameters As String, _
                                         ByVal iDirectory As String, _
                                         ByVal iShowCmd As Short) As Integer

#End Region


    ''' <summary>
    ''' Opens an IE window.
    ''' </summary>
    Public Shared Sub StartExplorer(Optional ByVal iTryIeFirst As Boolean = False)

        Try
            ' Any earlier instance is dropped without Quit, so its window stays open.
            mInternetExplorer = Nothing

            ' Automation is tried only when asked for or when IE is registered as the .html
            ' handler; otherwise the field stays Nothing and callers fall back to the shell.
            If iTryIeFirst OrElse IsInternetExplorerDefaultBrowser() Then
                Try
                    mInternetExplorer = CreateObject("InternetExplorer.Application.1")
                Catch ee As Exception
                    mInternetExplorer = Nothing
                End Try
            End If

            If mInternetExplorer IsNot Nothing Then
                mInternetExplorer.Visible = True
                mInternetExplorer.AddressBar = False ' no address bar        not available via late binding. but works.

                ' The wait result is not checked, so the first Navigate goes ahead after 1000
                ' polls even if the page has not settled.
                WaitForIePageLoad(mInternetExplorer, 1000)
                mInternetExplorer.Navigate("about:blank", CType(BrowserNavConstants.navNoHistory Or BrowserNavConstants.navNoReadFromCache Or BrowserNavConstants.navNoWriteToCache, System.Object))

            End If
        Catch e As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Determines whether the default browser is IE.
    ''' </summary>
    Private Shared Function IsInternetExplorerDefaultBrowser() As Boolean

        Dim lHtmlKey As Microsoft.Win32.RegistryKey = Nothing
        Dim lDefaultHtmlClassName As String = ""

        ' Reads the class registered for .html, e.g. "htmlfile", then that class's
        ' "htmlfile\shell\open\command" key, and checks whether the command mentions iexplore.exe
        ' in any letter case. A missing command key leaves lHtmlKey as Nothing and gives False; an
        ' empty class name leaves the .html key itself to be tested.
        Try
            lHtmlKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(".html", False)
        Catch ee As Exception
        End Try


        If lHtmlKey IsNot Nothing Then
            lDefaultHtmlClassName = CType(lHtmlKey.GetValue(""), String)
            If lDefaultHtmlClassName <> "" Then
                Try
                    lHtmlKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(lDefaultHtmlClassName & "\shell\open\command", False)
                Catch ee As Exception
                End Try
            End If
        End If

        If lHtmlKey IsNot Nothing Then
            Return CType(lHtmlKey.GetValue(""), String).ToLower.Contains("iexplore.exe")
        End If


        Return False
    End Function


    ''' <summary>
    ''' Calls an URL within an existing or new IE window.
    ''' </summary>
    Public Shared Sub CallUrl(ByVal iUrl As String, Optional ByVal ilNoIeAutomation As Boolean = False, Optional ByVal iNoReuseOfIE As Boolean = False, Optional ByVal iTryIeFirst As Boolean = False)

        ' Dropping the reference forces a fresh instance to be created; the old window is not
        ' closed.
        If iNoReuseOfIE Then
            mInternetExplorer = Nothing
        End If

        ' When automation is allowed, a missing instance is started first; StartExplorer may still
        ' leave it Nothing.
        If Not ilNoIeAutomation Then
            If mInternetExplorer Is Nothing Then
                StartExplorer(iTryIeFirst)
            End If
        End If

        If ilNoIeAutomation OrElse mInternetExplorer Is Nothing Then
            LaunchWebBrowser(iUrl)
            Exit Sub
        End If


        ' Setting Visible doubles as a check that the instance is still alive; a COMException is
        ' taken to mean its window was closed, so a new instance is started.
        Try
            mInternetExplorer.Visible = True
        Catch e As COMException
            ' object has been closed
            StartExplorer(iTryIeFirst)
        Catch e As Exception
        End Try

        If mInternetExplorer Is Nothing Then
            LaunchWebBrowser(iUrl)
            Exit Sub
        End If

        If mInternetExplorer IsNot Nothing Then

            Try
                mInternetExplorer.Visible = True

                ' One retry: if waiting or navigating fails, a new instance is started and the
                ' navigation is repeated once; a failure on that retry goes to the outer handler.
                Try
                    WaitForIePageLoad(mInternetExplorer, 1000)
                    mInternetExplorer.Navigate(iUrl, CType(BrowserNavConstants.navNoHistory Or BrowserNavConstants.navNoReadFromCache Or BrowserNavConstants.navNoWriteToCache, System.Object))
                Catch ee As Exception
                    StartExplorer(iTryIeFirst)
                    If mInternetExplorer Is Nothing Then
                        LaunchWebBrowser(iUrl)
                        Exit Sub
                    End If
                    WaitForIePageLoad(mInternetExplorer, 1000)
                    mInternetExplorer.Navigate(iUrl, CType(BrowserNavConstants.navNoHistory Or BrowserNavConstants.navNoReadFromCache Or BrowserNavConstants.navNoWriteToCache, System.Object))
                End Try

                ' Shows again the address bar that StartExplorer hid, once a real URL has been
                ' requested.
                mInternetExplorer.AddressBar = True
            Catch ex As Exception
            End Try

            ' Pauses the caller for half a second after each automated navigation.
            System.Threading.Thread.Sleep(500)
            
        End If

    End Sub

    ''' <summary>
    ''' waits until an ie-page has been loaded
    ''' </summary>
    ''' <param name="iIE">the ie object to wait for. can be Nothing.</param>
    ''' <returns>true if page has been loaded before timeout, otherwise false</returns>
    Private Shared Function WaitForIePageLoad(ByVal iIE As Object, Optional ByVal iMaxWaitMillisec As Integer = 1000) As Boolean

        Dim lCounts As Integer = 0
        Dim l_return As Boolean = False
        If iIE IsNot Nothing Then
            Try
                ' The limit counts polls of Sleep(1), not measured time, so the real wait can
                ' exceed iMaxWaitMillisec milliseconds. A poll succeeds only when Busy is False
                ' and ReadyState equals 4.
                While (lCounts < iMaxWaitMillisec)

                    If (iIE.Busy Or iIE.ReadyState <> 4) Then
                        lCounts += 1
                        Threading.Thread.Sleep(1)
                    Else
                        l_return = True
                        Exit While
                    End If
                End While
            Catch ex As Exception
                ' Any failure while querying the object ends the wait with False; under an
                ' attached debugger, execution stops here first.
                If System.Diagnostics.Debugger.IsAttached Then
                    System.Diagnostics.Debugger.Break()
                End If
            End Try
        End If
        Return l_return
    End Function

    ''' <summary>
    ''' Closes the IE window.
    ''' </summary>
    Public Shared Sub EndExplorer()
        ' Errors from Quit are ignored, and the reference is cleared either way, so the next
        ' CallUrl starts a new instance.
        If mInternetExplorer IsNot Nothing Then
            Try
                mInternetExplorer.Quit()
            Catch ex As Exception
            End Try
            mInternetExplorer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Shows a URL in a web browser.
    ''' </summary>
    Private Shared Function LaunchWebBrowser(ByVal iUrl As String) As Boolean
        Try
            ' Passes a null window handle, the "open" verb, no parameters or directory, and show
            ' command 1; ShellExecute reports success with a value above 32.
            Return ShellExecute(0, "open", iUrl, "", "", 1) > 32
        Catch lNoShell As DllNotFoundException
            ' Without Windows' shell32 (Mono) the desktop's URL handler xdg-open opens it; False when there is
            ' none or it ends at once with an error (no browser), as ShellExecute's code 32 or below.
            Try
                Dim lOpen As Process = Process.Start("xdg-open", iUrl)
                Return Not lOpen.WaitForExit(2000) OrElse lOpen.ExitCode = 0
            Catch
                Return False
            End Try
        End Try
    End Function
#End Region


End Class
