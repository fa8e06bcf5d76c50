''' <summary>
''' A ComboBox that keeps the real typed or selected text in a SecureString and shows only mask
''' characters. Key presses and item selection edit the SecureString at the caret or selection
''' position. Each edit then calls ResetDisplayCharacters, which rewrites Text as one mask character
''' per stored character and places the caret. Edits rely on SelectionStart and SelectionLength
''' lining up with positions in the SecureString, since Text only mirrors its length. ShowSecString
''' copies the secret out through unmanaged memory that is zeroed and freed afterward.
''' </summary>
Public Class SecureCombobox
    Inherits ComboBox

    Public pswdChar As Char = "•"c
    Public secureString As New Security.SecureString()

    Public pntr As IntPtr

#Region "Public Properties"
    Public Property ShowSecString As String
        Get
            ' Returns Nothing if the conversion throws.
            Return SecurelyShowString()
        End Get
        Set(value As String)
            secureString.Clear()
            ProcessIndexChanged(value)
        End Set
    End Property

    Public Property SecString As Security.SecureString
        Get
            Return secureString
        End Get
        Set(value As Security.SecureString)
            ' The reference is stored, so later edits in the control also change the caller's
            ' SecureString object.
            secureString = value
            ResetDisplayCharacters(SelectionStart)
        End Set
    End Property

#End Region


#Region "Key and Selected Index Overriden"


    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)


        Try

            ' With a selection, Backspace deletes the selected range. Otherwise it deletes the
            ' character before the caret: with the caret at 3, index 2 is removed and the caret
            ' goes to 2. At position 0 nothing is removed.
            If e.KeyChar = ControlChars.Back Then 'Charactor is deleted
                If SelectionLength > 0 Then
                    RemoveChars(SelectionLength)
                    ResetDisplayCharacters(SelectionStart)
                ElseIf SelectionStart > 0 Then
                    secureString.RemoveAt(SelectionStart - 1)
                    ResetDisplayCharacters(SelectionStart - 1)
                End If

                e.Handled = True
            ElseIf Not Char.IsControl(e.KeyChar) Then
                ProcessNewCharacter(e.KeyChar)
                e.Handled = True
            End If

            ' Every key is marked handled, so the base control never puts the raw character into
            ' Text.
            e.Handled = True

        Catch ex As Exception

        End Try


    End Sub
    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        MyBase.OnKeyDown(e)
        Try
            ' Delete arrives only here, not in OnKeyPress. With no selection it removes the
            ' character at the caret, and the caret stays in place.
            If e.KeyCode = Keys.Delete Then
                If SelectionLength > 0 Then
                    RemoveChars(SelectionLength)
                ElseIf SelectionStart < Text.Length Then
                    secureString.RemoveAt(SelectionStart)
                End If

                ResetDisplayCharacters(SelectionStart)

                e.Handled = True

            ElseIf e.KeyCode = Keys.Escape Or e.KeyCode = Keys.Enter Then
                e.Handled = True
            End If
        Catch ex As Exception

        End Try


    End Sub

    Protected Overrides Sub OnSelectedIndexChanged(e As EventArgs)
        MyBase.OnSelectedIndexChanged(e)

        Try
            ' Choosing an item replaces the whole stored value with the item's text.
            secureString.Clear()
            ProcessIndexChanged(SelectedItem.ToString)

        Catch ex As Exception

        End Try

    End Sub


#End Region


#Region "Character Processes"

    Private Sub ProcessNewCharacter(chr As Char)
        Try
            ' Typing over a selection replaces it. The range is removed first, then the character
            ' is inserted at the selection start and the caret moves one past it.
            If SelectionLength > 0 Then
                RemoveChars(SelectionLength)
            End If

            secureString.InsertAt(SelectionStart, chr)
            ResetDisplayCharacters(SelectionStart + 1)

        Catch ex As Exception

        End Try

    End Sub

    'New although Keypress should be able to fetch all chars

    Private Sub ProcessIndexChanged(txt As String)
        Try
            If SelectionLength > 0 Then
                RemoveChars(SelectionLength)
            End If


            ' Characters are appended at the end, whatever the caret position.
            For Each chr As Char In txt
                secureString.AppendChar(chr)
            Next


            ResetDisplayCharacters(SelectionStart + 1)

        Catch ex As Exception

        End Try
    End Sub

#End Region


#Region "Remove Chars given a length"

    'par selectionLength int length of removed characters.

    Private Sub RemoveChars(selectionLength As Integer)

        Try
            ' The same index is removed repeatedly because each removal shifts later characters
            ' left. With start 2 and length 3, the original indices 2, 3 and 4 go.
            For i As Integer = 0 To selectionLength - 1
                secureString.RemoveAt(SelectionStart)
            Next
        Catch ex As Exception

        End Try
    End Sub
#End Region


#Region "Reset Displayed Characters"
    ' par cursorPos integer cursor position after edit
    Private Sub ResetDisplayCharacters(cursorPos As Integer)
        Try
            ' Five stored characters display as five mask characters. The caret is then moved to
            ' cursorPos.
            Text = New String(pswdChar, secureString.Length)

            SelectionStart = cursorPos
        Catch ex As Exception

        End Try
    End Sub


    Private Function SecurelyShowString() As String
        Try
            pntr = IntPtr.Zero
            If secureString Is Nothing Then
                Throw New ArgumentNullException()
            Else
                Dim secure_string_pointer As IntPtr = IntPtr.Zero
                ' unmanaged string
                Try
                    ' The copy in unmanaged memory is zeroed and freed by the Finally block even
                    ' when Return runs.
                    secure_string_pointer = Runtime.InteropServices.Marshal.SecureStringToGlobalAllocUnicode(secureString)
                    ' Marshal memory of SecureString
                    Return Runtime.InteropServices.Marshal.PtrToStringUni(secure_string_pointer)
                    ' Convert unmanaged string to managed string
                Finally
                    Runtime.InteropServices.Marshal.ZeroFreeGlobalAllocUnicode(secure_string_pointer)
                End Try
            End If
        Catch
            Return Nothing
        Finally
            If pntr <> IntPtr.Zero Then Runtime.InteropServices.Marshal.ZeroFreeGlobalAllocUnicode(pntr)
        End Try
    End Function

#End Region


End Class
