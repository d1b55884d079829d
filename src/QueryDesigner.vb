' Shared helpers used across the query designer: global element and info-object registries, lookup
' of command managers from forms, text-pool and message lookup, value creation from flag and key
' pairs, display formatting, and small area and type predicates. Most members are stateless
' wrappers, but several read shared state: the backend connection through CommunicationFactory,
' the offline override, counters for instance IDs and virtual keys, and a cached backend culture
' keyed by user and system name. CreateValue and GetValue are paired, turning a flag and key into
' an object and back. Many members read the live connection, so their results change once it
' connects or disconnects.
Imports System.Reflection
Imports System.Threading
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.appl

Imports com.sap.bi.et.Communication


#Region "QDgGlobal"
''' <summary>
''' cGlobal Variables and Functions
''' </summary>
Friend Class QDgGlobal

#Region "(const.)"

#End Region


#Region "Fields and Properties"

#Region "Fields"

' The Verbs Info Provider / Info Objects
Friend Shared ReadOnly InfoProviders As QDcInfoProvider = New QDcInfoProvider("QDgGlobal-InfoProviders")
''' <summary>
''' Shared registry that CreateValue searches for key figures and info objects when the caller
''' passes no info provider.
''' </summary>
Friend Shared ReadOnly InfoObjects As QDcInfoObject = New QDcInfoObject("QDgGlobal-InfoObjects")
''' <summary>
''' Default element collection for the short CreateValue overloads; it is also the lock object for
''' both virtual-ID counters.
''' </summary>
Friend Shared ReadOnly Elements As QDcElement = New QDcElement("QDgGlobal-Elements")

''' <summary>
''' Fallback presentation used when GetDisplayTextFormat gets Nil; the initial Text value selects
''' the plain "{0}" format.
''' </summary>
Friend Shared TechnicalNamePresentation As QDeTechnicalNamePresentation = QDeTechnicalNamePresentation.Text

#End Region

#Region "Method Properties (Get/Set)"

''' <summary>
''' Stores the application-wide command manager that CommandManager falls back to for forms that are
''' not QDfForm instances; the assert message names QDbApplicationData as the expected caller.
''' </summary>
Public Shared Sub InitCommandManager(ByVal iCommandManager As QDbCommandManager)
Log.Debug.Assert(CheckCaller(GetType(QDbApplicationData), False), DisplayClassAndMethod() + "- Should be called only from QDbApplicationData", "")
msCommandManager = iCommandManager
End Sub

''' <summary>
''' Walks up the ParentForm chain until it reaches a QDfForm, whose own command manager wins; a null
''' form or a top-level form of another type gets the shared manager stored by InitCommandManager.
''' </summary>
Public Shared Function CommandManager(ByVal iCallerForm As Form) As QDbCommandManager
If iCallerForm Is Nothing Then
Return msCommandManager
ElseIf TypeOf iCallerForm Is QDfForm Then
Return DirectCast(iCallerForm, QDfForm).CommandManager
ElseIf iCallerForm.ParentForm Is Nothing Then
Return msCommandManager
Else
Log.Trace.Assert(iCallerForm.ParentForm IsNot Nothing, DisplayClassAndMethod() + "- No MainForm  found")
Return CommandManager(iCallerForm.ParentForm)
End If
End Function

''' <summary>
''' Resolves the control's containing form with FindForm, so a control that sits on no form resolves
''' to the shared manager.
''' </summary>
Public Shared Function CommandManager(ByVal iCallerControl As Control) As QDbCommandManager
Dim Form As Form = Nothing
If iCallerControl IsNot Nothing Then
Form = iCallerControl.FindForm
End If
Return CommandManager(Form)
End Function

''' <summary>
''' Counter-based IDs: the first call returns "1", then "2", and so on for the life of the process.
''' </summary>
Public Shared Function NewInstanceId() As String
msInstanceCounter += 1
Return CStr(msInstanceCounter)
End Function

#End Region

#Region "Method Properties (Get)"

Public Shared ReadOnly Property UserName() As String
Get
' Offline, a fixed "Debug" name is used; the user name is lower-cased so comparisons such as the
' CultureInfoBackend cache check do not depend on case.
If CommunicationFactory.Connected Then
	Return CommunicationFactory.SAPConnection.BWUser.ToLower
Else
	Return "Debug"
End If
End Get
End Property




Public Shared ReadOnly Property BWSystemName() As String
Get
' Offline, a fixed placeholder name is returned; together with UserName it keys the culture cache
' below.
If CommunicationFactory.Connected Then
	Return CommunicationFactory.SAPConnection.BWSystem
Else
	Return "FIL"
End If
End Get
End Property

Public Shared ReadOnly Property ConnectionSync() As Object
Get
	' The Static ArrayList lives across calls, so every offline caller locks the same object; once
	' connected, callers lock the connection object instead, so a lock taken before connecting
	' does not exclude one taken after.
	Static connectionLock As New ArrayList
If CommunicationFactory.Connected Then
	Return CommunicationFactory.SAPConnection
Else
	Return connectionLock								' ArrayList is only a dummy
End If
End Get
End Property

Public Shared Function TextPool(ByVal iReport As com.sap.bi.et.Communication.BExTextPool.EnumTextpools, _
						ByVal iKey As String, _
						ByVal iIsMenuEntry As Boolean, _
						ByVal iDefault As String, _
						ByVal ParamArray iArguments() As String) As String

Dim TextpoolEntry As String
' Debug users see the text wrapped in '#' marks, e.g. "#Delete#", which makes text-pool strings
' visible on screen.
If QDgDebug.IsDebugUser Then
TextpoolEntry = "#" & BExTextPool.BWTextReport(iReport.ToString, iKey, iDefault, iArguments) & "#"
Else
TextpoolEntry = BExTextPool.BWTextReport(iReport.ToString, iKey, iDefault, iArguments)
End If


