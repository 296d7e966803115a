''' <summary>
''' The main window: one labelled box for each argument of clsMT4EMail.SendMail, in order, and a
''' Send button. What SendMail returned is shown in the title.
''' </summary>
Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Boxes(i) feeds argument i of SendMail, so SendButton_Click relies on the boxes being added
    ''' in caption order.
    ''' </summary>
    Private Boxes As New List(Of TextBox)

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' Each caption's position fixes which SendMail argument its box feeds, so inserting or
        ' moving a caption shifts every later index in SendButton_Click.
        Dim Captions() As String = {"SMTP server", "SMTP port", "SMTP username", "SMTP password", "Use SSL (1/0)", _
                                    "From address", "From name", "To address", "To name", "CC", "BCC", _
                                    "Subject", "Body", "HTML (1/0)", "Attachment file", "Flags"}
        Dim i As Integer
        For i = 0 To Captions.Length - 1
            ' Rows are 26 pixels apart, and each label sits 3 pixels below its box to line up with
            ' the box text; for i = 2 the label is at 63 and the box at 60.
            Controls.Add(New Label With {.Text = Captions(i), .Left = 8, .Top = 11 + i * 26, .Width = 110})
            Dim Box As New TextBox With {.Left = 120, .Top = 8 + i * 26, .Width = 320}
            Boxes.Add(Box)
            Controls.Add(Box)
        Next
        ' The button takes the row after the last box: with 16 captions its Top is 8 + 16 * 26 =
        ' 424.
        Dim SendButton As New Button With {.Text = "Send", .Left = 120, .Top = 8 + Captions.Length * 26}
        AddHandler SendButton.Click, AddressOf SendButton_Click
        Controls.Add(SendButton)
        ClientSize = New Size(450, SendButton.Bottom + 8)
        Text = "EmailClient"
    End Sub

    Private Sub SendButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Val reads the leading number of the port, SSL, HTML and flags boxes, so empty or
        ' non-numeric text gives 0 and "1x" gives 1.
        Dim Result As Integer = New clsMT4EMail().SendMail(Boxes(0).Text, Val(Boxes(1).Text), Boxes(2).Text, Boxes(3).Text, Val(Boxes(4).Text), _
                                                           Boxes(5).Text, Boxes(6).Text, Boxes(7).Text, Boxes(8).Text, Boxes(9).Text, Boxes(10).Text, _
                                                           Boxes(11).Text, Boxes(12).Text, Val(Boxes(13).Text), Boxes(14).Text, Val(Boxes(15).Text))
        Text = "EmailClient - SendMail returned " & Result
    End Sub
End Class
