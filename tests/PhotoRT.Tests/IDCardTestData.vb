Imports System.Reflection

''' <summary>ID cards written to a temporary IDCardsFolder, and the ID Card Manager opened on them from the menu.</summary>
Public Module IDCardTestData
    Public Function Star(id As String, ra As Double, de As Double) As APR.PhotometricStar
        Return New APR.PhotometricStar With {.ID = id, .RAd = ra, .DEd = de}
    End Function

    ''' <summary>A card named name at (ra, de) with two ref stars, a check star, two comp stars and a comment.</summary>
    Public Function Card(name As String, ra As Double, de As Double, Optional active As Boolean = True) As IDCard
        Return New IDCard With {.TargetName = name, .Active = active, .TargetStar = Star("", ra, de), .VariabilityType = "EA",
            .MinMag = "12.5", .MaxMag = "11.0", .Period = "1.5", .CreationDate = "2024-01-01", .Comment = "note " & name,
            .ListOfRefStars = New List(Of APR.PhotometricStar) From {Star("100-000001", ra, de + 0.1), Star("100-000002", ra, de + 0.2)},
            .CheckStar = Star("100-000003", ra, de - 0.1),
            .ListOfCompStars = New List(Of APR.PhotometricStar) From {Star("100-000004", ra + 0.1, de), Star("100-000005", ra + 0.2, de)}}
    End Function

    ''' <summary>Writes the cards (XML and a PNG each) into a new IDCardsFolder and points the main window at it.</summary>
    Public Function UseCards(ParamArray cards As IDCard()) As String
        Dim folder As String = NewFolder()
        Directory.CreateDirectory(Path.Combine(folder, "Inactives"))
        For Each c As IDCard In cards
            Dim basePath As String = Path.Combine(folder, If(c.Active, "", "Inactives"), c.TargetName)
            Call New IDCardWriter().SaveIDCard(c, basePath & ".xml")
            Using png As New Bitmap(8, 6)
                png.Save(basePath & ".png", Imaging.ImageFormat.Png)
            End Using
        Next
        Dim main = MainWindow()
        main.IDCardsFolder = folder
        main.mIDCardsMemory = New IDCardsMemory(folder, Path.Combine(folder, "memory.xml"))
        Return folder
    End Function

    ''' <summary>Opens a new ID Card Manager from the main window's menu.</summary>
    Public Function OpenManager() As IDCardManagerForm
        Dim main = MainWindow()
        Dim open = main.MdiChildren.OfType(Of IDCardManagerForm)().ToList()
        main.MainMenuStrip.Items.Cast(Of ToolStripItem)().Single(Function(i) i.Text = "ID Card Manager").PerformClick()
        Return main.MdiChildren.OfType(Of IDCardManagerForm)().Single(Function(f) Not open.Contains(f))
    End Function

    ''' <summary>Closes a screen the way a user does, once its pending window messages are handled.</summary>
    Public Sub CloseWhenIdle(screen As Form)
        Application.DoEvents()
        screen.Close()
    End Sub

    Public Function Field(Of T)(target As Object, name As String) As T
        Return CType(target.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(target), T)
    End Function

    ''' <summary>The absolute card indices the manager has selected.</summary>
    Public Function SelectedIndices(form As IDCardManagerForm) As List(Of Integer)
        Dim manager As Object = Field(Of Object)(form, "mRowSelectionManager")
        Return CType(manager.GetType().GetField("ListOfSelectedRowIndices").GetValue(manager), List(Of Integer))
    End Function

    ''' <summary>Clicks the entry of a drop-down button's menu.</summary>
    Public Sub ClickMenu(button As DropDownButton, entry As String)
        button.ContextMenuStrip.Items(entry).PerformClick()
    End Sub

    ''' <summary>The names shown in the grid, top to bottom.</summary>
    Public Function ShownNames(form As IDCardManagerForm) As String()
        Return form.DGV.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells(0).Value)).ToArray()
    End Function

    ''' <summary>Clicks a grid cell (of column 0 unless told) the way the mouse does, with modifier keys held.</summary>
    Public Sub ClickRow(form As IDCardManagerForm, row As Integer, Optional modifiers As Keys = Keys.None, Optional column As Integer = 0, Optional button As MouseButtons = MouseButtons.Left)
        HoldModifiers(modifiers)
        Try
            Dim args As New DataGridViewCellMouseEventArgs(column, row, 5, 5, New MouseEventArgs(button, 1, 5, 5, 0))
            GetType(DataGridView).GetMethod("OnCellMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form.DGV, {args})
        Finally
            HoldModifiers(Keys.None)
        End Try
    End Sub

    ''' <summary>Sets the keyboard state Mono's Control.ModifierKeys reads (its X11 keyboard's key state table).</summary>
    Public Sub HoldModifiers(modifiers As Keys)
        Dim xplatUI As Type = GetType(Control).Assembly.GetType("System.Windows.Forms.XplatUI")
        Dim driver As Object = xplatUI.GetField("driver", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Dim keyboardField As FieldInfo = driver.GetType().GetField("Keyboard", BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.Instance)
        Dim keyboard As Object = keyboardField.GetValue(driver)
        Dim table As Byte() = CType(keyboard.GetType().GetField("key_state_table", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(keyboard), Byte())
        table(Keys.ShiftKey) = If(modifiers.HasFlag(Keys.Shift), CByte(&H80), CByte(0))
        table(Keys.ControlKey) = If(modifiers.HasFlag(Keys.Control), CByte(&H80), CByte(0))
    End Sub
End Module
