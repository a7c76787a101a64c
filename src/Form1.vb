Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core

Public Class Form1

    Public Class IniFile
        ' Declare Ansi versions for Windows 98 compatibility
        Private Declare Ansi Function GetPrivateProfileString Lib "kernel32.dll" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, ByVal nSize As Int32, ByVal lpFileName As String) As Int32
        Private Declare Ansi Function WritePrivateProfileString Lib "kernel32.dll" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Int32
        Private Declare Ansi Function GetPrivateProfileInt Lib "kernel32.dll" Alias "GetPrivateProfileIntA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal nDefault As Int32, ByVal lpFileName As String) As Int32
        ''' <summary>
        ''' Same export as WritePrivateProfileString, but the three name arguments are declared as
        ''' Int32 so Flush can pass 0 in place of each one instead of a string.
        ''' </summary>
        Private Declare Ansi Function FlushPrivateProfileString Lib "kernel32.dll" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As Int32, ByVal lpKeyName As Int32, ByVal lpString As Int32, ByVal lpFileName As String) As Int32

        ''' <summary>
        ''' Set once in the constructor; the class never checks whether the file exists, and every
        ''' read and write goes straight to this path.
        ''' </summary>
        Private strFilename As String

        ' Constructor, accepting a filename
        Public Sub New(ByVal Filename As String)
            strFilename = Filename
        End Sub
        Public ReadOnly Property FileName() As String
            Get
                Return (strFilename)
            End Get
        End Property

        ''' <summary>
        ''' The API copies the value, or Default when the section or key is missing, into a
        ''' 256-character buffer and returns how many characters it wrote; that count trims the
        ''' result. A count of zero, such as an empty value with an empty Default, returns "".
        ''' Longer values are cut to fit the buffer.
        ''' </summary>
        Public Function GetString(ByVal Section As String, ByVal Key As String, ByVal [Default] As String) As String
            Dim intCharCount As Int32
            Dim objResult As New StringBuilder(256)
            intCharCount = GetPrivateProfileString(Section, Key, [Default], objResult, objResult.Capacity, strFilename)
            If intCharCount > 0 Then
                GetString = Microsoft.VisualBasic.Left(objResult.ToString, intCharCount)
            Else
                GetString = ""
            End If
        End Function
        ''' <summary>
        ''' Parsing is done by the API, which falls back to Default; no .NET conversion happens
        ''' here.
        ''' </summary>
        Public Function GetInteger(ByVal Section As String, ByVal Key As String, ByVal [Default] As Int32) As Int32
            Return (GetPrivateProfileInt(Section, Key, [Default], strFilename))
        End Function


        ''' <summary>
        ''' Reads the key as an integer, so any nonzero value is True. The Boolean default goes
        ''' through CInt first, where True becomes -1 and False 0.
        ''' </summary>
        Public Function GetBoolean(ByVal Section As String, ByVal Key As String, ByVal [Default] As Boolean) As Boolean
            Return (GetPrivateProfileInt(Section, Key, CInt([Default]), strFilename) <> 0)
        End Function


        ''' <summary>
        ''' Each write is flushed at once, so redrawLabels sees the new value when the language menu
        ''' handlers call it right after writing.
        ''' </summary>
        Public Sub WriteString(ByVal Section As String, ByVal Key As String, ByVal Value As String)
            WritePrivateProfileString(Section, Key, Value, strFilename)
            Flush()
        End Sub

        ''' <summary>
        ''' Stored as decimal text through WriteString, which already flushes; the second Flush
        ''' repeats that.
        ''' </summary>
        Public Sub WriteInteger(ByVal Section As String, ByVal Key As String, ByVal Value As Int32)
            WriteString(Section, Key, CStr(Value))
            Flush()
        End Sub
        ''' <summary>
        ''' CInt(True) is -1 and CInt(False) is 0, so the key is stored as "-1" or "0".
        ''' </summary>
        Public Sub WriteBoolean(ByVal Section As String, ByVal Key As String, ByVal Value As Boolean)
            WriteString(Section, Key, CStr(CInt(Value)))
            Flush()
        End Sub

        ' Note that if you have not called WriteString, the Flush call will have no effect.
        Private Sub Flush()
            ' If truly necessary
            FlushPrivateProfileString(0, 0, 0, strFilename)
        End Sub
    End Class
    ''' <summary>
    ''' Name of the downloaded list archive, set and then used to extract and delete it in
    ''' UpdateWebListToolStripMenuItem_Click.
    ''' </summary>
    Dim filename As String
    ''' <summary>
    ''' Languages.INI in the program folder; the ini object below reads and writes only this file.
    ''' </summary>
    Dim language_ini As String = Application.StartupPath & "\Languages.INI"
    Dim ini As New IniFile(language_ini)
    ''' <summary>
    ''' Localized interface strings, filled by redrawLabels from the section named by Language.
    ''' txt8, txt9 and txt10 become the first three list view column headers whenever Form1_Load or
    ''' list_files rebuild the columns.
    ''' </summary>
    Dim txt1 As String = ""
    Dim txt2 As String = ""
    Dim txt3 As String = ""
    Dim txt4 As String = ""
    Dim txt5 As String = ""
    Dim txt6 As String = ""
    Dim txt7 As String = ""
    Dim txt8 As String = ""
    Dim txt9 As String = ""
    Dim txt10 As String = ""
    Dim txt11 As String = ""
    Dim txt12 As String = ""
    Dim txt13 As String = ""
    Dim txt14 As String = ""
    Dim txt15 As String = ""
    Dim txt16 As String = ""
    Dim txt17 As String = ""
    Dim Language1 As String = ""
    Dim Language2 As String = ""
    Dim Language3 As String = ""
    Dim Language4 As String = ""
    Dim Language5 As String = ""
    Dim Language6 As String = ""
    ''' <summary>
    ''' Section name, replaced on every redrawLabels call by the [Languages] Language key.
    ''' </summary>
    Dim Language As String = "English"

    ''' <summary>
    ''' Compared in WndProc against the message id, the WParam event code and the header's device
    ''' type field.
    ''' </summary>
    Private Const WM_DEVICECHANGE As Integer = &H219
    Private Const DBT_DEVICEARRIVAL As Integer = &H8000
    Private Const DBT_DEVICEREMOVECOMPLETE As Integer = &H8004
    Private Const DBT_DEVTYP_VOLUME As Integer = &H2

    ''' <summary>
    ''' Fills lpszShortPath with the short form of a path and returns its length; list_files passes
    ''' a 100-space string as the buffer.
    ''' </summary>
    Private Declare Auto Function GetShortPathName Lib "kernel32.dll" (ByVal lpszLongPath As String, ByVal lpszShortPath As String, ByVal cchBuffer As Integer) As Integer

    ''' <summary>
    ''' Watches device-change broadcasts so ListBox2 follows removable drives being inserted and
    ''' removed. Arrivals rebuild the list only when the header reports a volume; removals rebuild
    ''' it without reading LParam. Every message, handled or not, is passed on to the base class at
    ''' the end.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)

        If m.Msg = WM_DEVICECHANGE Then
            If m.WParam.ToInt32 = DBT_DEVICEARRIVAL Then
                Dim hdr As DEV_BROADCAST_HDR

                ' LParam points to a native broadcast structure whose first fields match
                ' DEV_BROADCAST_HDR, so copying just the header is enough to learn the device
                ' type.
                hdr = CType(Marshal.PtrToStructure(m.LParam, GetType(DEV_BROADCAST_HDR)), DEV_BROADCAST_HDR)
                If hdr.dbch_devicetype = DBT_DEVTYP_VOLUME Then
                    ListBox2.Items.Clear()
                    ' The list is rebuilt from scratch rather than patched, so it reflects exactly
                    ' the drives ready now. Clearing may raise ListBox2's SelectedIndexChanged,
                    ' but that handler does nothing while no item is selected.
                    Dim remoteDrives As DriveInfo() = DriveInfo.GetDrives()
                    For Each driveOnMachine As DriveInfo In remoteDrives
                        ' IsReady drops removable slots with no medium. Each entry is a
                        ' DirectoryInfo whose text is the root path such as "E:\", which
                        ' list_files and Update_Card read back with ToString.
                        If driveOnMachine.IsReady = True AndAlso driveOnMachine.DriveType = DriveType.Removable Then
                            ListBox2.Items.Add(driveOnMachine.RootDirectory)
                        End If
                    Next
                End If

            Else
                ' Removal takes the same rebuild path; the broadcast header is not read here.
                If m.WParam.ToInt32 = DBT_DEVICEREMOVECOMPLETE Then
                    ListBox2.Items.Clear()
                    Dim remoteDrives As DriveInfo() = DriveInfo.GetDrives()
                    For Each driveOnMachine As DriveInfo In remoteDrives
                        If driveOnMachine.IsReady = True AndAlso driveOnMachine.DriveType = DriveType.Removable Then
                            ListBox2.Items.Add(driveOnMachine.RootDirectory)
                        End If
                    Next
                End If
            End If
        End If
        MyBase.WndProc(m)

    End Sub

    ''' <summary>
    ''' Sequential layout keeps the three Int32 fields in native order so Marshal.PtrToStructure can
    ''' read them straight from LParam.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure DEV_BROADCAST_HDR
        Public dbch_size As Int32
        Public dbch_devicetype As Int32
        Public dbch_reserved As Int32
    End Structure

    ''' <summary>
    ''' The same three header fields followed by the volume's unit mask and flags, in native order.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure DEV_BROADCAST_VOLUME
        Public dbcv_size As Int32
        Public dbcv_devicetype As Int32
        Public dbcv_reserved As Int32
        Public dbcv_unitmask As Int32
        Public dbcv_flags As Int32
    End Structure

    ''' <summary>
    ''' Histogram of colours cut to 5 bits per channel, indexed r*1024 + g*32 + b (0 to 32767); the
    ''' extra slot 32768 never receives a count. QuickSort reorders it by count and moves colorValue
    ''' in step, so afterwards colorValue(i) is the colour key that owns the count in colorList(i).
    ''' Both conversion routines reset the two arrays before use.
    ''' </summary>
    Dim colorList(32768) As Int32
    Dim colorValue(32768) As Int32
    ''' <summary>
    ''' Palette read by FindNearestColour and compute_disperse2; Button8_Click and convert_bmp each
    ''' declare a local pal that hides this one.
    ''' </summary>
    Dim pal(256, 2)
    ''' <summary>
    ''' The cropped image's R, G and B bytes indexed (x, y, channel) for 128 x 128 pixels;
    ''' Button8_Click fills it and compute_disperse2 adds error into it.
    ''' </summary>
    Dim bitmapp(127, 127, 2) As Byte
    Dim showabout As Boolean = False

    ''' <summary>
    ''' The sort direction lives in the header text itself: "&gt; " marks ascending and "&lt; "
    ''' descending. Clicking the column that already shows "&gt; " switches it to descending; any
    ''' other click sorts ascending. The old marker is stripped with Substring(2) before the new one
    ''' is added, so repeated clicks on one header show "&gt; Name", "&lt; Name", "&gt; Name".
    ''' </summary>
    Private Sub ListView1_ColumnClick(ByVal sender As Object, _
    ByVal e As ColumnClickEventArgs) Handles ListView1.ColumnClick
        ' Get the new sorting column.
        Dim new_sorting_column As ColumnHeader = _
            ListView1.Columns(e.Column)

        ' Figure out the new sorting order.
        Dim sort_order As System.Windows.Forms.SortOrder
        ' Nothing before the first click, so there is no old marker to strip.
        If m_SortingColumn Is Nothing Then
            ' New column. Sort ascending.
            sort_order = System.Windows.Forms.SortOrder.Ascending
        Else
            ' See if this is the same column.
            If new_sorting_column.Equals(m_SortingColumn) Then
                ' Same column. Switch the sort order.
                If m_SortingColumn.Text.StartsWith("> ") Then
                    sort_order = System.Windows.Forms.SortOrder.Descending
                Else
                    sort_order = System.Windows.Forms.SortOrder.Ascending
                End If
            Else
                ' New column. Sort ascending.
                sort_order = System.Windows.Forms.SortOrder.Ascending
            End If

            ' Remove the old sort indicator.
            m_SortingColumn.Text = _
                m_SortingColumn.Text.Substring(2)
        End If

        ' Display the new sort order.
        m_SortingColumn = new_sorting_column
        If sort_order = System.Windows.Forms.SortOrder.Ascending Then
            m_SortingColumn.Text = "> " & m_SortingColumn.Text
        Else
            m_SortingColumn.Text = "< " & m_SortingColumn.Text
        End If

        ' Create a comparer.
        ListView1.ListViewItemSorter = _
            New ListViewComparer(e.Column, sort_order)

        ' Sort.
        ListView1.Sort()
    End Sub 'ListView1_ColumnClick
    ''' <summary>
    ''' Column currently carrying the "&gt; " or "&lt; " marker; only ListView1_ColumnClick reads
    ''' and replaces it.
    ''' </summary>
    Private m_SortingColumn As ColumnHeader
    ''' <summary>
    ''' Hashes the file through the stream rather than reading it into memory first, and returns 32
    ''' lowercase hex characters. list_files uses the result as the cover name for games whose
    ''' 4-byte code has no letter or digit. The Using blocks close the file and hasher even if
    ''' hashing throws.
    ''' </summary>
    Public Function MD5CalcFile(ByVal filepath As String) As String

        'Crearmos un Nuevo IO.FileStream
        Using reader As New System.IO.FileStream(filepath, IO.FileMode.Open, IO.FileAccess.Read)
            'Instanciamos la clase MD5
            Using md5 As New System.Security.Cryptography.MD5CryptoServiceProvider
                Dim hash() As Byte = md5.ComputeHash(reader)
                'Devolvemos el hash
                Return ByteArrayToString(hash)
            End Using
        End Using

    End Function
    ''' <summary>
    ''' Each byte becomes two uppercase hex digits and the whole string is lowercased at the end, so
    ''' bytes 0x0A, 0xFF give "0aff". The builder is sized for exactly two characters per byte.
    ''' </summary>
    Private Function ByteArrayToString(ByVal arrInput() As Byte) As String

        Dim sb As New System.Text.StringBuilder(arrInput.Length * 2)
        For i As Integer = 0 To arrInput.Length - 1
            sb.Append(arrInput(i).ToString("X2"))
        Next
        Return sb.ToString().ToLower

    End Function
    ''' <summary>
    ''' Callers compare the result with 0; False converts to 0, so "= 0" means the folder is
    ''' missing.
    ''' </summary>
    Public Function FolderExists(ByVal FolderPath As String) As Boolean

        Dim dInfo As New IO.DirectoryInfo(FolderPath)

        Return dInfo.Exists

    End Function


    ''' <summary>
    ''' The dialog's FileName is reset first, so a cancelled dialog leaves TextBox1 empty and no
    ''' conversion runs. TextBox3 must already hold the cover destination path, set by
    ''' ListView1_SelectedIndexChanged when a game is selected; convert_bmp writes the converted
    ''' image to that path.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        OpenFileDialog1.Filter = "Image Files|*.bmp;*.gif;*.jpg;*.png"
        OpenFileDialog1.FilterIndex = 1
        OpenFileDialog1.FileName = ""
        OpenFileDialog1.ShowDialog()

        TextBox1.Text = OpenFileDialog1.FileName
        If TextBox1.Text <> "" And TextBox3.Text <> "" Then
            ' convert_bmp reads its source from Picture1, so the chosen image has to be loaded
            ' there before the call.
            Picture1.Image = Image.FromFile(TextBox1.Text)
            Call convert_bmp()
        End If

    End Sub

    ''' <summary>
    ''' Keeps the check-all box consistent: unchecking any game clears CheckBox1. Setting Checked
    ''' from code does not raise CheckBox1.Click, so this never restarts CheckBox1_Click1's loop.
    ''' </summary>
    Private Sub ListView1_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles ListView1.ItemCheck
        If e.NewValue = CheckState.Unchecked Then
            CheckBox1.Checked = False
        End If
    End Sub


    ''' <summary>
    ''' Shows the cover for the selected game. Sub-item 2 is the sanitised ROM code and sub-item 4
    ''' the cover file name built in list_files. If that cover is absent but a bitmap named after
    ''' the text following the last backslash of the display name exists, it is renamed to the
    ''' expected name; when no cover is found, PictureBox1's image is shown instead.
    ''' </summary>
    Private Sub ListView1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListView1.SelectedIndexChanged
        If ListView1.SelectedItems.Count > 0 Then
            TextBox2.Text = (ListView1.SelectedItems(0).SubItems(2).Text)
            Dim temp = ListView1.SelectedItems(0).SubItems(0).Text
            Dim i As Integer = temp.LastIndexOf("\")
            Dim location = temp.Substring(i + 1)
            TextBox3.Text = Application.StartupPath + "/covers/" + ListView1.SelectedItems(0).SubItems(4).Text
            If System.IO.File.Exists(TextBox3.Text) Then
                ' Loading through a MemoryStream of the file's bytes leaves the file itself
                ' unlocked, so it can be renamed or overwritten later.
                Picture1.Image = Image.FromStream(New IO.MemoryStream(IO.File.ReadAllBytes(TextBox3.Text)))
            Else
                ' Example: display name "Game X" and cover name "ABCE.bmp" turn covers\Game X.bmp,
                ' if present, into covers\ABCE.bmp.
                If System.IO.File.Exists(Application.StartupPath + "\covers\" + location + ".bmp") Then
                    Rename(Application.StartupPath + "\covers\" + location + ".bmp", TextBox3.Text)
                    Picture1.Image = Image.FromStream(New IO.MemoryStream(IO.File.ReadAllBytes(TextBox3.Text)))
                    Picture1.Image = PictureBox1.Image
                End If
            End If
            ' This second check handles both outcomes above: the renamed file is shown, or, if
            ' none was found, PictureBox1's image stands in.
            If System.IO.File.Exists(TextBox3.Text) Then
                Picture1.Image = Image.FromStream(New IO.MemoryStream(IO.File.ReadAllBytes(TextBox3.Text)))
            Else
                Picture1.Image = PictureBox1.Image
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same removable-drive rebuild as WndProc and Form1_Load, run on demand.
    ''' </summary>
    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ListBox2.Items.Clear()
        Dim remoteDrives As DriveInfo() = DriveInfo.GetDrives()
        For Each driveOnMachine As DriveInfo In remoteDrives
            If driveOnMachine.IsReady = True AndAlso driveOnMachine.DriveType = DriveType.Removable Then
                ListBox2.Items.Add(driveOnMachine.RootDirectory)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Rescans only when something is selected, since clearing ListBox2 elsewhere can raise this
    ''' event with no selection.
    ''' </summary>
    Private Sub ListBox2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox2.SelectedIndexChanged
        If ListBox2.SelectedItems.Count > 0 Then
            list_files()
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds ListView1 with one row per .nds file anywhere on the selected drive. Each file's
    ''' first 12 bytes give the title and the next 4 the code; a cover name is derived from them,
    ''' and a saved name and check state from data\&lt;cover&gt;.ini override the defaults.
    ''' Sub-items are: 0 display name, 1 full path, 2 sanitised code, 3 upper-case short path, 4
    ''' cover file name, 5 "True" or "False" for a local cover. Update_Card,
    ''' ListView1_SelectedIndexChanged and download_missing_covers depend on these positions.
    ''' </summary>
    Public Sub list_files()
        ListBox1.Items.Clear()
        ' The drive entry's text is its root, e.g. "E:\"; AllDirectories makes every sub-folder
        ' part of the scan.
        Dim fN As String = ListBox2.Items(ListBox2.SelectedIndex).ToString
        ListBox1.Items.AddRange(IO.Directory.GetFiles(fN, "*.nds", IO.SearchOption.AllDirectories))

        ' Six slots become the six sub-items of each row; the six columns below match, with 3 and
        ' 4 hidden at zero width.
        Dim FileData(5) As String
        ListView1.Clear()
        ListView1.Columns.Add(txt8)
        ListView1.Columns.Add(txt9)
        ListView1.Columns.Add(txt10)
        ListView1.Columns.Add("")
        ListView1.Columns.Add("")
        ListView1.Columns.Add("")
        ListView1.Columns(0).Width = 180
        ListView1.Columns(1).Width = 300
        ListView1.Columns(2).Width = 50
        ListView1.Columns(3).Width = 0
        ListView1.Columns(4).Width = 0
        ListView1.Columns(5).Width = 100
        ' hdrBuf(11) holds 12 bytes and codeBuf(3) holds 4; FileGet in Binary mode fills them in
        ' turn from the start of the file, so they receive bytes 0-11 and 12-15.
        Dim hdrBuf(11), codeBuf(3) As Byte
        ' Buffer for GetShortPathName; only the first r characters it reports are kept.
        Dim str As String = Space(100) 'make room in the string
        Dim r As Integer, hdr As String
        Dim chars() As Char = "" & Chr(34) & "`!`¬£$%^&*()_-+=[{]}~@;:,./<>?\|"
        ' Check state of the current row as text for Boolean.Parse; reset to "False" for every
        ' file.
        Dim alt As String = "false" 'Alternating between true and false.
        ' Counts rows so every second one gets the AliceBlue background.
        Dim count As Integer = 0

        For Each s As Object In ListBox1.Items 'Iterate through your list of files.
            ' Files whose names end in ".gba.nds" are left out of the list entirely.
            If Microsoft.VisualBasic.Right(s, 8) <> ".gba.nds" Then
                alt = "False" 'Set alt to default (true)
                FileOpen(1, s, OpenMode.Binary, OpenAccess.Read) 'Read the file.
                FileGet(1, hdrBuf)
                FileGet(1, codeBuf)
                FileClose(1)
                hdr = ""
                For i As Integer = 0 To 11
                    ' Non-printable bytes become spaces, so a title of "ABC" followed by nine zero
                    ' bytes reads "ABC" plus nine spaces.
                    If hdrBuf(i) < 32 Or hdrBuf(i) > 126 Then hdrBuf(i) = 32
                    hdr = hdr & Chr(hdrBuf(i))
                Next
                FileData(1) = s
                FileData(0) = hdr
                hdr = ""
                ' The code bytes are taken unfiltered here; the loop below replaces unusable
                ' characters.
                For i As Integer = 0 To 3
                    hdr = hdr & Chr(codeBuf(i))
                Next
                FileData(2) = "" 'Set FileData(2) to nothing, this is simply for NULL catching.
                Dim pos As Integer = 1
                For Each c As Char In hdr

                    'Catch for rogue chars.
                    Dim ch As Boolean = False
                    For Each ch2 As Char In chars
                        If ch2 = c Then
                            ch = True
                        End If
                    Next


                    ' Only ASCII digits (48-57), upper-case letters (65-90) and lower-case letters
                    ' (97-122) are kept; anything else becomes "#". Example: bytes 'A', 'B', 0,
                    ' 'E' give "AB#E", and four zero bytes give "####".
                    Dim foo As Integer = Asc(Mid(hdr, pos, 1))

                    If (foo > 47 And foo < 58) Or (foo > 64 And foo < 91) Or (foo > 96 And foo < 123) Then
                        FileData(2) = FileData(2) + Mid(hdr, pos, 1)
                    Else
                        FileData(2) = FileData(2) + "#"
                    End If

                    pos += 1
                Next

                ' r is the length of the short path written into str; Left(str, r) drops the
                ' unused padding.
                r = GetShortPathName(FileData(1), str, 100)
                FileData(3) = UCase(Microsoft.VisualBasic.Left(str, r))

                '########### md5 calc ############
                If FileData(2) = "####" Then
                    ' Only a code with no usable character switches to the file hash, giving "<32
                    ' hex digits>.bmp"; a partly readable code such as "AB#E" still names the
                    ' cover "AB#E.bmp".
                    FileData(4) = MD5CalcFile(FileData(1)) + ".bmp"
                Else
                    FileData(4) = FileData(2) + ".bmp"
                End If

                ' The saved state lives in data\<cover name minus ".bmp">.ini, e.g. data\ABCE.ini
                ' for ABCE.bmp. Its first line replaces the header title and its second line is
                ' the check state, as Update_Card and ListView1_DoubleClick write it.
                If System.IO.File.Exists(Application.StartupPath + "\data\" + Microsoft.VisualBasic.Left(FileData(4), Len(FileData(4)) - 4) + ".ini") Then
                    Dim FS_fileFilter As New System.IO.FileStream(Application.StartupPath + "\data\" + Microsoft.VisualBasic.Left(FileData(4), Len(FileData(4)) - 4) + ".ini", IO.FileMode.Open, IO.FileAccess.Read)
                    Dim SR_fileFilter As New System.IO.StreamReader(FS_fileFilter)
                    FileData(0) = SR_fileFilter.ReadLine
                    alt = SR_fileFilter.ReadLine
                    SR_fileFilter.Close()
                End If
                ' Blue text and "True" mean startup\covers already holds this cover;
                ' download_missing_covers only fetches rows whose sub-item 5 is "False".
                Dim textcolour As Color = Color.Red
                FileData(5) = "False"
                If System.IO.File.Exists(Application.StartupPath + "\covers\" + FileData(4)) Then
                    textcolour = Color.Blue
                    FileData(5) = "True"
                Else
                    textcolour = Color.Red
                    FileData(5) = "False"
                End If


                Dim lvi As New ListViewItem(FileData)
                ' A missing second line leaves alt as Nothing, which VB compares equal to "", so
                ' both cases fall back to unchecked; Boolean.Parse accepts only true or false
                ' text, in any case.
                If alt = "" Then
                    alt = "False"
                End If

                lvi.Checked = Boolean.Parse(alt)
                count = count + 1
                ' count runs 1, 2 (reset to 0), 1, 2, so rows 2, 4, 6 and so on get AliceBlue.
                If (count = 2) Then
                    ListView1.Items.Add(lvi).BackColor = System.Drawing.Color.AliceBlue
                    count = 0
                Else
                    ListView1.Items.Add(lvi).BackColor = System.Drawing.Color.White
                End If
                ListView1.Items(lvi.Index).ForeColor = textcolour

            End If
        Next

    End Sub


    ''' <summary>
    ''' Thin wrapper that runs Update_Card.
    ''' </summary>
    Private Sub Button3_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Update_Card()
    End Sub
    ''' <summary>
    ''' Writes the checked games and their covers to &lt;drive&gt;d_system on the selected card. It
    ''' deletes list.dat and the covers and dat folders there, then writes list.dat with one cover
    ''' base name per checked game, a dat\&lt;name&gt;.ini per checked game, and
    ''' data\&lt;name&gt;.ini beside the program for every game. A second pass copies each checked
    ''' game's cover, and finally unknown.bmp, into d_system\covers. Without a drive selection or
    ''' with an empty list nothing is written; 0 is returned either way.
    ''' </summary>
    Function Update_Card()
        If ListBox2.SelectedIndex < 0 Then
            Return (0)
        End If
        ' fN ends in a backslash, so "E:\" & "d_system" gives "E:\d_system". That folder must
        ' already exist, because list.dat is created in it without creating the folder.
        Dim fN As String = ListBox2.Items(ListBox2.SelectedIndex).ToString
        If ListView1.Items.Count > 0 Then
            ' The updating window shows progress through both passes and is hidden at the end.
            updating.Show()

            Dim filepath As String
            filepath = fN & "d_system" & "\list.dat"
            If System.IO.File.Exists(filepath) Then
                ' Everything from an earlier update is removed first, so games unchecked since
                ' then disappear from the card.
                System.IO.File.Delete(filepath)
            End If
            filepath = fN & "d_system" & "\covers\"
            If System.IO.Directory.Exists(filepath) Then
                System.IO.Directory.Delete(filepath, True)
            End If
            filepath = fN & "d_system" & "\dat\"
            If System.IO.Directory.Exists(filepath) Then
                System.IO.Directory.Delete(filepath, True)
            End If

            Dim FS As New System.IO.FileStream(fN & "d_system" & "\list.dat", IO.FileMode.Create, IO.FileAccess.Write)
            Dim SR As New System.IO.StreamWriter(FS)
            ' FileMode.Create has just emptied the file, so seeking to its end leaves the writer
            ' at the start.
            SR.BaseStream.Seek(0, IO.SeekOrigin.End)
            Dim i As Integer = 0
            If ListView1.Items.Count > 0 Then
                For Each item As ListViewItem In ListView1.Items

                    ' Progress is taken before counting the item: with 3 items the bar shows 0, 33
                    ' and 67.
                    updating.ProgressBar1.Value = i * 100 / ListView1.Items.Count
                    i = i + 1

                    updating.Label1.Text = Microsoft.VisualBasic.Left(item.SubItems(4).Text, Len(item.SubItems(4).Text) - 4) + ".ini"
                    updating.Refresh()
                    ' Saved for every row, checked or not, so list_files restores names and check
                    ' states next time; the two-line format matches ListView1_DoubleClick's.
                    Dim FS_fileFilter As New System.IO.FileStream(Application.StartupPath + "\data\" + Microsoft.VisualBasic.Left(item.SubItems(4).Text, Len(item.SubItems(4).Text) - 4) + ".ini", IO.FileMode.Create, IO.FileAccess.Write)
                    Dim SR_fileFilter As New System.IO.StreamWriter(FS_fileFilter)
                    SR_fileFilter.WriteLine(item.Text)
                    SR_fileFilter.WriteLine(item.Checked)
                    SR_fileFilter.Close()


                    If item.Checked = True Then
                        ' dat is created on the first checked game; with none checked the folder
                        ' stays deleted and list.dat stays empty.
                        If FolderExists(fN & "d_system" & "\dat\") = 0 Then MkDir(fN & "d_system" & "\dat\")
                        SR.WriteLine(Microsoft.VisualBasic.Left(item.SubItems(4).Text, Len(item.SubItems(4).Text) - 4))
                        Dim FS_file As New System.IO.FileStream(fN & "d_system" & "\dat\" + Microsoft.VisualBasic.Left(item.SubItems(4).Text, Len(item.SubItems(4).Text) - 4) + ".ini", IO.FileMode.Create, IO.FileAccess.Write)
                        Dim SR_file As New System.IO.StreamWriter(FS_file)
                        Dim temp = item.SubItems(1).Text
                        Dim index As Integer = temp.LastIndexOf("\")
                        ' location is the file name without its last four characters, e.g. "Some
                        ' Game" from "E:\games\Some Game.nds".
                        Dim location As String = temp.Substring(index + 1)
                        location = Microsoft.VisualBasic.Left(location, Len(location) - 4)
                        ' Backslashes in sub-items 1 and 3 are replaced by forward slashes in the
                        ' list items themselves, so the list keeps showing the rewritten paths
                        ' after the update.
                        For p As Integer = 1 To Len(item.SubItems(1).Text)
                            If Mid(item.SubItems(1).Text, p, 1) = "\" Then Mid(item.SubItems(1).Text, p, 1) = "/"
                        Next
                        For q As Integer = 1 To Len(item.SubItems(3).Text)
                            If Mid(item.SubItems(3).Text, q, 1) = "\" Then Mid(item.SubItems(3).Text, q, 1) = "/"
                        Next

                        ' The short path's file name is joined to the long path's folder. Example:
                        ' long "E:/games/Some Game.nds" and short "E:/GAMES/SOMEGA~1.NDS" give
                        ' "E:/games/SOMEGA~1.NDS".
                        Dim r As Integer = item.SubItems(3).Text.LastIndexOf("/")
                        Dim filename_short As String = item.SubItems(3).Text.Substring(r + 1)
                        r = item.SubItems(1).Text.LastIndexOf("/")
                        Dim path_long As String = Microsoft.VisualBasic.Left(item.SubItems(1).Text, r)
                        item.SubItems(3).Text = path_long + "/" + filename_short
                        SR_file.WriteLine("[info]")
                        ' Right(..., Len - 3) drops the three-character drive prefix, so
                        ' "E:/games/Some Game.nds" is written as "games/Some Game.nds".
                        SR_file.WriteLine("longfilename = " + Microsoft.VisualBasic.Right(item.SubItems(1).Text, Len(item.SubItems(1).Text) - 3))
                        SR_file.WriteLine("shortfilename = " + Microsoft.VisualBasic.Right(item.SubItems(3).Text, Len(item.SubItems(3).Text) - 3))
                        ' A title made of a dot followed only by spaces is replaced by the file
                        ' name taken above.
                        If item.SubItems(0).Text = ".           " Then
                            SR_file.WriteLine("displayname = " + location, 32)
                        Else
                            SR_file.WriteLine("displayname = " + item.SubItems(0).Text)
                        End If

                        SR_file.WriteLine("romcode = " + item.SubItems(2).Text)
                        SR_file.Close()
                    End If

                Next
            End If

            SR.Close()
            i = 0
            ' Second pass: copies cover art for checked games. TextBox1, TextBox2 and TextBox3
            ' serve as scratch here and keep the last values afterwards.
            For Each item As ListViewItem In ListView1.Items

                updating.ProgressBar1.Value = i * 100 / ListView1.Items.Count
                i = i + 1

                If item.Checked = True Then

                    TextBox2.Text = item.SubItems(2).Text
                    ' A code with readable characters names the cover after the code; "####" uses
                    ' sub-item 4, the hash-based name from list_files.
                    If TextBox2.Text <> "####" Then
                        TextBox3.Text = Application.StartupPath + "\covers\" + TextBox2.Text + ".bmp"

                        TextBox1.Text = fN & "d_system" & "\covers\" + TextBox2.Text + ".bmp"
                    Else
                        TextBox3.Text = Application.StartupPath + "\covers\" + item.SubItems(4).Text

                        TextBox1.Text = fN & "d_system" & "\covers\" + item.SubItems(4).Text
                    End If
                    If FolderExists(fN & "d_system" & "\covers\") = 0 Then MkDir(fN & "d_system" & "\covers\")
                    ' Covers missing locally are skipped without notice; the game still appears in
                    ' list.dat.
                    If System.IO.File.Exists(TextBox3.Text) Then
                        FileCopy(TextBox3.Text, TextBox1.Text)
                        updating.Label1.Text = "Copying - " + TextBox1.Text
                        updating.Refresh()
                    End If
                End If
            Next
            TextBox3.Text = Application.StartupPath + "\covers\unknown.bmp"

            TextBox1.Text = fN & "d_system" & "\covers\" + "unknown.bmp"
            FileCopy(TextBox3.Text, TextBox1.Text)
            updating.Hide()
        End If
        Return (0)

    End Function

    ''' <summary>
    ''' Loads the language name, then all seventeen strings from that language's section, with the
    ''' English literals as fallbacks for any missing key. Only some strings are applied to controls
    ''' here; the column headers change only when the list view columns are rebuilt. Returns 1.
    ''' </summary>
    Public Function redrawLabels()
        ' The [Languages] Language key picks the section; the language menu handlers write it just
        ' before calling this.
        Language = ini.GetString("Languages", "Language", "English")
        txt1 = ini.GetString(Language, "txt1", "Refresh")
        txt2 = ini.GetString(Language, "txt2", "Change")
        txt3 = ini.GetString(Language, "txt3", "About")
        txt4 = ini.GetString(Language, "txt4", "Quit")
        txt5 = ini.GetString(Language, "txt5", "Update")
        txt6 = ini.GetString(Language, "txt6", "Removable Drives")
        txt7 = ini.GetString(Language, "txt7", "Cover Art")
        txt8 = ini.GetString(Language, "txt8", "     Name")
        txt9 = ini.GetString(Language, "txt9", "Location")
        txt10 = ini.GetString(Language, "txt10", "Code")
        txt11 = ini.GetString(Language, "txt11", "")
        txt12 = ini.GetString(Language, "txt12", "Done")
        txt13 = ini.GetString(Language, "txt13", "Rename")
        txt14 = ini.GetString(Language, "txt14", "Old Name")
        txt15 = ini.GetString(Language, "txt15", "New Name")
        txt16 = ini.GetString(Language, "txt16", "OK")
        txt17 = ini.GetString(Language, "txt17", "Cancel")

        Button1.Text = txt2
        GroupBox1.Text = txt6
        GroupBox2.Text = txt7
        CheckBox1.Text = txt11

        ' Dialog1's captions are set here too, so the rename dialog follows the chosen language.
        Dialog1.Text = txt13
        Dialog1.Label1.Text = txt14
        Dialog1.Label2.Text = txt15
        Dialog1.OK_Button.Text = txt16
        Dialog1.Cancel_Button.Text = txt17

        Return (1)

    End Function

    ''' <summary>
    ''' Labels are loaded first so the column headers added below already use the localized
    ''' txt8-txt10. The data and covers folders beside the program are created when missing, since
    ''' list_files, Update_Card and the converters read and write in them.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        redrawLabels()

        If FolderExists(Application.StartupPath + "\data\") = 0 Then MkDir(Application.StartupPath + "\data\")
        If FolderExists(Application.StartupPath + "\covers\") = 0 Then MkDir(Application.StartupPath + "\covers\")
        ListView1.Clear()
        ListView1.Columns.Add(txt8)
        ListView1.Columns.Add(txt9)
        ListView1.Columns.Add(txt10)
        ' Only five columns here; list_files rebuilds them with six once a drive is selected.
        ListView1.Columns.Add("")
        ListView1.Columns.Add("")
        ListView1.Columns(0).Width = 180
        ListView1.Columns(1).Width = 300
        ListView1.Columns(2).Width = 50
        ListView1.Columns(3).Width = 0
        ListView1.Columns(4).Width = 0
        ' Same removable-drive scan as WndProc, run once at start-up.
        ListBox2.Items.Clear()
        Dim remoteDrives As DriveInfo() = DriveInfo.GetDrives()
        For Each driveOnMachine As DriveInfo In remoteDrives
            If driveOnMachine.IsReady = True AndAlso driveOnMachine.DriveType = DriveType.Removable Then
                ListBox2.Items.Add(driveOnMachine.RootDirectory)
            End If
        Next

    End Sub


    ''' <summary>
    ''' The list view keeps 180- and 80-pixel margins to the form's width and height but never
    ''' shrinks below 551 x 314; a 600-pixel-wide form gives 420, which is raised to 551.
    ''' </summary>
    Private Sub Form1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        ListView1.Width = Me.Width - 180
        ListView1.Height = Me.Height - 80
        If ListView1.Width < 551 Then
            ListView1.Width = 551
        End If
        If ListView1.Height < 314 Then
            ListView1.Height = 314
        End If
    End Sub
    ''' <summary>
    ''' Converts a chosen image to a 128 x 128, 256-colour bitmap at TextBox3's path without error
    ''' diffusion: crop and scale, add magenta bands, build a palette sampled by popularity, map
    ''' each pixel to its nearest entry, then write header, palette and pixel indices. convert_bmp
    ''' follows the same steps with a different fixed-entry order and Floyd-Steinberg diffusion.
    ''' </summary>
    Private Sub Button8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        OpenFileDialog1.Filter = "Image Files|*.bmp;*.gif;*.jpg"
        OpenFileDialog1.FilterIndex = 1
        OpenFileDialog1.FileName = ""
        OpenFileDialog1.ShowDialog()

        TextBox1.Text = OpenFileDialog1.FileName

        If TextBox1.Text <> "" And TextBox3.Text <> "" Then
            Picture1.Image = Image.FromFile(TextBox1.Text)
            Picture1.Refresh()

            Dim c As Drawing.Bitmap = New Drawing.Bitmap(Picture1.Image) 'store image in c
            Dim cropped As Drawing.Bitmap = New Drawing.Bitmap(128, 128)
            Dim graphCrop As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(cropped)
            graphCrop.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            graphCrop.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            ' The image is stretched to 129 x 115 at y = 6, covering rows 6-120; the magenta lines
            ' below then fill rows 0-5 and 121-127, clipped at the 128-pixel edge.
            graphCrop.DrawImage(c, 0, 6, cropped.Width + 1, 115)
            Picture1.Image = cropped
            Picture1.Refresh()

            Dim temp_diff As Integer

            Dim r_loc As Integer
            ' bmp_out is the cropped bitmap read back from Picture1, so the bands and later
            ' SetPixel calls draw on it.
            Dim bmp_out As Drawing.Bitmap = CType(Picture1.Image, Drawing.Bitmap) 'store new cropped image in bmp_out
            Dim bmp_graphics As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bmp_out)
            Dim magentaPen As New Pen(Color.Magenta, 1)
            For i As Integer = 0 To 5
                bmp_graphics.DrawLine(magentaPen, 0, i, 255, i)
            Next
            For i As Integer = 121 To 127
                bmp_graphics.DrawLine(magentaPen, 0, i, 255, i)
            Next

            Dim r, g, b As Byte
            Dim index As Integer
            Dim dist As Integer
            Dim r_dif, g_dif, b_dif As Integer
            Dim pal(256, 2)
            Dim reversePal(256, 2) As Byte
            ' Quantise in 5 bits - more than enough for a nds and makes things easier

            'zero our color array
            For i As Integer = 0 To 32768
                colorValue(i) = i
                colorList(i) = 0
            Next

            'load allow possible palette colours into an array
            For i As Byte = 0 To &H7F
                For j As Byte = 0 To &H7F
                    Dim clr As Color = bmp_out.GetPixel(i, j)
                    r = clr.R
                    clr = bmp_out.GetPixel(i, j)
                    g = clr.G
                    clr = bmp_out.GetPixel(i, j)
                    b = clr.B
                    ' Full 8-bit values are kept in bitmapp for matching, while the histogram
                    ' below uses only the top five bits of each channel.
                    bitmapp(i, j, 0) = r
                    bitmapp(i, j, 1) = g
                    bitmapp(i, j, 2) = b
                    r = r >> 3
                    g = g >> 3
                    b = b >> 3
                    ' Example: (200, 100, 50) becomes 25, 12, 6 and is counted under 25*1024 +
                    ' 12*32 + 6 = 25990.
                    colorList(r * 1024 + g * 32 + b) += 1
                Next
            Next

            'sort by popularity
            QuickSort(0, &H8000)

            ' After the ascending sort all zero counts come first, so first is where used colours
            ' begin, and total of them run to the end of the array.
            Dim first As Integer = -1
            Dim total As Integer = 0

            'count unique colors
            For i As Integer = 0 To &H8000
                If colorList(i) > 0 Then
                    total += 1
                    If first = -1 Then
                        first = i
                    End If
                End If
            Next i


            ' fix first 8
            pal(0, 0) = 0
            pal(0, 1) = 0
            pal(0, 2) = 0
            pal(1, 0) = 42
            pal(1, 1) = 42
            pal(1, 2) = 42
            pal(2, 0) = 85
            pal(2, 1) = 85
            pal(2, 2) = 85
            pal(3, 0) = 127
            pal(3, 1) = 127
            pal(3, 2) = 127
            pal(4, 0) = 170
            pal(4, 1) = 170
            pal(4, 2) = 170
            pal(5, 0) = 213
            pal(5, 1) = 213
            pal(5, 2) = 213
            pal(6, 0) = 255
            pal(6, 1) = 255
            pal(6, 2) = 255
            pal(7, 0) = 255
            pal(7, 1) = 0
            pal(7, 2) = 255
            Console.WriteLine(first)
            Console.WriteLine(total)

            ' With at least 248 used colours, the palette samples the sorted list every
            ' floor(total/248) entries from first, spreading picks from least to most frequent
            ' instead of taking only the most frequent.
            If total >= 248 Then
                Dim F_d As Decimal
                F_d = total / 248
                r = Math.Floor(F_d)
                Console.WriteLine(F_d)
                For i As Integer = 0 To 248
                    r_loc = first + r * i
                    Console.WriteLine(r_loc)
                    pal(i + 8, 0) = ((colorValue(r_loc) / 1024) And 31) << 3
                    pal(i + 8, 1) = ((colorValue(r_loc) / 32) And 31) << 3
                    pal(i + 8, 2) = ((colorValue(r_loc) And 31)) << 3
                Next
            End If

            ' One palette index per pixel, stored row by row at x + 128*y.
            Dim array(128 * 128) As Byte
            For i As Byte = 0 To &H7F
                For j As Byte = 0 To &H7F
                    dist = 195076

                    ' Squared RGB distance to each of the 256 entries; strict less-than keeps the
                    ' lowest index on ties.
                    For k As Integer = 0 To 255
                        r_dif = bitmapp(i, j, 0) - pal(k, 0)
                        g_dif = bitmapp(i, j, 1) - pal(k, 1)
                        b_dif = bitmapp(i, j, 2) - pal(k, 2)
                        temp_diff = r_dif * r_dif + g_dif * g_dif + b_dif * b_dif

                        If temp_diff < dist Then
                            dist = temp_diff
                            index = k
                        End If
                    Next


                    Dim a As Integer = index

                    bmp_out.SetPixel(i, j, Color.FromArgb(pal(a, 0), pal(a, 1), pal(a, 2)))
                    array(i + &H80 * j) = a
                Next
            Next

            For i As Integer = 0 To 255
                reversePal(i, 0) = pal(i, 0)
                reversePal(i, 1) = pal(i, 1)
                reversePal(i, 2) = pal(i, 2)
            Next

            ' Save file
            Dim bmpheader(53) As Byte

            ' These 54 bytes are the same for every output, since every file has the same size and
            ' palette length.
            bmpheader(0) = &H42
            bmpheader(1) = &H4D
            bmpheader(2) = &H36
            bmpheader(3) = &H44
            bmpheader(4) = &H0
            bmpheader(5) = &H0
            bmpheader(6) = &H0
            bmpheader(7) = &H0
            bmpheader(8) = &H0
            bmpheader(9) = &H0
            bmpheader(10) = &H36
            bmpheader(11) = &H4
            bmpheader(12) = &H0
            bmpheader(13) = &H0
            bmpheader(14) = &H28
            bmpheader(15) = &H0
            bmpheader(16) = &H0
            bmpheader(17) = &H0
            bmpheader(18) = &H80
            bmpheader(19) = &H0
            bmpheader(20) = &H0
            bmpheader(21) = &H0
            bmpheader(22) = &H80
            bmpheader(23) = &H0
            bmpheader(24) = &H0
            bmpheader(25) = &H0
            bmpheader(26) = &H1
            bmpheader(27) = &H0
            bmpheader(28) = &H8
            bmpheader(29) = &H0
            bmpheader(30) = &H0
            bmpheader(31) = &H0
            bmpheader(32) = &H0
            bmpheader(33) = &H0
            bmpheader(34) = &H0
            bmpheader(35) = &H40
            bmpheader(36) = &H0
            bmpheader(37) = &H0
            bmpheader(38) = &H43
            bmpheader(39) = &HB
            bmpheader(40) = &H0
            bmpheader(41) = &H0
            bmpheader(42) = &H43
            bmpheader(43) = &HB
            bmpheader(44) = &H0
            bmpheader(45) = &H0
            bmpheader(46) = &H0
            bmpheader(47) = &H1
            bmpheader(48) = &H0
            bmpheader(49) = &H0
            bmpheader(50) = &H0
            bmpheader(51) = &H1
            bmpheader(52) = &H0
            bmpheader(53) = &H0


            Dim fs As New System.IO.FileStream(TextBox3.Text, IO.FileMode.Create)
            Dim bw As New IO.BinaryWriter(fs)
            Dim x As Integer
            Dim y As Integer
            For x = 0 To 53
                bw.Write(bmpheader(x))
            Next

            ' Each palette entry is four bytes in blue, green, red order, with the fourth byte
            ' repeating the blue value.
            For i As Integer = 0 To 255
                bw.Write(reversePal(i, 2))
                bw.Write(reversePal(i, 1))
                bw.Write(reversePal(i, 0))
                bw.Write(reversePal(i, 2))
            Next

            ' Rows go from y = 127 up to 0, the bottom-up order of an uncompressed bitmap. 128
            ' bytes per row already fill whole 4-byte groups, so no padding is written; the file
            ' totals 54 + 1024 + 16384 = 17462 bytes.
            For y = 127 To 0 Step -1

                For i As Byte = 0 To &H7F
                    bw.Write(array(i + &H80 * y))
                Next
            Next

            bw.Close()
            fs.Close()

            Picture1.Image = bmp_out

        End If

    End Sub

    ''' <summary>
    ''' Sorts colorList ascending by count between First and Last inclusive, swapping colorValue at
    ''' the same positions so each count stays paired with its colour key. The pivot is the middle
    ''' element's count; after partitioning, the two recursive calls sort the part up to J and the
    ''' part from I. Callers pass the full range 0 to &amp;H8000.
    ''' </summary>
    Private Sub QuickSort(ByVal First As Long, ByVal Last As Long)
        Dim I As Long
        Dim J As Long
        I = First
        J = Last
        Dim P As Long = colorList(((First + Last) \ 2))
        Dim T As Long
        Do
            Do While (colorList(I) < P)
                I = I + 1
            Loop
            Do While (colorList(J) > P)
                J = J - 1
            Loop
            If (I <= J) Then
                T = colorList(I)
                colorList(I) = colorList(J)
                colorList(J) = T
                T = colorValue(I)
                colorValue(I) = colorValue(J)
                colorValue(J) = T
                I = I + 1
                J = J - 1
            End If
        Loop While (I <= J)
        If (First < J) Then Call QuickSort(First, J)
        If (I < Last) Then Call QuickSort(I, Last)
    End Sub

    ''' <summary>
    ''' Nearest entry by squared RGB distance in the form-level pal, searching entries 0-215 only;
    ''' ties keep the lower index.
    ''' </summary>
    Private Function FindNearestColour(ByVal red As Byte, ByVal green As Byte, ByVal blue As Byte)
        Dim index As Integer
        Dim dist As Int32 = 195076
        Dim r_dif, g_dif, b_dif As Integer
        Dim temp_diff As Integer


        For k As Integer = 0 To 215
            r_dif = red - pal(k, 0)
            g_dif = green - pal(k, 1)
            b_dif = blue - pal(k, 2)
            temp_diff = r_dif * r_dif + g_dif * g_dif + b_dif * b_dif

            If temp_diff < dist Then
                dist = temp_diff
                index = k
            End If
        Next
        Return index
    End Function
    ''' <summary>
    ''' Spreads one channel's error at (x, y) to up to twelve neighbours in bitmapp: weights 8 and 4
    ''' to the right on the same row, 2-4-8-4-2 on the next row and 1-2-4-2-1 on the row after, each
    ''' divided by 42, the sum of the weights. Example: diff 42 adds 8 to (x+1, y) and 1 to (x+2,
    ''' y+2). Additions go through plus_truncate.
    ''' </summary>
    Private Function compute_disperse2(ByVal x, ByVal y, ByVal channel, ByVal index)
        Dim diff As Integer = bitmapp(x, y, channel) - pal(index, channel)

        If x + 1 < 127 Then bitmapp(x + 1, y, channel) = plus_truncate(bitmapp(x + 1, y, channel), (diff * 8) / 42)
        If x + 2 < 127 Then bitmapp(x + 2, y, channel) = plus_truncate(bitmapp(x + 2, y, channel), (diff * 4) / 42)
        ' Targets must lie in columns 1-126 and in rows below &H73 (115); the centre column of
        ' each lower row is not checked against the column range.
        If y + 1 < &H73 Then
            If x - 2 > 0 Then bitmapp(x - 2, y + 1, channel) = plus_truncate(bitmapp(x - 2, y + 1, channel), (diff * 2) / 42)
            If x - 1 > 0 Then bitmapp(x - 1, y + 1, channel) = plus_truncate(bitmapp(x - 1, y + 1, channel), (diff * 4) / 42)
            bitmapp(x, y + 1, channel) = plus_truncate(bitmapp(x, y + 1, channel), (diff * 8) / 42)
            If x + 1 < 127 Then bitmapp(x + 1, y + 1, channel) = plus_truncate(bitmapp(x + 1, y + 1, channel), (diff * 4) / 42)
            If x + 2 < 127 Then bitmapp(x + 2, y + 1, channel) = plus_truncate(bitmapp(x + 2, y + 1, channel), (diff * 2) / 42)
        End If
        If y + 2 < &H73 Then
            If x - 2 > 0 Then bitmapp(x - 2, y + 2, channel) = plus_truncate(bitmapp(x - 2, y + 2, channel), (diff * 1) / 42)
            If x - 1 > 0 Then bitmapp(x - 1, y + 2, channel) = plus_truncate(bitmapp(x - 1, y + 2, channel), (diff * 2) / 42)
            bitmapp(x, y + 2, channel) = plus_truncate(bitmapp(x, y + 2, channel), (diff * 4) / 42)
            If x + 1 < 127 Then bitmapp(x + 1, y + 2, channel) = plus_truncate(bitmapp(x + 1, y + 2, channel), (diff * 2) / 42)
            If x + 2 < 127 Then bitmapp(x + 2, y + 2, channel) = plus_truncate(bitmapp(x + 2, y + 2, channel), (diff * 1) / 42)
        End If
        Return (1)

    End Function

    ''' <summary>
    ''' Adds with late binding and stores the sum in an Integer, so fractional sums are rounded,
    ''' then caps the result at 255; there is no lower cap. Example: 250 + 14 gives 264, returned as
    ''' 255.
    ''' </summary>
    Private Function plus_truncate(ByVal a, ByVal b)
        Dim c As Integer
        c = a + b
        If c > 255 Then c = 255

        Return c
    End Function

    ''' <summary>
    ''' Writes d_system\filelist.dat on the selected drive with one "name,path,code" line per
    ''' checked game, where the name loses its first three characters, so "1. Game" becomes "Game".
    ''' Needs a drive selected in ListBox2.
    ''' </summary>
    Private Sub Button8_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim fN As String = ListBox2.Items(ListBox2.SelectedIndex).ToString

        Dim FS As New System.IO.FileStream(fN & "d_system" & "\filelist.dat", IO.FileMode.Create, IO.FileAccess.Write)
        Dim SR As New System.IO.StreamWriter(FS)
        SR.BaseStream.Seek(0, IO.SeekOrigin.End)
        If ListView1.Items.Count > 0 Then
            For Each item As ListViewItem In ListView1.Items
                If item.Checked = True Then
                    SR.WriteLine(Microsoft.VisualBasic.Right(item.SubItems(0).Text, Len(item.SubItems(0).Text) - 3) _
                        + "," + item.SubItems(1).Text + "," + item.SubItems(2).Text)

                End If
            Next
        End If
        SR.Close()

    End Sub

    ''' <summary>
    ''' Renames through Dialog1: both boxes start with the current name, and on OK the new name is
    ''' shown and saved with the check state to data\&lt;cover&gt;.ini, the file list_files reads to
    ''' restore it. Needs a selected item.
    ''' </summary>
    Private Sub ListView1_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView1.DoubleClick
        Dialog1.TextBox1.Text = ListView1.SelectedItems(0).Text
        Dialog1.TextBox2.Text = ListView1.SelectedItems(0).Text
        If Dialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ListView1.SelectedItems(0).Text = Dialog1.TextBox2.Text
            If FolderExists(Application.StartupPath + "\data\") = 0 Then MkDir(Application.StartupPath + "\data\")
            Dim FS_fileFilter As New System.IO.FileStream(Application.StartupPath + "\data\" + Microsoft.VisualBasic.Left(ListView1.SelectedItems(0).SubItems(4).Text, Len(ListView1.SelectedItems(0).SubItems(4).Text) - 4) + ".ini", IO.FileMode.Create, IO.FileAccess.Write)
            Dim SR_fileFilter As New System.IO.StreamWriter(FS_fileFilter)
            SR_fileFilter.WriteLine(ListView1.SelectedItems(0).Text)
            SR_fileFilter.WriteLine(ListView1.SelectedItems(0).Checked)
            SR_fileFilter.Close()


        End If
    End Sub

    ''' <summary>
    ''' Checks or unchecks every row to match the box. Each change raises ListView1_ItemCheck; while
    ''' unchecking, that handler sets CheckBox1 to False, which it already is.
    ''' </summary>
    Private Sub CheckBox1_Click1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox1.Click
        If CheckBox1.Checked Then
            For i As Integer = 1 To ListView1.Items.Count
                ListView1.Items(i - 1).Checked = True
            Next i
        Else
            For i As Integer = 1 To ListView1.Items.Count
                ListView1.Items(i - 1).Checked = False
            Next i
        End If

    End Sub

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' The written value must match a section name in Languages.INI; redrawLabels then reloads
    ''' every string from that section.
    ''' </summary>
    Private Sub EnglishToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ini.WriteString("Languages", "Language", "English")
        redrawLabels()
    End Sub

    Private Sub EspanolToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ini.WriteString("Languages", "Language", "Espanol")
        redrawLabels()
    End Sub

    ''' <summary>
    ''' Thin wrapper that runs Download_Covers.
    ''' </summary>
    Private Sub Button7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Call Download_Covers()
    End Sub


    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Application.Exit()

    End Sub

    Private Sub UpdateCardToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UpdateCardToolStripMenuItem.Click
        Call Update_Card()
    End Sub
    ''' <summary>
    ''' Turns Picture1's image into a 128 x 128 cover with magenta bands and a 256-entry palette,
    ''' writes it to the path in TextBox3 and shows the result. Entry 0 is the band magenta and 1-7
    ''' a grey ramp; the rest come from the image's own colours. Pixels are matched to their nearest
    ''' entry with Floyd-Steinberg diffusion of positive errors. Progress text goes to
    ''' Download.ListBox1. Returns 0.
    ''' </summary>
    Function convert_bmp()

        Dim c As Drawing.Bitmap = New Drawing.Bitmap(Picture1.Image) 'store image in c
        Dim cropped As Drawing.Bitmap = New Drawing.Bitmap(128, 128)
        Dim graphCrop As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(cropped)
        graphCrop.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        graphCrop.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBilinear
        graphCrop.DrawImage(c, 0, 6, cropped.Width + 1, 115)
        Picture1.Image = cropped
        Picture1.Refresh()

        Dim temp_diff As Integer

        Dim r_loc As Integer
        Dim bmp_out As Drawing.Bitmap = CType(Picture1.Image, Drawing.Bitmap) 'store new cropped image in bmp_out
        Dim bmp_graphics As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bmp_out)
        Dim magentaPen As New Pen(Color.Magenta, 1)
        ' Lines run to x = 255 but are clipped at the 128-pixel edge, giving full-width bands at
        ' the top and bottom.
        For i As Integer = 0 To 5
            bmp_graphics.DrawLine(magentaPen, 0, i, 255, i)
        Next
        For i As Integer = 121 To 127
            bmp_graphics.DrawLine(magentaPen, 0, i, 255, i)
        Next

        Picture1.Image = bmp_out
        Picture1.Refresh()

        ' Object-typed and hides the form-level pal; entries never assigned stay Nothing, which
        ' late-bound arithmetic treats as zero.
        Dim pal(256, 2)
        Dim reversePal(256, 2) As Byte
        ' Working copy of the pixel colours that diffusion adds error into while pixels are
        ' matched.
        Dim fs_err(127, 127, 2) As Byte
        Dim error_temp As Integer
        Dim index As Integer
        Dim clr As Color
        Dim r As Byte
        Dim g As Byte
        Dim b As Byte
        ' Both arrays are reset here because QuickSort left them reordered after the previous
        ' conversion.
        For i As Integer = 0 To 32768
            colorValue(i) = i
            colorList(i) = 0
        Next

        For i As Byte = 0 To &H7F
            For j As Byte = 0 To &H7F
                clr = bmp_out.GetPixel(i, j)
                r = clr.R
                clr = bmp_out.GetPixel(i, j)
                g = clr.G
                clr = bmp_out.GetPixel(i, j)
                b = clr.B
                fs_err(i, j, 0) = r
                fs_err(i, j, 1) = g
                fs_err(i, j, 2) = b
                r = r >> 3
                g = g >> 3
                b = b >> 3
                ' Same 5-bit key as Button8_Click uses: (200, 100, 50) is counted under 25990.
                colorList(r * 1024 + g * 32 + b) += 1
            Next
        Next

        Download.ListBox1.Items.Add("Sorting palette")
        Download.ListBox1.Refresh()
        'sort by popularity
        QuickSort(0, &H8000)

        Dim total As Integer = 0

        ' first ends up at 32769 - total, since exactly total keys have nonzero counts and the
        ' sort places them last; 1000 colours give first = 31769.
        Dim first As Integer = -1
        'count unique colors
        For i As Integer = 0 To &H8000
            If colorList(i) > 0 Then
                total = total + 1
                If first = -1 Then
                    first = i
                End If
            End If
        Next
        Download.ListBox1.Items.Add(total & " Colours")
        Download.ListBox1.Items.Add("Reducing to 8bit")
        Download.ListBox1.Refresh()

        ' fix first 8
        pal(0, 0) = 255
        pal(0, 1) = 0
        pal(0, 2) = 255
        pal(1, 0) = 0
        pal(1, 1) = 0
        pal(1, 2) = 0
        pal(2, 0) = 42
        pal(2, 1) = 42
        pal(2, 2) = 42
        pal(3, 0) = 85
        pal(3, 1) = 85
        pal(3, 2) = 85
        pal(4, 0) = 127
        pal(4, 1) = 127
        pal(4, 2) = 127
        pal(5, 0) = 170
        pal(5, 1) = 170
        pal(5, 2) = 170
        pal(6, 0) = 213
        pal(6, 1) = 213
        pal(6, 2) = 213
        pal(7, 0) = 255
        pal(7, 1) = 255
        pal(7, 2) = 255



        ' Example: total = 1000 gives step 4 (floor of 4.03), so entries 8-255 take keys at first,
        ' first+4, ..., first+988. With 128*128 pixels total is at most 16384, so the step fits in
        ' the Byte r. With 248 colours or fewer every used colour gets an entry and the remaining
        ' slots keep Nothing.
        If total > 248 Then
            Dim F_d As Decimal
            F_d = total / 248
            r = Math.Floor(F_d)
            Console.WriteLine(F_d)
            For i As Integer = 0 To 247
                r_loc = first + r * i
                Console.WriteLine(r_loc)
                ' Integer division unpacks the key: 25990 \ 1024 = 25, (25990 \ 32) And 31 = 12,
                ' 25990 And 31 = 6; shifting left by 3 gives (200, 96, 48), each channel rounded
                ' down to a multiple of 8.
                pal(i + 8, 0) = ((colorValue(r_loc) \ 1024) And 31) << 3
                pal(i + 8, 1) = ((colorValue(r_loc) \ 32) And 31) << 3
                pal(i + 8, 2) = ((colorValue(r_loc) And 31)) << 3
            Next
        Else
            For i As Integer = 0 To total - 1
                r_loc = first + i
                Console.WriteLine(r_loc)
                Console.WriteLine(first)
                Console.WriteLine(total)
                pal(i + 8, 0) = ((colorValue(r_loc) \ 1024) And 31) << 3
                pal(i + 8, 1) = ((colorValue(r_loc) \ 32) And 31) << 3
                pal(i + 8, 2) = ((colorValue(r_loc) And 31)) << 3

            Next
        End If

        Dim array(128 * 128) As Byte
        Download.ListBox1.Items.Add("Error diffusing")
        Download.ListBox1.Refresh()
        For i As Byte = 0 To &H7F
            For j As Byte = 0 To &H7F
                Dim dist As Integer = 195076
                Dim r_dif, g_dif, b_dif As Integer

                ' Nearest entry by squared RGB distance over all 256 entries; ties keep the lower
                ' index, so the fixed entries 0-7 win over equal sampled ones.
                For k As Integer = 0 To 255
                    r_dif = fs_err(i, j, 0) - pal(k, 0)
                    g_dif = fs_err(i, j, 1) - pal(k, 1)
                    b_dif = fs_err(i, j, 2) - pal(k, 2)
                    temp_diff = r_dif * r_dif + g_dif * g_dif + b_dif * b_dif

                    If temp_diff < dist Then
                        dist = temp_diff
                        index = k
                    End If
                Next

                ' Only positive errors, where the pixel is brighter than its entry in that
                ' channel, are spread, with Floyd-Steinberg weights of 7, 3, 5 and 1 sixteenths.
                ' Example: error 32 adds 14 to (i+1, j), 6 to (i-1, j+1), 10 to (i, j+1) and 2 to
                ' (i+1, j+1). Because the outer loop runs over x, (i, j+1) is the next pixel
                ' visited.
                For q As Integer = 0 To 2
                    error_temp = fs_err(i, j, q) - pal(index, q) ' calculate error
                    If error_temp > 0 Then
                        error_temp = fs_err(i, j, q) - pal(index, q) ' calculate error
                        If i + 1 < 127 Then fs_err(i + 1, j, q) = plus_truncate(fs_err(i + 1, j, q), error_temp * 7 / 16)
                        ' Targets are limited to columns 1-126 and rows up to 114, so the image
                        ' edges and the bottom band take no diffused error.
                        If j + 1 < &H73 Then
                            If i - 1 > 0 Then fs_err(i - 1, j + 1, q) = plus_truncate(fs_err(i - 1, j + 1, q), error_temp * 3 / 16)
                            fs_err(i, j + 1, q) = plus_truncate(fs_err(i, j + 1, q), error_temp * 5 / 16)
                            If i + 1 < 127 Then fs_err(i + 1, j + 1, q) = plus_truncate(fs_err(i + 1, j + 1, q), error_temp * 1 / 16)
                        End If
                    End If
                Next
                ' The matched colour is written back into bmp_out, which Picture1 shows once the
                ' file is saved.
                bmp_out.SetPixel(i, j, Color.FromArgb(pal(index, 0), pal(index, 1), pal(index, 2)))
                array(i + &H80 * j) = index

            Next
        Next


        For i As Integer = 0 To 255
            reversePal(i, 0) = pal(i, 0)
            reversePal(i, 1) = pal(i, 1)
            reversePal(i, 2) = pal(i, 2)
        Next

        ' Save file
        Download.ListBox1.Items.Add("Saving image")
        Download.ListBox1.Refresh()
        Dim bmpheader(53) As Byte

        bmpheader(0) = &H42
        bmpheader(1) = &H4D
        bmpheader(2) = &H36
        bmpheader(3) = &H44
        bmpheader(4) = &H0
        bmpheader(5) = &H0
        bmpheader(6) = &H0
        bmpheader(7) = &H0
        bmpheader(8) = &H0
        bmpheader(9) = &H0
        bmpheader(10) = &H36
        bmpheader(11) = &H4
        bmpheader(12) = &H0
        bmpheader(13) = &H0
        bmpheader(14) = &H28
        bmpheader(15) = &H0
        bmpheader(16) = &H0
        bmpheader(17) = &H0
        bmpheader(18) = &H80
        bmpheader(19) = &H0
        bmpheader(20) = &H0
        bmpheader(21) = &H0
        bmpheader(22) = &H80
        bmpheader(23) = &H0
        bmpheader(24) = &H0
        bmpheader(25) = &H0
        bmpheader(26) = &H1
        bmpheader(27) = &H0
        bmpheader(28) = &H8
        bmpheader(29) = &H0
        bmpheader(30) = &H0
        bmpheader(31) = &H0
        bmpheader(32) = &H0
        bmpheader(33) = &H0
        bmpheader(34) = &H0
        bmpheader(35) = &H40
        bmpheader(36) = &H0
        bmpheader(37) = &H0
        bmpheader(38) = &H43
        bmpheader(39) = &HB
        bmpheader(40) = &H0
        bmpheader(41) = &H0
        bmpheader(42) = &H43
        bmpheader(43) = &HB
        bmpheader(44) = &H0
        bmpheader(45) = &H0
        bmpheader(46) = &H0
        bmpheader(47) = &H1
        bmpheader(48) = &H0
        bmpheader(49) = &H0
        bmpheader(50) = &H0
        bmpheader(51) = &H1
        bmpheader(52) = &H0
        bmpheader(53) = &H0


        Dim fs As New System.IO.FileStream(TextBox3.Text, IO.FileMode.Create)
        Dim bw As New IO.BinaryWriter(fs)
        For i As Integer = 0 To 53
            bw.Write(bmpheader(i))
        Next

        ' Same file layout as Button8_Click: 54-byte header, 256 four-byte entries in B, G, R
        ' order with blue repeated, then rows bottom to top, 17462 bytes in all; any existing file
        ' at TextBox3's path is overwritten.
        For i As Integer = 0 To 255
            bw.Write(reversePal(i, 2))
            bw.Write(reversePal(i, 1))
            bw.Write(reversePal(i, 0))
            bw.Write(reversePal(i, 2))
        Next

        Dim y As Integer
        For y = 127 To 0 Step -1
            For x As Byte = 0 To &H7F
                bw.Write(array(x + &H80 * y))
            Next
        Next

        bw.Close()
        fs.Close()

        Picture1.Image = bmp_out

        Return (0)
    End Function

    ''' <summary>
    ''' Shows the Download window, resets its list to three columns, fetches missing covers
    ''' synchronously, then hides the window. Returns 1.
    ''' </summary>
    Function Download_Covers()
        Download.Show()
        Download.ListView1.Clear()
        Download.ListView1.Columns.Add("Image")
        Download.ListView1.Columns.Add("Code")
        Download.ListView1.Columns.Add("Notes")
        Download.ListView1.Columns(0).Width = 200
        Download.ListView1.Columns(1).Width = 200
        Download.ListView1.Columns(2).Width = 200
        Call download_missing_covers()
        Download.Hide()
        Return (1)
    End Function
    ''' <summary>
    ''' First loads the local XML game list into Download.ListView1 as (image address, ROM code)
    ''' rows. Then, for each ListView1 row without a local cover whose code contains no "#", every
    ''' list entry with the same code is fetched into Download.Picture1 and passed to
    ''' Download.convert_bmp, with Download.TextBox1 set to covers\&lt;code&gt;.bmp. Returns 1.
    ''' </summary>
    Function download_missing_covers()
        Download.Refresh()
        ' One Try covers the whole load, so an error on any node stops loading the rest but keeps
        ' the rows already added.
        Try
            Dim FileData(4) As String
            Dim doc As New Xml.XmlDocument
            Dim XmlNode As Xml.XmlNode
            Dim XmlNodeList As Xml.XmlNodeList
            Dim BaseUri As String
            doc.Load(Application.StartupPath & "/ADVANsCEne_NDScrc.xml")
            BaseUri = "http://www.retrocovers.com/offline/imgs/ADVANsCEne_NDS/"

            XmlNodeList = doc.SelectNodes("dat/games/game")

            For Each XmlNode In XmlNodeList
                Dim image_number As String = XmlNode.ChildNodes.Item(0).InnerText
                ' Child 0 holds the image number, and characters 5-8 of child 17 are taken as the
                ' ROM code; both rely on each game node's child order.
                Dim romcode As String = Mid(XmlNode.ChildNodes.Item(17).InnerText, 5, 4)
                Dim i, j As Integer
                Dim value As Integer
                value = CInt(image_number)
                ' Images are grouped in folders of 500: number 1234 gives i = 2, j = 1000 and
                ' folder "1001-1500/", while number 500 gives "1-500/".
                i = Math.Floor((value - 1) / 500)
                j = i * 500
                Dim folder As String = j + 1 & "-" & j + 500 & "/"
                FileData(0) = BaseUri + folder + image_number + "a.png"

                FileData(1) = romcode
                Dim lvi As New ListViewItem(FileData)
                Download.ListView1.Items.Add(lvi)
            Next
        Catch ex As Exception
            Console.Write(ex.ToString())
        End Try
        Dim found As Boolean
        If ListView1.Items.Count > 0 Then
            For Each item As ListViewItem In Me.ListView1.Items()
                If (item.SubItems(5).Text = "False") Then
                    found = False
                    ' Any "#" in the code skips the row, which includes hash-named covers, since
                    ' the list can only be matched by code.
                    For i As Integer = 1 To 4
                        If (Mid(item.SubItems(2).Text, i, 1) = "#") Then
                            found = True
                        End If
                    Next i
                    If found = False Then
                        Dim item_romcode As String = item.SubItems(2).Text

                        ' Every entry with a matching code is processed, not just the first one.
                        For Each item2 As ListViewItem In Download.ListView1.Items()
                            If (item_romcode = item2.SubItems(1).Text) Then
                                Download.TextBox1.Text = Application.StartupPath & "\covers\" + item2.SubItems(1).Text + ".bmp"
                                Download.ListBox1.Items.Clear()
                                Download.ListBox1.Items.Add("Downloading " + item2.SubItems(1).Text)
                                Download.ListBox1.Refresh()
                                Try
                                    LoadImageFromUrl(item2.SubItems(0).Text, Download.Picture1)
                                    Call Download.convert_bmp()
                                Catch ex As Net.WebException
                                    If ex.Response IsNot Nothing Then ex.Response.Close()
                                    Console.WriteLine("Error accessing " & item2.SubItems(0).Text & " - " & ex.Message)
                                End Try
                                Download.Picture1.Refresh()

                            End If
                        Next

                    End If
                End If
            Next
        End If

        Return (1)
    End Function
    ''' <summary>
    ''' Synchronous GET that blocks the caller until the whole body is in memory. The MemoryStream
    ''' is left open because Image.FromStream needs its stream for the image's lifetime; the
    ''' response is closed after decoding.
    ''' </summary>
    Public Sub LoadImageFromUrl(ByRef url As String, ByVal pb As PictureBox)
        Dim hwr As Net.HttpWebRequest
        Dim hresp As Net.HttpWebResponse
        Dim img As Image

        hwr = Net.HttpWebRequest.Create(url)
        hresp = hwr.GetResponse
        Dim data As New IO.MemoryStream
        hresp.GetResponseStream.CopyTo(data)
        img = Image.FromStream(data)
        hresp.Close()
        pb.Image = img
    End Sub
    ''' <summary>
    ''' Credentials are attached only when both a user name and a password are given; otherwise the
    ''' request goes without them.
    ''' </summary>
    Sub DownloadFile(ByVal uri As String, ByVal destFile As String, Optional ByVal username As String = Nothing, Optional ByVal pwd As String = Nothing)
        Dim wc As New System.Net.WebClient
        If Not username Is Nothing AndAlso Not pwd Is Nothing Then
            wc.Credentials = New System.Net.NetworkCredential(username, pwd)
        End If

        wc.DownloadFile(uri, destFile)
    End Sub

    ''' <summary>
    ''' Hands the work to Download.downloader only when the list holds games; otherwise the user is
    ''' told there are none.
    ''' </summary>
    Private Sub DownloadCoversToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DownloadCoversToolStripMenuItem.Click
        If ListView1.Items.Count > 0 Then
            Download.Show()
            Download.downloader()
        Else
            MsgBox("There are no games in list")
        End If
    End Sub

    ''' <summary>
    ''' Downloads the game list archive into the program folder, extracts it there and deletes the
    ''' archive. Any download error is written to the console and ends the handler before
    ''' extraction. The archive name is the text after the last "/" of the address, kept in the
    ''' form-level filename.
    ''' </summary>
    Private Sub UpdateWebListToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UpdateWebListToolStripMenuItem.Click

        Dim url As String = String.Empty

        Try
            Dim wc As New System.Net.WebClient

            url = "http://www.advanscene.com/offline/datas/ADVANsCEne_NDScrc.zip"


            filename = url.Substring(url.LastIndexOf("/") + 1)

            wc.DownloadFile(url, Application.StartupPath + "/" + filename)

        Catch hlex As System.Net.HttpListenerException

            Console.WriteLine("Error accessing " & url & " - " & hlex.Message)
            Exit Sub

        Catch ex As Exception

            Console.WriteLine("Error accessing " & url & " - " & ex.Message)
            Exit Sub

        End Try


        ' Extraction overwrites files of the same names in the program folder; the archive is
        ' deleted only after extraction returns.
        ExtractArchive(Application.StartupPath + "/" + filename, Application.StartupPath)
        System.IO.File.Delete(Application.StartupPath + "/" + filename)
    End Sub

    ''' <summary>
    ''' Reads entries one after another from a ZipInputStream, creating folders for directory
    ''' entries and for each file's parent, then copying each file in 4096-byte chunks until Read
    ''' returns 0 for that entry. An error while moving to the next entry ends extraction quietly
    ''' and keeps what was already written.
    ''' </summary>
    Public Sub ExtractArchive(ByVal zipFilename As String, ByVal ExtractDir As String)
        Dim z As New ZipInputStream(New IO.FileStream(zipFilename, IO.FileMode.Open, IO.FileAccess.Read))
        Dim file As IO.FileStream
        Dim theEntry As ZipEntry = z.GetNextEntry()
        IO.Directory.CreateDirectory(ExtractDir)
        While Not theEntry Is Nothing
            ' Both paths are made absolute before comparing, so names containing ".." are resolved
            ' before the prefix test.
            If Not IO.Path.GetFullPath(ExtractDir & "\" & theEntry.Name).StartsWith(IO.Path.GetFullPath(ExtractDir & "\")) Then
                ' An entry whose name leads out of ExtractDir is not written.
            ElseIf theEntry.IsDirectory Then
                IO.Directory.CreateDirectory(ExtractDir & "\" & theEntry.Name)

            Else
                If Not IO.Directory.Exists(ExtractDir & "\" & IO.Path.GetDirectoryName(theEntry.Name)) Then
                    IO.Directory.CreateDirectory(ExtractDir & "\" & IO.Path.GetDirectoryName(theEntry.Name))
                End If

                file = New IO.FileStream(ExtractDir & "\" & theEntry.Name, IO.FileMode.Create, IO.FileAccess.Write)


                ' b has 4097 slots, but each read requests at most 4096 bytes.
                Dim b(4096) As Byte
                Dim count As Integer = z.Read(b, 0, 4096)

                While count > 0
                    file.Write(b, 0, count)
                    count = z.Read(b, 0, 4096)
                End While
                file.Close()

            End If
            Try
                theEntry = z.GetNextEntry()
            Catch ex As Exception

                theEntry = Nothing
            End Try

        End While
        ' file was already closed after its last entry; closing it again has no effect.
        If Not z Is Nothing Then
            z.Close()
        End If
        If Not file Is Nothing Then
            file.Close()
        End If

    End Sub

    ''' <summary>
    ''' The About window opens non-modally, so Show returns at once.
    ''' </summary>
    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        About.Show()
    End Sub

    ''' <summary>
    ''' Same removable-drive rebuild as WndProc, run on each tick.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ListBox2.Items.Clear()
        Dim remoteDrives As DriveInfo() = DriveInfo.GetDrives()
        For Each driveOnMachine As DriveInfo In remoteDrives
            If driveOnMachine.IsReady = True AndAlso driveOnMachine.DriveType = DriveType.Removable Then
                ListBox2.Items.Add(driveOnMachine.RootDirectory)
            End If
        Next
    End Sub
End Class
