' Serves as the shared base for the open commands. OpenDialog shows the server open dialog for a
' given object type and returns the chosen technical name and text through its ByRef parameters.
' Subclasses call it from their ExecuteCommand and act on the name. Without a connection no dialog
' appears: the name becomes "OFFLINE" and the call reports success.
Imports com.sap.bi.et.common.BExMsg
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.common.BExClient
Imports com.sap.bi.et.common.BExFileServices
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.Communication.RZX0
Imports com.sap.bi.et.BExSharedImageList
Imports appl = com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.BExObjects
Imports com.sap.bi.et
Imports OSServices = com.sap.bi.et.BExOpenSaveServices


''' -------------------------------------------------------------------------
''' <summary>
''' Abstract base class for all open commands
''' </summary>
''' -------------------------------------------------------------------------
Friend MustInherit Class QDbCommandOpen
    Inherits QDbCommandBase

    ''' -------------------------------------------------------------------------
    ''' <summary>
    ''' Initialize the object - sets some mandatory fields
    ''' </summary>
    ''' <param name="iName">The name</param>
    ''' <param name="iIconId">The id of the icon to be used with this command</param>
    ''' <param name="iTextKey">"Pool"-key for this command</param>
    ''' <param name="iDefaultText">Default text for this command</param>
    ''' -------------------------------------------------------------------------
    Protected Overloads Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        ' After the base setup, open commands are marked neither undoable nor threaded.
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)

        pIsUndoable = False
        pIsThreaded = False
    End Sub

#Region "Constructors"
    Public Sub New(ByVal iApplicationData As QDbApplicationData) 'Constructor for application-level-Command
        MyBase.New(iApplicationData)
    End Sub
    Public Sub New(ByVal iCommand As QDbCommandBase) 'Constructor for workspace-level-Command
        MyBase.New(iCommand)
    End Sub
#End Region 'Constructors - region

#Region "Properties"
#End Region 'Properties - region

#Region "Methods"

    ''' <summary>
    ''' Returns True only when GetServerError accepts the outcome and OpenObject returned a result.
    ''' In that case both cName and cText are overwritten. Offline, only cName is set and cText
    ''' keeps the caller's value.
    ''' </summary>
    Protected Overridable Function OpenDialog(ByVal iTitle As String, ByRef cText As String, ByRef cName As String, ByVal iObjectType As BExObjectType) As Boolean
        Dim lRet As Boolean
        Dim lOsServicesConver As OSServices.IOSServicesProvider

        If CommunicationFactory.Connected Then
            Dim lOpenResult As OSServices.OSOpenResult = Nothing
            lOsServicesConver = OSServices.OSServicesFactory.GetOpenSaveServicesProvider(OSServices.OSDataProvType.CONVER)
            ' The provider is switched to B4HANA before the dialog is opened.
            lOsServicesConver.B4HANA = True


            Dim lServerError As Integer
            Dim lException As Exception = Nothing
            Try
                lOpenResult = lOsServicesConver.OpenObject(iObjectType, Nothing, Nothing, iTitle, Nothing)
            Catch ex As OSServices.OSServerErrorException
                lException = ex
                ' Both exception types get the same error code and pass their exception to
                ' GetServerError. Without an exception, lServerError stays 0 and lException stays
                ' Nothing.
                lServerError = 20000
            Catch ex As BExRfcException
                lException = ex
                lServerError = 20000
            End Try
            If QDbMessageManager.GetServerError(lServerError, lException, 1, "") _
            AndAlso lOpenResult IsNot Nothing Then
                cName = lOpenResult.SelectedObjectInfo.ObjTechName
                cText = lOpenResult.SelectedObjectInfo.ObjText
                lRet = True
            End If
        Else
            cName = "OFFLINE"
            lRet = True
        End If

        Return lRet
    End Function

    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        ' Always visible and enabled. The caller's iForce is passed through.
        SetVisibility(True, True, iForce)
    End Sub

#End Region

End Class