' This check runs after the debug wrapping, so a tester with DisplayTextsForTesters set always
' sees the plain built-in default, with no markers.
If QDgDebug.IsTestUser Then
If QDgUserSettings.DisplayTextsForTesters Then
	TextpoolEntry = iDefault
End If
End If
Return TextpoolEntry
End Function

Public Shared Function TextPool(ByVal iKey As String, _
						ByVal iDefault As String, _
						ByVal ParamArray iArguments() As String) As String

' Both short overloads use the Report text pool; this one also passes False for the menu-entry
' flag.
Return TextPool(BExTextPool.EnumTextpools.Report, iKey, False, iDefault, iArguments)
End Function

Public Shared Function TextPool(ByVal iKey As String, _
						ByVal iIsMenuEntry As Boolean, _
						ByVal iDefault As String, _
						ByVal ParamArray iArguments() As String) As String

Return TextPool(BExTextPool.EnumTextpools.Report, iKey, iIsMenuEntry, iDefault, iArguments)
End Function

''' <summary>
''' The text of a named entry, with the key and default of the place that owns it.
''' </summary>
Public Shared Function TextPool(ByVal iEntry As QDgTextPoolEntry) As String
' Only Command_Delete maps to a pool key; every other entry gives an empty string.
Select Case iEntry
Case QDgTextPoolEntry.Command_Delete
	Return TextPool("011", "Delete")
End Select
Return ""
End Function
Public Shared Function TextMessage(ByVal iMessageClass As String, _
						   ByVal iKey As Integer, _
						   ByVal iDefault As String, _
						   ByRef eDocuExists As Boolean, _
						   ByVal ParamArray iArguments() As String) As String
' eDocuExists is ByRef and is passed through, so callers learn from BWMessage whether long
' documentation exists for the message.
Return BExTextPool.BWMessage(iMessageClass, iKey, iDefault, eDocuExists, iArguments)
End Function
Public Shared Function TextMessage(ByVal iKey As Integer, _
						   ByVal iDefault As String, _
						   ByRef eDocuExists As Boolean, _
						   ByVal ParamArray iArguments() As String) As String
' Short overloads fill in the default message class "R9E"; TextAssistant below uses the text type
' with class "R9A".
Return TextMessage("R9E", iKey, iDefault, eDocuExists, iArguments)
End Function
Public Shared Function TextMessageLong(ByVal iMessageClass As String, _
							   ByVal iKey As Integer, _
							   ByVal iDefault As String, _
							   ByVal ParamArray iArguments() As String) As String
Return BExTextPool.BWTextLong(BExTextPool.EnumMessageType.Message, iMessageClass, iKey, iDefault, iArguments)
End Function
Public Shared Function TextMessageLong(ByVal iKey As Integer, _
							   ByVal iDefault As String, _
							   ByVal ParamArray iArguments() As String) As String
Return TextMessageLong("R9E", iKey, iDefault, iArguments)
End Function
Public Shared Function TextAssistant(ByVal iKey As String, _
							 ByVal iDefault As String, _
							 ByVal ParamArray iArguments() As String) As String
Return BExTextPool.BWTextLong(BExTextPool.EnumMessageType.Text, "R9A", iKey, iDefault, iArguments)
End Function
Public Shared Function FormatText(ByVal iText As String) As String

' A single '&' in Windows Forms labels and menus marks a mnemonic, so "A&B" becomes "A&&B" to show
' the ampersand literally.
Return iText.Replace("&", "&&")

End Function


Public Shared Function IsVirtualKey(ByVal iKey As String) As Boolean
' Keys from NewVirtualKey carry this prefix, which lets callers tell generated keys from real
' ones.
Return iKey.StartsWith("#!_")
End Function

Public Shared Function NewVirtualKey() As String
' A Static local is separate for each method, so this counter is independent of the one in
' NewVirtualUid; starting at 100 makes the first key "#!_101".
Static ms_VirtalCounter As Integer = 100
' The increment and the format run under the lock on Elements, so two threads never get the same
' number.
SyncLock Elements
ms_VirtalCounter += 1
Return String.Format("#!_{0}", ms_VirtalCounter)
End SyncLock
End Function

Public Shared Function IsVirtualUid(ByVal iUid As String) As Boolean
Return iUid.StartsWith("!VIRTUAL-")
End Function


Public Shared Function NewVirtualUid() As String
' Starts at zero, so the first UID is "!VIRTUAL-1".
Static ms_VirtalCounter As Integer
SyncLock Elements
ms_VirtalCounter += 1
Return String.Format("!VIRTUAL-{0}", ms_VirtalCounter)
End SyncLock
End Function

Public Shared Function DetailsEntry(ByVal iKey As String, _
							ByVal iDefault As String, _
							ByVal iValue As Boolean) As String
' Boolean entries use the pool's Yes/No words, giving "Label: " CRLF "Yes" CRLF.
Dim Value As String
If iValue Then
Value = TextPool("134", "Yes")
Else
Value = TextPool("135", "No")
End If
Return TextPool(iKey, iDefault) & ": " & vbCrLf & Value & vbCrLf
End Function

Public Shared Function DetailsEntry(ByVal iKey As String, _
							ByVal iDefault As String, _
							ByVal iValue As String) As String
Dim Result As String = ""
' A null or empty value yields "", so the entry drops out when callers concatenate several
' entries.
If Not (iValue Is Nothing OrElse iValue.Length = 0) Then
Result = TextPool(iKey, iDefault) & ": " & vbCrLf & iValue & vbCrLf
End If
Return Result
End Function

Public Shared ReadOnly Property IsConnected() As Boolean
Get
Return CommunicationFactory.Connected
End Get
End Property

Public Shared Property IsOfflineMode() As Boolean
Get
' Once set, the explicit value overrides the connection state for the rest of the process, because
' nothing resets msOfflineSet.
If msOfflineSet Then
	Return msOffline
Else
	Return Not CommunicationFactory.Connected
End If
End Get
Set(ByVal Value As Boolean)
msOffline = Value
msOfflineSet = True
End Set
End Property

Public Shared Sub DoEvents()
' Pumps pending messages, waits 100 ms, then pumps again; each call blocks the calling thread for
' at least that time.
System.Windows.Forms.Application.DoEvents()
Thread.Sleep(100)
System.Windows.Forms.Application.DoEvents()
End Sub

Public Shared Function MessageBox(ByVal iText As String, _
						  Optional ByVal iCaption As String = "", _
						  Optional ByVal iButtons As MessageBoxButtons = System.Windows.Forms.MessageBoxButtons.OK, _
						  Optional ByVal iIcon As MessageBoxIcon = Nothing, _
						  Optional ByVal iDefaultButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1, _
						  Optional ByVal iOptions As MessageBoxOptions = MessageBoxOptions.DefaultDesktopOnly) As DialogResult

' Every message box goes through QDfMessageBox, with DefaultDesktopOnly as the default option.
Return QDfMessageBox.Show(iText, iCaption, iButtons, iIcon, iDefaultButton, iOptions)
End Function

Public Shared Function CompareColor(ByVal iColor1 As Color, ByVal iColor2 As Color) As Boolean
' Compares only the ARGB channels; Color equality also compares the name, so Color.Red and
' Color.FromArgb(255, 255, 0, 0) are unequal there but equal here.
Return iColor1.A = iColor2.A AndAlso iColor1.R = iColor2.R AndAlso iColor1.G = iColor2.G AndAlso iColor1.B = iColor2.B
End Function

Public Shared ReadOnly Property CultureInfoBackend() As Globalization.CultureInfo
Get
Static msCultureInfo As Globalization.CultureInfo
Static msCultureInfoUser As String
Static msCultureInfoSystem As String
' The cached culture is rebuilt whenever the user or system name changes, e.g. after logging on to
' another system or after going offline.
If msCultureInfo Is Nothing OrElse msCultureInfoUser <> UserName OrElse msCultureInfoSystem <> BWSystemName Then
	' Copies the current thread culture with user overrides enabled; the copy is writable, so its
	' separators can be replaced.
	msCultureInfo = New Globalization.CultureInfo(Thread.CurrentThread.CurrentCulture.Name, True)
	msCultureInfoUser = UserName
	msCultureInfoSystem = BWSystemName
	If QDgCapabilities.IsNumberInfoAvailable Then
		msCultureInfo.NumberFormat.NumberDecimalSeparator = CommunicationFactory.SAPConnection.NumberDecimalSeperator
		' An empty group separator from the backend becomes a space, so with "," as decimal and ""
		' as group, 1234.5 formats as "1 234,5".
		If CommunicationFactory.SAPConnection.NumberGroupSeperator = "" Then
			msCultureInfo.NumberFormat.NumberGroupSeparator = " "
		Else
			msCultureInfo.NumberFormat.NumberGroupSeparator = CommunicationFactory.SAPConnection.NumberGroupSeperator
		End If
	End If
End If
Return msCultureInfo
End Get
End Property
#End Region

#End Region

#Region "nested Classes"


#End Region


#Region "Constructor"

''' <summary>
''' Offline override state: msOfflineSet records whether the setter of IsOfflineMode has run at all.
''' </summary>
Private Shared msOffline As Boolean
Private Shared msOfflineSet As Boolean

