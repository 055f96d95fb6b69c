' Runs a small search window: a URL template, a browser name and a theme come from the command
' line, the user types a query, and the template opens with the query put in. Startup happens in
' the Initialized handler. It parses the arguments into the MY_ fields, queues a screen capture
' and a favicon lookup on the thread pool, and applies the theme; both background jobs hand their
' images back through Dispatcher.Invoke. On first activation the window is centred and the
' template is checked for %MYSEARCH%. Pressing Enter builds the final URL, starts either
' PowerShell's start-process or the named browser, and shuts the application down.
Imports System.Threading
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports FaviconFetcher
Imports SkiaSharp
Imports System.Windows.Interop
Imports System.Runtime.InteropServices

Class MainWindow

    ''' <summary>
    ''' Holds the array from Environment.GetCommandLineArgs. It is declared without a type, so it is
    ''' an Object indexed late-bound, and index 0 is the program path rather than a user argument.
    ''' </summary>
    Public INPUT_ARGS = Nothing
    ''' <summary>
    ''' Set on the first Activated event so that centring and the URL check run once, not on every
    ''' refocus.
    ''' </summary>
    Public GUI_LOAD As Boolean = False
    ''' <summary>
    ''' URL template. executeURL replaces %MYSEARCH% with the escaped query, and LoadFavicon removes
    ''' the marker before the icon lookup.
    ''' </summary>
    Public MY_URL As String
    Public MY_BROWSER As String
    Public MY_THEME As String
    Public MY_SCREENSHOT As String

    Private Sub MainWindow_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseDown
        ' DragMove throws unless the left button is down, so the check is required; with it the
        ' window can be dragged from any point.
        If e.ChangedButton = MouseButton.Left Then DragMove()
    End Sub

    Private Sub MainWindow_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        Try

            '   There is no URL
            If Environment.GetCommandLineArgs().ElementAtOrDefault(1) = "FIRSTBOOT" Then
                ' Shutdown only requests the exit, so the Return below is needed to keep the rest
                ' of setup from running.
                Application.Current.Shutdown()
                Return
            End If

            '   UPDATE UI 
            WindowState = WindowState.Minimized

            '   GET INPUT ARGUMENTS
            INPUT_ARGS = Environment.GetCommandLineArgs
            '   TRY TO PARSE
            TryToGetArguments()

            ' Arguments are parsed first because LoadFavicon reads MY_URL. Both jobs run off the
            ' UI thread, and their Dispatcher.Invoke calls wait for the UI thread, which is busy
            ' in this handler. So the favicon hides the search icons only after setColorTheme has
            ' shown one.
            ThreadPool.QueueUserWorkItem(Sub() makeFrostyGlass())
            ThreadPool.QueueUserWorkItem(Sub() LoadFavicon())

            '   DO NOT DISPLAY ANYTHING IN THE SEARCH BOX
            searchInput.Text = ""
            domainName.Content = ""

            '   INITIAL SETTINGS
            SearchIconLight.Visibility = Visibility.Hidden
            SearchIconDark.Visibility = Visibility.Hidden

            '   SET CURSOR TO SEARCH
            searchInput.Focus()

            '   SET TOOL TIP
            FaviconImage.ToolTip = MY_URL
            SearchIconLight.ToolTip = MY_URL
            SearchIconDark.ToolTip = MY_URL

            '   SET DISPLAY ON UI
            domainName.Content = getDomainName(MY_URL)

            '   PASS PARSED COLOR TO THE UI
            setColorTheme()

        Catch ex As Exception
            MsgBox(ex.Message, vbCritical, "DYNAMIC SEARCH ISLAND | GARTEVO")
        End Try
    End Sub

    ''' <summary>
    ''' Reads positions 1 to 3 as URL, browser and theme. A missing position throws and the catch
    ''' stops there, so every field after it keeps its previous value; with only a URL given,
    ''' MY_BROWSER and MY_THEME stay Nothing.
    ''' </summary>
    Private Sub TryToGetArguments()
        '   SET URL 
        Try

            MY_URL = INPUT_ARGS(1)
            ' Example: "Fire Fox" becomes "firefox", and an empty second argument falls back to
            ' "default".
            MY_BROWSER = Replace(LCase(INPUT_ARGS(2)), " ", "")
            If MY_BROWSER = "" Then
                MY_BROWSER = "default"
            End If
            MY_THEME = INPUT_ARGS(3)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reports whether position pos exists in INPUT_ARGS by reading it: an out-of-range index or a
    ''' Nothing array throws, which gives False.
    ''' </summary>
    Private Function CheckInputArray(pos As Integer) As Boolean
        Try
            Console.WriteLine(INPUT_ARGS(pos))
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#Region "BACKGROUND FROSTED GLASS EFFECT LIKE WINDOWS 11"

    <DllImport("user32.dll")>
    Friend Shared Function SetWindowCompositionAttribute(hwnd As IntPtr,
                                                         ByRef data As WindowCompositionAttributeData) As Integer
    End Function

    Public Enum AccentState As Integer
        ACCENT_DISABLED = 0
        ACCENT_ENABLE_GRADIENT = 1
        ACCENT_ENABLE_TRANSPARENTGRADIENT = 2
        ACCENT_ENABLE_BLURBEHIND = 3
        ACCENT_INVALID_STATE = 4
    End Enum

#Region "AERO"

    Public Enum DWMNCRENDERINGPOLICY As Integer
        DWMNCRP_USEWINDOWSTYLE
        DWMNCRP_DISABLED
        DWMNCRP_ENABLED
        DWMNCRP_LAST
    End Enum

#End Region
    ''' <summary>
    ''' Members take implicit values from 0 in declaration order, so WCA_ACCENT_POLICY is 19;
    ''' inserting or reordering a member changes the number passed to the native call.
    ''' </summary>
    Public Enum WindowCompositionAttribute As Integer
        WCA_UNDEFINED
        WCA_NCRENDERING_ENABLED
        WCA_NCRENDERING_POLICY
        WCA_TRANSITIONS_FORCEDISABLED
        WCA_ALLOW_NCPAINT
        WCA_CAPTION_BUTTON_BOUNDS
        WCA_NONCLIENT_RTL_LAYOUT
        WCA_FORCE_ICONIC_REPRESENTATION
        WCA_EXTENDED_FRAME_BOUNDS
        WCA_HAS_ICONIC_BITMAP
        WCA_THEME_ATTRIBUTES
        WCA_NCRENDERING_EXILED
        WCA_NCADORNMENTINFO
        WCA_EXCLUDED_FROM_LIVEPREVIEW
        WCA_VIDEO_OVERLAY_ACTIVE
        WCA_FORCE_ACTIVEWINDOW_APPEARANCE
        WCA_DISALLOW_PEEK
        WCA_CLOAK
        WCA_CLOAKED
        WCA_ACCENT_POLICY
        WCA_FREEZE_REPRESENTATION
        WCA_EVER_UNCLOAKED
        WCA_VISUAL_OWNER
        WCA_LAST
    End Enum

    ''' <summary>
    ''' VB structures are laid out sequentially by default, so this field order is the order the
    ''' native side reads: four 32-bit values, 16 bytes in all.
    ''' </summary>
    Public Structure AccentPolicy

        Public AccentState As AccentState

        Public AccentFlags As Integer

        Public GradientColor As Integer

        Public AnimationId As Integer

    End Structure

    ''' <summary>
    ''' Passed by reference to SetWindowCompositionAttribute. Data points to unmanaged memory
    ''' holding the attribute value, such as an AccentPolicy, and SizeOfData gives that value's size
    ''' in bytes.
    ''' </summary>
    Public Structure WindowCompositionAttributeData

        Public Attribute As WindowCompositionAttribute

        Public Data As IntPtr

        Public SizeOfData As Integer

    End Structure

    '  screenshot

    Private Sub makeFrostyGlass()
        ' Runs on a thread-pool thread. It captures the primary screen at its pixel size into a
        ' GDI+ bitmap, then hands that to the UI thread as a WPF image for screenshotImage.
        Dim screenshot As System.Drawing.Bitmap
        Dim bounds As System.Drawing.Rectangle
        bounds = System.Windows.Forms.Screen.PrimaryScreen.Bounds
        screenshot = New System.Drawing.Bitmap(bounds.Width, bounds.Height)

        ' Take screenshot.'

        Using gfx As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(screenshot)
            ' Source and destination both start at 0,0, and the copied size is the primary
            ' screen's bounds.
            gfx.CopyFromScreen(New System.Drawing.Point, New System.Drawing.Point, bounds.Size)
        End Using

        ' The BitmapImage must be built on the UI thread that owns screenshotImage. Invoke is
        ' synchronous, so the GDI+ bitmap is still alive while Save reads it.
        Dispatcher.Invoke(New Action(Sub()
                                         Dim bitmapI As New BitmapImage


                                         ' Set display.'



                                         Using screenshotStream As New MemoryStream
                                             ' Re-encoding to PNG in memory turns the GDI+ bitmap
                                             ' into something BitmapImage can decode; the seek
                                             ' rewinds the stream, which Save left at its end.
                                             screenshot.Save(screenshotStream, ImageFormat.Png)
                                             screenshotStream.Seek(0, SeekOrigin.Begin)
                                             bitmapI.BeginInit()
                                             bitmapI.StreamSource = screenshotStream
                                             ' OnLoad decodes the image immediately. Without it,
                                             ' the image would read from screenshotStream after End
                                             ' Using has disposed it.
                                             bitmapI.CacheOption = BitmapCacheOption.OnLoad
                                             bitmapI.EndInit()

                                         End Using

                                         screenshotImage.Source = bitmapI

                                     End Sub))
        ' Disposed only after Invoke returns, because the UI-thread delegate reads this bitmap
        ' during Save.
        screenshot.Dispose()

    End Sub


