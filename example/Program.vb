''' <summary>Opens a form with a SecureCombobox; the button shows its value on the label.</summary>
Module Program

    Sub Main()
        Dim combo As New clsSecureCombobox.SecureCombobox() With {.Location = New Drawing.Point(12, 12), .Width = 200}
        combo.Items.AddRange({"alpha", "beta", "gamma"})
        Dim button As New Button() With {.Location = New Drawing.Point(12, 44), .Text = "Show"}
        Dim label As New Label() With {.Location = New Drawing.Point(12, 76), .AutoSize = True}
        ' The handler reads both the plain value and the SecureString length at click time, so the
        ' label shows whatever was typed or picked by then.
        AddHandler button.Click, Sub() label.Text = combo.ShowSecString & " (length " & combo.SecString.Length & ")"

        Dim form As New Form() With {.Text = "SecureCombobox example"}
        form.Controls.AddRange({combo, button, label})
        ' Application.Run blocks here until the form is closed.
        Application.Run(form)
    End Sub

End Module