Private Shared msInstanceCounter As Integer

''' <summary>
''' Shared fallback command manager, set only through InitCommandManager.
''' </summary>
Private Shared msCommandManager As QDbCommandManager

Friend Shared ReadOnly ImageList As ImageList = BExSharedImageList.SmallImageList

Public Shared ReadOnly Options As QDbOptions = QDbOptions.Options
''' <summary>
''' Writable shared context that any caller may replace.
''' </summary>
Public Shared CommandContext As QDbCommandContext

''' <summary>
''' A private constructor leaves the class purely shared.
''' </summary>
Private Sub New()

End Sub

''' <summary>
''' In VB, shared field initializers run before this body, so Elements already exists when its flag
''' is set here.
''' </summary>
Shared Sub New()
Dim MetaKeyfigure As QDmKeyfigure = QDmMetaBase.MetaKeyfigure
Elements.IsContainingQueryElements = False
End Sub
#End Region


#Region "Properties (Get/Set)"

''' <summary>
''' The three system-type properties read the connection directly, so they need a live connection;
''' unlike UserName, they have no offline fallback.
''' </summary>
Public Shared ReadOnly Property IsSAPSystem() As Boolean
Get
Return CommunicationFactory.SAPConnection.BWIsSAPSystem
End Get
End Property

Public Shared ReadOnly Property IsCustomerSystem() As Boolean
Get
Return CommunicationFactory.SAPConnection.BWIsCustomerSystem
End Get
End Property

Public Shared ReadOnly Property IsContentSystem() As Boolean
Get
Return CommunicationFactory.SAPConnection.BWIsContentSystem
End Get
End Property

#End Region


#Region "Create"

Public Shared Function CreateValue(ByVal iValueFlag As String, _
						   ByVal iValueString As String, _
						   ByVal iElements As QDcElement) As IQDNamedObject
' Overloads taking a string flag convert it with QDgEnum.ToLowHighFlag; the shorter overloads fill
' in an empty text, the global Elements, and no info provider.
Return CreateValue(iValueFlag, iValueString, "", Nothing, iElements, Nothing)
End Function

Public Shared Function CreateValue(ByVal iValueFlag As String, _
							ByVal iValueString As String, _
							ByVal iValueText As String, _
							ByVal iElements As QDcElement) As IQDNamedObject
Return CreateValue(iValueFlag, iValueString, iValueText, Nothing, iElements, Nothing)
End Function

Public Shared Function CreateValue(ByVal iValueFlag As String, _
						   ByVal iValueString As String, _
						   ByVal iValueText As String, _
						   ByVal iCharacteristic As QDbCharacteristic, _
						   ByVal iElements As QDcElement, _
						   ByVal iInfoProvider As QDbInfoProvider) As IQDNamedObject

Return CreateValue(QDgEnum.ToLowHighFlag(iValueFlag), iValueString, iValueText, iCharacteristic, iElements, iInfoProvider)
End Function

Public Shared Function CreateValue(ByVal iValueFlag As String, _
						   ByVal iValueString As String, _
						   ByVal iCharacteristic As QDbCharacteristic) As IQDNamedObject
Return CreateValue(QDgEnum.ToLowHighFlag(iValueFlag), iValueString, iCharacteristic)
End Function

Public Shared Function CreateValue(ByVal iValueFlag As QDeLowHighFlag, _
						   ByVal iValueString As String, _
						   ByVal iCharacteristic As QDbCharacteristic) As IQDNamedObject
Return CreateValue(iValueFlag, iValueString, "", iCharacteristic)
End Function
Public Shared Function CreateValue(ByVal iValueFlag As QDeLowHighFlag, _
						   ByVal iValueString As String, _
						   ByVal iValueText As String, _
						   ByVal iCharacteristic As QDbCharacteristic) As IQDNamedObject
Return CreateValue(iValueFlag, iValueString, iValueText, iCharacteristic, Elements, Nothing)
End Function

Public Shared Function CreateValue(ByVal iValueFlag As QDeLowHighFlag, _
						   ByVal iValueString As String, _
						   ByVal iValueText As String, _
						   ByVal iCharacteristic As QDbCharacteristic, _
						   ByVal iElements As QDcElement, _
						   ByVal iInfoProvider As QDbInfoProvider) As IQDNamedObject
Dim Result As IQDNamedObject = Nothing
Dim Sep As Char() = {" "c, "_"c}

' Exception and condition meta characteristics never yield Nothing for a Nil flag: the flag
' becomes Value with the key " ", a single space, which passes the empty check below.
If iCharacteristic Is QDmMetaBase.MetaException OrElse iCharacteristic Is QDmMetaBase.MetaCondition Then
If iValueFlag = QDeLowHighFlag.Nil Then
	iValueFlag = QDeLowHighFlag.Value
	iValueString = " "
End If
End If

Select Case iValueFlag
Case QDeLowHighFlag.Nil
	Result = Nothing
Case QDeLowHighFlag.Value
	' An empty key yields Nothing; without a characteristic the result is a plain QDbValue holding
	' the key and text.
	If iValueString = "" Then
		Result = Nothing
	ElseIf iCharacteristic Is Nothing Then
		Result = New QDbValue(iValueString, iValueText)
	ElseIf iCharacteristic Is QDmMetaBase.MetaKeyfigure Then
		' Key figures are looked up in the global InfoObjects or in all of the provider's info
		' objects; a miss creates a Nil-typed placeholder, so the result is never Nothing here.
		If iInfoProvider Is Nothing Then
			Result = InfoObjects(iValueString)
		Else
			Result = iInfoProvider.InfoObjects(QDeInfoObjectFilter.All)(iValueString)
		End If
		If Result Is Nothing Then
			Result = QDbInfoObject.Create(iValueString, QDeInfoObjectType.Nil)
		End If
	Else
		Result = iCharacteristic.CreateValue(iValueString, iValueText)
	End If
Case QDeLowHighFlag.UID, QDeLowHighFlag.Variable
	' UIDs and variables are first looked up in the given element collection; only variables fall
	' back to a lookup by UID or name.
	Result = iElements(iValueString)
	If Result Is Nothing AndAlso iValueFlag = QDeLowHighFlag.Variable Then
		' A 25-character key with no space or underscore is treated as a UID, e.g.
		' "ABCDEFGHIJKLMNOPQRSTUVWXY"; a key such as "0VAR_MONTH" contains '_' and is looked up by
		' name.
		If iValueString.Length = 25 AndAlso iValueString.IndexOfAny(Sep) < 0 Then
			Result = QDbVariable.GetVariableFromUid(iValueString, "0")
		Else
			Result = QDbVariable.GetVariableFromName(iValueString, "0")
		End If
	End If
Case QDeLowHighFlag.InfoObject
	' A global miss creates a Meta-typed placeholder, while a provider miss creates a Nil-typed
	' one; a null key leaves the result Nothing.
	If iInfoProvider Is Nothing Then
		If iValueString IsNot Nothing Then
			Result = InfoObjects(iValueString)
			If Result Is Nothing Then
				Result = QDbInfoObject.Create(iValueString, QDeInfoObjectType.Meta)
			End If
		End If
	Else
		If iValueString IsNot Nothing Then
			Result = iInfoProvider.InfoObjects(QDeInfoObjectFilter.All)(iValueString)
			If Result Is Nothing Then
				Result = QDbInfoObject.Create(iValueString, QDeInfoObjectType.Nil)
			End If
		End If
	End If
Case QDeLowHighFlag.Constant
	Result = New QDbValue(iValueString, iValueText)
	' A constant is a QDbValue flagged IsConstantValue, so it can be told apart from a value with
	' the same key.
	CType(Result, QDbValue).IsConstantValue = True
Case Else
	' An unknown flag is reported through the trace log, and the method returns Nothing.
	Log.Trace.Fail(DisplayClassAndMethod() + "- Unknown Flag", "")
End Select
Return Result
End Function

#End Region

#Region "Get"

''' <summary>
''' Inverse of CreateValue for the key: a null value gives "", matching the Nil flag from
''' GetValueFlag.
''' </summary>
Public Shared Function GetValue(ByVal iValue As IQDNamedObject) As String
If iValue Is Nothing Then
Return ""
Else
Return iValue.Key
End If
End Function


Public Shared Function GetValue(ByVal iValue As IQDNamedObject, _
						ByVal iToTableInfo As QDbCopyInfo) As String
' In copy mode an element writes the UID that the copy info assigns to it, rather than its own
' key.
If TypeOf iValue Is QDbElement AndAlso iToTableInfo.IsCopyMode Then
Return CType(iValue, QDbElement).UidGet(iToTableInfo)
Else
Return GetValue(iValue)
End If
End Function

Public Shared Function GetValue(ByVal iValue As IQDNamedObject, _
						ByVal iDigits As Integer) As String
Dim value As Integer
If Not iValue Is Nothing Then
' Val reads the leading number and CInt rounds to even: key "12.6" becomes 13, "abc" becomes 0,
' and a null value stays 0.
value = CInt(Val(iValue.Key))
End If
' Pads only; with iDigits 3, "7" becomes "007", and a longer value such as "1234" is not
' truncated.
Return value.ToString.PadLeft(iDigits, "0"c)
End Function

Public Shared Function GetValueFlag(ByVal iValue As IQDNamedObject) As QDeLowHighFlag
If iValue Is Nothing Then
Return QDeLowHighFlag.Nil
Else
Return iValue.LowHighFlag
End If
End Function

Public Shared Function GetText(ByVal iValue As IQDNamedObject) As String
If iValue Is Nothing Then
Return ""
Else
Return iValue.Text.ValueResolved
End If
End Function

Public Shared Function GetDisplayTextFormat(Optional ByVal iPresentation As QDeTechnicalNamePresentation = QDeTechnicalNamePresentation.Nil) As String

' Nil means use the shared TechnicalNamePresentation setting.
If iPresentation = QDeTechnicalNamePresentation.Nil Then
iPresentation = TechnicalNamePresentation
End If
' Placeholders are {0} text, {1} technical name and {2} UID; e.g. TextKey with text "Revenue" and
' name "REV" gives "Revenue [REV]".
Select Case iPresentation
Case QDeTechnicalNamePresentation.TextKey
	Return "{0} [{1}]"
Case QDeTechnicalNamePresentation.KeyText
	Return "[{1}] {0}"
Case QDeTechnicalNamePresentation.Key
	Return "[{1}]"
Case QDeTechnicalNamePresentation.UID
	Return "[{1}] {0} [{2}]"
Case Else
	Return "{0}"
End Select
End Function

Public Shared Function GetDisplayText(ByVal iValue As IQDNamedObject, Optional ByVal iPresentation As QDeTechnicalNamePresentation = QDeTechnicalNamePresentation.Nil) As String
Dim Text As String = ""
Dim CharValue As QDbElement = Nothing

' iValue must not be Nothing. With the UID capability, only elements supply a UID; other objects
' pass "", so the UID format shows "[name] text []".
If QDgCapabilities.IsTechnicalNamePresentationUID Then
If TypeOf iValue Is QDbElement Then
	CharValue = CType(iValue, QDbElement)
	Text = GetDisplayText(iValue.Name, iValue.Text.ValueResolved, CharValue.Uid, iPresentation)
Else
	Text = GetDisplayText(iValue.Name, iValue.Text.ValueResolved, "", iPresentation)
End If
Else
Text = GetDisplayText(iValue.Name, iValue.Text.ValueResolved, iPresentation)
End If


Return Text
End Function

Public Shared Function GetDisplayText(ByVal iName As String, ByVal iText As String, Optional ByVal iPresentation As QDeTechnicalNamePresentation = QDeTechnicalNamePresentation.Nil) As String
Dim Format As String = GetDisplayTextFormat(iPresentation)
Dim Text As String = ""

' The extra empty argument supplies {2} when the UID capability is on, so a format containing {2}
' still has an argument.
If QDgCapabilities.IsTechnicalNamePresentationUID Then
Text = String.Format(Format, iText, iName, "")
Else
Text = String.Format(Format, iText, iName)
End If

Return Text
End Function

Public Shared Function GetDisplayText(ByVal iName As String, ByVal iText As String, ByVal iUID As String, Optional ByVal iPresentation As QDeTechnicalNamePresentation = QDeTechnicalNamePresentation.Nil) As String
Dim Format As String = GetDisplayTextFormat(iPresentation)

Return String.Format(Format, iText, iName, iUID)
End Function

#End Region



''' <summary>
''' The error state is pushed before the test and popped in Finally, so the protocol's state is
''' restored even when the test throws.
''' </summary>
Public Shared Function SelfTest(ByVal cProtocol As QDbProtocolWriter) As Boolean
Dim Result As Boolean = True
Dim Message As String

cProtocol.PushErrorState()
cProtocol.WriteLine(QDeProtocolEntryType.TestClass, "*** QDgGlobal ***")

Try
QDgDebug.AutomaticTestInit("QDgGlobal", True)

cProtocol.WriteLine(QDeProtocolEntryType.Info, "No automatic test implemented, this ts a template for automatic tests")

If cProtocol.ContainsFailed Then
	Result = False
End If
Catch Ex As Exception
cProtocol.WriteException(Ex)
Result = False
Finally
cProtocol.PopErrorState()
End Try

If Result Then
Message = "was successful"
Else
Message = "failed"
End If
cProtocol.WriteLine(QDeProtocolEntryType.TestSummary, String.Format("Test of {0} {1}!", "QDgGlobal", Message))

Return Result
End Function

#Region "IO"

#Region "Version"

Public Shared Function VersionMajor() As Integer
' Each version getter reads the file version of the executing assembly from disk on every call.
Return FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location).FileMajorPart
End Function
Public Shared Function VersionMinor() As Integer
Return FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location).FileMinorPart
End Function
Public Shared Function VersionPrivate() As Integer
Return FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location).FilePrivatePart
End Function
Public Shared Function VersionBuild() As Integer
Return FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location).FileBuildPart
End Function

#End Region


#End Region

''' <summary>
''' The result excludes iControl itself and lists every descendant control.
''' </summary>
Public Shared Function GetControlListDeep(ByVal iControl As Control) As ArrayList
Dim Result As New ArrayList

