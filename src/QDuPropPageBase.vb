Option Explicit On 
Option Strict On

Imports System.ComponentModel

Imports BExCommon

Imports com.sap.bi.et.common.appl.Log

Partial Friend Class QDuPropPageBase
	Inherits UserControl
	Implements IQDPropertyPage, ISupportInitialize

#Region "Properties"
#Region "General"
	Protected _Instance As String = QDgGlobal.NewInstanceId()
#End Region
#End Region

#Region "Constructors & Destructors"
	Public Sub New()
		MyBase.New()
		' The handler is attached to a Shared event, so one PropPageInitializedClear call
		' resets pPropPageInitialized on every page instance not yet disposed.
		AddHandler PropPageInitialized, AddressOf PropPageInitializedHandler
	End Sub 'New

	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then RemoveHandler PropPageInitialized, AddressOf PropPageInitializedHandler
		MyBase.Dispose(disposing)
	End Sub 'Dispose
#End Region

#Region "Overrides"
	''' <summary>
	''' The page itself never scrolls. The AutoScroll override below stores its value and passes
	''' it to QDiTabPage children instead of the base property.
	''' </summary>
	Protected Overrides Sub OnLoad(ByVal e As EventArgs)
		' always set the autoscroll property to false
		MyBase.AutoScroll = False

		' Item Changed handlers and error providers are attached before ToDialogCore fills the
		' page. InitUI sets mInitialized before that fill, so later CommandContext assignments
		' refill the page themselves.
		RegisterEvents()
		InitTexts()
		InitUI()
		InitErrorProviders()

		ToDialogCore()

		MyBase.OnLoad(e)
	End Sub 'OnLoad

	Protected Overridable Sub InitTexts()
	End Sub 'InitTexts

	Protected Overridable Sub InitUI()
		' CommandContext calls ToDialogCore only once this flag is True. An override that
		' skips the base call leaves context changes without a refill.
		mInitialized = True
	End Sub 'InitUI

	Protected Overridable Sub InitErrorProviders()
		Dim lControlList As ArrayList = QDgGlobal.GetControlListDeep(Me)
		For Each lItem As Control In lControlList
			If TypeOf lItem Is QDuPropItemBase Then
				CType(lItem, QDuPropItemBase).ErrorProvider = mErrorProvider
			End If
		Next
	End Sub 'InitErrorProviders

	Protected Overridable Sub RegisterEvents()
		Dim lControlList As ArrayList = QDgGlobal.GetControlListDeep(Me)
		For Each lItem As Control In lControlList
			If TypeOf lItem Is QDuPropItemBase Then
				AddHandler CType(lItem, QDuPropItemBase).Changed, AddressOf Me.ChangedHandler
			End If
		Next

		If Not Me.DesignMode Then
			' The base TabControl returns Nothing outside design mode, so a derived page must
			' override it or this AddHandler fails.
			AddHandler TabControl.SelectedIndexChanged, AddressOf TabControlSelectedIndexChangedHandler
		End If
	End Sub 'RegisterEvents
#End Region

#Region "Methods"
#Region "Public"
	Public Event PropertyItemChanged(ByVal iSource As Object, ByVal iE As QDaPropertyItemChangedEventArgs) Implements IQDPropertyPage.PropertyItemChanged
	Public Event MessageChanged(ByVal iSource As Object, ByVal iE As QDaMessageChangedEventArgs)
	Public Shared Event PropPageInitialized()

	Protected pPropPageInitialized As Boolean

	Protected Sub OnPropertyItemChanged(ByVal iE As QDaPropertyItemChangedEventArgs)
		RaiseEvent PropertyItemChanged(Me, iE)
	End Sub 'OnPropertyItemChanged

	Protected Sub OnMessageChanged(ByVal iE As QDaMessageChangedEventArgs)
		RaiseEvent MessageChanged(Me, iE)
	End Sub 'OnMessageChanged
#End Region

