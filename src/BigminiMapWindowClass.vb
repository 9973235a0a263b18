''' <summary>
''' Hosts a single minimap subpart sized to the screen minus minwidth and minheight, repaints it on
''' refresh, and routes mouse clicks to it. A click inside that subpart is forwarded in local
''' coordinates, triggers a repaint and command 4,39, and may rebuild the subpart with a new hidden
''' setting, after which MapId names the replacement.
''' </summary>
Public Class BigMiniMapWindowClass
    Inherits WindowClass
    ''' <summary>
    ''' Subpart ID, not list index, of the current minimap; DoRefresh converts it to an index with
    ''' SubpartNr.
    ''' </summary>
    Dim MapId As Integer
    Dim minheight As Integer
    Dim minwidth As Integer
    Dim hidden As Boolean

    Public Overrides Sub DoRefresh()
        SubPartList(SubpartNr(MapId)).Paint()
        PaintCurrentBitmap(MapId)
    End Sub
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim resultid As Integer
        Dim result_x As Integer
        Dim result_y As Integer
        Dim newx As Integer
        Dim newy As Integer
        Dim i As Integer
        Dim wrc As New WindowReturnClass
        Dim out As OrderResult = New OrderResult
        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                ' Strict comparisons, so a click on a subpart's edge pixel misses it.
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                        Select Case SubPartID(i)

                            Case MapId
                                result_x = game.SelectX
                                result_y = game.SelectY

                                newx = x - SubPartX(i)
                                newy = y - SubPartY(i)
                                ' Button 1 is always forwarded here, whatever b was, and this
                                ' happens before any rebuild below.
                                resultid = SubPartList(i).Click(newx, newy, 1)
                                PaintCurrentBitmap(MapId)


                                wrc.AddCommand(4, 39)

                                If b = 2 Then
                                    hidden = False
                                    If MapId > 0 Then RemoveSubPart(MapId)
                                    MapId = AddSubPart(New MiniMapPartClass(TGame, hidden, TGame.ScreenWidth - minwidth, TGame.ScreenHeight - minheight, True, True), 0, 0, TGame.ScreenWidth - minwidth, TGame.ScreenHeight - minheight, 0)
                                End If
                                ' Separate from the b = 2 case: a repeated button-1 click while
                                ' already hidden skips the rebuild, so the subpart is only
                                ' recreated when hidden changes to True.
                                If b = 1 AndAlso Not hidden Then
                                    hidden = True
                                    If MapId > 0 Then RemoveSubPart(MapId)
                                    MapId = AddSubPart(New MiniMapPartClass(TGame, hidden, TGame.ScreenWidth - minwidth, TGame.ScreenHeight - minheight, True, True), 0, 0, TGame.ScreenWidth - minwidth, TGame.ScreenHeight - minheight, 0)
                                End If

                                wrc.SetFlag(True)
                                Return wrc

                        End Select

                    End If
                End If
            Next
            ' Reached when no subpart with ID MapId contains the point.
            wrc.SetFlag(False)
            Return wrc

        End If
        wrc.SetFlag(False)
        Return wrc
    End Function

End Class
