'   STAND-IN FOR THE FAVICONFETCHER PACKAGE, WHICH IS NOT SERVED HERE.
'   ONLY THE MEMBERS THAT src/MainWindow.xaml.vb CALLS: IT SCANS A PAGE FOR ITS ICON LINKS,
'   DOWNLOADS THEM AND DECODES THEM WITH SKIASHARP.
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports SkiaSharp

Public Class IconSize
    Public ReadOnly Width As Integer
    Public ReadOnly Height As Integer

    Public Sub New(width As Integer, height As Integer)
        Me.Width = width
        Me.Height = height
    End Sub
End Class

Public Class FetchOptions
    Public Property MinimumSize As IconSize
    Public Property MaximumSize As IconSize
    Public Property PerfectSize As IconSize
End Class

Public Class ScanResult
    '   ABSOLUTE ADDRESS OF A CANDIDATE ICON
    Public Property Location As Uri
End Class

Public Class IconImage
    Implements IDisposable

    Private ReadOnly bitmap As SKBitmap

    Friend Sub New(bitmap As SKBitmap)
        Me.bitmap = bitmap
    End Sub

    '   THE CALLER OWNS THE COPY
    Public Function ToSKBitmap() As SKBitmap
        Return bitmap.Copy()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        bitmap.Dispose()
    End Sub
End Class

Public Class Scanner
    Friend Shared ReadOnly Http As New HttpClient

    '   EVERY <link> WHOSE rel HOLDS THE WORD icon, IN PAGE ORDER, THEN /favicon.ico
    Public Function Scan(uri As Uri) As List(Of ScanResult)
        Dim results As New List(Of ScanResult)
        Try
            Dim page As String = Http.GetStringAsync(uri).GetAwaiter().GetResult()
            For Each link As Match In Regex.Matches(page, "<link\b[^>]*>", RegexOptions.IgnoreCase)
                Dim rel As String = GetAttribute(link.Value, "rel")
                Dim href As String = GetAttribute(link.Value, "href")
                If rel Is Nothing OrElse href Is Nothing OrElse Not Regex.IsMatch(rel, "\bicon\b", RegexOptions.IgnoreCase) Then Continue For
                results.Add(New ScanResult With {.Location = New Uri(uri, WebUtility.HtmlDecode(href))})
            Next
        Catch ex As Exception
            '   A PAGE THAT CAN'T BE READ STILL GIVES /favicon.ico
        End Try
        results.Add(New ScanResult With {.Location = New Uri(uri, "/favicon.ico")})
        Return results
    End Function

    Private Shared Function GetAttribute(tag As String, name As String) As String
        Dim found As Match = Regex.Match(tag, "\s" & name & "\s*=\s*(?:""([^""]*)""|'([^']*)'|([^\s>]+))", RegexOptions.IgnoreCase)
        If Not found.Success Then Return Nothing
        Return found.Groups(1).Value & found.Groups(2).Value & found.Groups(3).Value
    End Function
End Class

Public Class Fetcher
    '   THE DECODED CANDIDATE WITHIN MinimumSize..MaximumSize THAT IS CLOSEST TO PerfectSize
    Public Function Fetch(uri As Uri, options As FetchOptions) As IconImage
        Dim best As SKBitmap = Nothing
        Dim bestDistance As Integer = Integer.MaxValue
        For Each scan As ScanResult In New Scanner().Scan(uri)
            Dim bitmap As SKBitmap
            Try
                bitmap = SKBitmap.Decode(Scanner.Http.GetByteArrayAsync(scan.Location).GetAwaiter().GetResult())
            Catch ex As Exception
                Continue For
            End Try
            If bitmap Is Nothing Then Continue For
            Dim distance As Integer = Math.Abs(bitmap.Width - options.PerfectSize.Width) + Math.Abs(bitmap.Height - options.PerfectSize.Height)
            If bitmap.Width < options.MinimumSize.Width OrElse bitmap.Height < options.MinimumSize.Height OrElse
               bitmap.Width > options.MaximumSize.Width OrElse bitmap.Height > options.MaximumSize.Height OrElse
               distance >= bestDistance Then
                bitmap.Dispose()
                Continue For
            End If
            best?.Dispose()
            best = bitmap
            bestDistance = distance
        Next
        If best Is Nothing Then Return Nothing
        Return New IconImage(best)
    End Function
End Class
