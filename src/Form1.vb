''' <summary>
''' The main window: one labelled box for each argument of clsMT4EMail.SendMail, in order, and a
''' Send button. What SendMail returned is shown in the title.
''' </summary>
Public Class Form1
    Inherits Form

    Private Boxes As New List(Of TextBox)

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim Captions() As String = {"SMTP server", "SMTP port", "SMTP username", "SMTP password", "Use SSL (1/0)", _
                                    "From address", "From name", "To address", "To name", "CC", "BCC", _
                                    "Subject", "Body", "HTML (1/0)", "Attachment file", "Flags"}
        Dim i As Integer
        For i = 0 To Captions.Length - 1
            Controls.Add(New Label With {.Text = Captions(i), .Left = 8, .Top = 11 + i * 26, .Width = 110})
            Dim Box As New TextBox With {.Left = 120, .Top = 8 + i * 26, .Width = 320}
            Boxes.Add(Box)
            Controls.Add(Box)
        Next
        Dim SendButton As New Button With {.Text = "Send", .Left = 120, .Top = 8 + Captions.Length * 26}
        AddHandler SendButton.Click, AddressOf SendButton_Click
        Controls.Add(SendButton)
        ClientSize = New Size(450, SendButton.Bottom + 8)
        Text = "EmailClient"
    End Sub

    Private Sub SendButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim b As List(Of TextBox) = Boxes
        Dim Result As Integer = New clsMT4EMail().SendMail(b(0).Text, Val(b(1).Text), b(2).Text, b(3).Text, Val(b(4).Text), _
                                                           b(5).Text, b(6).Text, b(7).Text, b(8).Text, b(9).Text, b(10).Text, _
                                                           b(11).Text, b(12).Text, Val(b(13).Text), b(14).Text, Val(b(15).Text))
        Text = "EmailClient - SendMail returned " & Result
    End Sub
End Class
