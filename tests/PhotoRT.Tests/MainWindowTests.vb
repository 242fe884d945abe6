Imports ImageViewer

''' <summary>
''' These tests work on the main window's default instance, which MainWindow shows and shares across
''' tests.
''' </summary>
Public Class MainWindowTests
    <Fact>
    Public Sub MainWindowOpensWithMenuAndStatusBar()
        Dim main = MainWindow()
        Assert.True(main.IsMdiContainer)
        Assert.NotNull(main.MainMenuStrip)
        Dim status = main.Controls.OfType(Of StatusStrip)().Single()
        main.WriteStatus(main, "Ready", False, 1)
        ' WriteStatus puts its text in status item 1, and WriteStatusAppend adds to it after a
        ' space.
        Assert.Equal("Ready", status.Items(1).Text)
        main.WriteStatusAppend(main, "now", False, 1)
        Assert.Equal("Ready now", status.Items(1).Text)
    End Sub

    <Fact>
    Public Sub OpenFITSimageShowsTheImageInAnImageWindow()
        Dim main = MainWindow()
        Dim file = WriteFits(Path.Combine(NewFolder(), "field.fit"), StarField(64, 48, 100, 20, 20, 1000, 2))
        main.OpenFITSimage(file)
        Dim window = main.MdiChildren.Single(Function(f) f.Text = file)
        Dim viewer = window.Controls.OfType(Of ScrollableImageViewer)().Single()
        Dim picture = CType(viewer.Picture, Bitmap)
        Assert.Equal(New Size(64, 48), picture.Size)
        ' The star at (20, 20) has a peak of 1000 over a background of 100 and is expected to show
        ' full white. The pixel at (60, 40), far from the star, is expected to show black.
        Assert.Equal(255, picture.GetPixel(20, 20).R)
        Assert.Equal(0, picture.GetPixel(60, 40).R)
        window.Close()
    End Sub

    <Fact>
    Public Sub SettingsSurviveClosingTheMainWindowAndANewStart()
        ' With the settings file deleted first, values read back can only come from this run's
        ' close.
        File.Delete(PersistentMemory.SettingsFile)
        Dim main = MainWindow()
        main.PM.Calibration.AdvancedFolderGrouping = 7
        main.PM.IDCard.RaDePosition_StarName = "10.5 -20.25"
        main.Close()
        Dim restarted = MainWindow()
        ' Closing disposes the default instance, so MainWindow creates a new one that must load
        ' the saved settings.
        Assert.NotSame(main, restarted)
        Assert.Equal(7, restarted.PM.Calibration.AdvancedFolderGrouping)
        Assert.Equal("10.5 -20.25", restarted.PM.IDCard.RaDePosition_StarName)
    End Sub
End Class
