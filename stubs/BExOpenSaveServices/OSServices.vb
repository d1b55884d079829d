' Stands in for the maker's open and save services (com.sap.bi.et.BExOpenSaveServices): the provider
' that shows the open and save-as dialogs, its results, the history, and the role-folder entries (kept by the back end).
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports com.sap.bi.et.common.BExObjects

Namespace com.sap.bi.et.BExOpenSaveServices

    ''' <summary>The back end a provider serves.</summary>
    Public Enum OSDataProvType As Integer
        BW = 0
        CONVER = 1
    End Enum

    ''' <summary>The folder view an object reference goes into.</summary>
    Public Enum OSFolderView As Integer
        View_Role = 0
    End Enum

    ''' <summary>One server object: its kind, technical name, text and key.</summary>
    Public Class OSObjectInfo
        Public ObjType As BExObjectType
        Public ObjTechName As String = ""
        Public ObjText As String = ""
        Public ObjKey As String = ""
    End Class

    ''' <summary>What the open dialog returns: the object the user chose.</summary>
    Public Class OSOpenResult
        Public SelectedObjectInfo As OSObjectInfo
    End Class

    ''' <summary>What the save-as dialog returns: name and text of the new object.</summary>
    Public Class OSSaveAsNewResult
        Public ObjectInfo As OSObjectInfo
    End Class

    ''' <summary>Which entries PostProcessSaveAsNew updated.</summary>
    Public Class OSPostProcSaveAsNewResult
        Public FolderEntryUpdated As Boolean
        Public HistoryEntryUpdated As Boolean
    End Class

    ''' <summary>Result of CreateObjectRefInFolder.</summary>
    Public Class OSCreateObjectRefResult
        Public ReferenceCreated As Boolean
    End Class

    ''' <summary>The server could not deliver the object list.</summary>
    Public Class OSServerErrorException
        Inherits Exception
        Public Sub New(ByVal iMessage As String, ByVal iInner As Exception)
            MyBase.New(iMessage, iInner)
        End Sub
    End Class

    ''' <summary>The open and save services of one back end.</summary>
    Public Interface IOSServicesProvider
        ''' <summary>Set before OpenObject: the dialog runs for a BW/4HANA back end.</summary>
        Property B4HANA As Boolean
        Function OpenObject(ByVal iObjectType As BExObjectType, ByVal iInitialObject As Object, ByVal iFilter As Object, ByVal iTitle As String, ByVal iOwner As Object) As OSOpenResult
        Function SaveObjectAsNew(ByVal iObjectType As BExObjectType, ByVal iTechName As String, ByVal iText As String, ByVal iFolder As Object, ByVal iTitle As String, ByVal iOwner As Object) As OSSaveAsNewResult
        Function PostProcessSaveAsNew(ByVal iSaveAsNewResult As OSSaveAsNewResult, ByVal iOwner As Object) As OSPostProcSaveAsNewResult
        Function UpdateHistoryEntry(ByVal iObjectType As BExObjectType, ByVal iObjKey As String, ByVal iOwner As Object) As Boolean
        Function CreateObjectRefInFolder(ByVal iObjectType As BExObjectType, ByVal iObjKey As String, ByVal iText As String, ByVal iFolderView As OSFolderView, ByVal iOwner As Object) As OSCreateObjectRefResult
    End Interface

    ''' <summary>Hands out the providers.</summary>
    Public NotInheritable Class OSServicesFactory

        Private Sub New()
        End Sub

        Public Shared Function GetOpenSaveServicesProvider(Optional ByVal iType As OSDataProvType = OSDataProvType.BW) As IOSServicesProvider
            Return New OSServicesProvider(iType)
        End Function

    End Class

    ''' <summary>
    ''' The provider: lists the objects through the Communication library (OSObjectList), shows the
    ''' dialogs and keeps the history for the session; role-folder entries go to the back end.
    ''' </summary>
    Friend Class OSServicesProvider
        Implements IOSServicesProvider

        ''' <summary>Keys of the objects last opened or saved, newest first, per object type.</summary>
        Private Shared ReadOnly msHistory As New Dictionary(Of BExObjectType, List(Of String))
        Private ReadOnly mType As OSDataProvType

        Public Sub New(ByVal iType As OSDataProvType)
            mType = iType
        End Sub

        Public Property B4HANA As Boolean Implements IOSServicesProvider.B4HANA

        ''' <summary>
        ''' Lists the objects of iObjectType and lets the user choose one. Nothing when the user
        ''' cancels; OSServerErrorException when the server cannot list them.
        ''' </summary>
        Public Function OpenObject(ByVal iObjectType As BExObjectType, ByVal iInitialObject As Object, ByVal iFilter As Object, ByVal iTitle As String, ByVal iOwner As Object) As OSOpenResult Implements IOSServicesProvider.OpenObject
            Dim lObjects As List(Of OSObjectInfo) = OSObjectList.GetObjects(iObjectType)
            Using lDialog As New OSOpenDialog(iTitle, lObjects, OSObjectList.GetRoleObjects(iObjectType))
                If lDialog.ShowDialog(TryCast(iOwner, IWin32Window)) <> DialogResult.OK Then
                    Return Nothing
                End If
                Dim lResult As New OSOpenResult
                lResult.SelectedObjectInfo = lDialog.SelectedObject
                AddHistory(iObjectType, lResult.SelectedObjectInfo.ObjKey)
                Return lResult
            End Using
        End Function

        ''' <summary>
        ''' Asks for the technical name and the description of a new object, starting from iTechName
        ''' and iText. Nothing when the user cancels.
        ''' </summary>
        Public Function SaveObjectAsNew(ByVal iObjectType As BExObjectType, ByVal iTechName As String, ByVal iText As String, ByVal iFolder As Object, ByVal iTitle As String, ByVal iOwner As Object) As OSSaveAsNewResult Implements IOSServicesProvider.SaveObjectAsNew
            Using lDialog As New OSSaveAsDialog(iTitle, iTechName, iText)
                If lDialog.ShowDialog(TryCast(iOwner, IWin32Window)) <> DialogResult.OK Then
                    Return Nothing
                End If
                Dim lResult As New OSSaveAsNewResult
                lResult.ObjectInfo = New OSObjectInfo
                lResult.ObjectInfo.ObjType = iObjectType
                lResult.ObjectInfo.ObjTechName = lDialog.TechName
                lResult.ObjectInfo.ObjText = lDialog.Description
                Return lResult
            End Using
        End Function

        ''' <summary>
        ''' After the save: the saved object (its ObjKey set by the caller) goes into the history.
        ''' The dialog offers no folder, so no folder entry is written.
        ''' </summary>
        Public Function PostProcessSaveAsNew(ByVal iSaveAsNewResult As OSSaveAsNewResult, ByVal iOwner As Object) As OSPostProcSaveAsNewResult Implements IOSServicesProvider.PostProcessSaveAsNew
            Dim lResult As New OSPostProcSaveAsNewResult
            lResult.HistoryEntryUpdated = AddHistory(iSaveAsNewResult.ObjectInfo.ObjType, iSaveAsNewResult.ObjectInfo.ObjKey)
            Return lResult
        End Function

        Public Function UpdateHistoryEntry(ByVal iObjectType As BExObjectType, ByVal iObjKey As String, ByVal iOwner As Object) As Boolean Implements IOSServicesProvider.UpdateHistoryEntry
            Return AddHistory(iObjectType, iObjKey)
        End Function

        ''' <summary>Puts a reference to the object into the user's role on the server; False when it is there already.</summary>
        Public Function CreateObjectRefInFolder(ByVal iObjectType As BExObjectType, ByVal iObjKey As String, ByVal iText As String, ByVal iFolderView As OSFolderView, ByVal iOwner As Object) As OSCreateObjectRefResult Implements IOSServicesProvider.CreateObjectRefInFolder
            Dim lResult As New OSCreateObjectRefResult
            If iObjKey <> "" Then lResult.ReferenceCreated = CType(Communication.CommunicationFactory.RZX0, Communication.RZX0file).RoleEntryAdd(iObjectType.ToString(), iObjKey, iText)
            Return lResult
        End Function

        ''' <summary>Moves iObjKey to the top of the history of iObjectType; False for an empty key.</summary>
        Private Shared Function AddHistory(ByVal iObjectType As BExObjectType, ByVal iObjKey As String) As Boolean
            If String.IsNullOrEmpty(iObjKey) Then Return False
            SyncLock msHistory
                Dim lList As List(Of String) = Nothing
                If Not msHistory.TryGetValue(iObjectType, lList) Then
                    lList = New List(Of String)
                    msHistory.Add(iObjectType, lList)
                End If
                lList.Remove(iObjKey)
                lList.Insert(0, iObjKey)
            End SyncLock
            Return True
        End Function

    End Class

End Namespace
