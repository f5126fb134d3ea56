''' <summary>
''' Dialog that shows the given score strings and builds its list box and Reset/Close buttons in the
''' constructor.
''' </summary>
Public Class HighScoresForm
    Public Sub New(scores As List(Of String))
        Me.Text = "High Scores"
        Me.Size = New Size(400, 500)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedSingle
        Me.Icon = My.Resources.button
        lst = New ListBox() With {.Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 12)}
        lst.Items.AddRange(scores.ToArray())
        Me.Controls.Add(lst)
        btnReset = New Button() With {.Text = "Reset", .Dock = DockStyle.Bottom, .Height = 40}
        ' resetScore takes no parameters; Visual Basic's relaxed delegate conversion lets it
        ' handle Click anyway.
        AddHandler btnReset.Click, AddressOf resetScore
        Me.Controls.Add(btnReset)
        btnClose = New Button() With {.Text = "Close", .Dock = DockStyle.Bottom, .Height = 40}
        AddHandler btnClose.Click, Sub() Me.Close()
        Me.Controls.Add(btnClose)
    End Sub

    Private Sub resetScore()
        ' The scores file is deleted before reloading, so the top-10 list the box shows comes from
        ' the file's post-reset state.
        System.IO.File.Delete(Form1.scoresFile)
        Dim topScores As List(Of String) = Form1.LoadTopScores(10)
        lst.Items.Clear()
        lst.Items.AddRange(topScores.ToArray())
    End Sub
End Class
