Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.queryDesigner.QDbApplicationData
Imports com.sap.bi.et.QueryDesigner.QDbObject
Imports Syncfusion.Windows.Forms

#Region "QDiButtonCommand"
''' <summary>
''' The class represents the button a command. The connection to the command object is provided by the
''' property "Command" this class.
''' </summary>
Friend Class QDiButtonCommand
	Inherits ButtonAdv
	Implements IQDBarItem
#Region "Properties and Fields"
	#Region "Field Command"
	''' <summary>
	''' Supplies caption and icon. Its CommandChanged events refresh the presentation.
	''' </summary>
	Private WithEvents mCommand As QDbCommandBase
	''' <summary>
	''' Supplies Visible and Enabled. Both fields raise CommandChanged into the same handler.
	''' </summary>
	Private WithEvents mStaticCommand As QDbCommandBase  'command in the Comamnds Collection, needed to get Command.Visible correct
	#End Region
#Region "PresentationStyle"
	''' <summary>
	''' Set or get the presentation style of the button. 
	''' </summary>
	''' <remarks>If the value of this property ist Icon, also the text is set to ""</remarks>
	Public Enum Presentation
		Text = 0
		Icon = 1
		TextAndIcon = 2
	End Enum

	Private mPresentationStyle As Presentation

	Public Property PresentationStyle() As Presentation
		Get
			Return mPresentationStyle
		End Get
		Set(ByVal Value As Presentation)
			mPresentationStyle = Value

			' A style set before Command is only stored. It is applied when Command is
			' assigned.
			If Not (mCommand Is Nothing) Then
				UpdatePresentationStyle()
			End If
		End Set
	End Property
#End Region
#Region "InheritVisible"
	' indicates if the visible state of the command should be taken over or not
	Private mInheritVisible As Boolean = True

	<ComponentModel.DefaultValue(True)> _
	Public Overridable Property InheritVisible() As Boolean
		Get
			Return (mInheritVisible)
		End Get
		Set(ByVal Value As Boolean)
			mInheritVisible = Value
		End Set
	End Property
#End Region
#Region "InheritText"
	' indicates if the text of the command should be taken over or not
	Private mInheritText As Boolean = True

	<ComponentModel.DefaultValue(True)> _
	Public Property InheritText() As Boolean
		Get
			Return mInheritText
		End Get
		Set(ByVal Value As Boolean)
			mInheritText = Value
		End Set
	End Property
#End Region
#Region "InheritIcon"
	' indicates if the icon of the command should be taken over or not
	Private mInheritIcon As Boolean = True

	<ComponentModel.DefaultValue(True)> _
	Public Property InheritIcon() As Boolean
		Get
			Return mInheritIcon
		End Get
		Set(ByVal Value As Boolean)
			mInheritIcon = Value
		End Set
	End Property
#End Region
#Region "Command"
	<ComponentModel.Browsable(False), _
		ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)> _
	Public Property Command() As QDbCommandBase Implements IQDBarItem.Command
		Get
			Return mCommand
		End Get
		Set(ByVal Value As QDbCommandBase)
			If Not DesignMode Then
				' Outside design mode, assigning a different command once one is set trips the
				' assertion. A first assignment or the same instance passes.
				Log.Trace.Assert(mCommand Is Nothing OrElse mCommand Is Value, _
						QDgGlobal.DisplayClassAndMethod() + "- Changing of commands is not suppported")
			End If

			mCommand = Value

			If Not (mCommand Is Nothing) Then
				' get the corresponding static command to know the right state
				' of the commad (visibility and text)
				mStaticCommand = Commands()(mCommand.Name)

				' Only commands that are not context dependent get a forced visibility update
				' here, so their Visible state is right before the button is first shown.
				If mStaticCommand.IsContextDependent = False Then
					' cause the execution to update the visible state
					mStaticCommand.UpdateVisibleState(True)
				End If

				UpdatePresentationStyle()
				' Enabled follows the static command from the Commands collection, not the
				' assigned instance.
				Enabled = mStaticCommand.Enabled
			End If
		End Set
	End Property
#End Region
#Region "EvaluateClick"
	Private ReadOnly Property IQDBarItem_EvaluateClick() As Boolean Implements IQDBarItem.EvaluateClick
		Get
			Return (False)
		End Get
	End Property
#End Region
#Region "Implementation"
#Region "IQDBarItem"

	Private Property IQDBarItem_IsDoubleclick() As Boolean Implements IQDBarItem.IsDoubleclick
		Get
			Return (False)
		End Get
		Set(ByVal Value As Boolean)
		End Set
	End Property

	Private Property IQDBarItem_IsHighlighted() As Boolean Implements IQDBarItem.IsHighlighted
		Get
			Return (False)
		End Get
		Set(ByVal Value As Boolean)
		End Set
	End Property

	Private Function IQDBarItem_ShouldBeHighlighted() As Boolean Implements IQDBarItem.ShouldBeHighlighted
		Return (False)
	End Function

	Private Property IQDBarItem_Tag() As Object Implements IQDBarItem.Tag
		Get
			Return (Nothing)
		End Get
		Set(ByVal Value As Object)
		End Set
	End Property
#End Region
#End Region
#End Region
#Region "Functions"
	Public Function Execute() As Boolean
		QDgGlobal.CommandManager(Me).DoExecuteCommand(mCommand)
	End Function
#End Region
#Region "Event Handlers"
	Protected Overrides Sub OnClick(ByVal e As EventArgs)
		' Base OnClick runs first, so Click subscribers see the click before the command
		' executes.
		MyBase.OnClick(e)

		Execute()
	End Sub
#End Region
#Region "Methods"
	Public Sub New()
		' IconId values index into this shared image list.
		ImageList = QDgGlobal.ImageList
		BorderStyleAdv = ButtonAdvBorderStyle.OfficeFlat
	End Sub

	Private Sub UpdatePresentationStyle()
		Select Case mPresentationStyle
			Case Presentation.Icon
				' Icon style clears the text even when InheritIcon is False.
				Text = ""

				If InheritIcon Then
					ImageIndex = mCommand.IconId
				End If

			Case Presentation.Text
				If InheritText Then
					Text = mCommand.Description(QDeDescriptionType.dtButtonText)
				End If

				' Text style always drops the image, whatever InheritText says.
				ImageIndex = -1

			Case Presentation.TextAndIcon
				If InheritText Then
					Text = mCommand.Description(QDeDescriptionType.dtButtonText)
				End If

				If InheritIcon Then
					ImageIndex = mCommand.IconId
				End If

		End Select
	End Sub

	Private Sub CommandChangedHandler(ByVal iSender As QDbCommandBase, _
					  ByVal iE As QDaEventArgs) Handles mCommand.CommandChanged, mStaticCommand.CommandChanged
		' Either command can raise this event, so each refresh checks its own field first.
		If Not (mCommand Is Nothing) Then
			UpdatePresentationStyle()
		End If

		If Not (mStaticCommand Is Nothing) Then

			' InheritVisible gates only visibility. Enabled always tracks the static command.
			If mInheritVisible Then
				Me.Visible = mStaticCommand.Visible
			End If

			Enabled = mStaticCommand.Enabled

		End If
	End Sub

#End Region
End Class

#End Region
