' Downloads box-art images listed in an XML game database and turns each into a 128x128,
' 256-colour indexed bitmap file. Download_Covers builds a table of cover URLs and four-character
' codes, matches it against rows of Form1.ListView1, and for each match sets TextBox1 to the
' output path, loads the picture into Picture1 with LoadImageFromUrl, then calls convert_bmp.
' convert_bmp reads its input from Picture1 and its path from TextBox1. It refills colorList and
' colorValue, which QuickSort then reorders. Progress text goes to ListBox1.
Imports System.IO
Imports System.Xml
Imports System.Net

Public Class Download
    ''' <summary>
    ''' Pixel count for each 15-bit colour key, indices 0 to 32768; after QuickSort the counts are
    ''' in ascending order, no longer in key order.
    ''' </summary>
    Dim colorList(32768) As Integer
    ''' <summary>
    ''' Key that each count in colorList belongs to; QuickSort swaps it in step with colorList so
    ''' every count keeps its key.
    ''' </summary>
    Dim colorValue(32768) As Integer
    Dim pal(256, 2)
    Dim bitmapp(127, 127, 2) As Byte

    ''' <summary>
    ''' Sorts colorList(First..Last) ascending around the middle element and recurses into both
    ''' partitions, applying each swap to colorValue as well.
    ''' </summary>
    Private Sub QuickSort(ByVal First As Long, ByVal Last As Long)
        Dim Low, High As Long
        Dim Pivot As Long
        Dim temp As Long

        Low = First
        High = Last
        Pivot = colorList(((First + Last) \ 2))  'Comparison item

        Do

            Do While colorList(Low) < Pivot
                Low = Low + 1
            Loop

            Do While colorList(High) > Pivot
                High = High - 1
            Loop

            If Low <= High Then
                'swap array values
                temp = colorList(Low)
                colorList(Low) = colorList(High)
                colorList(High) = temp

                temp = colorValue(Low)
                colorValue(Low) = colorValue(High)
                colorValue(High) = temp
                'increment/decrement array counters
                Low = Low + 1
                High = High - 1
            End If

        Loop Until Low > High

        If First < High Then QuickSort(First, High)
        If Low < Last Then QuickSort(Low, Last)

    End Sub

    ''' <summary>
    ''' Adds two values and caps the sum at 255, so 250 plus 20 gives 255; sums below zero pass
    ''' through unchanged.
    ''' </summary>
    Private Function plus_truncate(ByVal a, ByVal b)
        Dim plus As Integer
        plus = (a + b)
        If plus > 255 Then plus = 255
        Return plus
    End Function


    ''' <summary>
    ''' Resamples Picture1 to 128x128 with magenta bands, builds a 256-entry palette from a 15-bit
    ''' histogram, maps each pixel to its nearest entry with error diffusion, shows the result and
    ''' writes it to TextBox1.Text; it returns 0.
    ''' </summary>
    Public Function convert_bmp()
        Dim dist As Integer
        Dim tmp_color As Integer
        Dim err_r As Integer
        Dim err_g As Integer
        Dim err_b As Integer
        Dim err As Integer
        Dim BM As Bitmap = New Bitmap(Picture1.Image)
        Dim small As Bitmap
        Dim x As Byte
        Dim y As Byte
        Dim row As Integer
        small = New Bitmap(128, 128)

        ' create resample
        Dim gr As Graphics = Graphics.FromImage(small)

        gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        gr.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBilinear

        ' The cover is drawn from row 6 at 129x115, filling rows 6 to 120 between the bands.
        gr.DrawImage(BM, 0, 6, small.Width + 1, 115)
        ' Later reads use the resampled bitmap, so every loop below works on 128x128 pixels.
        Picture1.Image = small
        Picture1.Refresh()

        Dim img As Bitmap = Picture1.Image
        Dim gfx As Graphics = Graphics.FromImage(img)
        Dim i As Integer
        Dim magentaPen As New Pen(Color.Magenta, 1)

        ' Rows 0-5 and 121-127 are painted magenta.
        For i = 0 To 5
            gfx.DrawLine(magentaPen, 0, i, 255, i)
        Next
        For i = 121 To 127
            gfx.DrawLine(magentaPen, 0, i, 255, i)
        Next

        Picture1.Image = img
        Picture1.Refresh()
        ' palet holds 256 RGB triples: entry 0 is magenta, entries 1-7 are a grey ramp, and
        ' entries from 8 are taken from the image.
        Dim palet(256, 2)
        Dim palet_a(256, 2), bitmap_a(127, 127, 2) As Byte

        'getting 15bit palette

        For i = 0 To 32768
            ' Each key starts with zero count and colorValue(i) = i, so the sort can still recover
            ' each key after reordering.
            colorValue(i) = i
            colorList(i) = 0
        Next

        For x = 0 To 127
            For y = 0 To 127
                Dim c As Color = img.GetPixel(x, y)
                Dim R = c.R
                c = img.GetPixel(x, y)
                Dim G = c.G
                c = img.GetPixel(x, y)
                Dim B = c.B

                bitmap_a(x, y, 0) = R
                bitmap_a(x, y, 1) = G
                bitmap_a(x, y, 2) = B

                R = R >> 3
                G = G >> 3
                B = B >> 3
                ' Keeps the top 5 bits of each channel; (255,128,8) gives 31,16,1 and key
                ' 31*1024+16*32+1 = 32257.
                colorList(R * 1024 + G * 32 + B) = colorList(R * 1024 + G * 32 + B) + 1
            Next
        Next
        ListBox1.Items.Add("Sorting palette")
        ListBox1.Refresh()
        ' After sorting, every non-zero count sits at the top of the array, so the colours in use
        ' fill the range from used_color up to 32768.
        QuickSort(0, 32768)

        Dim est As Decimal
        Dim code As Integer
        Dim Color_Count = 0
        Dim move = 0
        Dim used_color = -1
        Dim err_val As Integer
        ' Color_Count is the number of distinct keys in use, and used_color is the first sorted
        ' index holding one.
        For i = 0 To 32768
            If colorList(i) > 0 Then
                Color_Count = Color_Count + 1
                If used_color = -1 Then
                    used_color = i

                End If
            End If
        Next
        ListBox1.Items.Add(Color_Count & "Colours")
        ListBox1.Items.Add("Reducing to 8bit")
        ListBox1.Refresh()
        ' The bands painted earlier are exactly 255,0,255, so they match entry 0 with zero error,
        ' and the strict comparison below keeps index 0.
        palet(0, 0) = 255
        palet(0, 1) = 0
        palet(0, 2) = 255

        palet(1, 0) = 0
        palet(1, 1) = 0
        palet(1, 2) = 0

        palet(2, 0) = 42
        palet(2, 1) = 42
        palet(2, 2) = 42

        palet(3, 0) = 85
        palet(3, 1) = 85
        palet(3, 2) = 85

        palet(4, 0) = 127
        palet(4, 1) = 127
        palet(4, 2) = 127

        palet(5, 0) = 170
        palet(5, 1) = 170
        palet(5, 2) = 170

        palet(6, 0) = 213
        palet(6, 1) = 213
        palet(6, 2) = 213

        palet(7, 0) = 255
        palet(7, 1) = 255
        palet(7, 2) = 255

        ' With 1000 colours, est is about 4.03 and the stride x is 4, so picks run from
        ' used_color+0 to used_color+988, still inside the range. With at most 16384 pixels, the
        ' stride is at most 66 and fits in a Byte.
        If Color_Count > 248 Then
            est = Color_Count / 248
            x = Math.Floor(est)
            Console.WriteLine(est)
            For i = 0 To 248 - 1
                move = used_color + (x * i)
                Console.WriteLine(move)
                ' Turns a 15-bit key back into 8-bit channels; key 5*1024+10*32+3 gives 40, 80 and
                ' 24.
                palet(i + 8, 0) = ((colorValue(move) \ 1024) And &H1F) << 3
                palet(i + 8, 1) = ((colorValue(move) \ 32) And &H1F) << 3
                palet(i + 8, 2) = (colorValue(move) And &H1F) << 3
            Next
        Else
            ' With 248 colours or fewer, every colour in use is copied from index 8 onward in
            ' sorted order.
            For i = 0 To Color_Count - 1
                move = used_color + i
                Console.WriteLine(move)
                Console.WriteLine(used_color)
                Console.WriteLine(Color_Count)
                palet(i + 8, 0) = ((colorValue(move) \ 1024) And &H1F) << 3
                palet(i + 8, 1) = ((colorValue(move) \ 32) And &H1F) << 3
                palet(i + 8, 2) = (colorValue(move) And &H1F) << 3
            Next

        End If

        'color_diffusion_dithering

        Dim bitmap_8(16384) As Byte

        ListBox1.Items.Add("Error diffusing")
        ListBox1.Refresh()


        For x = 0 To 127
            For y = 0 To 127
                ' Starts above the largest possible squared distance, 255*255*3, so the first
                ' palette entry always becomes the first candidate.
                dist = 255 * 255 * 3 + 1
                For i = 0 To 255
                    err_r = bitmap_a(x, y, 0) - palet(i, 0)
                    err_g = bitmap_a(x, y, 1) - palet(i, 1)
                    err_b = bitmap_a(x, y, 2) - palet(i, 2)
                    err = err_r * err_r + err_g * err_g + err_b * err_b
                    If (err < dist) Then
                        dist = err
                        tmp_color = i
                    End If

                Next
                code = tmp_color
                For i = 0 To 2
                    ' Only a positive per-channel error is spread, with weights 7/16 right, 3/16
                    ' below-left, 5/16 below and 1/16 below-right, and each sum is capped at 255.
                    err_val = bitmap_a(x, y, i) - palet(code, i)
                    If err_val > 0 Then
                        err_val = bitmap_a(x, y, i) - palet(code, i)
                        If x + 1 < 127 Then
                            bitmap_a(x + 1, y, i) = plus_truncate(bitmap_a(x + 1, y, i), err_val * 7 / 16)
                        End If
                        If y + 1 < 115 Then
                            If x - 1 > 0 Then
                                bitmap_a(x - 1, y + 1, i) = plus_truncate(bitmap_a(x - 1, y + 1, i), err_val * 3 / 16)
                            End If
                            bitmap_a(x, y + 1, i) = plus_truncate(bitmap_a(x, y + 1, i), err_val * 5 / 16)
                            If x + 1 < 127 Then
                                bitmap_a(x + 1, y + 1, i) = plus_truncate(bitmap_a(x + 1, y + 1, i), err_val / 16)
                            End If
                        End If
                    End If
                Next i
                img.SetPixel(x, y, Color.FromArgb(palet(code, 0), palet(code, 1), palet(code, 2)))
                ' Indices are stored row-major, so pixel (x, y) sits at x + 128*y.
                bitmap_8(x + 128 * y) = code
            Next

        Next
        For i = 0 To 255
            palet_a(i, 0) = palet(i, 0)
            palet_a(i, 1) = palet(i, 1)
            palet_a(i, 2) = palet(i, 2)
        Next
        ListBox1.Items.Add("Saving image")
        ListBox1.Refresh()
        ' Fixed 54-byte prefix for the output file, written as-is ahead of the palette.
        Dim data As Byte() = _
    {66, 77, 54, 68, 0, 0, 0, 0, 0, 0, 54, 4, 0, 0, 40, 0, 0, 0, 128, 0, 0, 0, 128, 0, 0, 0, 1, 0, 8, 0, 0, 0, 0, 0, 0, 64, 0, 0, 67, 11, 0, 0, 67, 11, 0, 0, 0, 1, 0, 0, 0, 1, 0, 0}
        '66 77 54 68 0 0 0 0 0 0 54 4 0 0 40 0 0 0 128 0 0 0 128 0 0 0 1 0 8 0 0 0 0 0 0 64 0 0 67 11 0 0 67 11 0 0 0 1 0 0 0 1 0 0
        ' TextBox1 must already hold the output path, which Download_Covers sets before each call.
        Dim out As FileStream = New FileStream(TextBox1.Text, FileMode.Create)
        Dim writer As BinaryWriter = New BinaryWriter(out)
        For i = 0 To 53
            writer.Write(data(i))
        Next
        ' Each palette entry takes four bytes in the file, channels in blue, green, red order
        ' followed by one more byte.
        For i = 0 To 255
            writer.Write(palet_a(i, 2))
            writer.Write(palet_a(i, 1))
            writer.Write(palet_a(i, 0))
            writer.Write(palet_a(i, 2))
        Next

        ' Rows go out bottom-up, from row 127 to row 0, as the bitmap layout expects.
        For row = 127 To 0 Step -1
            For x = 0 To 127
                writer.Write(bitmap_8(x + 128 * row))
            Next
        Next
        writer.Close()
        out.Close()

        Picture1.Image = img
        Return 0
    End Function

    ''' <summary>
    ''' Lists cover URLs and codes in this form's ListView1, then downloads and converts the cover
    ''' for each matching row in Form1.ListView1.
    ''' </summary>
    Public Sub Download_Covers()
        Dim xmldoc As New Xml.XmlDocument
        Dim BaseUri As String
        Dim folder As String
        Dim image_number As String
        Dim romcode As String
        Dim xmlnode As XmlNode
        Dim nodelist As XmlNodeList
        Dim Fields(4) As String
        ListBox1.Items.Add("Checking covers")
        ListBox1.Refresh()

        ListView1.Clear()
        ListView1.Columns.Add("Image")
        ListView1.Columns.Add("Code")
        ListView1.Columns.Add("Notes")

        ListView1.Columns(0).Width = 200
        ListView1.Columns(1).Width = 200
        ListView1.Columns(2).Width = 200

        Dim lvi As ListViewItem

        Try
            ' A load or parse failure is only written to the console; the cover list keeps
            ' whatever rows were added before the failure.
            xmldoc.Load(Application.StartupPath & "/ADVANsCEne_NDScrc.xml")

            BaseUri = "http://www.retrocovers.com/offline/imgs/ADVANsCEne_NDS/"
            nodelist = xmldoc.SelectNodes("dat/games/game")

            For Each xmlnode In nodelist
                image_number = xmlnode.ChildNodes.Item(0).InnerText
                ' Takes four characters of child 17's text, starting at the fifth, as the code
                ' used to match Form1's rows.
                romcode = Mid(xmlnode.ChildNodes.Item(17).InnerText, 5, 4)
                Dim d As Integer = image_number
                ' Images are grouped in folders of 500; image 1234 gives h = 2 and n = 1000, so
                ' the URL ends in 1001-1500/1234a.png.
                Dim h As Integer = Math.Floor((d - 1) / 500)
                Dim n As Integer = h * 500
                folder = n + 1 & "-" & n + 500 & "/"
                Fields(0) = BaseUri & folder & image_number & "a.png"
                Fields(1) = romcode
                lvi = New ListViewItem(Fields)
                ListView1.Items.Add(lvi)
            Next


        Catch E As Exception
            Console.Write(E.ToString)
        End Try

        If Form1.ListView1.Items.Count > 0 Then
            For Each itm As ListViewItem In Form1.ListView1.Items
                ' Only rows whose sixth column reads False and whose code has no # in its first
                ' four characters are downloaded.
                If itm.SubItems(5).Text = "False" Then
                    Dim present As Boolean = False

                    For i As Integer = 1 To 4
                        If Mid(itm.SubItems(2).Text, i, 1) = "#" Then present = True
                    Next
                    If present = False Then

                        Dim citm As String = itm.SubItems(2).Text
                        For Each covitm As ListViewItem In ListView1.Items
                            If citm = covitm.SubItems(1).Text Then
                                ' convert_bmp reads this path, so it must be set before that call.
                                TextBox1.Text = Application.StartupPath & "\covers\" & covitm.SubItems(1).Text & ".bmp"
                                ListBox1.Items.Clear()
                                ListBox1.Items.Add("Downloading " & covitm.SubItems(1).Text)
                                ListBox1.Refresh()
                                Try
                                    ' Only WebException is caught here, so a failing conversion or
                                    ' file write stops the whole loop.
                                    LoadImageFromUrl(covitm.SubItems(0).Text, Picture1)
                                    convert_bmp()
                                Catch ex As WebException
                                    If ex.Response IsNot Nothing Then ex.Response.Close()
                                    Console.WriteLine("Error accessing " & covitm.SubItems(0).Text & " - " & ex.Message)
                                End Try
                                Picture1.Refresh()
                            End If
                        Next

                    End If

                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Buffers the whole HTTP response in memory, decodes it as an image, closes the response and
    ''' shows the image in pb.
    ''' </summary>
    Sub LoadImageFromUrl(ByRef url As String, ByVal pb As PictureBox)
        Dim request As HttpWebRequest = HttpWebRequest.Create(url)
        Dim response As HttpWebResponse = request.GetResponse
        Dim data As New MemoryStream
        response.GetResponseStream.CopyTo(data)
        Dim img As Image = Image.FromStream(data)
        response.Close()
        pb.Image = img
    End Sub
    Private Sub Button1_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        downloader()
    End Sub

    ''' <summary>
    ''' Runs the download pass, hides this form, then has Form1 list its files again.
    ''' </summary>
    Public Sub downloader()
        RichTextBox1.Refresh()
        Download_Covers()
        Me.Hide()
        Form1.list_files()
    End Sub
End Class