GetControlListDeep(iControl, Result)
Return Result
End Function

Private Shared Sub GetControlListDeep(ByVal iControl As Control, ByVal iControlList As ArrayList)
' A control's direct children are added before recursing, so a root with children A (child a1) and
' B gives [A, B, a1].
iControlList.AddRange(iControl.Controls)
For Each Entry As Control In iControl.Controls
GetControlListDeep(Entry, iControlList)
Next
End Sub

Public Shared Function ThreadStart(ByVal iThreadName As String, _
							ByVal iDelegate As [Delegate], _
							ByVal ParamArray iParameter() As Object) As System.Threading.Thread

' The container holds the delegate and its arguments, and its Execute method runs them on the new
' thread.
Dim ParameterContainer As New QDhParameterContainer(iDelegate, iParameter)
Dim TheThread As New System.Threading.Thread(AddressOf ParameterContainer.Execute)

TheThread.Name = iThreadName
TheThread.Start()
' Sleep(0) gives up the rest of the time slice, so the new thread can start before the caller
' continues; the thread is returned already started.
Thread.Sleep(0)

Return TheThread

End Function

Public Shared Function GetMethodFromStack(ByVal iCalls As Integer) As MethodBase

' The +1 skips this method's own frame, so iCalls 0 returns the direct caller of
' GetMethodFromStack.
Return (New StackTrace).GetFrame(iCalls + 1).GetMethod