#Region "Friend"
	Public Overridable Property TechnicalNamePresentation() As QDeTechnicalNamePresentation
		Get
			Return mTechnicalNamePresentation
		End Get
		Set(ByVal Value As QDeTechnicalNamePresentation)
			mTechnicalNamePresentation = Value
		End Set
	End Property 'TechnicalNamePresentation

	''' <summary>
	''' Sets the data of the property page called after initialization (InitializeComponent) and Customization (i.e. setting content texts, CommandContext ... )
	''' All actions which have to be done after each customization call have to be put into ToDialog of the base class
	''' </summary>
	''' <remarks>
	''' </remarks>
	Protected Sub ToDialogCore()
		' Layout of every control is suspended while ToDialog sets values, so the page lays
		' out once at the end instead of on each change. The same list is used for suspend and
		' resume, so each control gets exactly one ResumeLayout.
		Dim lControlList As IList = QDgGlobal.GetControlListDeep(Me)
		Dim lControl As Control = Nothing
		For Each lControl In lControlList
			lControl.SuspendLayout()
		Next

		ToDialog()

		For Each lControl In lControlList
			If TypeOf lControl Is QDuPropItemBase Then
				' Visibility is applied after ToDialog so it reflects the freshly filled data,
				' and before layout resumes so it takes part in the single layout pass.
				CType(lControl, QDuPropItemBase).VisibleApply()
			End If
		Next

		For Each lControl In lControlList
			lControl.ResumeLayout()
			lControl.PerformLayout()
		Next

	End Sub 'ToDialogCore

	Protected Overridable Sub ToDialog()
	End Sub 'ToDialog

	Protected Overridable Sub ChangedHandler(ByVal iSource As Object, ByVal e As QDaEventArgs)
		' The cast holds because RegisterEvents attaches this handler only to QDuPropItemBase
		' items.
		OnPropertyItemChanged(New QDaPropertyItemChangedEventArgs(CType(iSource, QDuPropItemBase)))
	End Sub 'ChangedHandler

	Private Sub TabControlSelectedIndexChangedHandler(ByVal sender As Object, ByVal e As EventArgs)
		Dim lSelectedTab As TabPage = CType(sender, TabControl).SelectedTab
		If Not lSelectedTab Is Nothing Then
			Dim lControlList As IList = QDgGlobal.GetControlListDeep(lSelectedTab)
			' 1) Create all controls on tabpage if necessary
			For Each lControl As Control In lControlList
				If TypeOf lControl Is QDuPropItemBase Then
					If Not lControl.Created AndAlso lControl.Visible Then
						' This works, because of a Windows bug: During SelectedChanged there's no tabpage -> controls are interpreted as invisible
						' AFTER SelectedChanged the layout method of the TabControl sets the tabpage, and makes the controls really visible
						lControl.CreateControl()
					End If
				End If
			Next

			' 2) Perform layout for all controls on tabpage 
			For Each lControl As Control In lControlList
				lControl.PerformLayout()
			Next
		End If
	End Sub 'TabControlSelectedIndexChangedHandler
#End Region

#Region "Commandfields"
	Private mCommandContext As QDbCommandContext
	Private mCommandManager As QDbCommandManager

	Private mInitialized As Boolean
#End Region
#End Region

#Region "Variables"
#Region "UI fields"
	Private mReadOnly As Boolean
	Private mAutoScroll As Boolean
	Private mMultilineTabs As Boolean
#End Region

#Region "Membervariables"
	' Membervariable for providing the previous value
	Protected mTechnicalNamePresentation As QDeTechnicalNamePresentation = QDeTechnicalNamePresentation.Nil

	''' <summary>
	''' A single provider for the whole page; InitErrorProviders hands this instance to every
	''' nested item.
	''' </summary>
	Public mErrorProvider As ErrorProvider = New ErrorProvider(Me)
#End Region
#End Region

#Region "Properties"
	Public Property [ReadOnly]() As Boolean
		Get
			Return mReadOnly
		End Get
		Set(ByVal value As Boolean)
			mReadOnly = value
			' Applies at once to the items nested in the page now. Items added later get it
			' only on the next assignment.
			UpdateReadOnly()
		End Set
	End Property

	Private Sub UpdateReadOnly()
		For Each lControl As Control In QDgGlobal.GetControlListDeep(Me)
			If TypeOf lControl Is QDuPropItemBase Then
				CType(lControl, QDuPropItemBase).UpdateReadOnly(Me)
			End If
		Next
	End Sub 'UpdateReadOnly

