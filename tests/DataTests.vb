Imports System.IO

Public Class DataTests
    <Fact>
    Public Sub ZippedSaveLoadsBackWithTheSameContent()
        Dim game As GameClass = TestGame.Start()
        ' A fresh folder named with a new GUID keeps each run's files apart, and the Finally block
        ' deletes it even when an assertion fails.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "datatests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Try
            ' A game in play: values changed from the sample's.
            game.Data.UnitObj(1).Supply = 123
            game.Data.RegimeObj(0).ResPts = 7
            game.Data.MapObj(0).HexObj(6, 5).Bridge(2) = False
            Dim file1 As String = Path.Combine(dir, "save.json")
            game.Data.serialize(file1)
            ' ZipFile leaves the plain JSON in place and writes a copy with ".zip" appended, so
            ' both files are used later.
            game.HandyFunctionsObj.ZipFile(file1)
            Assert.True(File.Exists(file1 & ".zip"))

            Dim before As DataClass = game.Data
            ' The selection is set before loading so the test can check that LoadGameNow clears
            ' UnitSelected back to -1.
            game.SelectX = 4 : game.SelectY = 2 : game.EditObj.UnitSelected = 1
            game.Data.LoadGame = file1 & ".zip"
            game.HandyFunctionsObj.LoadGameNow()
            Assert.NotSame(before, game.Data)
            Assert.Equal(123, game.Data.UnitObj(1).Supply)
            Assert.Equal(7, game.Data.RegimeObj(0).ResPts)
            Assert.False(game.Data.MapObj(0).HexObj(6, 5).Bridge(2))
            Assert.True(game.Data.MapObj(0).HexObj(7, 5).Bridge(5))
            Assert.Equal(-1, game.EditObj.UnitSelected)

            ' Everything else too: the loaded game writes the same file again.
            Dim file2 As String = Path.Combine(dir, "again.json")
            game.Data.serialize(file2)
            ' The first JSON is still on disk unzipped, so an identical text comparison covers
            ' every field, not just the three checked above.
            Assert.Equal(File.ReadAllText(file1), File.ReadAllText(file2))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub EditClassReadsItsSettingsFile()
        Dim file1 As String = Path.GetTempFileName()
        Try
            ' The input mixes spacing around "=", an unknown key and a line without "=", all of
            ' which the constructor must pass over without failing.
            File.WriteAllLines(file1, {"useLeftRightClickMode=false", "SoundOn=0", "Zoom=0", "AutoSave = true", "noSuchField=5", "no equals sign"})
            Dim e As New EditClass(file1)
            Assert.False(e.useLeftRightClickMode)
            Assert.False(e.SoundOn)
            Assert.Equal(0, e.Zoom)
            Assert.True(e.AutoSave)
            ' Fields the file does not name keep their defaults.
            Assert.Equal(0, e.MapSelected)
            Assert.Equal(-1, e.UnitSelected)
            Assert.Equal(1, e.rightSideBarMode)
        Finally
            File.Delete(file1)
        End Try
        ' The file is deleted by now, so this shows the defaults used when no settings file
        ' exists.
        Dim d As New EditClass(file1)
        Assert.True(d.useLeftRightClickMode)
        Assert.Equal(1, d.Zoom)
    End Sub
End Class
