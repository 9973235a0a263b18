''' <summary>
''' Bottom panel listing the relation of the regime to move with every other regime, where it can
''' declare war on the one picked.
''' </summary>
Public Class DipWindowClass
    Inherits WindowClass

    Dim ListId As Integer
    Dim ListObj As ListClass
    Dim WarId As Integer
    Dim BackId As Integer
    ''' <summary>
    ''' The picked regime's index, or -1 when none. It outlives every rebuild, so dostuff can select
    ''' it again in the new list.
    ''' </summary>
    Dim RegSelected As Integer = -1
    ''' <summary>
    ''' Shown under the Declare War button until the next click in the list clears it.
    ''' </summary>
    Dim Message As String = ""

    Public Sub New(ByRef tGame As GameClass, ByRef tBackground As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, 1024, 200, 99, -1, False, 0, False, "", True, tBackground, bx, by)
        dostuff()
    End Sub

    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub

    ''' <summary>
    ''' The window is cleared and every sub-part is made again, so ListId, WarId and BackId get new
    ''' values on each call; HandleMouseClick always compares against the latest ones.
    ''' </summary>
    Sub dostuff()
        Dim i As Integer
        Dim sel As Integer = -1
        Dim rel As String
        NewBackGroundAndClearAll(1024, 200, -1)
        AddSubPart(New TextPartClass("Diplomacy", New Font("Arial Black", 19, FontStyle.Regular, GraphicsUnit.Pixel), 300, 27, False, -1, "", True, False), 10, 5, 300, 27, 0)
        AddText("At peace with " & Trim(Str(game.HandyFunctionsObj.NumberOfPeaces(game.Data.Turn))) & " regime(s).", 10, 40, 300)
        BackId = AddSubPart(New TextButtonPartClass("Back", 100, "", OwnBitmap, 910, 10, False, False), 910, 10, 100, 35, 1)

        ListObj = New ListClass
        For i = 0 To game.Data.RegimeCounter
            If i <> game.Data.Turn Then
                rel = "Peace"
                ' Only a RegimeRel value of 0 reads as war; every other value is listed as peace.
                If game.Data.RegimeObj(game.Data.Turn).RegimeRel(i) = 0 Then rel = "War"
                ListObj.add(game.Data.RegimeObj(i).Name, i, rel)
                ' The moving regime is skipped, so list positions do not match regime indexes;
                ' each row carries its regime index as its item value, and sel is taken from
                ' ListCount just after the picked regime's row is added.
                If i = RegSelected Then sel = ListObj.ListCount
            End If
        Next
        ListId = AddSubPart(New ListSubPartClass(ListObj, 7, 300, sel, game, False, "Regime / Relation", True, True, 0, True, 80, True, OwnBitmap, 330, 5), 330, 5, 300, 160, 0)
        WarId = AddSubPart(New TextButtonPartClass("Declare War", 120, "Declare war on the regime picked in the list", OwnBitmap, 650, 10, False, True), 650, 10, 120, 35, 1)
        If Len(Message) > 0 Then AddText(Message, 650, 55, 350)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim a, value As Integer
        Dim d As New WindowReturnClass
        Dim r As OrderResult
        For a = 0 To SubPartCounter
            If x > SubPartX(a) And x < (SubPartX(a) + SubPartW(a)) AndAlso y > SubPartY(a) And y < (SubPartY(a) + SubPartH(a)) Then
                Select Case SubPartID(a)
                    Case ListId
                        ' Click returns the row's item value, which is the regime index. A return
                        ' of -1 keeps the earlier pick.
                        value = SubPartList(a).Click(x - SubPartX(a), y - SubPartY(a), 1)
                        If value > -1 Then RegSelected = value
                        Message = ""
                        dostuff()
                        d.SetFlag(True)
                    Case WarId
                        If RegSelected = -1 Then
                            Message = "Pick a regime in the list first."
                        Else
                            ' On success the message names the new enemy and command (4, 12) is
                            ' sent; on failure the order's error text is shown instead. Both paths
                            ' rebuild the window so the list shows the current relations.
                            r = game.ProcessingObj.DeclareWar(game.Data.Turn, RegSelected)
                            If r.OK Then
                                Message = "You are now at war with " & game.Data.RegimeObj(RegSelected).Name & "."
                                d.AddCommand(4, 12)
                            Else
                                Message = r.ErrorString
                            End If
                        End If
                        dostuff()
                        d.SetFlag(True)
                    Case BackId
                        ' Back sends two commands and does not rebuild the window.
                        d.AddCommand(1, 5)
                        d.AddCommand(2, 20)
                        d.SetFlag(True)
                End Select
                Return d
            End If
        Next
        Return d
    End Function
End Class
