''' <summary>
''' Covers start-up and the Help and File menus. Two tests go through RunProgram, which starts the
''' program on its own thread through My.Application and waits for it to end; the others show the
''' main window directly. The labels come from Languages.INI when one lies beside the program,
''' otherwise in English.
''' </summary>
Public Class StartTests
    Inherits FormTest

    <Fact>
    Public Sub Start_ShowsTheMainWindowWithEnglishLabels()
        RunProgram(Sub()
                       Assert.True(Main.Visible)
                       Assert.Equal({"File", "Help"}, Main.MenuStrip1.Items.Cast(Of ToolStripItem)().Select(Function(i) i.Text))
                       Assert.Equal("Removable Drives", Main.GroupBox1.Text)
                       Assert.Equal("Cover Art", Main.GroupBox2.Text)
                       Assert.Equal("Change", Main.Button1.Text)
                       ' The Name header is expected with its leading spaces, which leave room for
                       ' the marker sorting adds.
                       Assert.Equal({"     Name", "Location", "Code"}, Main.ListView1.Columns.Cast(Of ColumnHeader)().Take(3).Select(Function(c) c.Text))
                       Main.Close()
                   End Sub)
    End Sub

    <Fact>
    Public Sub Start_TakesLabelsFromTheLanguageInLanguagesIni()
        ' Keys are matched regardless of case and spaces around "=" are trimmed, as TXT7 shows.
        IO.File.WriteAllText(Path.Combine(Startup, "Languages.INI"),
            "[Languages]" & vbCrLf & "Language=Espanol" & vbCrLf & vbCrLf & "[Espanol]" & vbCrLf &
            "txt6=Unidades extraibles" & vbCrLf & "TXT7 = Caratula" & vbCrLf & "txt2=Cambiar" & vbCrLf)
        Main.Show()
        Assert.Equal("Unidades extraibles", Main.GroupBox1.Text)
        Assert.Equal("Caratula", Main.GroupBox2.Text)
        Assert.Equal("Cambiar", Main.Button1.Text)
        ' A label missing from the language section keeps its English text.
        Assert.Equal("Location", Main.ListView1.Columns(1).Text)
    End Sub

    <Fact>
    Public Sub HelpAbout_ShowsNameAndVersionAndClosesWithOK()
        Main.Show()
        Main.AboutToolStripMenuItem.PerformClick()
        Dim about As DScovery.About = DScovery.My.MyProject.Forms.About
        Assert.True(about.Visible)
        Assert.Equal(DScovery.My.MyProject.Application.Info.Title & " " & DScovery.My.MyProject.Application.Info.Version.ToString, about.Label1.Text)
        about.OK_Button.PerformClick()
        Assert.False(about.Visible)
    End Sub

    <Fact>
    Public Sub FileExit_EndsTheProgram()
        ' Exit must end the message loop, or RunProgram's join times out after 30 seconds.
        RunProgram(Sub() Main.ExitToolStripMenuItem.PerformClick())
        Assert.Equal(0, Application.OpenForms.Count)
    End Sub
End Class
