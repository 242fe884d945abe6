Imports System.Globalization
Imports System.Xml.Linq

''' <summary>The ID Card Manager's jobs that need a position: sort by distance, the FOV filter and the AUID lookup.</summary>
Public Class IDCardPositionTests
    ''' <summary>Fills the position dialog the manager opened and clicks OK.</summary>
    Private Sub AnswerPosition(ParamArray values As String())
        ' The newest RaDeForm among the main window's MDI children is the dialog the manager just
        ' opened. Values fill the boxes in the order RA, Dec, FOV width, FOV height and FOV roll,
        ' so passing two values leaves the FOV boxes as they were.
        Dim dialog = Global.My.MyProject.Forms.PhotoRT.MdiChildren.OfType(Of RaDeForm)().Last()
        Dim boxes = {dialog.RA_TB, dialog.Dec_TB, dialog.FOVwidth_TB, dialog.FOVheight_TB, dialog.FOVroll_TB}
        For i As Integer = 0 To values.Length - 1
            boxes(i).Text = values(i)
        Next
        ' The manager reads the boxes only when OK is clicked.
        dialog.OK_Btn.PerformClick()
    End Sub

    ''' <summary>
    ''' The test runs twice: with the invariant culture (an empty name gives the invariant culture)
    ''' and "100.5", and with German and the decimal comma "100,5".
    ''' </summary>
    <Theory>
    <InlineData("", "100.5")>
    <InlineData("de-DE", "100,5")>
    Public Sub SortByDistanceShowsTheNearestFirstInTheUsersLocale(culture As String, ra As String)
        ' Seen from (100.5, 20), Near is at distance 0, Middle is about 2.6° away (2.5° of RA
        ' times cos 20° ≈ 2.35°, plus 1° of Dec) and Far is about 46° away.
        UseCards(Card("Far", 150, 20), Card("Near", 100.5, 20), Card("Middle", 103, 21))
        Dim form = OpenManager()
        ' The culture is set after OpenManager because MainWindow, called inside UseCards and
        ' OpenManager, resets the thread culture to invariant. The dialog must parse the RA in
        ' this culture.
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo(culture)
        form.SortByDistanceFrom_Btn.PerformClick()
        ' The position dialog is the front window.
        Assert.IsType(Of RaDeForm)(form.Parent.Controls(0))
        ' An empty list means the position was accepted without any message box, for example a
        ' parse error.
        Assert.Empty(AnswerMessageBoxes(Sub() AnswerPosition(ra, "20")))
        Assert.Equal({"Near", "Middle", "Far"}, ShownNames(form))
        ' The text is stored as typed, with the culture's decimal separator, and RA and Dec are
        ' joined by a space.
        Assert.Equal(ra & " 20", MainWindow().PM.IDCard.RaDePosition_StarName)
        CloseWhenIdle(form)
    End Sub

    <Fact>
    Public Sub FovFilterKeepsTheCardsInTheTurnedFieldAndOffBringsTheRestBack()
        ' North lies 12' above the centre, East 12' beside it; the field is 30' by 10', turned by 90 degrees.
        UseCards(Card("North", 100, 20.2), Card("East", 100 + 0.2 / Math.Cos(20 * Math.PI / 180), 20), Card("Far", 150, 20))
        Dim form = OpenManager()
        ClickMenu(form.Filter_DDBtn, "ID Cards in FOV...")
        ' After the 90° turn the 30' side runs north–south. North, 12' off, lies inside the 15'
        ' half-length. East is 12' off on the sky, because its RA step is divided by cos 20°, so
        ' it falls outside the 5' half-width. Far is 50° away.
        AnswerPosition("100", "20", "30", "10", "90")
        ' Blank name cells are left out, so only rows that show a card are compared.
        Assert.Equal({"North"}, ShownNames(form).Where(Function(n) n <> ""))
        ClickMenu(form.Filter_DDBtn, "Off")
        ' With the filter off, all three cards come back, in the name order the assertion expects
        ' rather than the order they were written.
        Assert.Equal({"East", "Far", "North"}, ShownNames(form))
        CloseWhenIdle(form)
    End Sub

    <Fact>
    Public Sub ASelectionMadeBeforeTheFovFilterExportsNoOtherCard()
        UseCards(Card("A In", 100, 20), Card("B Out", 150, 20), Card("C In", 100, 20.1))
        Dim form = OpenManager()
        ' A row is selected before filtering. The 30' square field keeps A In and C In (6' north)
        ' and hides B Out.
        ClickRow(form, 1)
        ClickMenu(form.Filter_DDBtn, "ID Cards in FOV...")
        AnswerPosition("100", "20", "30", "30", "0")
        Assert.Equal({"A In", "C In"}, ShownNames(form).Where(Function(n) n <> ""))
        Dim target = NewFolder()
        ' Folder requests are answered with target whatever their title. The Finally block clears
        ' the hook so later tests don't get this folder.
        SelectorAnswer = Function(title) target
        Try
            AnswerMessageBoxes(Sub() ClickMenu(form.Export_DDBtn, "To folder..."))
        Finally
            SelectorAnswer = Nothing
        End Try
        ' The export must write nothing, so a selection made before the filter does not carry over
        ' to the rows the filter shows.
        Assert.Empty(Directory.GetFiles(target))
        CloseWhenIdle(form)
    End Sub

    <Fact>
    Public Sub AuidLookupFillsTheDesignationOfAKnownStar()
        Dim folder = UseCards(Card("RR Lyr", 291.37, 42.78), Card("Unknown Star", 10, 10))
        Dim main = MainWindow()
        Dim address As String = Nothing
        ' StartStub takes the first line the script prints as the server address.
        Using server = StartStub(Path.Combine("vsx", "vsx_server.py"), "0 ""RR Lyr=000-BCD-123:12345""", address)
            Try
                ' The address is set before the manager opens, so the lookup goes to the local
                ' server.
                main.PM.IDCard.VSXAddress = address
                Dim form = OpenManager()
                ClickRow(form, 0)
                ' A shift-click on row 1 after clicking row 0 selects both cards.
                ClickRow(form, 1, Keys.Shift)
                form.AUID_Btn.PerformClick()
                ' The designation must appear in three places: the in-memory dictionary, the
                ' card's XML file on disk and grid column 7.
                Assert.Equal("000-BCD-123", main.mIDCardsMemory.IDCardDict("RR Lyr").Designation)
                Assert.Equal("000-BCD-123", XElement.Load(Path.Combine(folder, "RR Lyr.xml")).Element("AAVSOinfo").Element("Designation").Value)
                Assert.Equal("000-BCD-123", form.DGV.Rows(0).Cells(7).Value)
                Assert.Equal("", main.mIDCardsMemory.IDCardDict("Unknown Star").Designation)
                CloseWhenIdle(form)
            Finally
                ' Kill runs even if an assertion fails; Using then disposes the Process object.
                server.Kill()
            End Try
        End Using
    End Sub
End Class
