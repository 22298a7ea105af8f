Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports Xunit

Public Class ConverterTests
    ''' <summary>
    ''' Runs the converter under mono and waits for it to exit. The arguments are joined by single
    ''' spaces and are not quoted, so any space inside an argument splits it in two. Returns the
    ''' converter's exit code.
    ''' </summary>
    Private Shared Function Convert(ParamArray Args() As String) As Integer
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GALRALIXGARLARIO.exe")
        Dim info As New ProcessStartInfo("mono", """" & exe & """ " & String.Join(" ", Args)) With {.UseShellExecute = False}
        Using p As Process = Process.Start(info)
            p.WaitForExit()
            Return p.ExitCode
        End Using
    End Function

    Private Shared Function TempDir() As String
        ' Each call makes a fresh folder named with the 32 hex digits of a new Guid, so tests
        ' never see each other's files.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "bmp2jpg-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ' A path with a space arrives as two arguments; the JPEG keeps the picture and its size.
    <Fact>
    Public Sub Converts_Bmp_To_Jpg_Beside_It()
        Dim dir As String = TempDir()
        Using bmp As New Bitmap(40, 30)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.Red)
            End Using
            bmp.Save(Path.Combine(dir, "a b.bmp"), ImageFormat.Bmp)
        End Using
        ' These two arguments only name "a b.bmp" if the converter joins them back with a space.
        ' The JPEG must then appear beside the BMP with the same base name.
        Assert.Equal(0, Convert(Path.Combine(dir, "a"), "b.bmp"))
        Using jpg As New Bitmap(Path.Combine(dir, "a b.jpg"))
            Assert.Equal(ImageFormat.Jpeg.Guid, jpg.RawFormat.Guid)
            Assert.Equal(New Size(40, 30), jpg.Size)
            Dim c As Color = jpg.GetPixel(20, 15)
            ' JPEG is lossy, so the centre pixel of the 40 x 30 picture is checked as near red
            ' rather than as exactly red.
            Assert.True(c.R > 200 AndAlso c.G < 50 AndAlso c.B < 50)
        End Using
    End Sub

    <Fact>
    Public Sub Missing_Or_Other_Files_Write_Nothing()
        Dim dir As String = TempDir()
        File.WriteAllText(Path.Combine(dir, "note.txt"), "not a picture")
        ' The exit code stays 0 with no argument at all, with a file that is no picture, and with
        ' a file that does not exist.
        Assert.Equal(0, Convert())
        Assert.Equal(0, Convert(Path.Combine(dir, "note.txt")))
        Assert.Equal(0, Convert(Path.Combine(dir, "missing.bmp")))
        ' Only the text file remains, so no JPEG was written for either input.
        Assert.Equal({"note.txt"}, Directory.GetFiles(dir).Select(Function(f) Path.GetFileName(f)).ToArray())
    End Sub
End Class
