''' <summary>
''' Builds a small scenario with two added regimes, one unit of 7 troops, one named location and
''' TerrorMode set. It writes the scenario with serialize, zips and unzips the file in place, and
''' reads it back with DataClass.deserialize. It then checks that names, counters, the unit's
''' position, regime and troop quantity, the hex links and the flag all survive the round trip.
''' </summary>
Public Class SaveLoadTests
    <Fact>
    Public Sub ScenarioSurvivesSaveZipUnzipAndLoad()
        Dim game As GameClass = NewGame()
        Dim data As New DataClass(12, 10)
        game.Data = data
        data.AddRegime()
        data.AddRegime()
        ' Counters are highest indices, so blue is the last regime added.
        Dim blue As Integer = data.RegimeCounter
        data.RegimeObj(blue).Name = "Blue"
        data.AddSFType()
        data.AddPeople()
        data.AddLocType()
        data.HexObj(3, 4).Regime = blue
        Dim unr As Integer = data.AddUnit(3, 4)
        data.UnitObj(unr).Regime = blue
        game.HandyFunctionsObj.AddTroops(unr, 0, 0, 7, 0, 100, 100, 100)
        data.AddLoc(5, 6)
        data.HexObj(5, 6).Location = 0
        data.LocObj(0).Name = "Harbour"
        data.TerrorMode = True

        Dim file As String = System.IO.Path.Combine(TempFolder(), "test.pt2")
        data.serialize(file)
        game.HandyFunctionsObj.ZipFile(file)
        game.HandyFunctionsObj.Unzip(file)
        Dim loaded As DataClass = DataClass.deserialize(file)

        Assert.Equal(blue, loaded.RegimeCounter)
        Assert.Equal("Blue", loaded.RegimeObj(blue).Name)
        ' UnitCounter 0 means exactly one unit.
        Assert.Equal(0, loaded.UnitCounter)
        Assert.Equal(3, loaded.UnitObj(0).X)
        Assert.Equal(blue, loaded.UnitObj(0).Regime)
        Assert.Equal(0, loaded.UnitObj(0).SFCount)
        Assert.Equal(7, loaded.SFObj(loaded.UnitObj(0).SFList(0)).Qty)
        Assert.Equal(0, loaded.HexObj(3, 4).UnitList(0))
        Assert.Equal(0, loaded.HexObj(5, 6).Location)
        Assert.Equal("Harbour", loaded.LocObj(0).Name)
        Assert.True(loaded.TerrorMode)
    End Sub
End Class
