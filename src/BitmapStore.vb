''' <summary>
''' Numbered store of every sprite. Numbers start at 1, so 0 can mean "not loaded"; an unknown or
''' freed number gives a 1x1 transparent bitmap. Files marked permanent on AddFile (the system
''' sprites GameClass loads) survive DeleteAllBitmaps, which every Data.LoadGraphics runs; data
''' sprites are not permanent.
''' </summary>
Public Module BitmapStore

    ''' <summary>
    ''' Index = sprite number; index 0 is never used. BitmapCounter is the highest number handed
    ''' out that is still in the list.
    ''' </summary>
    Private Bitmaps() As Bitmap = New Bitmap() {Nothing}
    Private Kept() As Boolean = New Boolean() {False}
    Private BitmapCounter As Integer = 0
    Private Blank As Bitmap

    Private Function BlankBitmap() As Bitmap
        If Blank Is Nothing Then Blank = DrawMod.NewBitmap(1, 1)
        Return Blank
    End Function

    Private Function ValidNr(ByVal nr As Integer) As Boolean
        Return nr >= 1 And nr <= BitmapCounter
    End Function

    ''' <summary>
    ''' A relative name resolves under AppPath &amp; "graphics/". Both slash kinds are accepted,
    ''' and when the exact path is missing each part of it is looked up ignoring case, so names
    ''' written for Windows still load on a case-sensitive file system.
    ''' </summary>
    Private Function ResolvePath(ByVal file As String) As String
        If file Is Nothing OrElse file.Trim().Length = 0 Then Return ""
        Dim sep As Char = System.IO.Path.DirectorySeparatorChar
        Dim name As String = file.Replace("\"c, sep).Replace("/"c, sep)
        If Not System.IO.Path.IsPathRooted(name) Then name = TGame.AppPath & "graphics" & sep & name
        If System.IO.File.Exists(name) Then Return name
        Return FindIgnoringCase(name)
    End Function

    Private Function FindIgnoringCase(ByVal fullName As String) As String
        Try
            Dim sep As Char = System.IO.Path.DirectorySeparatorChar
            Dim root As String = System.IO.Path.GetPathRoot(fullName)
            Dim parts() As String = fullName.Substring(root.Length).Split(New Char() {sep}, StringSplitOptions.RemoveEmptyEntries)
            Dim current As String = root
            Dim i As Integer
            For i = 0 To parts.Length - 1
                Dim direct As String = System.IO.Path.Combine(current, parts(i))
                If (i < parts.Length - 1 And System.IO.Directory.Exists(direct)) Or (i = parts.Length - 1 And System.IO.File.Exists(direct)) Then
                    current = direct
                Else
                    Dim found As String = ""
                    Dim entries() As String
                    If i < parts.Length - 1 Then
                        entries = System.IO.Directory.GetDirectories(current)
                    Else
                        entries = System.IO.Directory.GetFiles(current)
                    End If
                    For Each e As String In entries
                        If String.Compare(System.IO.Path.GetFileName(e), parts(i), StringComparison.OrdinalIgnoreCase) = 0 Then
                            found = e
                            Exit For
                        End If
                    Next
                    If found = "" Then Return ""
                    current = found
                End If
            Next
            Return current
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Reads an image file into a 32bppPArgb bitmap at DPIx/DPIy, with magenta (255, 0, 255)
    ''' made transparent. A missing or unreadable file gives a 1x1 transparent bitmap.
    ''' </summary>
    Private Function LoadImageFile(ByVal file As String) As Bitmap
        Dim path As String = ResolvePath(file)
        If path = "" Then Return DrawMod.NewBitmap(1, 1)
        Try
            Dim bytes() As Byte = System.IO.File.ReadAllBytes(path)
            Using ms As New System.IO.MemoryStream(bytes)
                Using img As Image = Image.FromStream(ms)
                    Dim w As Integer = img.Width
                    Dim h As Integer = img.Height
                    Using argb As New Bitmap(w, h, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
                        Using g As Graphics = Graphics.FromImage(argb)
                            g.CompositingMode = System.Drawing.Drawing2D.CompositingMode.SourceCopy
                            g.DrawImage(img, New Rectangle(0, 0, w, h), 0, 0, w, h, GraphicsUnit.Pixel)
                        End Using
                        KeyOutMagenta(argb)
                        Dim result As Bitmap = DrawMod.NewBitmap(w, h)
                        Using g As Graphics = Graphics.FromImage(result)
                            g.CompositingMode = System.Drawing.Drawing2D.CompositingMode.SourceCopy
                            g.DrawImage(argb, New Rectangle(0, 0, w, h), 0, 0, w, h, GraphicsUnit.Pixel)
                        End Using
                        Return result
                    End Using
                End Using
            End Using
        Catch
            Return DrawMod.NewBitmap(1, 1)
        End Try
    End Function

    ''' <summary>Sets alpha 0 on every pure magenta pixel of a 32bppArgb bitmap (bytes B, G, R, A).</summary>
    Private Sub KeyOutMagenta(ByVal bmp As Bitmap)
        Dim rect As New Rectangle(0, 0, bmp.Width, bmp.Height)
        Dim data As System.Drawing.Imaging.BitmapData = bmp.LockBits(rect, System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
        Try
            Dim stride As Integer = Math.Abs(data.Stride)
            Dim buf(stride * bmp.Height - 1) As Byte
            System.Runtime.InteropServices.Marshal.Copy(data.Scan0, buf, 0, buf.Length)
            Dim y As Integer
            Dim x As Integer
            Dim p As Integer
            For y = 0 To bmp.Height - 1
                p = y * stride
                For x = 0 To bmp.Width - 1
                    If buf(p) = 255 And buf(p + 1) = 0 And buf(p + 2) = 255 Then
                        buf(p) = 0
                        buf(p + 2) = 0
                        buf(p + 3) = 0
                    End If
                    p += 4
                Next
            Next
            System.Runtime.InteropServices.Marshal.Copy(buf, 0, data.Scan0, buf.Length)
        Finally
            bmp.UnlockBits(data)
        End Try
    End Sub

    ''' <summary>
    ''' Loads file and returns its new number. permanent marks a system sprite that
    ''' DeleteAllBitmaps keeps.
    ''' </summary>
    Public Function AddFile(ByVal file As String, ByVal permanent As Boolean) As Integer
        Dim bmp As Bitmap = LoadImageFile(file)
        BitmapCounter += 1
        ReDim Preserve Bitmaps(BitmapCounter)
        ReDim Preserve Kept(BitmapCounter)
        Bitmaps(BitmapCounter) = bmp
        Kept(BitmapCounter) = permanent
        Return BitmapCounter
    End Function

    Public Function GetBitmap(ByVal nr As Integer) As Bitmap
        If ValidNr(nr) AndAlso Bitmaps(nr) IsNot Nothing Then Return Bitmaps(nr)
        Return BlankBitmap()
    End Function

    Public Function GetWidth(ByVal nr As Integer) As Integer
        Return GetBitmap(nr).Width
    End Function

    Public Function Getheight(ByVal nr As Integer) As Integer
        Return GetBitmap(nr).Height
    End Function

    ''' <summary>
    ''' Replaces the image of number nr with file and returns the number to keep: nr itself, or a
    ''' new number when nr was never handed out or belongs to a permanent system sprite (a stale
    ''' data number must not overwrite one).
    ''' </summary>
    Public Function ReloadFile(ByVal nr As Integer, ByVal file As String) As Integer
        If Not ValidNr(nr) OrElse Kept(nr) Then Return AddFile(file, False)
        Dim bmp As Bitmap = LoadImageFile(file)
        If Bitmaps(nr) IsNot Nothing Then Bitmaps(nr).Dispose()
        Bitmaps(nr) = bmp
        Return nr
    End Function

    ''' <summary>
    ''' Frees a data sprite. The number is not handed out again before the next DeleteAllBitmaps;
    ''' permanent sprites and unknown numbers are left alone.
    ''' </summary>
    Public Sub RemoveBitmapNr(ByVal nr As Integer)
        If Not ValidNr(nr) Then Exit Sub
        If Kept(nr) Then Exit Sub
        If Bitmaps(nr) IsNot Nothing Then
            Bitmaps(nr).Dispose()
            Bitmaps(nr) = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Frees every non-permanent sprite. Numbering then continues after the last permanent one,
    ''' so system sprite numbers stay valid.
    ''' </summary>
    Public Sub DeleteAllBitmaps()
        Dim i As Integer
        For i = 1 To BitmapCounter
            If Not Kept(i) AndAlso Bitmaps(i) IsNot Nothing Then
                Bitmaps(i).Dispose()
                Bitmaps(i) = Nothing
            End If
        Next
        Do While BitmapCounter > 0 AndAlso Bitmaps(BitmapCounter) Is Nothing
            BitmapCounter -= 1
        Loop
        ReDim Preserve Bitmaps(BitmapCounter)
        ReDim Preserve Kept(BitmapCounter)
    End Sub

End Module
