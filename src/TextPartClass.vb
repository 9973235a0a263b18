''' <summary>
''' A static label: text drawn once into a w x h part, white, vertically centred, and centred
''' horizontally when asked. Titles and headers (outlined True) get a black outline.
''' </summary>
Public Class TextPartClass
    Inherits SubPartClass

    Private Text As String
    Private OwnFont As Font
    Private Centered As Boolean
    Private Outlined As Boolean

    ''' <summary>
    ''' a6 (always -1) and a9 (always False) are the same in every call and change nothing.
    ''' </summary>
    Public Sub New(ByVal ttext As String, ByVal tfont As Font, ByVal w As Integer, ByVal h As Integer, ByVal tcentered As Boolean, ByVal a6 As Integer, ByVal tDescript As String, ByVal toutlined As Boolean, ByVal a9 As Boolean)
        MyBase.New(w, h)
        Text = ttext
        If Text Is Nothing Then Text = ""
        OwnFont = tfont
        If OwnFont Is Nothing Then OwnFont = New Font("Times New Roman", 13, FontStyle.Regular, GraphicsUnit.Pixel)
        Centered = tcentered
        Outlined = toutlined
        Descript = tDescript
        If Descript Is Nothing Then Descript = ""
    End Sub

    Public Overrides Function Paint() As Bitmap
        Clear()
        Using g As Graphics = Graphics.FromImage(OwnBitmap)
            g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
            g.TextContrast = 1
            Dim size As SizeF = g.MeasureString(Text, OwnFont)
            Dim x As Single = 0
            If Centered Then x = (OwnBitmap.Width - size.Width) / 2
            If x < 0 Then x = 0
            Dim y As Single = (OwnBitmap.Height - size.Height) / 2
            If Outlined Then
                DrawMod.DrawTextOutline(g, Text, OwnFont, x + 1, y)
            Else
                DrawMod.DrawText(g, Text, OwnFont, x, y)
            End If
        End Using
        Return OwnBitmap
    End Function

End Class
