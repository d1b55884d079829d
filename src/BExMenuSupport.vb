' Gives menu items unique keyboard accelerators by inserting an ampersand into their captions. The
' public overloads pick which item lists form a group, the list overload chooses a free character
' per item round by round, and CreateMenuEntry writes it into the caption.
Imports Syncfusion.Windows.Forms.Tools.XPMenus

Friend Class BExMenuSupport

    Private Const cAllowed As String = "abcdefghijklmnopqrstuvwxyz123456789"

    Public Shared Sub CreateMnemonic( _
                      ByVal iBarManager As MainFrameBarManager)

        CreateMnemonic(iBarManager.MainMenuBar.Items)

    End Sub

    ''' <summary>
    ''' Direct items form one group and each child submenu's items another; deeper submenus are
    ''' skipped, and every group starts with a fresh taken set.
    ''' </summary>
    Public Shared Sub CreateMnemonic( _
                      ByVal iParantBar As ParentBarItem)

        CreateMnemonic(iParantBar.Items)

        For Each lBar As BarItem In iParantBar.Items
            If TypeOf lBar Is ParentBarItem Then
                CreateMnemonic(DirectCast(lBar, ParentBarItem).Items)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Seeds the taken set so punctuation and spaces never become accelerators.
    ''' </summary>
    Private Shared Sub GetForbiddenChars(ByVal iChars As Hashtable)
        iChars.Add(" "c, Nothing)
        iChars.Add("-"c, Nothing)
        iChars.Add("."c, Nothing)
        iChars.Add(","c, Nothing)
        iChars.Add("["c, Nothing)
        iChars.Add("]"c, Nothing)
        iChars.Add("("c, Nothing)
        iChars.Add(")"c, Nothing)
        iChars.Add("{"c, Nothing)
        iChars.Add("}"c, Nothing)
        iChars.Add("<"c, Nothing)
        iChars.Add(">"c, Nothing)
        iChars.Add("#"c, Nothing)

    End Sub

    Private Shared Function IsAllowedChar(ByVal iChar As Char) As Boolean
        Return cAllowed.Contains(iChar)
    End Function

    ''' <summary>
    ''' Round n tries the character at index n of each unassigned visible item, in lower case; the
    ''' first item to reach a free allowed character keeps it, the rest retry next round. Example:
    ''' File, Format, Edit yields F, E, then o for Format.
    ''' </summary>
    Private Shared Sub CreateMnemonic(ByVal iItems As ArrayList)

        Dim lItems As ArrayList = New ArrayList()
        Dim lNextRound As ArrayList

        Dim lForbiddenChars As Hashtable = New Hashtable()

        GetForbiddenChars(lForbiddenChars)

        lItems = iItems

        Dim lIter As Integer = 0

        While (lItems.Count > 0)

            lNextRound = New ArrayList()

            For Each lBar As BarItem In lItems

                If (lBar.Visible) Then

                    Dim lText As String = lBar.Text.Replace("&", "")

                    lBar.Text = lText

                    ' Captions shorter than the round index drop out without an accelerator.
                    If (lText.Length > lIter) Then

                        Dim lFirstChar As Char = Char.ToLower(lText.Chars(lIter))

                        If ((Not lForbiddenChars.Contains(lFirstChar)) AndAlso _
                            cAllowed.Contains(lFirstChar)) Then

                            lForbiddenChars.Add(lFirstChar, lBar)
                            CreateMenuEntry(lBar, lIter)

                        Else

                            lNextRound.Add(lBar)

                        End If

                    End If
                End If

            Next

            lItems = lNextRound
            lIter += 1

        End While

        lForbiddenChars.Clear()

    End Sub


    ''' <summary>
    ''' Text from the %/% marker on is dropped; a character at or past the marker is appended in
    ''' brackets, so ab%/%xy at index 5 becomes ab(&amp;X).
    ''' </summary>
    Private Shared Sub CreateMenuEntry(ByVal iMenuItem As BarItem, ByVal lIndex As Integer)

        Dim lCaption As String = iMenuItem.Text()

        'check if we already have short cut .. <xyz%/%...>

        Dim lIdx As Integer = lCaption.IndexOf("%/%")

        If (lIdx < 0) Then

            'insert &
            iMenuItem.Text = lCaption.Insert(lIndex, "&")

        Else

            If (lIndex < lIdx) Then

                'insert &
                lCaption = lCaption.Substring(0, lIdx)

                iMenuItem.Text = lCaption.Insert(lIndex, "&")

            Else

                Dim lMChar As String = "&" & lCaption.Substring(lIndex, 1)

                lCaption = lCaption.Substring(0, lIdx) & "(" & lMChar.ToUpper & ")"

                iMenuItem.Text = lCaption

            End If

        End If

    End Sub

End Class
