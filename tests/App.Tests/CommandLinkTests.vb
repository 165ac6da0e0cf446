' Runs under Xvfb: reading Handle creates the native window that the note and shield go to.
Public Class CommandLinkTests

    <Fact>
    Public Sub Note_set_is_read_back_from_the_window()
        Using link As New CommandLink()
            link.Note = "Keeps your lists in sync"
            Assert.Equal("Keeps your lists in sync", link.Note)

            link.Note = ""
            Assert.Equal("", link.Note)
        End Using
    End Sub

    <Fact>
    Public Sub Window_is_created_in_the_command_link_style_and_drawn_by_the_system()
        Using link As New CommandLink()
            Dim prms = CType(GetType(CommandLink).GetProperty("CreateParams", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(link), CreateParams)

            Assert.Equal(&HE, prms.Style And &HF)
            Assert.Equal(FlatStyle.System, link.FlatStyle)
        End Using
    End Sub

End Class