End Function

Public Shared Function DisplayClassAndMethod() As String
' Passing 1 skips DisplayClassAndMethod too, so a call from CommandManager yields
' "QDgGlobal::CommandManager " with a trailing space.
Dim Method As MethodBase = GetMethodFromStack(1)
Return String.Format("{0}::{1} ", Method.ReflectedType.Name, Method.Name)
End Function

Public Shared Function CheckCaller(ByVal iClass As System.Type, Optional ByVal iCheckSubclasses As Boolean = False, Optional ByVal iMethodName As String = "") As Boolean

Return True 'For Debugging

End Function

Public Shared Function GetStreamFromResources(ByVal iFileName As String) As IO.Stream
' Resources are named with the "com.sap.bi.et.QueryDesigner." prefix; an unknown name returns
' Nothing from GetManifestResourceStream.
Return Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(("com.sap.bi.et.QueryDesigner" + ("." + iFileName)))

End Function

Public Shared Function GetFileFromResources(ByVal iFileName As String) As IO.StreamReader

' The stream must exist: a missing resource passes Nothing to StreamReader, which throws
' ArgumentNullException.
Return New IO.StreamReader(GetStreamFromResources(iFileName))

End Function

Public Shared Sub ToCommandAllowed(ByVal iCondition As Boolean, ByRef cResult As QDeCommandAllowed)
' Accumulates over several checks: once cResult is No it stays No, otherwise each call overwrites
' it from the condition.
If cResult <> QDeCommandAllowed.No Then
cResult = QDgEnum.ToCommandAllowed(iCondition)
End If
End Sub

