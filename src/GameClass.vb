''' <summary>
''' Holds everything one game needs: the scenario data, the session state, the helper objects and
''' the numbers of the system sprites. Form1 builds one and publishes it as DrawMod.TGame;
''' HandyFunctions.LoadGameNow builds a second, throw-away one only to read a file into its Data.
''' </summary>
Public Class GameClass

    Public Data As DataClass
    Public EditObj As EditClass
    Public HandyFunctionsObj As HandyFunctionsclass
    Public ProcessingObj As ProcessingClass
    Public CustomBitmapObj As CustomBitmapClass
    Public EventRelatedObj As EventRelatedClass
    Public AIObj As AIClass
    Public TempCombat As CombatClass

    Public FormRef As Form
    ''' <summary>
    ''' Folder of the program, always ending in a path separator.
    ''' </summary>
    Public AppPath As String
    ''' <summary>
    ''' Set by Form1 to the play area after construction.
    ''' </summary>
    Public ScreenWidth As Integer = 1024
    Public ScreenHeight As Integer = 768
    ''' <summary>
    ''' Top-left hex of the map view.
    ''' </summary>
    Public CornerX, CornerY As Integer
    ''' <summary>
    ''' Selected hex; -1 when none.
    ''' </summary>
    Public SelectX As Integer = -1
    Public SelectY As Integer = -1

    ''' <summary>
    ''' Map label fonts: GameFont3 for the larger places (RuleVar 148), GameFont1 for the others.
    ''' </summary>
    Public GameFont1, GameFont3 As Font

    ''' <summary>
    ''' Action card backgrounds (300x450), one per colour scheme.
    ''' </summary>
    Public CARD1, CARD2, CARD3, CARD4, CARD5 As Bitmap

    ''' <summary>
    ''' SPRITE64(s1,...,s6) is the layer sprite index 1..64 for the set of hex sides flagged 1.
    ''' Sprites are grouped by how many sides are set (a1; b1-b6; c1-c15; d1-d20; e1-e15; f1-f6;
    ''' g1), and inside a group the side sets run in lexicographic order: b1 is side 1 alone,
    ''' c1 sides 1+2, c2 sides 1+3, ..., c15 sides 5+6.
    ''' </summary>
    Public SPRITE64(1, 1, 1, 1, 1, 1) As Integer

    ' System sprites: BitmapStore numbers, loaded as permanent files. Index i of NOBRIDGE and
    ' BORDER, and the i in ATTACKi, is hex side i + 1; their files are numbered by side.
    Public NOBRIDGE(5), BORDER(5) As Integer
    Public NOHEX, SHADEDHEX, WHITEHEX, HEXRASTER, SELECTEDHEX, TARGETHEX, ROUNDBALL As Integer
    Public BOTTOMBLACK, BOTTOMRED, BOTTOMGREEN As Integer
    Public ATTACK0, ATTACK1, ATTACK2, ATTACK3, ATTACK4, ATTACK5 As Integer
    Public ATTACKAIR, ATTACKAMPH, ATTACKART, ATTACKPARADROP As Integer
    Public REDOVAL, BLUEOVAL, BROWNOVAL, DEFAULTCOUNTER, ACTIONFRAME As Integer
    Public BACKGROUND1, BACKGROUND3, MGSPLASH, VRSPLASH As Integer
    Public SYSTEM1, SYSTEM1B, SYSTEM2, SYSTEM2B As Integer
    Public BUTTONSTEVE1, BUTTONSTEVE1b, REDBUTTON, BACKBUTTON As Integer
    Public SLIDER1, ListUp, ListDown, ListBlock As Integer
    Public BUTTONLEFT, BUTTONLEFT2, BUTTONRIGHT, BUTTONRIGHT2, VSLIDER As Integer

    ''' <summary>
    ''' System sprite numbers by file name, shared so that a second GameClass reuses the files the
    ''' first one loaded instead of adding them to BitmapStore again.
    ''' </summary>
    Private Shared SystemSprites As New System.Collections.Generic.Dictionary(Of String, Integer)

    ''' <summary>
    ''' The system sprites are loaded before New DataClass, whose LoadGraphics clears all
    ''' non-permanent bitmaps. The helpers are made before Data, and TempCombat after it, since
    ''' CombatClass sizes an array to the map.
    ''' </summary>
    Public Sub New()
        AppPath = System.AppDomain.CurrentDomain.BaseDirectory
        If Not AppPath.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
            AppPath = AppPath & System.IO.Path.DirectorySeparatorChar
        End If
        ' The first game is built before Form1 publishes it, and code run from here (bitmap
        ' loading, EditClass) may read DrawMod.TGame.
        If DrawMod.TGame Is Nothing Then DrawMod.TGame = Me

        GameFont1 = New Font("Arial", 11, FontStyle.Bold, GraphicsUnit.Pixel)
        GameFont3 = New Font("Arial", 14, FontStyle.Bold, GraphicsUnit.Pixel)
        SetSprite64()
        LoadSystemSprites()

        EditObj = New EditClass(AppPath & "editobj.txt")
        HandyFunctionsObj = New HandyFunctionsclass(Me)
        ProcessingObj = New ProcessingClass(Me)
        CustomBitmapObj = New CustomBitmapClass(Me)
        EventRelatedObj = New EventRelatedClass(Me)
        AIObj = New AIClass(Me)

        Data = New DataClass()
        EditObj.TempValue = New Integer(Data.MapWidth, Data.MapHeight) {}
        EditObj.TempValue2 = New Integer(Data.MapWidth, Data.MapHeight) {}
        TempCombat = New CombatClass(Me)
    End Sub

    ''' <summary>
    ''' Walks the 64 side patterns with side 1 as the highest bit from 63 down to 0. Within one
    ''' count of set sides that is the lexicographic order of the side sets.
    ''' </summary>
    Private Sub SetSprite64()
        Dim groupStart() As Integer = {1, 2, 8, 23, 43, 58, 64}
        Dim used(6) As Integer
        Dim n, k, i As Integer
        Dim s(5) As Integer
        For n = 63 To 0 Step -1
            k = 0
            For i = 0 To 5
                s(i) = (n >> (5 - i)) And 1
                k += s(i)
            Next
            SPRITE64(s(0), s(1), s(2), s(3), s(4), s(5)) = groupStart(k) + used(k)
            used(k) += 1
        Next
    End Sub

    Private Function Sys(ByVal name As String) As Integer
        Dim nr As Integer
        SyncLock SystemSprites
            If Not SystemSprites.TryGetValue(name, nr) Then
                nr = BitmapStore.AddFile("system/" & name, True)
                SystemSprites.Add(name, nr)
            End If
        End SyncLock
        Return nr
    End Function

    Private Sub LoadSystemSprites()
        Dim i As Integer
        For i = 0 To 5
            NOBRIDGE(i) = Sys("nobridge" & (i + 1) & ".png")
            BORDER(i) = Sys("border" & (i + 1) & ".png")
        Next
        ATTACK0 = Sys("attack1.png")
        ATTACK1 = Sys("attack2.png")
        ATTACK2 = Sys("attack3.png")
        ATTACK3 = Sys("attack4.png")
        ATTACK4 = Sys("attack5.png")
        ATTACK5 = Sys("attack6.png")
        ATTACKAIR = Sys("attackair.png")
        ATTACKAMPH = Sys("attackamph.png")
        ATTACKART = Sys("attackart.png")
        ATTACKPARADROP = Sys("attackparadrop.png")

        NOHEX = Sys("nohex.png")
        SHADEDHEX = Sys("shadedhex.png")
        WHITEHEX = Sys("whitehex.png")
        HEXRASTER = Sys("hexraster.png")
        SELECTEDHEX = Sys("selectedhex.png")
        TARGETHEX = Sys("targethex.png")
        ROUNDBALL = Sys("roundball.png")
        BOTTOMBLACK = Sys("bottomblack.png")
        BOTTOMRED = Sys("bottomred.png")
        BOTTOMGREEN = Sys("bottomgreen.png")
        REDOVAL = Sys("redoval.png")
        BLUEOVAL = Sys("blueoval.png")
        BROWNOVAL = Sys("brownoval.png")
        DEFAULTCOUNTER = Sys("defaultcounter.png")
        ACTIONFRAME = Sys("actionframe.png")

        BACKGROUND1 = Sys("background1.png")
        BACKGROUND3 = Sys("background3.png")
        MGSPLASH = Sys("mgsplash.png")
        VRSPLASH = Sys("vrsplash.png")
        SYSTEM1 = Sys("system1.png")
        SYSTEM1B = Sys("system1b.png")
        SYSTEM2 = Sys("system2.png")
        SYSTEM2B = Sys("system2b.png")
        BUTTONSTEVE1 = Sys("button.png")
        BUTTONSTEVE1b = Sys("buttonb.png")
        REDBUTTON = Sys("redbutton.png")
        BACKBUTTON = Sys("backbutton.png")
        SLIDER1 = Sys("slider1.png")
        ListUp = Sys("listup.png")
        ListDown = Sys("listdown.png")
        ListBlock = Sys("listblock.png")
        BUTTONLEFT = Sys("buttonleft.png")
        BUTTONLEFT2 = Sys("buttonleft2.png")
        BUTTONRIGHT = Sys("buttonright.png")
        BUTTONRIGHT2 = Sys("buttonright2.png")
        VSLIDER = Sys("vslider.png")

        CARD1 = BitmapStore.GetBitmap(Sys("card1.png"))
        CARD2 = BitmapStore.GetBitmap(Sys("card2.png"))
        CARD3 = BitmapStore.GetBitmap(Sys("card3.png"))
        CARD4 = BitmapStore.GetBitmap(Sys("card4.png"))
        CARD5 = BitmapStore.GetBitmap(Sys("card5.png"))
    End Sub

End Class
