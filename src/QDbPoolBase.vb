' Keeps a first-in, first-out queue of reusable objects. Get hands back the oldest returned object
' or, when the queue is empty, asks the subclass to create one.
Option Strict Off
Option Explicit On 
Imports System.Windows.Forms

Friend MustInherit Class QDbPoolBase
    Private mItems As Queue

    Protected Sub New()
        mItems = New Queue()
    End Sub

    Public Sub Clear()
        mItems.Clear()
    End Sub

    Public Overridable Function [Get]() As Object
        If mItems.Count = 0 Then
            Return Create()
        Else
            Return mItems.Dequeue()
        End If
    End Function

    Public Overridable Sub Add(ByVal iItem As Object)
        mItems.Enqueue(iItem)
    End Sub


    ''' <summary>
    ''' Called only when the queue is empty; each subclass builds its own kind of object.
    ''' </summary>
    Protected MustOverride Function Create() As Object
End Class
