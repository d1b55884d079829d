' Holds the designer's user settings as one shared structure that is loaded once, when the class
' is first used, and written back only when Save is called. The settings are stored as
' XmlSerializer output, either in a file in the user's isolated storage for the assembly or, when
' the communication layer reports FIPS mode, in a communication temp file whose path that layer
' supplies. Load prefers the temp file whenever it exists, so Save in non-FIPS mode deletes it to
' keep isolated storage authoritative. The shared properties read and write single fields in
' memory, and FromUndo replaces the whole structure.
Option Strict On
Option Explicit On 
Imports com.sap.bi.et.Communication
Imports System.Xml.Serialization

Public Class QDgUserSettings

    ''' <summary>
    ''' This is the serialized shape: XmlSerializer writes and reads these public fields by name, so
    ''' a file saved before a field is renamed loads without that value.
    ''' </summary>
    Public Structure QDsUserSettings
        Public Disable As Boolean
        Public TechnicalNamePresentation As Integer
        Public Layout As Integer
        Public LaunchHelp As Integer
        Public DisplayTextsForTesters As Boolean
    End Structure

    ''' <summary>
    ''' Starts as the default structure, with all zeros and False, and keeps that value when no
    ''' stored settings can be read.
    ''' </summary>
    Private Shared sSettings As QDsUserSettings

    ''' <summary>
    ''' Returns a copy because the type is a structure, so changing the result does not affect the
    ''' stored settings; use the shared setters instead.
    ''' </summary>
    Public Shared ReadOnly Property Settings() As QDsUserSettings
        Get
            Return sSettings
        End Get
    End Property


    ''' <summary>
    ''' These setters change memory only; nothing is persisted until Save runs.
    ''' </summary>
    Public Shared Property TechnicalNamePresentation() As Integer
        Get
            Return sSettings.TechnicalNamePresentation
        End Get
        Set(ByVal Value As Integer)
            sSettings.TechnicalNamePresentation = Value
        End Set
    End Property

    Public Shared Property Layout() As Integer
        Get
            Return sSettings.Layout
        End Get
        Set(ByVal Value As Integer)
            sSettings.Layout = Value
        End Set
    End Property

    Public Shared Property LaunchHelp() As Integer
        Get
            Return sSettings.LaunchHelp
        End Get
        Set(ByVal Value As Integer)
            sSettings.LaunchHelp = Value
        End Set
    End Property
    Public Shared Property Disable() As Boolean
        Get
            Return sSettings.Disable
        End Get
        Set(ByVal Value As Boolean)
            sSettings.Disable = Value
        End Set
    End Property

    Public Shared Property DisplayTextsForTesters() As Boolean
        Get
            Return sSettings.DisplayTextsForTesters
        End Get
        Set(ByVal Value As Boolean)
            sSettings.DisplayTextsForTesters = Value
        End Set
    End Property

    ''' <summary>
    ''' Instances hold no state; every member works on the shared structure.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Runs once, before the first access to any shared member, so the settings are loaded before
    ''' they are read.
    ''' </summary>
    Shared Sub New()
        Load()
    End Sub
    Private Shared Sub Load()
        Dim oFileStream As IO.IsolatedStorage.IsolatedStorageFileStream
        oFileStream = Nothing
        Dim oMemoryStream As System.IO.MemoryStream
        Dim oXmlSerializer As New XmlSerializer( _
            GetType(QDsUserSettings))
        Try
            Dim lBuffer() As Byte
            Dim lTempPath As String = CommunicationFactory.BExUserSettings.BExCommunicationTempFile
            ' A temp file wins over isolated storage whenever it exists, regardless of the FIPS
            ' setting.
            If System.IO.File.Exists(lTempPath) Then
                sSettings = LoadUserSettingsFromTempFile(lTempPath)
            Else
                ' With FIPS reported and no temp file, FIPSCheck is called and nothing is read, so
                ' the defaults stay in place.
                If CommunicationFactory.BExUserSettings.CheckFIPSEnabled() Then
                    CommunicationFactory.BExUserSettings.FIPSCheck("", "Save & Read User Settings", "1714573")
                Else
                    ' FileMode.Open throws FileNotFoundException when no settings were ever saved,
                    ' and the catch below leaves the defaults.
                    oFileStream = New IO.IsolatedStorage.IsolatedStorageFileStream( _
                        "BExQueryDesigner.xml", IO.FileMode.Open, _
                        IO.IsolatedStorage.IsolatedStorageFile.GetUserStoreForAssembly)
                    ' The buffer spans the whole file: a 40-byte file gives indexes 0 to 39. An
                    ' empty file gives an empty array, and deserializing it raises
                    ' InvalidOperationException, which is caught.
                    ReDim lBuffer(CType(oFileStream.Length, Integer) - 1)
                    oFileStream.Read(lBuffer, 0, CType(oFileStream.Length, Integer))
                    oMemoryStream = New System.IO.MemoryStream(lBuffer)
                    sSettings = CType(oXmlSerializer.Deserialize( _
                        CType(oMemoryStream, System.IO.Stream)), QDsUserSettings)
                End If
            End If
        Catch eNotFound As IO.FileNotFoundException
            QDgTrace.WriteLine("QueryDesigner.UserSettings.LoadSettings: " & eNotFound.Message)
        Catch eCast As InvalidOperationException
            QDgTrace.WriteLine("QueryDesigner.UserSettings.LoadSettings: " & eCast.Message)
        End Try
        ' Closed after the Try so the isolated storage file is released both on success and after
        ' a handled failure.
        If Not oFileStream Is Nothing Then
            oFileStream.Close()
        End If
    End Sub

    ''' <summary>
    ''' Returns the deserialized settings. On any exception it traces the message and falls out of
    ''' the Try, returning a default structure with zero and False fields, which Load then stores.
    ''' </summary>
    Private Shared Function LoadUserSettingsFromTempFile(ByVal iFile As String) As QDsUserSettings
        Dim oXmlSerializer As New XmlSerializer(GetType(QDsUserSettings))
        Try
            Using oFileStream As System.IO.FileStream = System.IO.File.OpenRead(iFile)
                Dim lUserSettings As QDsUserSettings = CType( _
                        oXmlSerializer.Deserialize(oFileStream), QDsUserSettings)
                Return lUserSettings
            End Using
        Catch ex As Exception
            QDgTrace.WriteLine("QueryDesigner.UserSettings.LoadUserSettingsFromTempFile: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Writes the in-memory settings to one store, chosen by the FIPS check each time Save runs,
    ''' and traces failures instead of throwing them.
    ''' </summary>
    Public Shared Sub Save()
        Dim oXmlSerializer As New XmlSerializer(GetType(QDsUserSettings))
        Try
            Dim lCommunicationTempPath As String = CommunicationFactory.BExUserSettings.BExCommunicationTempPath
            Dim lCommunicationTempFile As String = CommunicationFactory.BExUserSettings.BExCommunicationTempFile
            ' The key may be missing; it is then Nothing, and the FIPSEvaluated reset below is
            ' skipped.
            Using lBExRegistrKey As Microsoft.Win32.RegistryKey = _
                Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\SAP\BEx")
            If CommunicationFactory.BExUserSettings.CheckFIPSEnabled() Then
                CommunicationFactory.BExUserSettings.FIPSCheck("", "Save & Read User Settings", "1714573")
                ' The directory is created and any old file deleted before File.Create, so the
                ' temp file holds only the new XML.
                If Not System.IO.Directory.Exists(lCommunicationTempPath) Then
                    System.IO.Directory.CreateDirectory(lCommunicationTempPath)
                End If
                If System.IO.File.Exists(lCommunicationTempFile) Then
                    System.IO.File.Delete(lCommunicationTempFile)
                End If
                Dim lFileStream As System.IO.FileStream = _
                    System.IO.File.Create(lCommunicationTempFile)
                oXmlSerializer.Serialize(lFileStream, sSettings)
                lFileStream.Close()
            Else
                If Not lBExRegistrKey Is Nothing AndAlso Not lBExRegistrKey.GetValue("FIPSEvaluated") Is Nothing Then
                    CommunicationFactory.BExUserSettings.WriteFIPSEvaluatedInReg(False)
                End If
                ' Removing the temp file is required because Load reads it first whenever it
                ' exists; leaving it would hide the isolated storage copy written below.
                If System.IO.File.Exists(lCommunicationTempFile) Then
                    System.IO.File.Delete(lCommunicationTempFile)
                End If
                Dim oFileStream As IO.IsolatedStorage.IsolatedStorageFileStream
                ' FileMode.Create overwrites any earlier settings file.
                oFileStream = New IO.IsolatedStorage.IsolatedStorageFileStream( _
                    "BExQueryDesigner.xml", IO.FileMode.Create, _
                    IO.IsolatedStorage.IsolatedStorageFile.GetUserStoreForAssembly)
                oXmlSerializer.Serialize(oFileStream, sSettings)
                oFileStream.Close()
            End If
            End Using
        Catch eCast As InvalidOperationException
            QDgTrace.WriteLine("QueryDesigner.UserSettings.Save: " & eCast.Message)
            QDgTrace.WriteLine("User Settings Cannot be Saved!")
        Catch ex As Exception
            QDgTrace.WriteLine("QueryDesigner.UserSettings.Save: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Restores a whole earlier settings snapshot in memory only; it does not call Save.
    ''' </summary>
    Public Shared Sub FromUndo(ByVal iUserSettings As QDsUserSettings)
        sSettings = iUserSettings
    End Sub

End Class
