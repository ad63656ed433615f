Partial Class ExampleLibrary
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'ExampleLibrary
        '
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.Gray
        Me.Name = "ExampleLibrary"
        Me.Size = New System.Drawing.Size(790, 618)
        Me.ResumeLayout(False)

    End Sub
End Class