#End Region

    Public Shared Function getDomainName(url As String) As String
        Try

            ' pull out the domain name from the
            ' url by stripping off the www.'
            ' and removing trailing arguments'
            ' note that www.mysite.com/index.asp
            ' and www.mysite.com/ present the'
            ' same content'

            ' strip off the http[s]:// if'
            ' present and any trailing argument'

            If url.StartsWith("http://") Then
                url = url.Substring(7)
            ElseIf url.StartsWith("https://") Then
                url = url.Substring(8)
            End If

            ' strip off the trailing slash, if any'

            Dim pos As Integer = url.IndexOf("/")
            ' The test is pos > 0 rather than >= 0, so a string that starts with a slash is kept
            ' whole.
            If pos > 0 Then
                url = url.Substring(0, pos)
            End If

            ' ignore a leading www** only if it has a following part'
            ' [ie. the m in www.m.mysite.com] '
            Dim regex As New Regex("^(www\d*\.)?", RegexOptions.IgnoreCase)
            url = regex.Replace(url, "")
            Return url
        Catch ex As Exception
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Only the exact lowercase values "light" and "dark" apply a palette. Any other value,
    ''' including Nothing, leaves the XAML defaults and both search icons hidden.
    ''' </summary>
    Private Sub setColorTheme()
        SearchIconLight.Visibility = Visibility.Hidden
        SearchIconDark.Visibility = Visibility.Hidden

        If MY_THEME = "light" Then
            Dim bgCOLOR As String = "#FFFFFF"
            Dim frameCOLOR As String = "#F2F5FA"
            Dim fgTextColor As String = "#494B56"
            '   palette.primary.foreground
            searchInput.Foreground = New BrushConverter().ConvertFromString(fgTextColor)


            '   palette.primary.main
            domainName.Foreground = New BrushConverter().ConvertFromString(fgTextColor)


            '   border
            searchBackground.Background = New BrushConverter().ConvertFromString(bgCOLOR)


            '   MAIN APP
            glassFrame.Background = New BrushConverter().ConvertFromString(frameCOLOR)

            glassFrame.Opacity = 0.5
            searchBackground.Opacity = 1

            '   COPYRIGHT TEXT
            copyright.Opacity = 0.5
            copyright.Foreground = New BrushConverter().ConvertFromString(bgCOLOR)

            SearchIconLight.Visibility = Visibility.Visible
        End If

        If MY_THEME = "dark" Then
            Dim bgCOLOR As String = "#0F1823"
            Dim frameCOLOR As String = "#0F1823"
            Dim fgTextColor As String = "#E4E4E7"
            '   palette.primary.foreground
            searchInput.Foreground = New BrushConverter().ConvertFromString(fgTextColor)


            '   palette.primary.main
            domainName.Foreground = New BrushConverter().ConvertFromString(fgTextColor)


            '   border
            searchBackground.Background = New BrushConverter().ConvertFromString(bgCOLOR)


            '   MAIN APP
            glassFrame.Background = New BrushConverter().ConvertFromString(frameCOLOR)

            glassFrame.Opacity = 0.5
            ' The dark search background is slightly translucent at 0.9, while the light theme
            ' keeps it fully opaque.
            searchBackground.Opacity = 0.9

            '   COPYRIGHT TEXT
            copyright.Opacity = 0.5
            copyright.Foreground = New BrushConverter().ConvertFromString(bgCOLOR)

            SearchIconDark.Visibility = Visibility.Visible

        End If
    End Sub


    Private Sub MainWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        Try
            If GUI_LOAD Then Return


            GUI_LOAD = True

            ' JUST BEFORE THE GUI IS DISPLAYED

            Dim windowHandle As IntPtr = New WindowInteropHelper(Me).Handle

            ' Example: on a 1920×1080 primary screen, X = (1920 - 1000) \ 2 = 460 and Y = (1080 -
            ' 240) \ 2 = 420; \ is integer division, so odd differences round down. The 1000×240
            ' size only feeds this arithmetic. SWP_NOSIZE keeps the window's real size, so the
            ' centring is exact only if that size matches.
            Dim screenWidth As Integer = GetSystemMetrics(SM_CXSCREEN)
            Dim screenHeight As Integer = GetSystemMetrics(SM_CYSCREEN)
            Dim windowWidth As Integer = 1000
            Dim windowHeight As Integer = 240
            Dim movePositionX As Integer = ((screenWidth - windowWidth) \ 2)
            Dim movePositionY As Integer = ((screenHeight - windowHeight) \ 2)
            ' 21 = SWP_NOSIZE (1) Or SWP_NOZORDER (4) Or SWP_NOACTIVATE (16): the window is only moved.
            Dim positionFlags As UInteger = 21
            SetWindowPos(windowHandle, IntPtr.Zero, movePositionX, movePositionY, 0, 0, positionFlags)
            ' Runs after the window has been placed; checkURL may request shutdown, but this
            ' handler still returns normally.
            checkURL()
        Catch ex As Exception
            MsgBox(ex.Message, vbCritical, "DYNAMIC SEARCH ISLAND | GARTEVO")

        End Try
    End Sub


    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Restores the window from the minimised state set in the Initialized handler.
        WindowState = WindowState.Normal
    End Sub

    Private Sub checkURL()
        ' InStr is 1-based and returns 0 when %MYSEARCH% does not occur in MY_URL.
        If InStr(MY_URL, "%MYSEARCH%") = 0 Then
            MsgBox("Missing Variable %MYSEARCH% inside your URL" & vbCrLf & vbCrLf & MY_URL, vbCritical, "DYNAMIC SEARCH ISLAND | GARTEVO")
            Application.Current.Shutdown()
        End If

        If MY_URL = "" Then
            MsgBox("Empty URL" & vbCrLf & vbCrLf & MY_URL, vbCritical, "DYNAMIC SEARCH ISLAND | GARTEVO")
            Application.Current.Shutdown()
        End If

    End Sub

    Private Sub WINDOW_API_BLUR()

    End Sub

    Private Sub searchInput_KeyUp(sender As Object, e As KeyEventArgs) Handles searchInput.KeyUp
        ' KeyUp fires when the key is released. Escape exits without opening anything.
        If e.Key = Key.Escape Then Application.Current.Shutdown()
        If e.Key = Key.Enter Then executeURL()
    End Sub


    Public Sub executeURL()
        Try
            '   BUILD URL
            Dim gotourl = Replace(MY_URL, "%MYSEARCH%", Uri.EscapeDataString(searchInput.Text))

            '   EXECUTE URL
            If MY_BROWSER = "default" Then
                ' The URL sits inside a PowerShell single-quoted string, where a literal quote is
                ' written twice: "it's" becomes "it''s". The final 0 asks for a hidden window.
                EXECUTE_DEFAULT("powershell.exe", "start-process  '" & Replace(gotourl, "'", "''") & "'", 0)
            Else
                ' Chr(34) wraps the URL in double quotes so the browser receives it as one
                ' argument.
                EXECUTE_CUSTOM(MY_BROWSER, Chr(34) & gotourl & Chr(34))
            End If
            Application.Current.Shutdown()
        Catch ex As Exception
            MsgBox(ex.Message, vbCritical, "DYNAMIC SEARCH ISLAND | GARTEVO")
            Application.Current.Shutdown()
        End Try
    End Sub

    ''' <summary>
    ''' A launch failure is reported and ends the application here, so executeURL's own catch never
    ''' sees it.
    ''' </summary>
    Public Sub EXECUTE_CUSTOM(EXECUTE As String, PARAMETER As String)
        Try
            ' Through the shell, a browser not on the PATH is found by its registered name, e.g. firefox.
            Process.Start(New ProcessStartInfo(EXECUTE, PARAMETER) With {.UseShellExecute = True})
        Catch ex As Exception
            MsgBox(ex.Message, vbCritical, "DYNAMIC SEARCH ISLAND | GARTEVO")
            Application.Current.Shutdown()
        End Try
    End Sub

    ''' <summary>
    ''' WINDOW_MODE values outside 0 to 3 leave the ProcessStartInfo default window style.
    ''' </summary>
    Public Sub EXECUTE_DEFAULT(EXECUTE As String, PARAMETER As String, WINDOW_MODE As Integer)
        '   0 = HIDE
        '   1 = MINIMIZE
        '   2 = NORMAL
        '   3 = MAXIMIZED

        '   WINDOW DISPLAY MODE ON START
        Try
            Dim p As New Process
            Dim ps As New ProcessStartInfo(EXECUTE)
            ' ps and p.StartInfo are the same object, so setting Arguments after this assignment
            ' still reaches the started process.
            p.StartInfo = ps

            ps.Arguments = PARAMETER

            If WINDOW_MODE = 0 Then
                p.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            End If

            If WINDOW_MODE = 1 Then
                p.StartInfo.WindowStyle = ProcessWindowStyle.Minimized
            End If

            If WINDOW_MODE = 2 Then
                p.StartInfo.WindowStyle = ProcessWindowStyle.Normal
            End If

            If WINDOW_MODE = 3 Then
                p.StartInfo.WindowStyle = ProcessWindowStyle.Maximized
            End If


            ' The executable is started directly rather than through the shell, and CreateNoWindow
            ' keeps powershell.exe from opening a console window.
            p.StartInfo.UseShellExecute = False
            p.StartInfo.CreateNoWindow = True
            p.Start()
        Catch ex As Exception
            ' Errors are only reported here; unlike EXECUTE_CUSTOM, this method does not shut down
            ' and leaves that to the caller.
            MsgBox(ex.Message, vbCritical, "DYNAMIC SEARCH ISLAND | GARTEVO")
        End Try
    End Sub

    Const GWL_STYLE As Integer = -16
    Const WS_BORDER As Integer = &H800000
    Const WS_THICKFRAME As Integer = &H40000
    Const WS_MINIMIZE As Integer = &H20000000
    Const WS_MAXIMIZE As Integer = &H1000000
    ''' <summary>
    ''' Indexes for GetSystemMetrics that return the primary screen's width and height in pixels.
    ''' </summary>
    Const SM_CXSCREEN As Integer = 0
    Const SM_CYSCREEN As Integer = 1

    Private Declare Function GetWindowLong Lib "user32.dll" Alias "GetWindowLongA" (ByVal hWnd As IntPtr, ByVal nIndex As Integer) As IntPtr

    Private Declare Function SetWindowLong Lib "user32.dll" Alias "SetWindowLongA" (ByVal hWnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As IntPtr) As Integer

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function SetWindowPos(ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr,
        ByVal X As Integer, Y As Integer, cx As Integer, cy As Integer,
        uFlags As UInteger) As Boolean

    End Function

    <DllImport("user32.dll", SetLastError:=False)>
    Private Shared Function GetSystemMetrics(ByVal nIndex As Integer) As Integer

    End Function

    Private Structure RECT
        Dim Left As Integer
        Dim Top As Integer
        Dim Right As Integer
        Dim Bottom As Integer
    End Structure

    'Define the structure for Structures Varibale'
    Public Structure MARGINS
        Public LeftWidth As Integer
        Public RightWidth As Integer
        Public TopHeight As Integer
        Public BottomHeight As Integer
    End Structure


    Public Function LoadFavicon() As Object
        Try

            Dim url As String = ExtractDomainWithProtocol(Replace(MY_URL, "%MYSEARCH%", ""))
            Dim uri As New Uri(url)

            ' Define desired size constraints
            Dim minSize = 16
            Dim maxSize = 256
            Dim idealSize = 128

            ' Fetch the icon
            Dim iconImage = New Fetcher().Fetch(uri, New FetchOptions() With {
            .MinimumSize = New IconSize(minSize, minSize),
            .MaximumSize = New IconSize(maxSize, maxSize),
            .PerfectSize = New IconSize(idealSize, idealSize)
        })

            ' When Fetcher finds nothing within the size limits, Scanner lists candidate icons.
            ' Only the first result is used, and WPF loads it from scan.Location; with no results
            ' the image is left unchanged.
            If iconImage Is Nothing Then
                ' Fetch from source
                Dim scanner As New Scanner()
                ' Scan and pick best icon
                For Each scan As ScanResult In scanner.Scan(uri)
                    Dispatcher.Invoke(New Action(Sub()
                                                     Dim bitmap As New BitmapImage
                                                     bitmap.BeginInit()
                                                     bitmap.CacheOption = BitmapCacheOption.OnLoad
                                                     bitmap.UriSource = scan.Location
                                                     bitmap.EndInit()
                                                     FaviconImage.Source = bitmap
                                                     SearchIconLight.Visibility = Visibility.Hidden
                                                     SearchIconDark.Visibility = Visibility.Hidden
                                                 End Sub))

                    Return Nothing
                Next
                Return Nothing
            End If

            ' The BitmapImage is built on the UI thread that owns FaviconImage. iconImage is
            ' disposed only after this synchronous Invoke has finished with it.
            Dispatcher.Invoke(New Action(Sub()
                                             ' Convert IconImage to ImageSource
                                             FaviconImage.Source = ConvertIconImageToImageSource(iconImage)
                                             SearchIconLight.Visibility = Visibility.Hidden
                                             SearchIconDark.Visibility = Visibility.Hidden
                                         End Sub))

            ' Dispose of IconImage
            iconImage.Dispose()

        Catch ex As Exception
        End Try

        Return Nothing
    End Function

    Public Function ExtractDomainWithProtocol(ByVal url As String) As String
        Dim regex As Regex = New Regex("^(https?://[^/]+)")
        Dim match As Match = regex.Match(url)
        If match.Success Then
            Return match.Groups(1).Value
        Else
            Return url
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing for a Nothing icon; otherwise the icon is converted through an SKBitmap and
    ''' PNG bytes.
    ''' </summary>
    Public Shared Function ConvertIconImageToImageSource(iconImage As IconImage) As ImageSource
        If iconImage Is Nothing Then
            Return Nothing
        End If
        Return ConvertSKBitmapToBitmapSource(iconImage.ToSKBitmap())
    End Function

    ''' <summary>
    ''' The Using takes ownership of skBitmap and disposes it, so callers must not use it
    ''' afterwards. OnLoad decodes the PNG during EndInit, so the returned BitmapImage stays valid
    ''' after the memory stream is disposed on return.
    ''' </summary>
    Private Shared Function ConvertSKBitmapToBitmapSource(skBitmap As SKBitmap) As BitmapSource
        Using bitmap = skBitmap
            Using data = bitmap.Encode(SKEncodedImageFormat.Png, 100)
                Using stream = New MemoryStream()
                    data.SaveTo(stream)
                    stream.Seek(0, SeekOrigin.Begin)

                    Dim source = New BitmapImage()
                    source.BeginInit()
                    source.CacheOption = BitmapCacheOption.OnLoad
                    source.StreamSource = stream
                    source.EndInit()
                    Return source
                End Using
            End Using
        End Using
    End Function
End Class
