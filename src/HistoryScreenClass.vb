''' <summary>
''' Screen 6: the history replay window below a full-width map. Commands of type 3 switch screen
''' and 4 with 12 repaint the map, whether they come from a click, a key or the replay timer.
''' </summary>
Public Class HistoryScreenClass
    Inherits ScreenClass

    Dim WMap As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, tGame.BACKGROUND1)
        Dim offsetx As Integer = (Game.ScreenWidth - 1024) / 2
        ' The history strip is 1024 wide and centred, so with ScreenWidth 1280 offsetx is (1280 -
        ' 1024) / 2 = 128; the map takes the full width above it.
        WMap = AddWindow(New MapWindowClass(tGame, 265, 0), 0, 0, Game.ScreenWidth, Game.ScreenHeight - 265)
        AddWindow(New HistoryWindowClass(tGame, OwnBackground, offsetx, Game.ScreenHeight - 265), offsetx, Game.ScreenHeight - 265, 1024, 265)
    End Sub

    Protected Overrides Function DoCommands(ByVal r As WindowReturnClass, ByVal tmp As ScreenReturnClass) As ScreenReturnClass
        Dim j As Integer
        ' A type 3 command returns at once with NewScreen set, so later commands in r are skipped;
        ' callers test NewScreen and stop too.
        For j = 0 To r.Counter
            If r.CommandType(j) = 3 Then
                tmp.NewScreen = r.CommandData(j)
                Return tmp
            End If
            If r.CommandType(j) = 4 And r.CommandData(j) = 12 Then
                ' WMap is the id from AddWindow, so GetNr finds the map's current place in
                ' WindowList.
                WindowList(GetNr(WMap)).DoRefresh()
                WindowFlag(GetNr(WMap)) = True
                tmp.flag = True
            End If
        Next
        Return tmp
    End Function

    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Dim i As Integer
        Dim tmp As New ScreenReturnClass
        tmp.flag = True
        ' Keys go to windows from the last added down, so the history window sees a key before the
        ' map.
        For i = WindowCounter To 0 Step -1
            Dim tw As WindowReturnClass = WindowList(i).HandleKeyPress(nr)
            ' A window's key result can only set its redraw flag here, never clear it.
            If WindowFlag(i) = False Then WindowFlag(i) = tw.Flag
            DoCommands(tw, tmp)
            If tmp.NewScreen > 0 Then Return tmp
        Next
        Return tmp
    End Function

    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim i As Integer
        Dim tmp As New ScreenReturnClass
        For i = 0 To WindowCounter
            Dim tw As WindowReturnClass = WindowList(i).handleTimer()
            If tw.Flag Then
                WindowFlag(i) = True
                tmp.flag = True
            End If
            DoCommands(tw, tmp)
            If tmp.NewScreen > 0 Then Return tmp
        Next
        Return tmp
    End Function
End Class
