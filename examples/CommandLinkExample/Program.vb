' Puts one CommandLink on a form, with the note given as the first argument, prints the note it
' reads back, then shows the form.
Module Program

    Sub Main(args As String())
        Dim form As New Form With {.Text = "CommandLink example", .Width = 420, .Height = 160}
        Dim link As New CommandLink With {.Text = "Synchronize now", .Dock = DockStyle.Fill}
        form.Controls.Add(link)

        link.ShowShield = True
        link.Note = If(args.Length > 0, args(0), "")
        Console.WriteLine(link.Note)

        Application.Run(form)
    End Sub

End Module
