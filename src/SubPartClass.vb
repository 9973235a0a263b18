''' <summary>
''' Base of every control a window holds (buttons, lists, texts, maps). A part draws itself into
''' OwnBitmap, which the window copies to the part's place; clicks and moves arrive in the part's
''' own coordinates. The Overridable members do nothing here.
''' </summary>
Public Class SubPartClass

    Public OwnBitmap As Bitmap
    ''' <summary>Hover text; the window shows it in the info strip while the mouse is over the part.</summary>
    Public Descript As String = ""
    ''' <summary>
    ''' True for parts that want mouse moves while a button is held (scroll-bar drags), through
    ''' MouseMove.
    ''' </summary>
    Public MouseOver As Boolean

    ''' <summary>Makes a transparent 32bppPArgb OwnBitmap of w x h at DPIx/DPIy.</summary>
    Public Sub New(ByVal w As Integer, ByVal h As Integer)
        OwnBitmap = DrawMod.NewBitmap(w, h)
    End Sub

    ''' <summary>Replaces OwnBitmap by a new transparent one of w x h.</summary>
    Public Sub Resize(ByVal w As Integer, ByVal h As Integer)
        If OwnBitmap IsNot Nothing Then OwnBitmap.Dispose()
        OwnBitmap = DrawMod.NewBitmap(w, h)
    End Sub

    ''' <summary>Makes every pixel of OwnBitmap transparent.</summary>
    Public Sub Clear()
        If OwnBitmap Is Nothing Then Exit Sub
        Using g As Graphics = Graphics.FromImage(OwnBitmap)
            g.Clear(Color.Transparent)
        End Using
    End Sub

    ''' <summary>Draws the part's normal look into OwnBitmap and returns it.</summary>
    Public Overridable Function Paint() As Bitmap
        Return OwnBitmap
    End Function

    ''' <summary>The look while the mouse is over the part; by default the normal look.</summary>
    Public Overridable Function PaintOverlay() As Bitmap
        Return Paint()
    End Function

    ''' <summary>A click at (x, y) with button b; returns the value picked, or -1 for none.</summary>
    Public Overridable Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Return -1
    End Function

    ''' <summary>A move while a button is held; True when the part changed and must be repainted.</summary>
    Public Overridable Function MouseMove(ByVal x As Integer, ByVal y As Integer) As Boolean
        Return False
    End Function

    ''' <summary>Gives a list part new contents and selection.</summary>
    Public Overridable Sub Refresh(ByVal tListObj As ListClass, ByVal tlistselect As Integer, Optional ByVal theader As String = "")
    End Sub

    ''' <summary>The hex under (x, y) on a map part; onmap is False on every other part.</summary>
    Public Overridable Function ClickMap(ByVal x As Integer, ByVal y As Integer) As Coordinate
        Dim c As New Coordinate
        c.x = -1
        c.y = -1
        c.onmap = False
        Return c
    End Function

    ''' <summary>Redraws one hex of a map part, the selection drawn with alpha 0..255.</summary>
    Public Overridable Sub PaintCoordinate(ByVal x As Integer, ByVal y As Integer, ByVal alpha As Integer)
    End Sub

    ''' <summary>Scroll steps of a map part: the picture moves left, right, up or down.</summary>
    Public Overridable Sub ShiftLeft()
    End Sub

    Public Overridable Sub ShiftRight()
    End Sub

    Public Overridable Sub ShiftUp()
    End Sub

    Public Overridable Sub ShiftDown()
    End Sub

End Class
