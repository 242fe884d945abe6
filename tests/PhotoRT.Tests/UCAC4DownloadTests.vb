''' <summary>
''' Drives the UCAC4 installation screen against a local python server started by StartStub. Install
''' closes any open installation screens, then points the download address and the target folder
''' settings at that server and a fresh folder. It opens a new screen from the menu and clicks OK
''' while AnswerMessageBoxes collects every message box. The two tests check the files on disk, the
''' message and the screen's labels: one for a complete install, and one where the server is told a
''' file is missing.
''' </summary>
Public Class UCAC4DownloadTests
    ''' <summary>Opens the screen from the main window's menu, pointed at a stand-in server, and clicks OK.</summary>
    Private Function Install(serverArguments As String, folder As String, ByRef screen As Global.PhotoRT.UCAC4downloadForm) As List(Of String)
        Dim main = MainWindow()
        ' Earlier screens are closed so that Last() below finds the one this call opens.
        For Each open In main.MdiChildren.OfType(Of Global.PhotoRT.UCAC4downloadForm)()
            open.Close()
        Next
        Dim address As String = Nothing
        Using server = StartStub(Path.Combine("ucac4server", "ucac4_server.py"), serverArguments, address)
            Try
                main.PM.MainLevel.UCAC4DownloadAddress = address
                main.PM.MainLevel.UCAC4Folder = folder
                main.MainMenuStrip.Items.Cast(Of ToolStripItem)().Single(Function(i) i.Text = "UCAC4 installation").PerformClick()
                screen = main.MdiChildren.OfType(Of Global.PhotoRT.UCAC4downloadForm)().Last()
                ' The copy is needed because VB does not allow a ByRef parameter inside a lambda.
                Dim form = screen
                Return AnswerMessageBoxes(Sub() form.OK_Btn.PerformClick())
            Finally
                ' The server is killed once the OK click returns, and also if it throws.
                server.Kill()
            End Try
        End Using
    End Function

    <Fact>
    Public Sub OkDownloadsEveryCatalogueFile()
        Dim folder = NewFolder()
        Dim screen As Global.PhotoRT.UCAC4downloadForm = Nothing
        Dim messages = Install("0", folder, screen)
        Assert.Single(messages)
        Assert.Contains("The UCAC4 installation is complete.", messages(0))
        ' The u4b folder must hold exactly 900 zone files, the last being z900, and the index goes
        ' into u4i.
        Assert.Equal(900, Directory.GetFiles(Path.Combine(folder, "u4b")).Length)
        Assert.True(File.Exists(Path.Combine(folder, "u4b", "z900")))
        Assert.True(File.Exists(Path.Combine(folder, "u4i", "u4index.unf")))
        Assert.True(screen.LastDownloadedFile_Lbl.Visible AndAlso screen.InstallTime_Lbl.Visible)
        Assert.Equal("u4i/u4index.unf", screen.LastDownloadedFile_Lbl.Text)
        ' The short local run is expected to show as "0 min".
        Assert.Equal("0 min", screen.InstallTime_Lbl.Text)
        CloseWhenIdle(screen)
    End Sub

    <Fact>
    Public Sub AMissingFileStopsTheInstallationWithAMessage()
        Dim folder = NewFolder()
        Dim screen As Global.PhotoRT.UCAC4downloadForm = Nothing
        ' The server argument makes u4b/z003 unavailable.
        Dim messages = Install("0 --missing u4b/z003", folder, screen)
        Assert.Single(messages)
        Assert.Contains("u4b/z003 could not be downloaded", messages(0))
        ' Only non-empty files count, so a z003 file created but left empty is ignored. Only z001
        ' and z002 may have arrived before the stop.
        Assert.Equal({"z001", "z002"}, Directory.GetFiles(Path.Combine(folder, "u4b")).Select(Function(f) Path.GetFileName(f)).Where(Function(f) New FileInfo(Path.Combine(folder, "u4b", f)).Length > 0).OrderBy(Function(f) f))
        Assert.Equal("u4b/z002", screen.LastDownloadedFile_Lbl.Text)
        CloseWhenIdle(screen)
    End Sub
End Class
