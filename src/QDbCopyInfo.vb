' Tracks a copy operation: CopyHash maps each copy element to its original's key, and Invert
' builds the reverse mapping for the opposite direction. An empty or cleared hash means no copy is
' active.
Option Strict On
Option Explicit On
Imports System.Collections

Partial Friend Class QDbCopyInfo
    Public CopyHash As Hashtable
    Public IsToUndo As Boolean
    Public Query As QDbQuery
    Public CopyWithCells As Boolean = True
    Public CopyWithAttributes As Boolean = True


    Public Sub New(ByVal iCopyHash As Hashtable)
        CopyHash = iCopyHash
    End Sub

    Public ReadOnly Property IsCopyMode() As Boolean
        Get
            ' True only when a hash exists and holds at least one entry.
            Return Not (CopyHash Is Nothing) AndAlso (CopyHash.Count > 0)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal iElement As QDbElement) As Boolean
        Get
            Return Not (CopyHash Is Nothing) AndAlso CopyHash.Contains(iElement)
        End Get
    End Property

    Public Sub Clear()
        CopyHash = Nothing
    End Sub

    ''' <summary>
    ''' The inverse keeps Query and IsToUndo, but CopyWithCells and CopyWithAttributes start at
    ''' their default True.
    ''' </summary>
    Public Function Invert() As QDbCopyInfo
        Dim loInverseCopyInfo As New QDbCopyInfo(New Hashtable)
        Dim loEntry As DictionaryEntry
        Dim loOldCopy, loOldOriginal As QDbElement

        loInverseCopyInfo.Query = Query
        loInverseCopyInfo.IsToUndo = IsToUndo

        ' CopyHash must be set, and Clear leaves it Nothing. Entries whose copy or looked-up
        ' original is Nothing are dropped. Hashtable.Add throws if two copies resolve to the same
        ' original.
        For Each loEntry In Me.CopyHash
            loOldCopy = CType(loEntry.Key, QDbElement)
            loOldOriginal = QDgGlobal.Elements(loEntry.Value.ToString)
            If Not (loOldCopy Is Nothing) AndAlso Not (loOldOriginal Is Nothing) Then
                loInverseCopyInfo.CopyHash.Add(loOldOriginal, loOldCopy.Key)
            End If
        Next

        Return loInverseCopyInfo
    End Function
End Class