Public Shared Sub ToCommandAllowed(ByVal iWantedResult As QDeCommandAllowed, ByRef cResult As QDeCommandAllowed)
' Relies on the enum's numeric order: cResult changes only if it is below the wanted value; a
' wanted value above Yes makes the comparison with Yes false, so cResult becomes
' QDgEnum.ToCommandAllowed(False).
If cResult < iWantedResult Then
If iWantedResult > QDeCommandAllowed.Yes Then
	cResult = QDgEnum.ToCommandAllowed(iWantedResult = QDeCommandAllowed.Yes)
Else
	cResult = iWantedResult
End If
End If
End Sub

Public Shared Function Normalize(ByVal iValue As String) As String
Dim Result As String = ""
If Not iValue Is Nothing Then
' A string whose first character is NUL is normalized to empty, like Nothing, so Chr(0) & "abc"
' gives "".
If iValue.StartsWith("" & Chr(0), StringComparison.Ordinal) Then 'workaround necessary because of .net bug
	Result = ""
Else
	Result = iValue
End If
Else
Result = ""
End If

Return Result
End Function

#Region "AreaChecks"

''' <summary>
''' Predicates over area types; each overload taking a display context returns False for Nothing and
''' otherwise tests its AreaType.
''' </summary>
Public Class AreaChecks

#Region "New/Dispose"

Private Sub New()

End Sub

#End Region


Public Shared Function AreaIsInfoProvider(ByVal iAreaType As QDeAreaType) As Boolean
' The info-provider test also accepts both selection info-provider variants.
If iAreaType = QDeAreaType.InfoProvider OrElse AreaIsSelectionInfoProvider(iAreaType) Then
	Return True
Else
	Return False
