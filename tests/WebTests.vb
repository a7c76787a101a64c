Imports System.Drawing
Imports ICSharpCode.SharpZipLib.Zip

''' <summary>
''' Serves a temporary folder through the web stand-in in stubs/, and points the program's
''' downloads at it through http_proxy, as run.sh does.
''' </summary>
Public Class WebFolder
    Implements IDisposable

    ''' <summary>
    ''' One folder for the whole class, as xUnit shares the fixture among all WebTests.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "dscovery-web-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Root)
        ' Port 0 lets the system choose a free port, read back from LocalEndpoint once listening.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        ' Serve never returns, so a background thread keeps it from holding the test process open.
        Dim server As New Threading.Thread(Sub() WebStub.WebStub.Serve(listener, Root)) With {.IsBackground = True}
        server.Start()
        ' Requests go in proxy form to this port; the server ignores the host and maps the URL
        ' path to a file under Root.
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & CType(listener.LocalEndpoint, Net.IPEndPoint).Port)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only the folder is removed; the listener thread ends with the process.
        Directory.Delete(Root, True)
    End Sub
End Class

''' <summary>File > Update Web List and File > Download Covers, and the code behind them.</summary>
Public Class WebTests
    Inherits FormTest
    Implements IClassFixture(Of WebFolder)

    Private ReadOnly Web As String
    Private ReadOnly Covers As String = Path.Combine(Startup, "covers")

    Public Sub New(ByVal folder As WebFolder)
        Web = folder.Root
        ' The fixture outlives each test, so files served by earlier tests are cleared first.
        For Each old As String In Directory.GetFileSystemEntries(Web)
            If Directory.Exists(old) Then Directory.Delete(old, True) Else IO.File.Delete(old)
        Next
        MakeCard()
    End Sub

    Private Shared Sub WriteZip(ByVal file As String, ByVal ParamArray entries As String())
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Using zip As New ZipOutputStream(IO.File.Create(file))
            ' Entries come as name and content pairs; a name ending in "/" makes a folder entry.
            For i As Integer = 0 To entries.Length - 1 Step 2
                zip.PutNextEntry(New ZipEntry(entries(i)))
                Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(entries(i + 1))
                zip.Write(bytes, 0, bytes.Length)
            Next
        End Using
    End Sub

    ''' <summary>A game of the list: its image number first, its serial as the 18th child.</summary>
    Private Shared Function Game(ByVal number As Integer, ByVal code As String) As String
        ' Sixteen filler children put the serial 18th, after the image number.
        Return "<game><imageNumber>" & number & "</imageNumber>" & String.Concat(Enumerable.Repeat("<x>0</x>", 16)) &
            "<serial>NTR-" & code & "-EUR</serial></game>"
    End Function

    Private Sub WriteGameList(ByVal ParamArray games As String())
        ' Writes the unpacked game list straight beside the program, so tests need not download
        ' it.
        IO.File.WriteAllText(Path.Combine(Startup, "ADVANsCEne_NDScrc.xml"), "<dat><games>" & String.Concat(games) & "</games></dat>")
    End Sub

    Private Sub ServeCover(ByVal folder As String, ByVal number As Integer, ByVal colour As Color)
        ' Covers are served in folders of 500 image numbers, e.g. 1234 under "1001-1500".
        Dim file As String = Path.Combine(Web, "offline", "imgs", "ADVANsCEne_NDS", folder, number & "a.png")
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Using picture As New Bitmap(100, 90)
            Graphics.FromImage(picture).Clear(colour)
            picture.Save(file, Imaging.ImageFormat.Png)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateWebList_UnpacksTheDownloadedList_AndKeepsTheOldOneWhenNoneCanBeHad()
        WriteGameList()
        Main.Show()
        ' Nothing is served yet, so the download gets a 404 and the old list must stay.
        Main.UpdateWebListToolStripMenuItem.PerformClick()
        Assert.Equal("<dat><games></games></dat>", IO.File.ReadAllText(Path.Combine(Startup, "ADVANsCEne_NDScrc.xml")))
        WriteZip(Path.Combine(Web, "offline", "datas", "ADVANsCEne_NDScrc.zip"), "ADVANsCEne_NDScrc.xml", "<dat>list</dat>")
        Main.UpdateWebListToolStripMenuItem.PerformClick()
        Assert.Equal("<dat>list</dat>", IO.File.ReadAllText(Path.Combine(Startup, "ADVANsCEne_NDScrc.xml")))
        ' Once the zip is served, its list replaces the old one and the zip is deleted.
        Assert.False(IO.File.Exists(Path.Combine(Startup, "ADVANsCEne_NDScrc.zip")))
    End Sub

    <Fact>
    Public Sub ExtractArchive_WritesFilesAndFolders()
        Dim zip As String = Path.Combine(Card, "a.zip")
        ' "../outside.txt" would land outside the target, and it is expected not to be written
        ' there.
        WriteZip(zip, "top.txt", "top", "empty/", "", "../outside.txt", "", "dir/sub/inner.txt", "inner")
        Main.ExtractArchive(zip, Path.Combine(Card, "out"))
        Assert.False(IO.File.Exists(Path.Combine(Card, "outside.txt")))
        Assert.Equal("top", IO.File.ReadAllText(Path.Combine(Card, "out", "top.txt")))
        Assert.Equal("inner", IO.File.ReadAllText(Path.Combine(Card, "out", "dir", "sub", "inner.txt")))
        Assert.True(Directory.Exists(Path.Combine(Card, "out", "empty")))
    End Sub

    <Fact>
    Public Sub DownloadCovers_FetchesTheMissingCoversOfListedGames()
        WriteNds("zelda.nds", Ascii("ZELDA"), Ascii("AZEE"))
        WriteNds("other.nds", Ascii("OTHER"), Ascii("BMIS"))
        ' BMIS has no served cover, so only AZEE's is expected.
        WriteGameList(Game(99, "BMIS"), Game(1234, "AZEE"))
        ServeCover("1001-1500", 1234, Color.Blue)
        OpenCard()

        Main.DownloadCoversToolStripMenuItem.PerformClick()
        Dim download As DScovery.Download = DScovery.My.MyProject.Forms.Download
        Assert.Contains("Saving image", download.ListBox1.Items.Cast(Of String)())
        Assert.False(download.Visible)
        Assert.Equal(17462, New FileInfo(Path.Combine(Covers, "AZEE.bmp")).Length)
        ' After downloading, the row's cover flag and colour are updated without reopening the
        ' card.
        Assert.Equal({"True", "False"}, {Row("AZEE").SubItems(5).Text, Row("BMIS").SubItems(5).Text})
        Assert.Equal(Color.Blue, Row("AZEE").ForeColor)
        Assert.False(IO.File.Exists(Path.Combine(Covers, "BMIS.bmp")))
    End Sub

    <Fact>
    Public Sub DownloadCovers_TakesOnlyRowsWithoutCoverAndPlainCode_FromTheirFolderOf500()
        WriteNds("a.nds", Ascii("A"), Ascii("AAAA"))
        WriteNds("b.nds", Ascii("B"), Ascii("BBBB"))
        WriteNds("c.nds", Ascii("C"), Ascii("C#CC"))
        WriteGameList(Game(500, "AAAA"), Game(501, "BBBB"), Game(7, "C#CC"))
        ' Numbers 500 and 501 sit on either side of a folder boundary.
        ServeCover("1-500", 500, Color.Red)
        ServeCover("501-1000", 501, Color.Red)
        ServeCover("1-500", 7, Color.Red)
        Directory.CreateDirectory(Covers)
        ' BBBB already has a cover file, which must not be overwritten.
        IO.File.WriteAllText(Path.Combine(Covers, "BBBB.bmp"), "kept")
        OpenCard()

        Main.DownloadCoversToolStripMenuItem.PerformClick()
        Assert.Equal(17462, New FileInfo(Path.Combine(Covers, "AAAA.bmp")).Length)
        Assert.Equal("kept", IO.File.ReadAllText(Path.Combine(Covers, "BBBB.bmp")))
        ' A code containing "#" gets no cover.
        Assert.False(IO.File.Exists(Path.Combine(Covers, "C#CC.bmp")))
        Assert.Equal("http://www.retrocovers.com/offline/imgs/ADVANsCEne_NDS/501-1000/501a.png",
                     DScovery.My.MyProject.Forms.Download.ListView1.Items(1).Text)
    End Sub

    <Fact>
    Public Sub Form1DownloadCovers_ConvertsEachDownloadedCoverInTheDownloadWindow()
        WriteNds("zelda.nds", Ascii("ZELDA"), Ascii("AZEE"))
        ' The code appears twice; only number 1234 is served, and its cover still ends up saved.
        WriteGameList(Game(1, "AZEE"), Game(1234, "AZEE"))
        ServeCover("1001-1500", 1234, Color.Blue)
        OpenCard()

        Main.Download_Covers()
        Assert.Equal(17462, New FileInfo(Path.Combine(Covers, "AZEE.bmp")).Length)
        Assert.Equal(128, DScovery.My.MyProject.Forms.Download.Picture1.Image.Width)
    End Sub

    <Fact>
    Public Sub DownloadCovers_WithNoGames_SaysSo()
        Dim message As String = Nothing
        Main.Show()
        AnswerDialog(Sub() Main.DownloadCoversToolStripMenuItem.PerformClick(),
                     Sub()
                         ' The message box is found by its type name, and its text is read from a
                         ' private field.
                         Dim box As Form = Application.OpenForms.Cast(Of Form)().Single(Function(f) f.GetType().Name = "MessageBoxForm")
                         message = CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box))
                         box.Close()
                     End Sub)
        Assert.Equal("There are no games in list", message)
    End Sub
End Class
