Imports System.Drawing

''' <summary>
''' The two cover converters, Form1.convert_bmp (Change) and Download.convert_bmp (Download
''' Covers): a 128x128 8-bit BMP with a 256-colour palette and magenta bands above and below.
''' </summary>
Public Class CoverTests
    Inherits FormTest

    Private ReadOnly Cover As String = Path.Combine(Startup, "covers", "ABCD.bmp")

    Public Sub New()
        Directory.CreateDirectory(Path.GetDirectoryName(Cover))
    End Sub

    ''' <summary>A picture orange in its top half and blue in its bottom half.</summary>
    Private Shared Function Picture() As Bitmap
        Dim result As New Bitmap(60, 80)
        Using g As Graphics = Graphics.FromImage(result)
            g.Clear(Color.Blue)
            g.FillRectangle(Brushes.Orange, 0, 0, 60, 40)
        End Using
        Return result
    End Function

    ''' <summary>The colour of pixel (x, y) as the BMP file gives it.</summary>
    Private Shared Function PixelOf(ByVal bmp As Byte(), ByVal x As Integer, ByVal y As Integer) As Color
        Dim index As Integer = bmp(1078 + (127 - y) * 128 + x)
        Return Color.FromArgb(bmp(54 + index * 4 + 2), bmp(54 + index * 4 + 1), bmp(54 + index * 4))
    End Function

    ''' <summary>Within one step of the 5-bit palette, as dithering leaves a flat colour.</summary>
    Private Shared Sub AssertNear(ByVal expected As Color, ByVal actual As Color)
        Assert.True(Math.Abs(CInt(expected.R) - actual.R) <= 8 AndAlso Math.Abs(CInt(expected.G) - actual.G) <= 8 AndAlso
                    Math.Abs(CInt(expected.B) - actual.B) <= 8, expected.ToString() & " <> " & actual.ToString())
    End Sub

    Private Shared Sub CheckCover(ByVal file As String)
        Dim bmp As Byte() = IO.File.ReadAllBytes(file)
        Assert.Equal(17462, bmp.Length)
        Assert.Equal(New Byte() {66, 77, 54, 68, 0, 0, 0, 0, 0, 0, 54, 4, 0, 0, 40, 0, 0, 0, 128, 0, 0, 0, 128, 0, 0, 0, 1, 0,
                                 8, 0, 0, 0, 0, 0, 0, 64, 0, 0, 67, 11, 0, 0, 67, 11, 0, 0, 0, 1, 0, 0, 0, 1, 0, 0}, bmp.Take(54))
        For Each y As Integer In {0, 5, 121, 127}
            Assert.Equal(Color.FromArgb(255, 0, 255), PixelOf(bmp, 64, y))
        Next
        AssertNear(Color.Orange, PixelOf(bmp, 64, 8))
        AssertNear(Color.Blue, PixelOf(bmp, 64, 118))
    End Sub

    <Fact>
    Public Sub Form1ConvertBmp_WritesTheCover()
        Main.Picture1.Image = Picture()
        Main.TextBox3.Text = Cover
        Main.convert_bmp()
        CheckCover(Cover)
    End Sub

    <Fact>
    Public Sub DownloadConvertBmp_WritesTheCover()
        Dim download As DScovery.Download = DScovery.My.MyProject.Forms.Download
        download.Picture1.Image = Picture()
        download.TextBox1.Text = Cover
        download.convert_bmp()
        CheckCover(Cover)
    End Sub
End Class
