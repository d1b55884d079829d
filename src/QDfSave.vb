' Asks the user for a description and a technical name, and checks the name against the server
' before accepting it. Save fills the two text boxes and shows the form modally. It copies the
' edited values back only when the OK handler has accepted them. The OK handler first runs the
' character check and then the existence check. Both call the server through
' CommunicationFactory.RZX0 and turn a BExRfcException into a nonzero error code. The shared check
' functions also work without an instance: they either show errors through QDbMessageManager or,
' in the variants ending in 2, return them in a message list.
Option Explicit On 

Imports System.Windows.Forms
Imports System.ComponentModel
Imports com.sap.bi.et.Communication


Friend Class QDfSave
    Inherits QDfForm
    Implements IQDControl

#Region "Properties ..."

    Private mTechnicalNamePresentation As QDeTechnicalNamePresentation
    ''' <summary>
    ''' Set only by the OK handler after both checks pass; Save reads it once ShowDialog returns.
    ''' </summary>
    Private mOk As Boolean
#End Region

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

#Region "Base class"

    ''' <summary>
    ''' Only forwards to the base form so the cursor is reachable through IQDControl;
    ''' CheckCharacters and CheckName set it around their server calls.
    ''' </summary>
    Public Overloads Overrides Property Cursor() As System.Windows.Forms.Cursor Implements IQDControl.Cursor
        Get
            Return MyBase.Cursor
        End Get
        Set(ByVal Value As System.Windows.Forms.Cursor)
            MyBase.Cursor = Value
        End Set
    End Property

#End Region

#Region "IQDControl implementation"

    ''' <summary>
    ''' The dialog has no context menu, images or commands, so these interface members do nothing.
    ''' </summary>
    Public Sub InitContextMenu(ByVal iPopupMenuManager As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenusManager, _
                               ByVal iPopupMenu As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu) _
                                       Implements IQDControl.InitContextMenu
    End Sub
    Public Sub InitImageLists() Implements IQDControl.InitImageLists
    End Sub
    Public Sub InitCommands() Implements IQDControl.InitCommands
    End Sub
    ''' <summary>
    ''' Called from OnLoad, so the label and button texts are taken from the text pool by key each
    ''' time the form loads.
    ''' </summary>
    Public Sub InitTexts() Implements IQDControl.InitTexts
        oLabelText.Text = QDgGlobal.TextPool("270", "Description")
        oLabelName.Text = QDgGlobal.TextPool("269", "Technical name")
        oButtonOk.Text = QDgGlobal.TextPool("ZZO", "OK")
        oButtonCancel.Text = QDgGlobal.TextPool("ZZN", "Cancel")
    End Sub
#End Region

#Region "properties"
    Public Property TechnicalNamePresentation() As QDeTechnicalNamePresentation Implements IQDControl.TechnicalNamePresentation
        Get
            Return mTechnicalNamePresentation
        End Get
        Set(ByVal Value As QDeTechnicalNamePresentation)
            mTechnicalNamePresentation = Value
        End Set
    End Property


    ''' <summary>
    ''' Uppercases in both directions, so the checks and the caller always get the name in upper
    ''' case, e.g. 'zq_sales' is read back as 'ZQ_SALES'.
    ''' </summary>
    Private Property TechnicalName() As String
        Get
            Return oTextBoxName.Text.ToUpper
        End Get

        Set(ByVal Value As String)
            oTextBoxName.Text = Value.ToUpper
        End Set
    End Property

