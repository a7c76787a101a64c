Imports System.Drawing

''' <summary>What the program does with a card, and the list_files and ListViewComparer code behind it.</summary>
Public Class CardTests
    Inherits FormTest

    ''' <summary>
    ''' Each test gets its own card: MakeCard makes a temporary folder with a d_system folder, links
    ''' it at /t and sets DSCOVERY_CARDS to CardRoot, and Dispose removes all of that again.
    ''' </summary>
    Public Sub New()
        MakeCard()
    End Sub

    ''' <summary>
    ''' Copies the placeholder unknown.bmp from the test output folder into the program's covers
    ''' folder as code.bmp, so the program finds a saved cover for that code; overwriting lets a
    ''' test call it again for the same code.
    ''' </summary>
    Private Sub SaveCover(ByVal code As String)
        IO.File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "covers", "unknown.bmp"),
                     Path.Combine(Startup, "covers", code & ".bmp"), True)
    End Sub

    <Fact>
    Public Sub Start_ShowsOnlyTheCardUnderRemovableDrives()
        Main.Show()
        ' With DSCOVERY_CARDS set to "/t/", the card root is expected to be the only entry under
        ' Removable Drives.
        Assert.Equal({CardRoot}, Main.ListBox2.Items.Cast(Of Object)().Select(Function(i) i.ToString()))
    End Sub

    <Fact>
    Public Sub SelectingTheCard_ListsItsGamesWithSavedNamesTicksAndCovers()
        WriteNds("games/zelda.nds", Ascii("ZELDA PH"), Ascii("AZEE"))
        WriteNds("games/rpg/mario.nds", Ascii("NEW MARIO"), Ascii("A2DE"))
        WriteNds("misc/kirby.nds", Ascii("KIRBY"), Ascii("AKWE"))
        ' A name ending in .gba.nds is expected to be left out: only three rows appear below.
        WriteNds("misc/pokemon.gba.nds", Ascii("POKEMON"), Ascii("BPEE"))
        Main.Show()
        Directory.CreateDirectory(Path.Combine(Startup, "data"))
        ' The saved data for a code is its display name on the first line and its tick on the
        ' second; it is written before the card is selected so the listing picks it up.
        IO.File.WriteAllText(Path.Combine(Startup, "data", "A2DE.ini"), "My Mario" & vbCrLf & "True" & vbCrLf)
        SaveCover("A2DE")
        Main.ListBox2.SelectedIndex = 0

        ' Rows are compared in Location order so the assertions don't depend on the order in which
        ' the program adds them.
        Dim rows = Main.ListView1.Items.Cast(Of ListViewItem)().OrderBy(Function(i) i.SubItems(1).Text).ToList()
        Assert.Equal({"/t/games/rpg/mario.nds", "/t/games/zelda.nds", "/t/misc/kirby.nds"}, rows.Select(Function(i) i.SubItems(1).Text))
        ' Without saved data the name is the 12-byte header title, with the trailing zero bytes
        ' shown as spaces, e.g. "ZELDA PH" plus four spaces.
        Assert.Equal({"My Mario", "ZELDA PH    ", "KIRBY       "}, rows.Select(Function(i) i.Text))
        Assert.Equal({"A2DE", "AZEE", "AKWE"}, rows.Select(Function(i) i.SubItems(2).Text))
        Assert.Equal({True, False, False}, rows.Select(Function(i) i.Checked))
        Assert.Equal({"True", "False", "False"}, rows.Select(Function(i) i.SubItems(5).Text))
        ' Sub-item 5 and the text colour both follow whether a cover file exists: only A2DE got
        ' one from SaveCover, so it is "True" and blue while the others are "False" and red.
        Assert.Equal({Color.Blue, Color.Red, Color.Red}, rows.Select(Function(i) i.ForeColor))
        ' Backgrounds are read in display order, not Location order, because they alternate White
        ' and AliceBlue by row position.
        Assert.Equal({Color.White, Color.AliceBlue, Color.White},
                     Main.ListView1.Items.Cast(Of ListViewItem)().Select(Function(i) i.BackColor))
    End Sub

    <Fact>
    Public Sub ListFiles_ReadsTitleAndCodeFromTheHeader()
        ' The title bytes 0, 9 and 200 each come out as a space, and the code's "-" as "#": "A  B
        ' ~C    D" and "A#b9".
        WriteNds("odd.nds", {Asc("A"), 0, 9, Asc("B"), 200, Asc("~"), Asc("C"), 0, 0, 0, 0, Asc("D")}, {Asc("A"), Asc("-"), Asc("b"), Asc("9")})
        WriteNds("homebrew.nds", Ascii("HOMEBREW"), {0, 1, Asc("#"), 255})
        ' For a game whose code comes out as "####", the cover name is expected to be the
        ' lowercase hex MD5 of the whole ROM file instead of the code.
        Dim hash As String = String.Concat(Security.Cryptography.MD5.Create().ComputeHash(
            IO.File.ReadAllBytes(Path.Combine(Card, "homebrew.nds"))).Select(Function(b) b.ToString("x2")))
        OpenCard()

        Dim odd = Row("A#b9")
        Assert.Equal("A  B ~C    D", odd.Text)
        Assert.Equal("A#b9.bmp", odd.SubItems(4).Text)
        ' Sub-item 3 is the location in upper case.
        Assert.Equal("/T/ODD.NDS", odd.SubItems(3).Text)
        Assert.Equal(hash & ".bmp", Row("####").SubItems(4).Text)
    End Sub

    <Fact>
    Public Sub ClickingAColumnHeader_SortsAscendingThenDescending()
        WriteNds("b.nds", Ascii("B"), Ascii("BBBB"))
        WriteNds("a.nds", Ascii("A"), Ascii("AAAA"))
        WriteNds("c.nds", Ascii("C"), Ascii("CCCC"))
        OpenCard()
        Dim codes = Function() Main.ListView1.Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(2).Text).ToArray()

        ' Raise calls the protected OnColumnClick as a header click would; a first click sorts
        ' ascending and prefixes the header with "> ".
        Raise(Main.ListView1, "OnColumnClick", New ColumnClickEventArgs(2))
        Assert.Equal("> Code", Main.ListView1.Columns(2).Text)
        Assert.Equal({"AAAA", "BBBB", "CCCC"}, codes())
        ' A second click on the same column flips to descending and the prefix to "< ".
        Raise(Main.ListView1, "OnColumnClick", New ColumnClickEventArgs(2))
        Assert.Equal("< Code", Main.ListView1.Columns(2).Text)
        Assert.Equal({"CCCC", "BBBB", "AAAA"}, codes())
        ' Clicking another column takes the marker off the old header and starts the new one
        ' ascending.
        Raise(Main.ListView1, "OnColumnClick", New ColumnClickEventArgs(1))
        Assert.Equal("Code", Main.ListView1.Columns(2).Text)
        Assert.Equal("> Location", Main.ListView1.Columns(1).Text)
    End Sub

    Private Shared Function Item(ByVal ParamArray cells As String()) As ListViewItem
        ' The first string becomes the item's Text, the rest its sub-items, so index 1 is the
        ' second string.
        Return New ListViewItem(cells)
    End Function

    <Fact>
    Public Sub ListViewComparer_ComparesNumbersDatesAndText()
        Dim up As New DScovery.ListViewComparer(1, SortOrder.Ascending)
        Dim down As New DScovery.ListViewComparer(1, SortOrder.Descending)
        ' Numbers compare by value: as text "10" would come before "9".
        Assert.True(up.Compare(Item("x", "9"), Item("x", "10")) < 0)
        Assert.True(up.Compare(Item("x", "2020-03-01"), Item("x", "2019-12-31")) > 0)
        Assert.True(up.Compare(Item("x", "b"), Item("x", "a")) > 0)
        ' "9a" is not a number, so the pair compares as text, where "10" comes first.
        Assert.True(up.Compare(Item("x", "10"), Item("x", "9a")) < 0)
        ' 9000 formatted with the current culture's group separator must still be read as a
        ' number, larger than 10.
        Assert.True(up.Compare(Item("x", 9000.ToString("N0")), Item("x", "10")) > 0)
        Assert.True(down.Compare(Item("x", "9"), Item("x", "10")) > 0)
        Assert.True(down.Compare(Item("x", "2020-03-01"), Item("x", "2019-12-31")) < 0)
        Assert.True(down.Compare(Item("x", "b"), Item("x", "a")) < 0)
        ' An item with no sub-item at the sort column is expected to sort before one that has it.
        Assert.True(up.Compare(Item("x"), Item("x", "a")) < 0)
    End Sub

    <Fact>
    Public Sub SelectingAGame_ShowsItsCoverOrThePlaceholder()
        WriteNds("a.nds", Ascii("A"), Ascii("AAAA"))
        WriteNds("b.nds", Ascii("B"), Ascii("BBBB"))
        OpenCard()
        SaveCover("AAAA")

        Row("AAAA").Selected = True
        ' The saved cover is loaded from the covers folder; its top-left pixel is expected to be
        ' magenta.
        Assert.Equal(Color.FromArgb(255, 0, 255).ToArgb(), CType(Main.Picture1.Image, Bitmap).GetPixel(0, 0).ToArgb())
        Row("AAAA").Selected = False
        Row("BBBB").Selected = True
        ' A game without a cover shows PictureBox1's own image, the same object rather than a
        ' copy.
        Assert.Same(Main.PictureBox1.Image, Main.Picture1.Image)
    End Sub

    ''' <summary>Clicks Change and answers the file dialog with a picture.</summary>
    Private Sub ChangeCover(ByVal picture As String)
        ' The timer armed by AnswerDialog fires inside the modal file dialog's loop; the answer
        ' fills the dialog's private name box and presses its open button through reflection,
        ' since the dialog takes no input otherwise.
        AnswerDialog(Sub() Main.Button1.PerformClick(),
                     Sub()
                         Dim dialog As FileDialog = Main.OpenFileDialog1
                         Dim field = Function(name As String) GetType(FileDialog).GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(dialog)
                         CType(field("fileNameComboBox"), ComboBox).Text = picture
                         CType(field("openSaveButton"), Button).PerformClick()
                     End Sub)
    End Sub

    <Fact>
    Public Sub Change_MakesTheChosenPictureTheSelectedGamesCover()
        WriteNds("a.nds", Ascii("A"), Ascii("AAAA"))
        Dim picture As String = Path.Combine(Card, "picture.png")
        Using image As New Bitmap(40, 60)
            Graphics.FromImage(image).Clear(Color.Black)
            image.Save(picture, Imaging.ImageFormat.Png)
        End Using
        OpenCard()

        ' No game is selected yet, so choosing a picture is expected to write no cover.
        ChangeCover(picture)
        Assert.False(IO.File.Exists(Path.Combine(Startup, "covers", "AAAA.bmp")))
        Row("AAAA").Selected = True
        ChangeCover(picture)
        Dim cover As String = Path.Combine(Startup, "covers", "AAAA.bmp")
        ' 17462 bytes is a 54-byte header, a 256-entry palette of 4 bytes (1024) and 128 x 128
        ' one-byte pixels (16384).
        Assert.Equal(17462, New FileInfo(cover).Length)
        Assert.Equal(128, Main.Picture1.Image.Width)
        ' The centre pixel falls inside the black picture, clear of the magenta bands at top and
        ' bottom.
        Assert.Equal(Color.Black.ToArgb(), CType(Main.Picture1.Image, Bitmap).GetPixel(64, 64).ToArgb())
    End Sub

    <Fact>
    Public Sub TickingGames_TheBoxAboveTicksAllAndUntickingOneClearsIt()
        WriteNds("a.nds", Ascii("A"), Ascii("AAAA"))
        WriteNds("b.nds", Ascii("B"), Ascii("BBBB"))
        OpenCard()
        Dim ticks = Function() {Row("AAAA").Checked, Row("BBBB").Checked}

        ' Clicking the box above ticks every game.
        Raise(Main.CheckBox1, "OnClick", EventArgs.Empty)
        Assert.Equal({True, True}, ticks())
        ' Unticking one game clears the box but leaves the other games ticked.
        Row("AAAA").Checked = False
        Assert.False(Main.CheckBox1.Checked)
        Assert.Equal({False, True}, ticks())
        Raise(Main.CheckBox1, "OnClick", EventArgs.Empty)
        ' After the box was cleared, the first click ticks all again and the second unticks all.
        Raise(Main.CheckBox1, "OnClick", EventArgs.Empty)
        Assert.Equal({False, False}, ticks())
    End Sub

    Private Sub Rename(ByVal newName As String, ByVal button As Func(Of DScovery.Dialog1, Button))
        AnswerDialog(Sub() Raise(Main.ListView1, "OnDoubleClick", EventArgs.Empty),
                     Sub()
                         ' Dialog1 shows the current name read-only in TextBox1 and takes the new
                         ' one in TextBox2.
                         Dim dialog = DScovery.My.MyProject.Forms.Dialog1
                         Assert.True(dialog.TextBox1.ReadOnly)
                         Assert.Equal("A           ", dialog.TextBox1.Text)
                         dialog.TextBox2.Text = newName
                         button(dialog).PerformClick()
                     End Sub)
    End Sub

    <Fact>
    Public Sub DoubleClickingAGame_RenamesItOnOKOnly()
        WriteNds("a.nds", Ascii("A"), Ascii("AAAA"))
        OpenCard()
        Row("AAAA").Selected = True
        Row("AAAA").Checked = True
        Dim saved As String = Path.Combine(Startup, "data", "AAAA.ini")

        ' Cancel must leave both the row and the saved data untouched.
        Rename("Not This", Function(d) d.Cancel_Button)
        Assert.Equal("A           ", Row("AAAA").Text)
        Assert.False(IO.File.Exists(saved))
        Rename("Adventure", Function(d) d.OK_Button)
        Assert.Equal("Adventure", Row("AAAA").Text)
        ' OK renames the row and saves the new name with the row's tick, which was set above.
        Assert.Equal({"Adventure", "True"}, IO.File.ReadAllLines(saved))
    End Sub

    <Fact>
    Public Sub UpdateCard_WritesTheMenuFilesForTheTickedGames()
        WriteNds("games/zelda.nds", Ascii("ZELDA PH"), Ascii("AZEE"))
        WriteNds("games/rpg/Mario Kart.nds", Ascii("MARIO KART"), Ascii("AMCE"))
        WriteNds("hb.nds", Ascii("HB"), {0, 0, 0, 0})
        OpenCard()
        SaveCover("AMCE")
        SaveCover("unknown")
        Row("AMCE").Checked = True
        Row("AZEE").Checked = True
        Row("AZEE").Text = "Zelda"
        Dim dsys As String = Path.Combine(Card, "d_system")
        ' An old list.dat and an old cover are put on the card to show that updating replaces
        ' them.
        IO.File.WriteAllText(Path.Combine(dsys, "list.dat"), "OLD")
        Directory.CreateDirectory(Path.Combine(dsys, "covers"))
        IO.File.WriteAllText(Path.Combine(dsys, "covers", "OLD.bmp"), "")

        Main.UpdateCardToolStripMenuItem.PerformClick()
        ' Only ticked games are written, one code per line; the unticked homebrew game is left
        ' out.
        Assert.Equal({"AZEE", "AMCE"}, IO.File.ReadAllLines(Path.Combine(dsys, "list.dat")).OrderByDescending(Function(l) l))
        ' In shortfilename only the file name is upper-cased, and displayname is the row's text
        ' with its padding.
        Assert.Equal({"[info]", "longfilename = games/rpg/Mario Kart.nds", "shortfilename = games/rpg/MARIO KART.NDS",
                      "displayname = MARIO KART  ", "romcode = AMCE"}, IO.File.ReadAllLines(Path.Combine(dsys, "dat", "AMCE.ini")))
        Assert.Contains("displayname = Zelda", IO.File.ReadAllLines(Path.Combine(dsys, "dat", "AZEE.ini")))
        ' Only covers that exist are copied: AMCE and the "unknown" cover saved above; AZEE has
        ' none, and OLD.bmp is gone.
        Assert.Equal({"AMCE.bmp", "unknown.bmp"}, Directory.GetFiles(Path.Combine(dsys, "covers")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Equal(2, Directory.GetFiles(Path.Combine(dsys, "dat")).Length)
        ' Every listed game, ticked or not, gets saved data, the homebrew game under its MD5 name.
        Assert.Equal(3, Directory.GetFiles(Path.Combine(Startup, "data")).Length)
        Assert.Equal({"HB          ", "False"}, IO.File.ReadAllLines(Path.Combine(Startup, "data", Row("####").SubItems(4).Text.Replace(".bmp", ".ini"))))
        Assert.False(DScovery.My.MyProject.Forms.updating.Visible)
    End Sub

    <Fact>
    Public Sub UpdateCard_WithNoCardSelected_DoesNothing()
        WriteNds("a.nds", Ascii("A"), Ascii("AAAA"))
        Main.Show()
        Main.UpdateCardToolStripMenuItem.PerformClick()
        ' With no card selected there is nowhere to write, so no list.dat appears.
        Assert.False(IO.File.Exists(Path.Combine(Card, "d_system", "list.dat")))
    End Sub
End Class