#Region "Redirect some important properties to the real tabcontrol"
	Protected Overridable Sub OnDispose()
		UnregisterEvents()
	End Sub 'OnDispose

	''' <summary>
	''' Walks the current control tree, so only items still inside the page are detached.
	''' </summary>
	Protected Overridable Sub UnregisterEvents()
		Dim lControlList As ArrayList = QDgGlobal.GetControlListDeep(Me)
		For Each lItem As Control In lControlList
			If TypeOf lItem Is QDuPropItemBase Then
				RemoveHandler CType(lItem, QDuPropItemBase).Changed, AddressOf Me.ChangedHandler
			End If
		Next
	End Sub 'UnregisterEvents

	Overridable Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
		QDuPropPages.BeginInitHelper(Me)
	End Sub 'BeginInit

	Overridable Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
		QDuPropPages.EndInitHelper(Me)
	End Sub 'EndInit

	<Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
	Public Overridable Property CommandContext() As QDbCommandContext Implements IQDPropertyPage.CommandContext
		Get
			Return mCommandContext
		End Get
		Set(ByVal Value As QDbCommandContext)
			mCommandContext = Value
			' Before OnLoad the value is only stored; OnLoad's ToDialogCore then fills the
			' page from it.
			If mInitialized Then
				ToDialogCore()
			End If

			Me.BringToFront()
		End Set
	End Property 'CommandContext

	Public Overridable Function CanDisplay(ByVal iModelObject As IQDDisplayable) As Boolean Implements IQDPropertyPage.CanDisplay
		Dim result As Boolean = True
		If TypeOf iModelObject Is QDbElement Then
			' Relies on the order of QDeAccess values: Display or any higher level
			' allows display. Objects that are not QDbElement are always displayable.
			result = CType(iModelObject, QDbElement).AccessAllowed() >= QDeAccess.Display
		End If
		Return result
	End Function 'CanDisplay

	Public Overridable Property Visible() As Boolean Implements IQDPropertyPage.Visible
		Get
			Return MyBase.Visible
		End Get
		Set(ByVal Value As Boolean)
			If Not Value Then
				' A hidden page drops its command context. Showing it again does not restore
				' it, so a new CommandContext must be assigned.
				mCommandContext = Nothing
			End If

			MyBase.Visible = Value
		End Set
	End Property 'Visible

	Public Overrides Property AutoScroll() As Boolean Implements IQDPropertyPage.AutoScroll
		Get
			Return mAutoScroll
		End Get
		Set(ByVal Value As Boolean)
			mAutoScroll = Value
			For Each lItem As Control In QDgGlobal.GetControlListDeep(Me)
				If TypeOf lItem Is QDiTabPage Then
					CType(lItem, QDiTabPage).AutoScroll = Value
				End If
			Next
		End Set
	End Property 'AutoScroll

	Public Overridable Property MultilineTabs() As Boolean Implements IQDPropertyPage.MultilineTabs
		Get
			Return mMultilineTabs
		End Get
		Set(ByVal Value As Boolean)
			mMultilineTabs = Value

			' Only direct children are searched, unlike AutoScroll, which walks the whole
			' tree.
			For Each lItem As Control In Me.Controls
				If TypeOf lItem Is TabControl Then
					CType(lItem, TabControl).Multiline = Value
				End If
			Next
		End Set
	End Property 'MultilineTabs
#End Region

#Region "Must override"
	Public Overridable ReadOnly Property TabControl() As TabControl Implements IQDPropertyPage.TabControl
		Get
			' can only be implemented in derived classes
			If Not Me.DesignMode Then
				com.sap.bi.et.common.appl.Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod() + " must override", "")
			End If
			Return Nothing
		End Get
	End Property 'TabControl
#End Region

#Region "hit F2 activity"

	Public Overridable Function PreSave() As Boolean
		' overwrite in derived PropertyPage and add behaviour here
		Dim lResult As Boolean = True

		Dim lControl As Control = Nothing
		Dim lControlList As ArrayList = Nothing

		Dim lQDuPropItemTextBox As QDuPropItemTextBox = Nothing

		lControlList = QDgGlobal.GetControlListDeep(Me)
		' Only text boxes with a pending edit are committed. AndAlso stops forcing once one
		' ForceChange returns False, so later text boxes keep their pending edits. With no
		' pending edits the result is True.
		For Each lControl In lControlList
			If TypeOf lControl Is QDuPropItemTextBox Then
				lQDuPropItemTextBox = CType(lControl, QDuPropItemTextBox)
				If lQDuPropItemTextBox.ValueChanged Then
					lResult = lResult AndAlso lQDuPropItemTextBox.ForceChange()
				End If
			End If
		Next

		Return lResult
	End Function 'PreSave
#End Region
#End Region

#Region "Private"
#Region "PropPageInitialized event"
	' Damit die Tabseiten in der Property Page nicht bei Aktivierung einer neuen Seite auf die symbolische 
	' Kommandofolge reagieren, wird bei jedes Schliessen einer Propertypage ein PropPageInitialized-Event
	' ausgeloest. Beim Oeffnen einer Property wird diese einzige statische Instanz mit False initialisiert.
	' Somit kann in einer Propertypageseite testen, ob am Anfang einer symbolischen Kommandofolge nur 
	' ein PropPageInitialized-Kommando (ggf. mit Ruecksetzkommandos) vorkommt. In diesem Fall wird das 
	' FieldEdited-Kommando beim PropPageInitialized-Handler wieder zurueckgesetzt und die Kommandofolge nicht
	' als eine "editfolge" erkannt.
	Private Sub PropPageInitializedHandler()
		pPropPageInitialized = False
	End Sub 'PropPageInitializedHandler

	Protected Sub PropPageInitializedSet()
		pPropPageInitialized = True
	End Sub 'PropPageInitializedSet

	Public Shared Sub PropPageInitializedClear()
		RaiseEvent PropPageInitialized()
	End Sub 'PropPageInitializedClear
#End Region
#End Region
End Class 'QDuPropPageBase
