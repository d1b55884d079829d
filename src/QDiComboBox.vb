''' <summary>
''' Drop-down list of keyed entries: each entry is a value (QDbValue) under its key, shown by its
''' text; the selection can be read and set by key.
''' </summary>
Friend Class QDiComboBox
    Inherits ComboBox

    ''' <summary>Raised after the drop-down list closed.</summary>
    Public Event QDDropDownClose(ByVal iSender As Object)

    Protected Overrides Sub OnDropDownClosed(ByVal e As EventArgs)
        MyBase.OnDropDownClosed(e)
        RaiseEvent QDDropDownClose(Me)
    End Sub

    ''' <summary>
    ''' Adds an entry with the key iKey and the text iText; returns its index.
    ''' </summary>
    Public Function AddItem(ByVal iKey As Object, ByVal iText As String) As Integer
        Return Items.Add(New QDbValue(CStr(iKey), iText))
    End Function

    ''' <summary>
    ''' The key of the selected entry; Nothing when none is selected. Setting a key that no entry
    ''' has clears the selection.
    ''' </summary>
    <System.ComponentModel.DefaultValue(CStr(Nothing))> _
    Public Property SelectedItemKey() As String
        Get
            If TypeOf SelectedItem Is IQDCollectionEntry Then
                Return CType(SelectedItem, IQDCollectionEntry).Key
            End If
            Return Nothing
        End Get
        Set(ByVal Value As String)
            For Each lItem As Object In Items
                If TypeOf lItem Is IQDCollectionEntry AndAlso CType(lItem, IQDCollectionEntry).Key = Value Then
                    SelectedItem = lItem
                    Exit Property
                End If
            Next
            SelectedIndex = -1
        End Set
    End Property

End Class