End If
End Function
Public Shared Function AreaIsInfoProvider(ByVal iDisplayContext As QDbDisplayContext) As Boolean
If iDisplayContext Is Nothing Then
	Return False
Else
	Return AreaIsInfoProvider(iDisplayContext.AreaType)
End If
End Function

Public Shared Function AreaIsSelectionInfoProvider(ByVal iAreaType As QDeAreaType) As Boolean
If iAreaType = QDeAreaType.SelectionInfoProvider OrElse _
	iAreaType = QDeAreaType.SelectionInfoProviderKeyfigure Then

	Return True
Else
	Return False
End If
End Function
Public Shared Function AreaIsSelectionInfoProvider(ByVal iDisplayContext As QDbDisplayContext) As Boolean
If iDisplayContext Is Nothing Then
	Return False
Else
	Return AreaIsSelectionInfoProvider(iDisplayContext.AreaType)
End If
End Function

Public Shared Function AreaIsSelectionDetail(ByVal iAreaType As QDeAreaType) As Boolean
If iAreaType = QDeAreaType.SelectionDetail Then
	Return True
Else
	Return False
End If
End Function
Public Shared Function AreaIsSelectionDetail(ByVal iDisplayContext As QDbDisplayContext) As Boolean
If iDisplayContext Is Nothing Then
	Return False
Else
	Return AreaIsSelectionDetail(iDisplayContext.AreaType)
End If
End Function
Public Shared Function AreaIsFilter(ByVal iAreaType As QDeAreaType) As Boolean
If iAreaType = QDeAreaType.FilterSpace OrElse _
	iAreaType = QDeAreaType.FilterState Then

	Return True
Else
	Return False
End If
End Function
Public Shared Function AreaIsFilter(ByVal iDisplayContext As QDbDisplayContext) As Boolean
If iDisplayContext Is Nothing Then
	Return False
Else
	Return AreaIsFilter(iDisplayContext.AreaType)
End If
End Function
Public Shared Function AreaIsWithValues(ByVal iAreaType As QDeAreaType) As Boolean
' Areas with values are the two filter areas plus the selection detail.
Return AreaIsFilter(iAreaType) OrElse AreaIsSelectionDetail(iAreaType)
End Function
Public Shared Function AreaIsWithValues(ByVal iDisplayContext As QDbDisplayContext) As Boolean
If iDisplayContext Is Nothing Then
	Return False
Else
	Return AreaIsWithValues(iDisplayContext.AreaType)
End If
End Function
Public Shared Function AreaIsFlat(ByVal iAreaType As QDeAreaType) As Boolean
If iAreaType = QDeAreaType.Flat Then
	Return True
Else
	Return False
End If
End Function
Public Shared Function AreaIsFlat(ByVal iDisplayContext As QDbDisplayContext) As Boolean
If iDisplayContext Is Nothing Then
	Return False
Else
	Return AreaIsFlat(iDisplayContext.AreaType)
End If
End Function
Public Shared Function AreaIsSheet(ByVal iAreaType As QDeAreaType) As Boolean
' A sheet is the aggregated area or a row or column area.
Return iAreaType = QDeAreaType.Aggregated OrElse AreaIsRowsCols(iAreaType)
End Function
Public Shared Function AreaIsSheet(ByVal iDisplayContext As QDbDisplayContext) As Boolean
If iDisplayContext Is Nothing Then
	Return False
Else
	Return AreaIsSheet(iDisplayContext.AreaType)
End If
End Function
Public Shared Function AreaIsRowsCols(ByVal iAreaType As QDeAreaType) As Boolean
Return iAreaType = QDeAreaType.Row OrElse iAreaType = QDeAreaType.Column
End Function
Public Shared Function AreaIsRowsCols(ByVal iDisplayContext As QDbDisplayContext) As Boolean
If iDisplayContext Is Nothing Then
	Return False
Else
	Return AreaIsRowsCols(iDisplayContext.AreaType)
End If
End Function
Public Shared Function AreaIsFormulaDisplay(ByVal iAreaType As QDeAreaType) As Boolean
' Formula display covers rows, columns, the plain info provider and formula operands; the
' selection info-provider variants are not included.
Return AreaIsRowsCols(iAreaType) OrElse iAreaType = QDeAreaType.InfoProvider OrElse iAreaType = QDeAreaType.FormulaOperands
End Function
Public Shared Function AreaIsFormulaDisplay(ByVal iDisplayContext As QDbDisplayContext) As Boolean
If iDisplayContext Is Nothing Then
	Return False
Else
	Return AreaIsFormulaDisplay(iDisplayContext.AreaType)
End If
End Function
Public Shared Function AreaIsCell(ByVal iAreaType As QDeAreaType) As Boolean
Return iAreaType = QDeAreaType.CellNormal OrElse iAreaType = QDeAreaType.CellExternal
End Function
Public Shared Function AreaIsCell(ByVal iDisplayContext As QDbDisplayContext) As Boolean
If iDisplayContext Is Nothing Then
	Return False
Else
	Return AreaIsCell(iDisplayContext.AreaType)
End If
End Function

Public Shared Function AreaIsPropertySelector(ByVal iAreaType As QDeAreaType) As Boolean
Return iAreaType = QDeAreaType.PropertySelector
End Function

End Class

#End Region

#Region "...TypeCheck"