#End Region

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        InitTexts()
    End Sub

    ''' <summary>
    ''' cText and cName are in-out: they prefill the boxes and are overwritten only on OK. On Cancel
    ''' or closing the window they keep the caller's values and the result is False.
    ''' </summary>
    Public Function Save(ByVal iTitle As String, ByRef cText As String, ByRef cName As String) As Boolean
        Me.Text = iTitle
        oTextBoxText.Text = cText
        Me.TechnicalName = cName
        ' OK only ends the dialog, so mOk must be reset before each showing. Otherwise a reused
        ' instance would report OK from an earlier call.
        mOk = False
        ' Makes typed characters appear in upper case; the prefilled value was already uppercased
        ' by the TechnicalName setter.
        oTextBoxName.CharacterCasing = CharacterCasing.Upper
        Me.ShowDialog()
        If mOk Then
            cText = oTextBoxText.Text
            cName = TechnicalName
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns True only when the server name check leaves the error code at zero. A blank or
    ''' whitespace-only name makes no server call and reports message 22 through
    ''' QDbMessageManager.Message. It then returns False, the function's default, because no value
    ''' is assigned on that path.
    ''' </summary>
    Public Shared Function sCheckCharacters(ByVal iName As String) As Boolean
        Dim iErrorCode As Integer
        Dim iException As BExRfcException
        iErrorCode = 0
        iException = Nothing
        If iName.Trim <> "" Then
            Try
                CommunicationFactory.RZX0.rszxComponentNameCheck(iName, iErrorCode)
            Catch exc As BExRfcException
                iException = exc
                ' A server exception becomes a nonzero code, so the result below is False and the
                ' caught exception is handed to GetServerError.
                iErrorCode = 20000
            End Try
            sCheckCharacters = iErrorCode = 0
            If Not sCheckCharacters Then
                QDbMessageManager.GetServerError(iErrorCode, iException, 1, "")
            End If
        Else
            QDbMessageManager.Message(QDeAreaType.Nil, QDeMessageType.Error, 22, "R9E", "", "", "", "", False)
        End If
    End Function

    ''' <summary>
    ''' Same check as sCheckCharacters, but server errors go into eMessageList through
    ''' GetServerError2. For a blank name, eMessageList is replaced by a new list holding message
    ''' 22, which is also shown directly, and the result is False.
    ''' </summary>
    Public Shared Function sCheckCharacters2(ByVal iName As String, ByRef eMessageList As QDcMessage) As Boolean
        Dim iErrorCode As Integer
        Dim iException As BExRfcException
        iErrorCode = 0
        iException = Nothing
        If iName.Trim <> "" Then
            Try
                CommunicationFactory.RZX0.rszxComponentNameCheck(iName, iErrorCode)
            Catch exc As BExRfcException
                iException = exc
                iErrorCode = 20000
            End Try
            sCheckCharacters2 = iErrorCode = 0
            If Not sCheckCharacters2 Then
                QDbMessageManager.GetServerError2(iErrorCode, iException, eMessageList, 1, "")
            End If
        Else
            eMessageList = New QDcMessage(QDgGlobal.DisplayClassAndMethod())
            eMessageList.Add(New QDbMessage(Nothing, QDeAreaType.Nil, QDeMessageType.Error, 22, "", "", "", ""), False)
            QDbMessageManager.Message(QDeAreaType.Nil, QDeMessageType.Error, 22, "R9E", "", "", "", "", False)
        End If
    End Function

    ''' <summary>
    ''' Instance wrapper that shows the wait cursor during the server round trip; DoEvents lets the
    ''' cursor change paint before the blocking call. An empty string returns False without any
    ''' message, unlike a whitespace-only name, which reaches sCheckCharacters.
    ''' </summary>
    Public Function CheckCharacters(ByVal iName As String) As Boolean
        If iName = "" Then Return False
        Me.Cursor = Cursors.WaitCursor
        QDgGlobal.DoEvents()
        CheckCharacters = sCheckCharacters(iName)
        Me.Cursor = Cursors.Default
    End Function

    ''' <summary>
    ''' Asks the server whether a component with this name exists and collects the resulting
    ''' messages. The name is accepted only if no remaining message is an error and, when
    ''' iWithMessage is set, the component is held in memory; otherwise the duplicate-name box is
    ''' shown. An empty name returns False without a server call.
    ''' </summary>
    Public Shared Function sCheckName(ByVal iName As String, Optional ByVal iWithMessage As Boolean = True) As Boolean
        Dim iTextPool As String
        Dim iTextPoolClass As String
        Dim iIsInMemory As Boolean
        Dim iTextIsForRemote As String
        Dim iTextDefaultName As String
        Dim iERPTechnicalName As String
        Dim iErrorCode As Integer
        Dim iException As BExRfcException
        Dim iMessageList As QDcMessage
        Dim iMessage As QDbMessage
        Dim lOk As Boolean
        Dim lSeveralMessages As Boolean


        lSeveralMessages = False
        lOk = False
        iTextPool = ""
        iTextPoolClass = ""
        If iName <> "" Then
            iException = Nothing
            Try
                CommunicationFactory.RZX0.rszxComponentExist(iName, _
                                                             "", _
                                                             True, _
                                                             False, _
                                                             False, _
                                                             iTextPool, _
                                                             iTextPoolClass, _
                                                             iIsInMemory, _
                                                             iTextIsForRemote, _
                                                             iTextDefaultName, _
                                                             iERPTechnicalName, _
                                                             iErrorCode)
            Catch exc As BExRfcException
                iException = exc
                iErrorCode = 20000
            End Try
            QDbMessageManager.GetServerError(iErrorCode, iException, iMessageList, 1, "")
            lOk = True
            ' ToArray loops over a copy, so removing from the list inside the loop is allowed.
            ' Messages numbered 23 of class R9 are dropped and neither affect the result nor
            ' trigger the display. Any other message whose type is Error or above makes lOk False.
            For Each iMessage In iMessageList.ToArray
                If iMessage.Number = 23 AndAlso iMessage.Class = "R9" Then
                    iMessageList.Remove(iMessage)
                Else
                    lOk = lOk AndAlso iMessage.MessageType < QDeMessageType.Error
                    lSeveralMessages = True
                End If
            Next

            If lOk Then
                ' iIsInMemory is returned by rszxComponentExist; when it is set, the existing
                ' component is accepted.
                If iIsInMemory Then
                    lOk = True
                ElseIf iWithMessage Then
                    QDgGlobal.MessageBox(QDgGlobal.TextPool("ZVN", "Component '&1' already exists on server, choose an other technical name", iName), _
                                         QDgGlobal.TextPool("ZVM", "Duplicate technical name"), _
                                         System.Windows.Forms.MessageBoxButtons.OK, _
                                         MessageBoxIcon.None, _
                                         MessageBoxDefaultButton.Button1, _
                                         MessageBoxOptions.DefaultDesktopOnly)
                    lOk = False
                End If
            End If
            ' Any message other than the dropped ones is published to the main window's error
            ' display, even when the name was accepted.
            If lSeveralMessages Then
                QDbMessageManager.MessageList = iMessageList
                QDbMessageManager.MainWindow.DisplayErrorsThreadSafe()
            End If
        End If
        sCheckName = lOk
    End Function

    ''' <summary>
    ''' Variant that reports through eErrorList instead of a message box: a component not held in
    ''' memory adds message 21 with the name and fails. If GetServerError2 leaves eErrorList as
    ''' Nothing, the in-memory test is skipped and the result is True.
    ''' </summary>
    Public Shared Function sCheckName2(ByVal iName As String, ByRef eErrorList As QDcMessage) As Boolean
        Dim iTextPool As String
        Dim iTextPoolClass As String
        Dim iIsInMemory As Boolean
        Dim iTextIsForRemote As String
        Dim iTextDefaultName As String
        Dim iERPTechnicalName As String
        Dim iErrorCode As Integer
        Dim iException As BExRfcException
        Dim iMessage As QDbMessage
        Dim lOk As Boolean

        lOk = False
        iTextPool = ""
        iTextPoolClass = ""
        If iName <> "" Then
            iException = Nothing
            Try
                CommunicationFactory.RZX0.rszxComponentExist(iName, _
                                                             "", _
                                                             True, _
                                                             False, _
                                                             False, _
                                                             iTextPool, _
                                                             iTextPoolClass, _
                                                             iIsInMemory, _
                                                             iTextIsForRemote, _
                                                             iTextDefaultName, _
                                                             iERPTechnicalName, _
                                                             iErrorCode)
            Catch exc As BExRfcException
                iException = exc
                iErrorCode = 20000
            End Try
            QDbMessageManager.GetServerError2(iErrorCode, iException, eErrorList, 1, "")
            lOk = True
            If Not eErrorList Is Nothing Then
                For Each iMessage In eErrorList.ToArray
                    If iMessage.Number = 23 AndAlso iMessage.Class = "R9" Then
                        eErrorList.Remove(iMessage)
                    Else
                        lOk = lOk AndAlso iMessage.MessageType < QDeMessageType.Error
                    End If
                Next

                If lOk Then
                    If iIsInMemory Then
                        lOk = True          ' already existing in memory -> OK
                    Else
                        eErrorList.Add(New QDbMessage(Nothing, QDeAreaType.PropertySelector, QDeMessageType.Error, 21, iName, "", "", ""), False)
                        lOk = False
                    End If
                End If
                ' Unlike sCheckName, the list is shown whenever anything remains in it, including
                ' the message 21 added above.
                If eErrorList.Count > 0 Then
                    QDbMessageManager.MessageList = eErrorList
                    QDbMessageManager.MainWindow.DisplayErrorsThreadSafe()
                    QDbMessageManager.ServerErrorsFetched = True    ' avoid more than once error handling
                End If
            End If
        End If
        sCheckName2 = lOk
    End Function

    ''' <summary>
    ''' Same wait-cursor wrapper as CheckCharacters, returning sCheckName's result.
    ''' </summary>
    Public Function CheckName(ByVal iName As String, Optional ByVal iWithMessage As Boolean = True) As Boolean
        If iName = "" Then Return False
        Dim check As Boolean
        Me.Cursor = Cursors.WaitCursor
        QDgGlobal.DoEvents()
        check = sCheckName(iName, iWithMessage)
        Me.Cursor = Cursors.Default
        Return check
    End Function


#Region "Event handling"
    Private Sub oButtonOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles oButtonOk.Click
        Dim lOk As Boolean

        ' The character check runs first, so the existence query only sees names that passed it.
        ' If either check fails, mOk stays False and the dialog stays open for correction.
        lOk = sCheckCharacters(TechnicalName)
        If lOk Then lOk = CheckName(TechnicalName, True)
        If lOk Then
            mOk = True
            ' The DialogResult ends ShowDialog (Hide leaves the owner disabled under Mono) and keeps
            ' the controls, so Save can still read both text boxes.
            Me.DialogResult = DialogResult.OK
        End If
    End Sub
#End Region
End Class
