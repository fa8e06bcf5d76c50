''' <summary>
''' Checks that SecureCombobox keeps a hidden value matching its masked Text, one bullet per
''' character, as typing, Backspace, Delete, item picks and assignments change it. The nested
''' subclass calls the protected OnKeyPress and OnKeyDown directly, so the facts drive the control
''' with no form or keyboard. Each fact builds its own control.
''' </summary>
Public Class SecureComboboxTests

    ''' <summary>Calls the control's overrides as Windows Forms does for a key.</summary>
    Private Class TypedCombobox
        Inherits SecureCombobox

        Public Sub Type(keys As String)
            For Each key As Char In keys
                OnKeyPress(New KeyPressEventArgs(key))
            Next
        End Sub

        Public Sub Press(key As Keys)
            OnKeyDown(New KeyEventArgs(key))
        End Sub
    End Class

    ' Mono's ComboBox applies a selection length set by code again at every later SelectionStart,
    ' so a test that selects by code types or presses only once over it.

    <Fact>
    Public Sub TypingInsertsAtCaretAndReplacesSelection()
        Dim combo As New TypedCombobox()
        ' Enter, Escape and Ctrl shortcuts arrive as control characters and add nothing.
        combo.Type("abd" & ControlChars.Cr & ChrW(27) & ChrW(22))
        ' After "abd" the caret is at 3. Moving it to 2 and typing c gives "abcd", with the caret
        ' after the c at 3.
        combo.SelectionStart = 2
        combo.Type("c")
        Assert.Equal("abcd", combo.ShowSecString)
        Assert.Equal("••••", combo.Text)
        Assert.Equal(3, combo.SelectionStart)

        ' Start 1 and length 2 select "bc", so X replaces both and the caret lands at 2.
        combo.SelectionStart = 1
        combo.SelectionLength = 2
        combo.Type("X")
        Assert.Equal("aXd", combo.ShowSecString)
        Assert.Equal("•••", combo.Text)
        Assert.Equal(2, combo.SelectionStart)
    End Sub

    <Fact>
    Public Sub BackspaceRemovesCharacterBeforeCaretOrSelection()
        Dim combo As New TypedCombobox()
        combo.Type("abcd")
        ' At position 0 there is nothing before the caret, so Backspace leaves the value
        ' unchanged.
        combo.SelectionStart = 0
        combo.Type(ControlChars.Back)
        Assert.Equal("abcd", combo.ShowSecString)

        ' From caret 3, Backspace drops c and the caret moves back to 2.
        combo.SelectionStart = 3
        combo.Type(ControlChars.Back)
        Assert.Equal("abd", combo.ShowSecString)
        Assert.Equal("•••", combo.Text)
        Assert.Equal(2, combo.SelectionStart)

        combo.SelectionStart = 1
        combo.SelectionLength = 2
        combo.Type(ControlChars.Back)
        Assert.Equal("a", combo.ShowSecString)
        Assert.Equal("•", combo.Text)
    End Sub

    <Fact>
    Public Sub DeleteRemovesCharacterAtCaretOrSelectionAndCaretStays()
        Dim combo As New TypedCombobox()
        combo.Type("abcd")
        ' Typing left the caret at the end, 4, where Delete finds nothing to remove.
        combo.Press(Keys.Delete)
        Assert.Equal("abcd", combo.ShowSecString)

        ' At caret 1, Delete removes b, the character after the caret, and the caret stays at 1.
        combo.SelectionStart = 1
        combo.Press(Keys.Delete)
        Assert.Equal("acd", combo.ShowSecString)
        Assert.Equal("•••", combo.Text)
        Assert.Equal(1, combo.SelectionStart)

        combo.SelectionLength = 2
        combo.Press(Keys.Delete)
        Assert.Equal("a", combo.ShowSecString)
        Assert.Equal("•", combo.Text)
        Assert.Equal(1, combo.SelectionStart)
    End Sub

    <Fact>
    Public Sub PickingAnItemMakesItsTextTheValue()
        Dim combo As New TypedCombobox()
        combo.Items.AddRange({"alpha", "beta"})
        combo.Type("xy")
        ' Picking index 1 drops the typed xy and takes beta as the value, and index -1 then
        ' empties it.
        combo.SelectedIndex = 1
        Assert.Equal("beta", combo.ShowSecString)
        Assert.Equal("••••", combo.Text)

        combo.SelectedIndex = -1
        Assert.Equal("", combo.ShowSecString)
    End Sub

    <Fact>
    Public Sub ReadingGivesTheValueThatTextMasks()
        Dim combo As New TypedCombobox()
        combo.Type("secret")
        ' NetworkCredential turns the SecureString back into plain text, so SecString itself is
        ' checked and not only ShowSecString.
        Assert.Equal("secret", New Net.NetworkCredential("", combo.SecString).Password)
        Assert.Equal("secret", combo.ShowSecString)
        Assert.Equal("••••••", combo.Text)
    End Sub

    <Fact>
    Public Sub SettingReplacesTheValueThatTypingThenEdits()
        Dim combo As New TypedCombobox()
        combo.Type("xyz")
        combo.ShowSecString = "ab"
        Assert.Equal("ab", combo.ShowSecString)
        Assert.Equal(2, combo.SecString.Length)
        Assert.Equal("••", combo.Text)

        combo.SecString = New Net.NetworkCredential("", "hello").SecurePassword
        Assert.Equal("hello", combo.ShowSecString)
        Assert.Equal(5, combo.SecString.Length)
        Assert.Equal("•••••", combo.Text)

        ' Typing edits an assigned value: with the caret at the end, 5, the ! is appended.
        combo.SelectionStart = 5
        combo.Type("!")
        Assert.Equal("hello!", combo.ShowSecString)
        Assert.Equal("••••••", combo.Text)
    End Sub

End Class
