Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Text.RegularExpressions

Namespace SelteRen
Public Module SelteRen_DotNetFunctions

    ''' <summary>
    ''' Replaces the bitmap by a copy scaled to width × height pixels; the old one is disposed.
    ''' </summary>
    Public Sub ResizeBitmap(ByRef bmp As Bitmap, width As Integer, height As Integer)
        Dim Resized As New Bitmap(width, height)
        Using G As Graphics = Graphics.FromImage(Resized)
            G.InterpolationMode = InterpolationMode.HighQualityBicubic
            G.SmoothingMode = SmoothingMode.HighQuality
            G.PixelOffsetMode = PixelOffsetMode.HighQuality
            G.DrawImage(bmp, New Rectangle(0, 0, width, height))
        End Using
        bmp.Dispose()
        bmp = Resized
    End Sub

    ''' <summary>
    ''' A file:/// URL from a local path, each path segment escaped ("C:\My Docs\a#1.html" gives
    ''' "file:///C:/My%20Docs/a%231.html"). A "#anchor" after the file name of a file that does not
    ''' exist under the whole text is kept as the URL fragment ("Help/UserManual.html#part").
    ''' </summary>
    Public Function FileUrlFromPath(path As String) As String
        Dim Fragment As String = ""
        Dim Hash As Integer = path.LastIndexOf("#"c)
        If Hash >= 0 AndAlso path.IndexOfAny({"/"c, "\"c}, Hash) < 0 AndAlso Not IO.File.Exists(path) Then
            Fragment = "#" & Uri.EscapeDataString(path.Substring(Hash + 1))
            path = path.Substring(0, Hash)
        End If
        Dim Full As String = IO.Path.GetFullPath(path).Replace("\"c, "/"c)
        Dim Segments As String() = Full.Split("/"c)
        For i As Integer = 0 To Segments.Length - 1
            ' A drive ("C:") stays as it is; every other segment is escaped.
            If Not (i = 0 AndAlso Regex.IsMatch(Segments(i), "^[A-Za-z]:$")) Then Segments(i) = Uri.EscapeDataString(Segments(i))
        Next
        Dim Joined As String = String.Join("/", Segments)
        ' "/home/x" gives file:///home/x, "C:/x" gives file:///C:/x, "//server/share" gives file://server/share.
        Return If(Joined.StartsWith("//"), "file:", If(Joined.StartsWith("/"), "file://", "file:///")) & Joined & Fragment
    End Function

End Module
End Namespace
