Imports System.Xml.Linq

''' <summary>The ID Card Manager's jobs that need a position: sort by distance, the FOV filter and the AUID lookup.</summary>
Public Class IDCardPositionTests
    ''' <summary>Fills the position dialog the manager opened and clicks OK.</summary>
    Private Sub AnswerPosition(ParamArray values As String())
        Dim dialog = MainWindow().MdiChildren.OfType(Of RaDeForm)().Last()
        Dim boxes = {dialog.RA_TB, dialog.Dec_TB, dialog.FOVwidth_TB, dialog.FOVheight_TB, dialog.FOVroll_TB}
        For i As Integer = 0 To values.Length - 1
            boxes(i).Text = values(i)
        Next
        dialog.OK_Btn.PerformClick()
    End Sub

    <Fact>
    Public Sub SortByDistanceShowsTheNearestFirst()
        UseCards(Card("Far", 150, 20), Card("Near", 100.5, 20), Card("Middle", 103, 21))
        Dim form = OpenManager()
        form.SortByDistanceFrom_Btn.PerformClick()
        AnswerPosition("100", "20")
        Assert.Equal({"Near", "Middle", "Far"}, ShownNames(form))
        Assert.Equal("100 20", MainWindow().PM.IDCard.RaDePosition_StarName)
        CloseWhenIdle(form)
    End Sub

    <Fact>
    Public Sub FovFilterKeepsTheCardsInTheTurnedFieldAndOffBringsTheRestBack()
        ' North lies 12' above the centre, East 12' beside it; the field is 30' by 10', turned by 90 degrees.
        UseCards(Card("North", 100, 20.2), Card("East", 100 + 0.2 / Math.Cos(20 * Math.PI / 180), 20), Card("Far", 150, 20))
        Dim form = OpenManager()
        ClickMenu(form.Filter_DDBtn, "ID Cards in FOV...")
        AnswerPosition("100", "20", "30", "10", "90")
        Assert.Equal({"North"}, ShownNames(form).Where(Function(n) n <> ""))
        ClickMenu(form.Filter_DDBtn, "Off")
        Assert.Equal({"East", "Far", "North"}, ShownNames(form))
        CloseWhenIdle(form)
    End Sub

    <Fact>
    Public Sub AuidLookupFillsTheDesignationOfAKnownStar()
        Dim folder = UseCards(Card("RR Lyr", 291.37, 42.78), Card("Unknown Star", 10, 10))
        Dim main = MainWindow()
        Dim address As String = Nothing
        Using server = StartStub(Path.Combine("vsx", "vsx_server.py"), "0 ""RR Lyr=000-BCD-123:12345""", address)
            Try
                main.PM.IDCard.VSXAddress = address
                Dim form = OpenManager()
                ClickRow(form, 0)
                ClickRow(form, 1, Keys.Shift)
                form.AUID_Btn.PerformClick()
                Assert.Equal("000-BCD-123", main.mIDCardsMemory.IDCardDict("RR Lyr").Designation)
                Assert.Equal("000-BCD-123", XElement.Load(Path.Combine(folder, "RR Lyr.xml")).Element("AAVSOinfo").Element("Designation").Value)
                Assert.Equal("000-BCD-123", form.DGV.Rows(0).Cells(7).Value)
                Assert.Equal("", main.mIDCardsMemory.IDCardDict("Unknown Star").Designation)
                CloseWhenIdle(form)
            Finally
                server.Kill()
            End Try
        End Using
    End Sub
End Class
