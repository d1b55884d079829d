Option Explicit On

Imports System.Runtime.Serialization

Imports com.sap.bi.et.Common
Imports com.sap.bi.et.Communication

''' <summary>
''' Uid is a public field that no constructor sets. It stays Nothing unless it is assigned after
''' construction.
''' </summary>
Friend Class QDxElementException
    Inherits QDxExceptionBase

    Public Sub New()
        MyBase.new()
    End Sub

    Public Sub New(ByVal iMessage As String)
        MyBase.New(iMessage)
    End Sub

    Public Sub New(ByVal iMessage As String, ByVal iInnerException As System.Exception)
        MyBase.New(iMessage, iInnerException)
    End Sub

    ''' <summary>
    ''' Used by the runtime to rebuild the exception from serialized data. Everything is passed
    ''' to the base.
    ''' </summary>
    Public Sub New(ByVal iSerializationInfo As SerializationInfo, ByVal iStreamingContext As StreamingContext)
        MyBase.New(iSerializationInfo, iStreamingContext)
    End Sub

    Public Uid As String

End Class

''' <summary>
''' Common base of the designer's exceptions, so a single Catch QDxExceptionBase covers both
''' element and InfoObject errors.
''' </summary>
Friend Class QDxExceptionBase
    Inherits System.Exception

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal iMessage As String)
        MyBase.New(iMessage)
    End Sub

    Public Sub New(ByVal iMessage As String, ByVal iInnerException As System.Exception)
        MyBase.New(iMessage, iInnerException)
    End Sub

    Public Sub New(ByVal iSerializationInfo As SerializationInfo, ByVal iStreamingContext As StreamingContext)
        MyBase.New(iSerializationInfo, iStreamingContext)
    End Sub

End Class

'Der in den Methoden GetInfoCube usw. verwendete ICommunicationInitialize
'löst InfoObjectExceptions aus. Diese werden innerhalb der entsprechenden
'Gxp Querydesigner verkettet weitergegeben. QDxGxpPropagation kann bei der
'Propagierung von Exception weitergehend behandeln. Da die Verkettung nicht
'immer stattfindet, z.B. bei QDbCDataProvider.Setup, kann diese nicht nur zur
'Fehlerbehandlung verwendet werden.
Friend Class QDxInfoObjectException
    Inherits QDxExceptionBase

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal iMessage As String)
        MyBase.New(iMessage)
    End Sub

    Public Sub New(ByVal iMessage As String, ByVal iInnerException As System.Exception)
        MyBase.New(iMessage, iInnerException)
    End Sub

    Public Sub New(ByVal iSerializationInfo As SerializationInfo, ByVal iStreamingContext As StreamingContext)
        MyBase.New(iSerializationInfo, iStreamingContext)
    End Sub

    ''' <summary>
    ''' Like Uid, InfoObjectName is set only by assignment after construction.
    ''' </summary>
    Public InfoObjectName As String

End Class
