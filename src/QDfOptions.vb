' Options form that loads the user's settings for technical-name display, predefined layout,
' tester texts and external help into its controls, then writes each edit straight back to
' QDgUserSettings. The constructor sets captions, and OnLoad calls Init to fill the controls under
' the mIsInit flag. After that, the change handlers persist edits, and the layout and name-display
' handlers also pass them to the command manager. Layout-change events from the shared options
' object are forwarded to pCommandManager, which Initialize creates.
Option Strict Off
Option Explicit On
Friend Class QDfOptions
	Inherits QDfForm
	
	''' <summary>
	''' Shared options object; WithEvents lets OnQDLayoutChangedHandler react to its QDLayoutChanged
	''' event.
	''' </summary>
	Private WithEvents mOptions As QDbOptions = QDgGlobal.Options
	''' <summary>
	''' True only while Init fills the controls, so the change handlers ignore events that the code
	''' raised rather than the user.
	''' </summary>
	Private mIsInit As Boolean = False
	
	
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
		OnNew()
	End Sub
	
	
	Public Overloads Sub Initialize(ByVal iApplicationData As QDbApplicationData)
		' Creates the command manager only on the first call, so a repeated Initialize keeps the
		' existing one and ignores the new application data.
		If pCommandManager Is Nothing Then
			pCommandManager = New QDbCommandManager(iApplicationData, Me)
		End If
    End Sub
	
	Private Sub OnNew()
		
        Me.oLblTechnicalNamePresentation.Text = QDgGlobal.TextPool("339", "Display as...")
		
		' Radio captions come from the same commands that the layout handler later executes, so
		' labels and actions stay paired.
		oRdbQDLayout1.Text = QDbApplicationData.Commands().Item("PredefinedDefault").Description(QDeDescriptionType.text)
		oRdbQDLayout2.Text = QDbApplicationData.Commands().Item("PredefinedOldQueryDesigner").Description(QDeDescriptionType.text)
		
        Me.oGrbQDLayout.Text = QDgGlobal.TextPool("ZXT", "Predefined layout")
        Me.oCbxDisplayTextsForTesters.Text = QDgGlobal.TextPool("597", "Texts for Automatic Tests")
		oChkHelpExtern.Text = "Launch Help in external Browser"
	End Sub
	
	Protected Overrides Sub OnLoad(ByVal e As EventArgs)
		MyBase.OnLoad(e)
		Init()
    End Sub

    Private Sub oToolBar_ButtonClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles oToolBar.ButtonClick
        If e.Button Is oDefault Then
            ' Restores default options on the shared object; the form's controls are not reloaded
            ' here.
            QDgGlobal.Options.LoadDefault()
        End If
    End Sub
	

	Protected Sub OnQDLayoutChangedHandler() Handles mOptions.QDLayoutChanged
		' Depends on Initialize having set pCommandManager before the event fires.
		mOptions.DoLayoutCommand(pCommandManager)
	End Sub
	
	
	Private Sub Init()
		Dim lList As New ArrayList
		mIsInit = True
		
		lList.Add(QDbApplicationData.Commands().Item("TechnicalNameText").Description(QDeDescriptionType.buttontext))
		lList.Add(QDbApplicationData.Commands().Item("TechnicalNameTextKey").Description(QDeDescriptionType.buttontext))
		lList.Add(QDbApplicationData.Commands().Item("TechnicalNameKeyText").Description(QDeDescriptionType.buttontext))
		lList.Add(QDbApplicationData.Commands().Item("TechnicalNameKey").Description(QDeDescriptionType.buttontext))
		
		' Setting the data source can raise SelectedIndexChanged, which mIsInit suppresses.
		oCmbTechnicalNamePresentation.DataSource = lList
		
		
		' Maps the stored value to the list order Text, TextKey, KeyText, Key: stored 2 selects
		' index 1 and stored 1 selects index 2. Any other value leaves the default selection in
		' place.
		Select Case QDgUserSettings.TechnicalNamePresentation
			Case 0
				oCmbTechnicalNamePresentation.SelectedIndex = 0
			Case 2
				oCmbTechnicalNamePresentation.SelectedIndex = 1
			Case 1
				oCmbTechnicalNamePresentation.SelectedIndex = 2
			Case 3
				oCmbTechnicalNamePresentation.SelectedIndex = 3
		End Select
		
		' Any layout other than Default checks the second radio button.
		If QDgUserSettings.Layout = QDeLayout.Default Then
			oRdbQDLayout1.Checked = True
			oRdbQDLayout2.Checked = False
		Else
			oRdbQDLayout1.Checked = False
			oRdbQDLayout2.Checked = True
		End If
		
		oCbxDisplayTextsForTesters.Checked = QDgUserSettings.DisplayTextsForTesters
		' The tester option is shown only to test users, but its checked state is loaded for
		' everyone.
		oCbxDisplayTextsForTesters.Visible = QDgDebug.IsTestUser()
		oChkHelpExtern.Checked = (QDgUserSettings.LaunchHelp = QDeLauchHelp.External)
		
		mIsInit = False
	End Sub
	
    Private Sub TechnicalNamePresentationSelectedIndexChangedHandler(ByVal sender As Object, ByVal e As EventArgs) Handles oCmbTechnicalNamePresentation.SelectedIndexChanged
        If Not mIsInit Then

            ' The chosen entry is matched back to its setting by comparing button texts, so two
            ' commands with the same text would resolve to the first match.
            Dim lText As String = oCmbTechnicalNamePresentation.SelectedItem.ToString

            If lText = QDbApplicationData.Commands().Item("TechnicalNameText").Description(QDeDescriptionType.buttontext) Then
                QDgUserSettings.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
            ElseIf lText = QDbApplicationData.Commands().Item("TechnicalNameTextKey").Description(QDeDescriptionType.buttontext) Then
                QDgUserSettings.TechnicalNamePresentation = QDeTechnicalNamePresentation.TextKey
            ElseIf lText = QDbApplicationData.Commands().Item("TechnicalNameKeyText").Description(QDeDescriptionType.buttontext) Then
                QDgUserSettings.TechnicalNamePresentation = QDeTechnicalNamePresentation.KeyText
            ElseIf lText = QDbApplicationData.Commands().Item("TechnicalNameKey").Description(QDeDescriptionType.buttontext) Then
                QDgUserSettings.TechnicalNamePresentation = QDeTechnicalNamePresentation.Key
            End If

            ' Copies the new setting into the command manager's application data; when no text
            ' matches, the old setting is copied unchanged.
            Me.CommandManager().ApplicationData.TechnicalNamePresentation = QDgUserSettings.TechnicalNamePresentation
        End If
    End Sub
	
	''' <summary>
	''' Both radio buttons route here, so one switch can run this twice, and each run derives the
	''' layout from the first button alone.
	''' </summary>
	Private Sub QDLayoutSelectedIndexChangedHandler(ByVal sender As Object, ByVal e As EventArgs) Handles oRdbQDLayout1.CheckedChanged, oRdbQDLayout2.CheckedChanged
		If Not mIsInit Then
			Dim lLayoutCommand As QDbCommandBase = Nothing
			If oRdbQDLayout1.Checked = True Then
				QDgUserSettings.Layout = QDeLayout.Default
				lLayoutCommand = Me.CommandManager().CommandGet("PredefinedDefault")
			Else
				QDgUserSettings.Layout = QDeLayout.QD3xStyle
				lLayoutCommand = Me.CommandManager().CommandGet("PredefinedOldQueryDesigner")
			End If
			
			' Runs the layout command only if the command manager knows that command name.
			If Not lLayoutCommand Is Nothing Then
				Me.CommandManager().DoExecuteCommand(lLayoutCommand)
			End If
		End If
	End Sub
	
	Private Sub oCbxDisplayTextsForTesters_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles oCbxDisplayTextsForTesters.CheckedChanged
        QDgUserSettings.DisplayTextsForTesters = oCbxDisplayTextsForTesters.Checked
    End Sub
	Private Sub oChkAlex_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles oChkAlex.CheckedChanged

    End Sub
	Private Sub oChkSam_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
	Private Sub oChkChris_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles oChkChris.CheckedChanged

    End Sub
	
	Private Sub oChkHelpExtern_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles oChkHelpExtern.CheckedChanged
		' IIf returns an Object, so CInt converts the chosen enum value before storing it.
		QDgUserSettings.LaunchHelp = CInt(IIf(oChkHelpExtern.Checked, QDeLauchHelp.External, QDeLauchHelp.Internal))
	End Sub
	
	Private Sub oTables2HTML_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles oTables2HTML.Click
		' Fetches the command manager for this form through QDgGlobal and does nothing when there
		' is none.
		Dim lCommandManager As QDbCommandManager = QDgGlobal.CommandManager(Me)
		If Not lCommandManager Is Nothing Then
			Dim lCommand As New QDbCommandTable2HTML(lCommandManager.ApplicationData)
			lCommandManager.DoExecuteCommand(lCommand)
		End If
	End Sub
	
	Private Sub oBtnTestChris_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles oBtnTestChris.Click
    End Sub
End Class
