' Stands in for the back-end communication library's entry points: the factory that holds the
' connection and the interface to the back end (here always the file-backed store, RZX0file), the
' connection's description, the exceptions and the containers the program imports.
Imports System.IO
Imports System.Xml.Linq

Namespace com.sap.bi.et.Communication

  ''' <summary>The applications that ask for a component-version check.</summary>
  Public Enum Application As Integer
    QueryDesigner = 0
  End Enum

  Public Class CommunicationFactory

    Public Enum BExCommunicationMethod As Integer
      RZX0file = 0
      Logon = 1
    End Enum

    Private Shared mConnected As Boolean
    Private Shared mMethod As BExCommunicationMethod = BExCommunicationMethod.RZX0file
    Private Shared mRZX0 As RZX0file
    Private Shared mConnection As New BExSAPConnection()
    Private Shared mUserSettings As New BExUserSettingsInfo()

    ''' <summary>
    ''' Logs on to the stand-in over iDataFolder (System.xml there describes the system). From
    ''' then on Connected is True and every rszx call works on that folder.
    ''' </summary>
    Public Shared Sub Logon(ByVal iDataFolder As String)
      mRZX0 = New RZX0file()
      mRZX0.DefaultPath = iDataFolder
      mConnection = BExSAPConnection.FromFile(Path.Combine(mRZX0.Folder, "System.xml"))
      mMethod = BExCommunicationMethod.Logon
      mConnected = True
    End Sub

    ''' <summary>Switches to the offline store; the caller then sets its DefaultPath.</summary>
    Public Shared Sub SetCommunicationMethod(ByVal iMethod As BExCommunicationMethod)
      If iMethod = BExCommunicationMethod.Logon Then
        Throw New ArgumentException("Use Logon to connect.")
      End If
      mMethod = iMethod
      mConnected = False
      mRZX0 = New RZX0file()
      mConnection = New BExSAPConnection()
    End Sub

    Public Shared ReadOnly Property Connected() As Boolean
      Get
        Return mConnected
      End Get
    End Property

    Public Shared ReadOnly Property CommunicationMethod() As BExCommunicationMethod
      Get
        Return mMethod
      End Get
    End Property

    Public Shared ReadOnly Property SAPConnection() As BExSAPConnection
      Get
        Return mConnection
      End Get
    End Property

    ''' <summary>The same instance on every access; before any Logon the store beside the library.</summary>
    Public Shared ReadOnly Property RZX0() As IRZX0
      Get
        If mRZX0 Is Nothing Then mRZX0 = New RZX0file()
        Return mRZX0
      End Get
    End Property

    Public Shared ReadOnly Property BExUserSettings() As BExUserSettingsInfo
      Get
        Return mUserSettings
      End Get
    End Property

    ''' <summary>
    ''' True when the stand-in accepts the component: its System.xml may name a minimum
    ''' front-end version (MinimumFrontend); none means any.
    ''' </summary>
    Public Shared Function CheckComponentVersion(ByVal iApplication As Application, ByVal iParent As Object) As Boolean
      Dim lNumber As String = "", lType As String = "", lV1 As String = "", lLevel As String = ""
      Dim lV2 As String = "", lV3 As String = "", lAbort As Boolean
      Return CheckComponentVersion(iApplication, lNumber, lType, lV1, lAbort, lLevel, lV2, lV3, iParent)
    End Function

    Public Shared Function CheckComponentVersion(ByVal iApplication As Application, ByRef eNumber As String, ByRef eType As String,
                                                 ByRef eV1 As String, ByRef eAbort As Boolean, ByRef eLevel As String,
                                                 ByRef eV2 As String, ByRef eV3 As String, ByVal iParent As Object) As Boolean
      Dim lMinimum As String = mConnection.MinimumFrontend
      Dim lOwn As String = GetType(CommunicationFactory).Assembly.GetName().Version.ToString()
      If lMinimum = "" OrElse New Version(lOwn) >= New Version(lMinimum) Then Return True
      eNumber = "001"
      eType = "001"
      eV1 = lMinimum
      eAbort = True
      Return False
    End Function

  End Class

  ''' <summary>Where the communication layer keeps its temporary files.</summary>
  Public Class BExUserSettingsInfo

    Public ReadOnly Property BExCommunicationTempPath() As String
      Get
        Dim lPath As String = Path.Combine(Path.GetTempPath(), "QueryDesignerComm")
        Directory.CreateDirectory(lPath)
        Return lPath
      End Get
    End Property

    Public ReadOnly Property BExCommunicationTempFile() As String
      Get
        Return Path.Combine(BExCommunicationTempPath, "UserSettings.xml")
      End Get
    End Property

    ''' <summary>True: user settings go to the temporary file, not to isolated storage.</summary>
    Public Function CheckFIPSEnabled() As Boolean
      Return True
    End Function

    Public Sub FIPSCheck(ByVal iComponent As String, ByVal iAction As String, ByVal iNote As String)
    End Sub

    Public Sub WriteFIPSEvaluatedInReg(ByVal iValue As Boolean)
    End Sub

  End Class

  ''' <summary>Describes the system logged on to; offline it describes the local file store.</summary>
  Public Class BExSAPConnection

    Public Enum B4HanaModeValues As Integer
      OFF = 0
      hanamode_none = 0
      Ignore = 0
      cNonb4HanaEnabled = 1
      Standard = 2
      cEditDemodata = 2
    End Enum

    Public BWSystem As String = "FIL"
    Public BWUser As String = ""
    Public BWLanguage As String = "EN"
    Public NumberDecimalSeperator As String = "."
    Public NumberGroupSeperator As String = ","
    Public BWIsSAPSystem As Boolean = False
    Public BWIsCustomerSystem As Boolean = True
    Public BWIsContentSystem As Boolean = False
    Public NGAP_SYSTEM As Boolean = False
    Public CanChangePFCGRoles As Boolean = False
    Public ServerRelease As String = "750"
    Public ServerReleaseBW As String = "750"
    Public ServerSupportPackage As String = "0000"
    ''' <summary>The server's patch level, compared with the minimum levels the program asks for.</summary>
    Public ServerLevel As String = "ZZZZZ"
    Public B4HanaMode As B4HanaModeValues = B4HanaModeValues.Standard
    Friend MinimumFrontend As String = ""
    Friend UrlBase As String = "http://localhost:8000/"
    Private mProperties As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Reads the attributes of System.xml's root and its Property Key/Value rows.</summary>
    Friend Shared Function FromFile(ByVal iFile As String) As BExSAPConnection
      Dim lConnection As New BExSAPConnection()
      If Not File.Exists(iFile) Then Return lConnection
      Dim lRoot As XElement = XDocument.Load(iFile).Root
      For Each lAttribute As XAttribute In lRoot.Attributes()
        Dim lField As Reflection.FieldInfo = GetType(BExSAPConnection).GetField(lAttribute.Name.LocalName,
            Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        If lField Is Nothing Then Continue For
        If lField.FieldType.IsEnum Then
          lField.SetValue(lConnection, [Enum].Parse(lField.FieldType, lAttribute.Value))
        Else
          lField.SetValue(lConnection, Convert.ChangeType(lAttribute.Value, lField.FieldType))
        End If
      Next
      For Each lProperty As XElement In lRoot.Elements("Property")
        lConnection.mProperties(CStr(lProperty.Attribute("Key"))) = CStr(lProperty.Attribute("Value"))
      Next
      Return lConnection
    End Function

    Public Function CustomPropertyGet(ByVal iKey As String) As String
      Dim lValue As String = Nothing
      If mProperties.TryGetValue(iKey, lValue) Then Return lValue
      If iKey = "SYSTEM_RELEASE" Then Return ServerRelease
      Return ""
    End Function

    ''' <summary>True when the server's level reaches iMinimum (compared as text, as levels are).</summary>
    Public Function CheckServerVersion(ByVal iMinimum As String) As Boolean
      Return String.CompareOrdinal(ServerLevel, iMinimum) >= 0
    End Function

    ''' <summary>Takes the minimum of the server's line: 700 below release 701, else 701.</summary>
    Public Function CheckServerVersion(ByVal iMinimum700 As String, ByVal iMinimum701 As String) As Boolean
      Return CheckServerVersion(If(String.CompareOrdinal(ServerRelease, "701") >= 0, iMinimum701, iMinimum700))
    End Function

  End Class

  Public Class BExRfcException
    Inherits Exception

    Public ErrorCode As String = ""
    Public ErrorGroup As String = ""

    Public Sub New(ByVal iMessage As String)
      MyBase.New(iMessage)
    End Sub
  End Class

  Public Class BExRfcRuntimeException
    Inherits Exception

    Public ErrorCode As String = ""
    Public ErrorGroup As String = ""

    Public Sub New(ByVal iMessage As String)
      MyBase.New(iMessage)
    End Sub
  End Class

End Namespace

' Containers the program imports; nothing in them is named.
Namespace com.sap.bi.et.Communication.RSRA
  Friend Class Placeholder
  End Class
End Namespace
Namespace com.sap.bi.et.Communication.App_Lib.BExException
  Friend Class Placeholder
  End Class
End Namespace
Namespace com.sap.bi.et.Communication.RFC_TRANS_HEADER
  Friend Class Placeholder
  End Class
End Namespace
Namespace com.sap.bi.et.Communication.RSR_SYSTEM_INFO_ALTERNATIVE_CALL
  Friend Class Placeholder
  End Class
End Namespace
Namespace com.sap.bi.et.Communication.RSR_XLS_RFC
  ''' <summary>A message handed to the documentation lookup.</summary>
  Public Class BICS_PROV_T_MESSAGE
  End Class
End Namespace
