' Asks for the server details that Connect reads and saves them to ServerDetail.txt beside the
' program, one value a line.
Public Class ServerDetails
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds its layout in code: the constructor stacks four labelled boxes and then the button,
    ''' and sizes the form from where the stack ends. Save writes the boxes in the order Connect
    ''' reads them.
    ''' </summary>
    Friend WithEvents txtServer As New TextBox
    Friend WithEvents txtDatabase As New TextBox
    Friend WithEvents txtUser As New TextBox
    Friend WithEvents txtPassword As New TextBox
    Friend WithEvents btnSave As New Button

    Public Sub New()
        Dim lTop As Integer = 12
        ' Each pair takes one row, 28 pixels below the last, so rows start at y 12, 40, 68 and 96,
        ' and lTop ends at 124 for the button.
        For Each lField As KeyValuePair(Of String, TextBox) In New Dictionary(Of String, TextBox) From {
                {"Server", txtServer}, {"Database", txtDatabase}, {"User", txtUser}, {"Password", txtPassword}}
            Me.Controls.Add(New Label With {.Text = lField.Key, .Location = New Point(12, lTop + 3), .Width = 80})
            lField.Value.Location = New Point(95, lTop)
            lField.Value.Width = 180
            Me.Controls.Add(lField.Value)
            lTop += 28
        Next
        txtPassword.UseSystemPasswordChar = True
        btnSave.Text = "Save"
        btnSave.Location = New Point(200, lTop)
        Me.Controls.Add(btnSave)
        Me.Text = "Server Details"
        ' With four rows the client height is 124 + 35 = 159.
        Me.ClientSize = New Size(290, lTop + 35)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        ' The array order must match Connect's indexes 0 to 3. WriteAllLines replaces any earlier
        ' file.
        IO.File.WriteAllLines(Application.StartupPath & "\ServerDetail.txt", {txtServer.Text, txtDatabase.Text, txtUser.Text, txtPassword.Text})
        Me.Close()
    End Sub
End Class