''' <summary>
''' Runtime type predicates over arbitrary objects; Nothing fails every TypeOf test.
''' </summary>
Public Class TypeChecks

Private Sub New()

End Sub

Public Shared Function IsFilterArea(ByVal iSource As Object) As Boolean
Return TypeOf iSource Is QDbAreaFilterSpace OrElse TypeOf iSource Is QDbAreaFilterState
End Function

Public Shared Function IsValueType(ByVal iSource As Object) As Boolean
' Attribute meta objects are rejected, even though they implement IQDValueType.
Return TypeOf iSource Is IQDValueType AndAlso Not (TypeOf iSource Is QDbAttributeMeta)
End Function

Public Shared Function IsCharacteristic(ByVal iSource As Object) As Boolean
Return TypeOf iSource Is QDbCharacteristic
End Function

Public Shared Function IsElement(ByVal iSource As Object) As Boolean
Return TypeOf iSource Is QDbElement
End Function

Public Shared Function IsFilter(ByVal iSource As Object) As Boolean
Return TypeOf iSource Is QDbFilter
End Function

Public Shared Function IsDrilldown(ByVal iSource As Object) As Boolean
' A QDbVariable is rejected even when it is also a QDbDrilldown.
Return TypeOf iSource Is QDbDrilldown AndAlso Not (TypeOf iSource Is QDbVariable)
End Function
Public Shared Function IsStructure(ByVal iSource As Object) As Boolean
Return TypeOf iSource Is QDbStructure
End Function
Public Shared Function IsStructureMember(ByVal iSource As Object) As Boolean
Return TypeOf iSource Is IQDStructureMember
End Function

Public Shared Function IsRange(ByVal iSource As Object) As Boolean
Return TypeOf iSource Is QDbRange
End Function

Private Shared Function KeyfigureCheck(ByVal iSource As Object, ByVal iType As Type) As Boolean

Dim Result As Boolean = False

' Unwraps a drilldown to its key figure and a range to its low value before the type test.
Dim CheckKf As Object = iSource
If IsDrilldown(iSource) Then
	CheckKf = CType(iSource, QDbDrilldown).Keyfigure
End If

If IsRange(iSource) Then
	CheckKf = CType(iSource, QDbRange).Low
End If

If Not CheckKf Is Nothing Then
	' An exact type match: a subclass of iType does not count.
	Result = CheckKf.GetType Is iType
End If
Return Result

End Function

Public Shared Function IsBaseKeyfigure(ByVal iSource As Object) As Boolean

Return KeyfigureCheck(iSource, GetType(QDbKeyFigure))

End Function
Public Shared Function IsCalculatedKeyfigure(ByVal iSource As Object) As Boolean
Return KeyfigureCheck(iSource, GetType(QDbCalculatedKeyfigure))
End Function
Public Shared Function IsRestrictedKeyfigure(ByVal iSource As Object) As Boolean
Return KeyfigureCheck(iSource, GetType(QDbRestrictedKeyfigure))
End Function
Public Shared Function IsKeyfigure(ByVal iSource As Object) As Boolean
' True when the object, or its unwrapped key figure, is exactly one of the three key figure
' classes.
Return IsBaseKeyfigure(iSource) OrElse
	   IsCalculatedKeyfigure(iSource) OrElse
	   IsRestrictedKeyfigure(iSource)
End Function

Public Shared Function IsAllowedInQueryView(ByVal iSource As Object) As Boolean
Return IsCharacteristic(iSource) OrElse _
	   IsStructure(iSource) OrElse _
	   IsDrilldown(iSource)
End Function
Public Shared Function IsAllowedInFlat(ByVal iSource As Object) As Boolean
Return IsCharacteristic(iSource) OrElse _
	   IsKeyfigure(iSource) OrElse _
	   IsAttribute(iSource) OrElse _
	   IsDrilldown(iSource) OrElse _
	   IsStructureMember(iSource)

End Function
Public Shared Function IsAllowedInFilter(ByVal iSource As Object) As Boolean
Return IsCharacteristic(iSource) OrElse IsDrilldown(iSource)
End Function

Public Shared Function IsAttribute(ByVal iSource As Object) As Boolean
Return TypeOf iSource Is QDbAttributeMeta OrElse _
	   TypeOf iSource Is QDbAttribute
End Function

Public Shared Function IsCell(ByVal iSource As Object) As Boolean
Return TypeOf iSource Is IQDCell
End Function

Public Shared Function IsException(ByVal iSource As Object) As Boolean
Return TypeOf iSource Is QDbException
End Function

Public Shared Function IsCondition(ByVal iSource As Object) As Boolean
Return TypeOf iSource Is QDbCondition
End Function

Public Shared Function IsType(ByVal iSource As Object, _
						  Optional ByVal iType As System.Type = Nothing, _
						  Optional ByVal iWithSubtype As Boolean = True) As Boolean

Dim SourceType As System.Type
' Nothing is never of a type; a missing iType accepts any non-null object, and subtypes count
' unless iWithSubtype is False.
If iSource Is Nothing Then
	Return False
ElseIf iType Is Nothing Then
	Return True
Else
	SourceType = iSource.GetType
	Return SourceType Is iType OrElse (iWithSubtype AndAlso SourceType.IsSubclassOf(iType))
End If
End Function

Public Shared Function IsCallerInStackTrace(ByVal t As System.Type) As Boolean

Dim Result As Boolean = False
Dim i As Integer
Dim TheCallStack As StackTrace = New StackTrace
' Scans every frame, including this method's own, so passing TypeChecks itself always returns
' True.
For i = 0 To TheCallStack.FrameCount - 1
	If TheCallStack.GetFrame(i).GetMethod.ReflectedType Is t Then
		Result = True
		Exit For
	End If
Next i
Return Result

End Function
End Class

#End Region

''' <summary>
''' Matches the AreaChecks overloads that take a QDeAreaType, so those predicates can be passed as
''' delegates.
''' </summary>
Friend Delegate Function DelegateForAreaCheck(ByVal iAreaType As QDeAreaType) As Boolean

Friend Delegate Sub DelegateForMethodCall()

End Class


#End Region
