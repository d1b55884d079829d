' Base for commands that open and close a view control in the main window. Subclasses call the
' five-argument Init to bind an area type, which IsAreaType compares against. ExecuteCommand
' resolves OpenMode against the checked state and asks the main window to show or hide
' ViewControl. OnCommandChanged closes the view when the command becomes hidden or disabled.
Option Strict On

Friend MustInherit Class QDbCommandViewBase
    Inherits QDbCommandBase

    Protected pViewControl As System.Windows.Forms.Control
    Protected pAreaType As QDeAreaType
    Protected pOpenMode As QDeViewOpenMode = QDeViewOpenMode.Toggle

    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        pIsAsync = False
        pIsThreaded = False
        pIsUndoable = False
        pIsChanging = False
        pIsContextDependent = False
        pMultiselectType = QDeMultiselect.NoSelectNeeded
    End Sub

    Protected Overridable Overloads Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String, ByVal iAreaType As QDeAreaType)
        ' The four-argument overload runs first so the flags are set before the area type is
        ' stored.
        Init(iName, iIconId, iTextKey, iDefaultText)
        pAreaType = iAreaType
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

    Public Overridable Overloads Property ViewControl() As System.Windows.Forms.Control
        Get
            Return pViewControl
        End Get
        Set(ByVal Value As System.Windows.Forms.Control)
            pViewControl = Value
        End Set
    End Property

    Default Public Overridable Overloads ReadOnly Property IsAreaType(ByVal iAreaType As QDeAreaType) As Boolean
        Get
            Return pAreaType = iAreaType
        End Get
    End Property

    Public Property OpenMode() As QDeViewOpenMode
        Get
            Return pOpenMode
        End Get
        Set(ByVal Value As QDeViewOpenMode)
            pOpenMode = Value
        End Set
    End Property

    Protected Overrides Function ExecuteCommand() As Boolean
        Dim lOpen As Boolean
        With Me.MainWindow
            Dim lVisible As Boolean = .ViewControlClosable(Me.ViewControl)
            Select Case OpenMode
                Case QDeViewOpenMode.Toggle
                    ' Toggle opens the view unless the command is checked and the control is
                    ' reported visible. For example, a checked command whose control is not
                    ' visible reopens it instead of closing it.
                    lOpen = Not Checked OrElse Not lVisible
                Case QDeViewOpenMode.Open
                    lOpen = True
                Case QDeViewOpenMode.Close
                    lOpen = False
            End Select
            .DoViewCommand(Me.ViewControl, lOpen)
            ' The reset makes an Open or Close set by a caller apply to this execution only.
            pOpenMode = QDeViewOpenMode.Toggle
        End With
    End Function

    Public Overrides ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
        Get
            Dim lValue As String = MyBase.Description(iDescriptionType)
            If iDescriptionType = QDeDescriptionType.Tooltip Then
                If Checked Then
                    ' &1 receives the base tooltip, which is marked this way while the view is
                    ' checked.
                    lValue = QDgGlobal.TextPool("ZXV", "&1 (Visible)", lValue)
                End If
            End If
            Return lValue
        End Get
    End Property

    Protected Overrides Sub OnCommandChanged(ByVal iE As QDaEventArgs)
        MyBase.OnCommandChanged(iE)
        If Not MainWindow Is Nothing AndAlso Not Me.ViewControl Is Nothing Then
            ' AndAlso binds tighter than OrElse, so a hidden command always closes the view. A
            ' disabled one closes it only when DisableAllCommands is not set.
            If Not Visible OrElse Not Enabled AndAlso Not QDbCommandBase.DisableAllCommands Then
                MainWindow.DoViewCommand(Me.ViewControl, False)
            End If
        End If
    End Sub
    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        If CurrentQuery Is Nothing Then
            SetVisibility(True, False, iForce)
        Else
            ' Without a query the entry stays visible but disabled. With one, it is enabled once
            ' the query is no longer initial.
            SetVisibility(True, Not CurrentQuery.IsInitial, iForce)
        End If
    End Sub
End Class
