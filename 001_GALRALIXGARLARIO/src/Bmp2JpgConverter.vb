' Joins the command-line arguments into one path and, if it names an existing file ending in
' lowercase ".bmp", saves a JPEG copy beside it.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

Module Bmp2JpgConverter

    <STAThread()> _
    Public Sub Main()
        Dim fileName As String
        Dim i As Integer
        ' Element 0 is the program's own path, so an upper bound below 1 means no argument was
        ' given.
        If Environment.GetCommandLineArgs.GetUpperBound(0) < 1 Then
            Return
        Else
            fileName = Environment.GetCommandLineArgs(1)
        End If
        ' Rejoins an unquoted path split at spaces, e.g. "my" and "pic.bmp" become "my pic.bmp".
        For i = 2 To Environment.GetCommandLineArgs.GetUpperBound(0)
            fileName = fileName & " " & Environment.GetCommandLineArgs(i)
        Next
        If fileName = "" Then
            Return
        End If
        ' This comparison is case-sensitive, so "photo.BMP" is rejected.
        If fileName.EndsWith(".bmp") = False Then
            Return
        End If
        If File.Exists(fileName) = False Then
            Return
        End If
        Dim map As New Bitmap(fileName)
        Dim newname As String
        If fileName.EndsWith(".bmp") Then
            ' Drops the four-character ".bmp", so "a.bmp" becomes "a.jpg".
            newname = fileName.Remove(fileName.Length - 4, 4) & ".jpg"
        End If
        map.Save(newname, ImageFormat.Jpeg)
    End Sub

End Module
