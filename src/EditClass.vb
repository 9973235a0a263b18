''' <summary>
''' Session state of the screens and windows (selection, orders, editor pencil, history replay,
''' scratch arrays) plus the player's preferences, which are read from and saved to a settings
''' file of key=value lines. A new EditClass is made whenever a scenario is created or loaded.
''' </summary>
Public Class EditClass

    ' Preferences kept in the settings file.
    Public SoundOn As Boolean = True
    Public IntroSoundOn As Boolean = True
    Public PrefShowFOW As Boolean = True
    Public PrefCombatLog As Boolean = True
    Public HideAS As Boolean = False
    Public HideUnit As Boolean = False
    Public HexRasterOn As Boolean = True

    ''' <summary>
    ''' True in a fresh object so screen 1 shows the menu after a load; Form1 sets it False once
    ''' at start so the intro plays.
    ''' </summary>
    Public ShownWelcome As Boolean = True
    Public ShowInitialMenu As Boolean

    ' Modes and flags.
    Public CombatSim, firstroundcheck, InsideSlotty, LayerSupplyOn, ProdFlap, ShowTransfer As Boolean
    ''' <summary>
    ''' Bitmap drawn over the editor map; Nothing when none.
    ''' </summary>
    Public EditOverlay As Bitmap
    Public Phase As Integer
    Public Test As Integer = -1
    ''' <summary>
    ''' Screen code to rebuild on return (25 = production layout); -1 when none.
    ''' </summary>
    Public CameFrom As Integer = -1
    ''' <summary>
    ''' Selection alpha of the selected hex, pulsed between 127 and 255 by Form1; CounterAlpha2 is
    ''' the direction (0 up, 1 down).
    ''' </summary>
    Public CounterAlpha As Integer = 255
    Public CounterAlpha2 As Integer
    ''' <summary>
    ''' Edge scroll request: 0 none, 1 up, 2 right, 3 down, 4 left.
    ''' </summary>
    Public ScrollDir As Integer

    ' Texts.
    Public ApTempString As String = ""
    Public CombatOneSentence As String = ""
    Public CurrentDescript As String = ""
    Public FeedBackString As String = ""
    Public HisInfoString As String = ""

    ' Selection and mouse; -1 when none.
    Public UnitSelected As Integer = -1
    Public SFSelected As Integer = -1
    Public MouseOverX As Integer = -1
    Public MouseOverY As Integer = -1
    Public RightClickX As Integer = -1
    Public RightCLickY As Integer = -1

    ' Orders.
    Public OrderType, OrderSubType, OrderBombMode, OrderX, OrderY As Integer
    Public OrderUnit As Integer = -1
    Public OrderTarget As Integer = -1
    Public OrderLoc As Integer = -1
    Public TargetX As Integer = -1
    Public TargetY As Integer = -1
    Public PassengerDammage As Single
    Public AirSupplyCarry, AirSupplyHq, AirSupplyPts As Integer
    Public TransferLostQty, TransferLostTransports, TransferLostType As Integer
    ''' <summary>
    ''' The production panel's picked slot (1) and item-list scroll (2), kept while the research
    ''' screen is shown (CameFrom 25); -1 when none.
    ''' </summary>
    Public TempProdList1 As Integer = -1
    Public TempProdList2 As Integer = -1

    ' Editor pencil.
    Public PencilType, PencilMode, PencilData1, PencilData2 As Integer

    ' Supply layer.
    Public LayerSupplyHQ As Integer = -1
    Public SupplyPath As CoordList
    Public TempSup(,) As Integer
    Public TempSupCameFrom(,) As Coordinate

    ' History replay.
    Public HisAttackType As Integer
    Public HisHotX As Integer = -1
    Public HisHotY As Integer = -1
    Public HisLossAttReg As Integer = -1
    Public HisLossDefReg As Integer = -1
    Public HisRegimeWon As Integer = -1
    Public HisLossCounter As Integer = -1
    Public HisLossAttacker(), HisLossDEAD(), HisLossOK(), HisLossSFType() As Integer
    Public HisForce(,), HisOwner(,), HisSFType(,) As Integer
    Public HisNeighbour As New Neighbours

    ' Bitmaps.
    Public MiniMap As Bitmap
    Public StratMap As Bitmap

    ' Scratch.
    Public TempCoordList As New CoordList
    Public TempUnitList As New UnitList
    Public TempValue(,), TempValue2(,) As Integer
    Public TempString(,) As String
    Public TempAttack(,,) As Boolean
    Public TempCameFrom(,) As Coordinate

    Private PrefsFile As String

    ''' <summary>
    ''' Reads the preferences from prefsPath (missing file or keys keep the defaults) and sizes
    ''' the scratch arrays to the current map of DrawMod.TGame, or 1x1 when there is none.
    ''' </summary>
    Public Sub New(ByVal prefsPath As String)
        Dim w, h As Integer
        PrefsFile = prefsPath
        LoadPrefs()

        MiniMap = DrawMod.NewBitmap(200, 150)

        If Not IsNothing(DrawMod.TGame) AndAlso Not IsNothing(DrawMod.TGame.Data) Then
            w = DrawMod.TGame.Data.MapWidth
            h = DrawMod.TGame.Data.MapHeight
        End If
        TempValue = New Integer(w, h) {}
        TempValue2 = New Integer(w, h) {}
    End Sub

    ''' <summary>
    ''' Ends the running order: no order type, target or target hex, and empty attacker and path
    ''' lists, so the map loses the order's tints when it is repainted.
    ''' </summary>
    Public Sub ClearOrder()
        OrderType = 0
        OrderTarget = -1
        TargetX = -1
        TargetY = -1
        TempUnitList = New UnitList
        TempCoordList = New CoordList
    End Sub

    Private Sub LoadPrefs()
        Dim line, key As String
        Dim b As Boolean
        Dim i As Integer
        If Not System.IO.File.Exists(PrefsFile) Then Exit Sub
        Try
            For Each line In System.IO.File.ReadAllLines(PrefsFile)
                i = line.IndexOf("="c)
                If i > 0 AndAlso Boolean.TryParse(line.Substring(i + 1).Trim(), b) Then
                    key = line.Substring(0, i).Trim().ToLowerInvariant()
                    Select Case key
                        Case "soundon" : SoundOn = b
                        Case "introsoundon" : IntroSoundOn = b
                        Case "prefshowfow" : PrefShowFOW = b
                        Case "prefcombatlog" : PrefCombatLog = b
                        Case "hideas" : HideAS = b
                        Case "hideunit" : HideUnit = b
                        Case "hexrasteron" : HexRasterOn = b
                    End Select
                End If
            Next
        Catch ex As System.IO.IOException
        Catch ex As System.UnauthorizedAccessException
        End Try
    End Sub

    ''' <summary>
    ''' Writes the preferences back to the settings file this object was made with. Returns False
    ''' when the file cannot be written.
    ''' </summary>
    Public Function SavePrefs() As Boolean
        Try
            System.IO.File.WriteAllLines(PrefsFile, New String() {
                "SoundOn=" & SoundOn.ToString(),
                "IntroSoundOn=" & IntroSoundOn.ToString(),
                "PrefShowFOW=" & PrefShowFOW.ToString(),
                "PrefCombatLog=" & PrefCombatLog.ToString(),
                "HideAS=" & HideAS.ToString(),
                "HideUnit=" & HideUnit.ToString(),
                "HexRasterOn=" & HexRasterOn.ToString()})
            Return True
        Catch ex As System.IO.IOException
            Return False
        Catch ex As System.UnauthorizedAccessException
            Return False
        End Try
    End Function

End Class
