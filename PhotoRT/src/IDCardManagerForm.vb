' Shows the ID cards in PhotoRT.mIDCardsMemory.IDCardDict in a grid, one page of NbrAllowedRows
' rows at a time. CustomScrollBar1 chooses the page, and DGV_Populate copies the cards from
' StartIndexShown onward into grid rows 0, 1, 2 and so on. RowSelectionManager stores the user's
' selection as absolute dictionary indices, so a selection lasts across paging until it is
' cleared. The menu handlers turn each selected index into a key by position in the dictionary's
' key order, then change the card's XML and PNG files (IDCardsFolder for active cards, its
' Inactives subfolder for inactive ones), update the memory and repopulate. Initialize must run
' after construction, since Form_Resize and the scroll handler do nothing until it has built the
' columns and set the form height.
Option Compare Text
Imports System.IO
Imports System.Xml

Namespace PhotoRT
''' <summary>
''' The public members (Initialize, PerformResize, DGV_Populate, DGV_UpdateCells, DGV_ScrollToTop,
''' DGV_SortTargetStarNameAscending, DGV_RemoveEntriesWithEmptyStarNames, ID_Cards_in_FOV_int,
''' SortByDistanceFrom_Int) all read PhotoRT.mIDCardsMemory.IDCardDict afresh at each call, so a
''' dictionary swapped in by sorting or filtering is picked up at once.
''' </summary>
Public Class IDCardManagerForm

    ''' <summary>
    ''' Set at the end of DGV_Initialize. Form_Resize and CustomScrollBar1_ValueChanged return while
    ''' it is False, and DGV_Initialize returns at once when it is True, so columns and event
    ''' handlers are only added once.
    ''' </summary>
    Private DGV_Initialized As Boolean = False
    ''' <summary>
    ''' Set by the first FormClosing pass. DGV_Populate stops filling rows as soon as it sees it, so
    ''' no grid work runs while the form is being disposed.
    ''' </summary>
    Private mClosing As Boolean = False
    ''' <summary>
    ''' The grid's right-click menu. Its only item, Copy, copies the cell whose position
    ''' DGV_CellMouseDown stored in RowSelected and ColSelected on the right-click.
    ''' </summary>
    Private DGV_CMS As New ContextMenuStrip
    Private DGV_CMS_Copy As New ToolStripMenuItem("Copy")

    Private ListOfMatchingIDCards As New List(Of IDCard) ' list with matching Variable Star DB entries

    ''' <summary>
    ''' The two combo columns are inserted at indices 8 and 10 by DGV_Initialize. DGV_AddRow refills
    ''' each cell's Items for every card it shows, so a cell never keeps the stars of the card that
    ''' used that grid row before.
    ''' </summary>
    Private RefStarsComboCol As New DataGridViewComboBoxColumn
    Private CompStarsComboCol As New DataGridViewComboBoxColumn

    ''' <summary>
    ''' Width reapplied by Form_Resize and DGV_SetHeight after each size change, so the user can
    ''' change only the height of the window.
    ''' </summary>
    Private FixedFormWidth As Integer = SX(1400)
    ''' <summary>
    ''' Stays 0 until DGV_SetHeight has sized the form; Form_Resize returns while it is 0.
    ''' </summary>
    Private FixedFormHeight As Integer

    ''' <summary>
    ''' Holds the RaDeForm opened last, either for the field-of-view filter or for the distance
    ''' sort. Control_Click keeps it in front of this form.
    ''' </summary>
    Private mLocationForm As RaDeForm

    ''' <summary>
    ''' Card count cached at construction. DGV_UpdateTitle refreshes it on every DGV_Populate, and
    ''' ResizeIfSizedForNoCards also refreshes it. All page and scroll bar arithmetic uses this
    ''' cached value, not the live count.
    ''' </summary>
    Private NbrDictEntries As Integer = PhotoRT.mIDCardsMemory.IDCardDict.Count
    ''' <summary>
    ''' Page size. It starts from NbrRowsFromClockSpeed for the first sizing in DGV_SetHeight.
    ''' Form_Resize then replaces it with the number of rows that fit the window, capped at
    ''' NbrDictEntries.
    ''' </summary>
    Private NbrAllowedRows As Integer = NbrRowsFromClockSpeed()
    ''' <summary>
    ''' Dictionary index of the card in grid row 0. DGV_Populate clamps it to the range 0 to
    ''' NbrDictEntries - NbrAllowedRows before filling, so callers may set it past the end, as
    ''' DGV_ScrollToBottom does.
    ''' </summary>
    Private StartIndexShown As Integer = 0

    Private RefreshInProgress As Boolean = False
    Private FirstTimeCall As Boolean = True

    ''' <summary>
    ''' Owns the selection as absolute dictionary indices. Every handler that acts on "the selected
    ''' ID cards" reads ListOfSelectedRowIndices from here, not the grid's own SelectedRows.
    ''' </summary>
    Private mRowSelectionManager As New RowSelectionManager
    ''' <summary>
    ''' Remembers the sort direction of each column, so a second click on the same header reverses
    ''' the order.
    ''' </summary>
    Private mSortingManager As New ColumnSortingManager

    ''' <summary>
    ''' Raised while DGV_Populate writes CustomScrollBar1.Value. Without it,
    ''' CustomScrollBar1_ValueChanged would compute a page again and call DGV_Populate from inside
    ''' DGV_Populate.
    ''' </summary>
    Private ByPassValueChanged As Boolean = False
    ''' <summary>
    ''' Holds the full dictionary while the field-of-view filter is on, and Nothing when it is off.
    ''' ID_Cards_in_FOV_Handler refuses a second filter while it is set. Off_Handler and Form_Close
    ''' put it back into mIDCardsMemory.
    ''' </summary>
    Private mOriginalIDCardDict As Dictionary(Of String, IDCard)

    ''' <summary>
    ''' Row height used by Form_Resize to work out how many rows fit. It is the same SY(18) that
    ''' DGV_Initialize gives RowTemplate.Height, so the computed rows match the drawn ones.
    ''' </summary>
    Private rowHeight As Integer = SY(18)
    ''' <summary>
    ''' Raised while Form_Resize changes Me.Height or calls DGV_Populate. The Resize events those
    ''' raise then return at once instead of running the sizing again.
    ''' </summary>
    Private ByPassResizeCall As Boolean = False
    ''' <summary>
    ''' Starts at -1. Afterwards it holds the scroll bar Value recorded at the end of the previous
    ''' CustomScrollBar1_ValueChanged call.
    ''' </summary>
    Private OldStartIndex As Integer = -1
    ''' <summary>
    ''' Set once Initialize (or else the first filled row) has sized the form, so DGV_SetHeight is never
    ''' repeated by later refills.
    ''' </summary>
    Private DGVHeightSet As Boolean = False
    ''' <summary>
    ''' Next grid row DGV_AddRow writes to. DGV_Populate resets it to 0, so every page is written
    ''' from grid row 0 downward.
    ''' </summary>
    Private DGV_RowCounter As Integer = 0

    ' Constructor
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Places the form at the top-left of the MDI parent, fixes its width and wires the click
    ''' handlers. Errors are swallowed, so a failure leaves the form open with its default layout.
    ''' </summary>
    Private Sub Form_Loading(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' Manual start position is needed for the Location below to take effect, rather than a
            ' placement chosen by the system.
            Me.StartPosition = FormStartPosition.Manual
            Dim location As New Point(0, 0)
            Me.Location = location
            ' Makes this form a child window of PhotoRT, so the placement and bring-to-front calls
            ' elsewhere work inside the parent's area.
            Me.MdiParent = PhotoRT

            Me.Width = FixedFormWidth
            PhotoRT.UpdateMainMenuItemsVisibility()

            ' Wired once at load time. Controls created after this point do not get Control_Click.
            HandleClickRecursive(Me)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Walks the control tree depth-first and attaches Control_Click to the container and to every
    ''' control under it, so a click anywhere on the form brings it forward.
    ''' </summary>
    Protected Sub HandleClickRecursive(ByVal Container As Control)
        AddHandler Container.Click, AddressOf Control_Click

        For Each ctrl As Control In Container.Controls
            AddHandler ctrl.Click, AddressOf Control_Click
            HandleClickRecursive(ctrl)
        Next
    End Sub

    ''' <summary>
    ''' Click events do not travel from a child control up to the form, which is why every control
    ''' gets this handler.
    ''' </summary>
    Private Sub Control_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.BringToFront()
        ' The position dialog opened by the click (Sort by distance from...) stays in front.
        If mLocationForm IsNot Nothing AndAlso Not mLocationForm.IsDisposed Then mLocationForm.BringToFront()
    End Sub

    ''' <summary>
    ''' Runs in this order: restore the full dictionary, save, dispose, then collect memory. Every
    ''' failure is swallowed so that closing is never blocked.
    ''' </summary>
    Private Sub Form_Close(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        Try

            ' Under Mono FormClosing runs a second time during Dispose; the first pass did it all.
            If mClosing Then Exit Sub
            mClosing = True
            ' With the FOV filter on, the full set is saved, not the filtered one.
            If IsSomething(mOriginalIDCardDict) Then PhotoRT.mIDCardsMemory.IDCardDict = mOriginalIDCardDict
            ' Resets a wait cursor that an operation still running may have left on.
            WaitCursor(False)

            ' Save mIDCardsMemory to file
            PhotoRT.mIDCardsMemory.SaveToFile()

            ' 2 next lines are necessary to clean-up parent-child relationship
            Me.Dispose()
            Application.DoEvents()

            CollectMemory()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Activation and the start of a resize both go through PhotoRT.ExtendedBringToFront, so this
    ''' form comes forward whichever way the user reaches it.
    ''' </summary>
    Private Sub Form_Activate(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Activated
        PhotoRT.ExtendedBringToFront(Me)
    End Sub

    Private Sub Form_ResizeEnd(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd

        Try

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Fits the grid to a whole number of rows within the new window height, puts the button panel
    ''' under the last row, sets up the scroll bar for that page size and refills the page. The
    ''' width is put back to FixedFormWidth.
    ''' </summary>
    Private Sub Form_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Resize

        ' Typically called when form opens and maximizes, rather than Form_ResizeEnd()
        If Not DGV_Initialized OrElse FixedFormHeight = 0 Then Exit Sub
        If ByPassResizeCall Then Exit Sub

        ' Set DGV.Height
        Dim WindowsFrameAndTitleHeight As Integer = SystemInformation.BorderSize.Height + _
                                            SystemInformation.FrameBorderSize.Height + _
                                            SystemInformation.CaptionHeight + _
                                            SY(6)

        ' Example: with a grid height of 740 and rowHeight 18, the next step gives CInt(Min(740 /
        ' 18 - 1, NbrDictEntries)) = CInt(40.1) = 40 rows when there are at least 41 cards. With
        ' 12 cards it gives 12, and the grid shrinks to fit them. CInt rounds to the nearest whole
        ' number, so 40.6 would give 41.
        DGV.Height = Me.Height - Panel1.Height - WindowsFrameAndTitleHeight

        ' Set the number of rows that can be shown in the DGV
        NbrAllowedRows = CInt(Min(DGV.Height / rowHeight - 1, NbrDictEntries))

        ' Adjust DGV.Height so that it exactly fits the required number of rows, the header and the border
        Dim AdjustedHeight As Integer = NbrAllowedRows * rowHeight + DGV.ColumnHeadersHeight + DGV.Height - DGV.ClientSize.Height
        ' The height is the rows, plus the header, plus the grid's non-client part (Height minus
        ' ClientSize.Height). For example, 40 × 18 + a header of 23 + a border of 2 = 745.
        DGV.Height = AdjustedHeight
        ' The button panel starts right under the last row; the grid is taken to sit at the top of
        ' the form.
        Panel1.Top = DGV.Height

        ' Adjust the form height if required for full display
        ByPassResizeCall = True
        ' Max lets the window only grow here, and only when the fitted rows, panel and frame need
        ' more room. The guard around this line stops the Resize it raises from running this
        ' method again.
        Me.Height = CInt(Max(Me.Height, AdjustedHeight + Panel1.Height + WindowsFrameAndTitleHeight))
        ByPassResizeCall = False
        ' Set the scroll bar's Maximum
        CustomScrollBar1.Maximum = NbrDictEntries - NbrAllowedRows

        ' Set the scroll bar's position and height
        CustomScrollBar1.Height = DGV.Height
        ' The bar sits right of the grid with the grid's height, so one bar position covers one
        ' page.
        CustomScrollBar1.Left = DGV.Width
        ' Rows beyond a smaller page would go on showing cards of the old one.
        If DGV.RowCount > NbrAllowedRows Then DGV.RowCount = CInt(Max(0, NbrAllowedRows))
        ByPassResizeCall = True
        ' Refills the page at the new size. The guard matters because DGV_Populate calls Me.Show
        ' and can call DGV_SetHeight, either of which may raise Resize.
        DGV_Populate()
        ByPassResizeCall = False

        ' Set DGV.Width
        Dim WindowsVerticalBorderWidth As Integer = SystemInformation.BorderSize.Width + 2 * SystemInformation.FrameBorderSize.Width + SX(8)
        ' Any width the user drags to is undone here. The grid then takes the fixed width less the
        ' scroll bar and the window border.
        Me.Width = FixedFormWidth
        DGV.Width = Me.Width - CustomScrollBar1.Width - WindowsVerticalBorderWidth
        Panel1.Width = Me.Width

    End Sub

    ''' <summary>
    ''' OnResize raises Resize, so Initialize, the delete handler and ResizeIfSizedForNoCards run
    ''' the Form_Resize logic without the user touching the window.
    ''' </summary>
    Public Sub PerformResize()
        OnResize(EventArgs.Empty)
    End Sub

    Private Sub Form_ResizeBegin(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeBegin

        Try
            PhotoRT.ExtendedBringToFront(Me)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The order matters. The height and FixedFormHeight come first, then the columns
    ''' (DGV_Initialize), then the first page, then PerformResize. PerformResize can only run once
    ''' DGV_Initialized and FixedFormHeight are set, and DGV_AddRow needs the combo columns to
    ''' exist.
    ''' </summary>
    Public Sub Initialize()

        ' Make the ID Cards folder and its Inactives folder on a first start
        CreateSubfolderWithPermissionsOfParentFolder(PhotoRT.IDCardsFolder & "\Inactives")

        ' Set the proper form height; a list that starts empty must not size it again at its first row
        DGV_SetHeight()
        DGVHeightSet = True

        ' Position the form within Zentatia main form
        ParentChildWindowPlacement(PhotoRT, Me, eWindowPlacementMethod.cTopLeftPlacement)

        ' Initialize scrollbar
        CustomScrollBar1.Maximum = NbrDictEntries - NbrAllowedRows

        ' Initialize the Row selection manager
        mRowSelectionManager.SetDGV(DGV)
        ' The first page shows the first card; DGV_Populate later keeps the scroll bar in step
        ' with this index.
        StartIndexShown = 0

        ' scroll to top
        CustomScrollBar1.Value = NbrDictEntries - StartIndexShown + NbrAllowedRows

        ' Initialize DGV
        DGV_Initialize()

        ' Populate DGV
        DGV_Populate()

        ' Give DGV correct width
        DGV_CalculateWidth()

        ' Fit the rows to the form and put the buttons below them
        PerformResize()

        ' Make sure that no rows are selected after initial DGV population
        DGV.ClearSelection()

        ' Remove entries with empty StarNames, if any exist
        DGV_RemoveEntriesWithEmptyStarNames()

        ' Adjust different text boxes size to match column widths
        Search_TB.Width = DGV.Columns(0).Width
        ' The search box matches the first column, which holds target names, and its button sits
        ' just to its right.
        Search_Btn.Left = Search_TB.Width + SX(5)

        ' Initialize all drop down buttons
        InitializeDropDownButtons()

    End Sub

    ''' <summary>
    ''' Called once, at the end of Initialize. Each call builds a new ContextMenuStrip and assigns
    ''' it to its button, replacing any earlier menu instead of adding to it.
    ''' </summary>
    Private Sub InitializeDropDownButtons()
        Initialize_Filter_DDBTN()
        Initialize_SetStatus_DDBTN()
        Initialize_Delete_DDBTN()
        Initialize_Import_DDBTN()
        Initialize_Export_DDBTN()
        Initialize_OpenCard_DDBTN()
    End Sub

    ''' <summary>
    ''' Menu items are bound to their handlers by name through AddContextMenuItem.
    ''' </summary>
    Private Sub Initialize_Filter_DDBTN()
        Dim newMenu As New ContextMenuStrip
        Filter_DDBtn.ContextMenuStrip = newMenu

        AddContextMenuItem(newMenu, "Off", NameOf(Off_Handler))
        AddContextMenuItem(newMenu, "ID Cards in FOV...", NameOf(ID_Cards_in_FOV_Handler))
    End Sub

    ''' <summary>
    ''' Does nothing when no filter is on. Otherwise it restores the full dictionary and clears the
    ''' grid rows, because DGV_Populate only overwrites rows and would leave rows from the filtered
    ''' page below a shorter list. DGV_ScrollToTop then refills from the first card and clears the
    ''' selection.
    ''' </summary>
    Private Sub Off_Handler(sender As Object, e As EventArgs)
        Try
            If IsSomething(mOriginalIDCardDict) Then
                PhotoRT.mIDCardsMemory.IDCardDict = mOriginalIDCardDict
                mOriginalIDCardDict = Nothing
                DGV.Rows.Clear()
                DGV_ScrollToTop()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' A second filter would overwrite mOriginalIDCardDict with the filtered set and lose the full
    ''' one, so the user must turn the filter off first. The position dialog is opened with True
    ''' here and with False by SortByDistanceFrom_Btn_Click; that is the only difference between the
    ''' two uses.
    ''' </summary>
    Private Sub ID_Cards_in_FOV_Handler(sender As Object, e As EventArgs)
        Try
            If IsSomething(mOriginalIDCardDict) Then
                MsgBox("Turn filter off before starting a new Filter operation", MsgBoxStyle.Exclamation, "Zentatia " & ConvertZentatiaProductVersionToAutoUpdaterVersion())
                Exit Sub
            End If
            mLocationForm = New RaDeForm
            mLocationForm.Initialize(Me, True)
            mLocationForm.Show()
            ParentChildWindowPlacement(Me, mLocationForm, eWindowPlacementMethod.cBottomLeftPlacement)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reads the position entered in the RaDeForm dialog from PhotoRT.PM.IDCard, keeps only the
    ''' cards whose target lies in that field of view, and swaps the result in as the live
    ''' dictionary. Any parse or lookup failure is swallowed before the swap, and the list stays
    ''' unfiltered.
    ''' </summary>
    Public Sub ID_Cards_in_FOV_int()
        Try
            Dim array_StarName_Ra_Dec() As String = PhotoRT.PM.IDCard.RaDePosition_StarName.Split(CChar(" "))
            ' The position string holds RA then Dec in decimal degrees, separated by a single
            ' space. For example, "150.5 -12.25" gives RA 150.5 and Dec -12.25. CType parses with
            ' the current culture, so the decimal separator has to match it.
            Dim Ra_DegDec As Double = CType(array_StarName_Ra_Dec(0), Double)
            Dim Dec_DegDec As Double = CType(array_StarName_Ra_Dec(1), Double)

            ' Retrieve position and size of the FOV
            Dim fovWidth As Double = PhotoRT.PM.IDCard.RaDePosition_FOVwidth
            Dim fovHeight As Double = PhotoRT.PM.IDCard.RaDePosition_FOVheight
            Dim fovRollAngle As Double = PhotoRT.PM.IDCard.RaDePosition_FOVroll

            ' Find the IDCards in the specified FOV
            Dim IDCardsInFOVdictionary As Dictionary(Of String, IDCard) = ExtractEntriesInFOV(PhotoRT.mIDCardsMemory.IDCardDict,
                                                                                              Ra_DegDec,
                                                                                              Dec_DegDec,
                                                                                              fovWidth,
                                                                                              fovHeight,
                                                                                              fovRollAngle)

            ' Set the filter in mIDCardsMemory
            mOriginalIDCardDict = PhotoRT.mIDCardsMemory.IDCardDict
            ' The subset holds the same IDCard objects as the full set, so in-place edits made to
            ' a card while filtered also show once the filter is off.
            PhotoRT.mIDCardsMemory.IDCardDict = IDCardsInFOVdictionary

            ' The page may now be shorter than the grid, and DGV_Populate only overwrites rows, so
            ' the old rows are removed first.
            DGV.Rows.Clear()

            DGV_ScrollToTop()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Returns a new dictionary holding every card whose target star passes IsStarInFOV, under the
    ''' same key and in the same order as the input. The IDCard objects are shared, not copied, and
    ''' an empty input gives an empty result.
    ''' </summary>
    Private Function ExtractEntriesInFOV(IDCardDict As Dictionary(Of String, IDCard),
                                ByVal fovRA As Double, ByVal fovDEC As Double,
                                ByVal fovWidth As Double, ByVal fovHeight As Double,
                                ByVal rollAngle As Double) As Dictionary(Of String, IDCard)

        Dim ExtractedIDCardDict As New Dictionary(Of String, IDCard)

        For Each IDCardEntry As KeyValuePair(Of String, IDCard) In IDCardDict

            Dim IDCardDictEntry As IDCard = IDCardEntry.Value
            Dim theStar As APR.PhotometricStar = IDCardDictEntry.TargetStar

            If IsStarInFOV(theStar.RAd, theStar.DEd, fovRA, fovDEC, fovWidth, fovHeight, rollAngle) Then
                ExtractedIDCardDict.Add(IDCardEntry.Key, IDCardDictEntry)
            End If

        Next

        Return ExtractedIDCardDict

    End Function


    Private Sub Initialize_OpenCard_DDBTN()
        Dim newMenu As New ContextMenuStrip
        OpenCard_DDBtn.ContextMenuStrip = newMenu

        AddContextMenuItem(newMenu, "ID Card", NameOf(OpenIDCard_Handler))
        AddContextMenuItem(newMenu, "Png Image", NameOf(OpenPngImage_Handler))
    End Sub

    ''' <summary>
    ''' For each selected index, opens an IDCardPngForm and runs its search for the card's target
    ''' name, as DGV_CellDoubleClick does for a single row. The key list is rebuilt for each card.
    ''' An index past the end of the dictionary throws, and the Catch ends the loop after resetting
    ''' the cursor.
    ''' </summary>
    Private Sub OpenIDCard_Handler(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            If mRowSelectionManager.ListOfSelectedRowIndices.Count = 0 Then
                Exit Sub
            End If

            WaitCursor(True)
            Dim NbrOfIDCardsOpened As Integer = 0
            For Each SelectedRowIndex As Integer In mRowSelectionManager.ListOfSelectedRowIndices
                ' Retrieve the StarName
                Dim TheList As New List(Of String)(PhotoRT.mIDCardsMemory.IDCardDict.Keys)
                Dim KeyString As String = TheList(SelectedRowIndex)

                ' Get the IDCard and StarName from the Dictionary
                Dim theIDCard As IDCard = PhotoRT.mIDCardsMemory.IDCardDict(KeyString)
                Dim theStarName As String = theIDCard.TargetName

                ' Open the corresponding ID Card
                Dim frm As New IDCardPngForm
                frm.Show()
                ' Initialize follows Show here, as in DGV_CellDoubleClick. The name is put in the
                ' form's text box only after both have run.
                frm.Initialize()

                frm.VarStarName_TB.Text = theStarName
                frm.VarStarName_TB.Refresh()

                frm.Search_Btn.PerformClick()

                NbrOfIDCardsOpened += 1
            Next

            If NbrOfIDCardsOpened = 0 Then
                MsgBox("No ID Cards selected", MsgBoxStyle.OkOnly, "Zentatia " & ConvertZentatiaProductVersionToAutoUpdaterVersion())
            End If
            WaitCursor(False)

        Catch ex As Exception
            WaitCursor(False)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the PNG stored next to each selected card's XML, in the Inactives subfolder for
    ''' inactive cards. Missing files are skipped, and a message appears only when none of the
    ''' selected cards had a PNG.
    ''' </summary>
    Private Sub OpenPngImage_Handler(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            If mRowSelectionManager.ListOfSelectedRowIndices.Count = 0 Then
                Exit Sub
            End If

            WaitCursor(True)
            Dim NbrOfIDCardsOpened As Integer = 0

            For Each SelectedRowIndex As Integer In mRowSelectionManager.ListOfSelectedRowIndices
                ' Retrieve the StarName
                Dim TheList As New List(Of String)(PhotoRT.mIDCardsMemory.IDCardDict.Keys)
                Dim KeyString As String = TheList(SelectedRowIndex)

                ' Get the IDCard and StarName from the Dictionary
                Dim theIDCard As IDCard = PhotoRT.mIDCardsMemory.IDCardDict(KeyString)
                Dim theStarName As String = theIDCard.TargetName
                Dim isActive As Boolean = theIDCard.Active

                Dim thePngPath As String
                If isActive Then
                    thePngPath = PhotoRT.IDCardsFolder & "\" & theStarName & ".png"
                Else
                    thePngPath = PhotoRT.IDCardsFolder & "\Inactives\" & theStarName & ".png"
                End If

                Try
                    ' Open the corresponding Png image
                    If FileExists(thePngPath) Then
                        Dim Viewer As New SimplePngViewer(thePngPath)
                        ' Only successfully created viewers are counted, so the "No Png images
                        ' found" message means none was opened.
                        NbrOfIDCardsOpened += 1
                    End If
                Catch ex As Exception

                End Try

            Next

            If NbrOfIDCardsOpened = 0 Then
                MsgBox("No Png images found", MsgBoxStyle.OkOnly, "Zentatia " & ConvertZentatiaProductVersionToAutoUpdaterVersion())
            End If
            WaitCursor(False)

        Catch ex As Exception
            WaitCursor(False)
        End Try
    End Sub

    Private Sub Initialize_SetStatus_DDBTN()
        Dim newMenu As New ContextMenuStrip
        SetStatus_DDBtn.ContextMenuStrip = newMenu

        AddContextMenuItem(newMenu, "Active", NameOf(Active_Handler))
        AddContextMenuItem(newMenu, "Inactive", NameOf(Inactive_Handler))
    End Sub

    ''' <summary>
    ''' Moves each selected inactive card's XML and PNG from Inactives back to the main folder and
    ''' marks it active in memory. Cards already active are skipped. An empty selection simply
    ''' leaves the loop without changes.
    ''' </summary>
    Private Sub Active_Handler(sender As Object, e As EventArgs)
        Try
            Dim ChangeMade As Boolean = False

            ' Retrieve the StarName
            For Each SelectedRowIndex As Integer In mRowSelectionManager.ListOfSelectedRowIndices
                Dim TheList As New List(Of String)(PhotoRT.mIDCardsMemory.IDCardDict.Keys)
                Dim KeyString As String = TheList(SelectedRowIndex)

                ' Get the IDCard and StarName from the Dictionary
                Dim theIDCard As IDCard = PhotoRT.mIDCardsMemory.IDCardDict(KeyString)
                Dim theStarName As String = theIDCard.TargetName
                Dim isActive As Boolean = theIDCard.Active

                ' Skip ID Cards that are already active
                If isActive Then
                    Continue For
                End If

                ' Move XML from inactives folder to active folder
                Dim XMLinactivesPath As String = PhotoRT.IDCardsFolder & "\Inactives\" & theStarName & ".xml"
                Dim XMLactivePath As String = PhotoRT.IDCardsFolder & "\" & theStarName & ".xml"

                Dim PNGinactivesPath As String = PhotoRT.IDCardsFolder & "\Inactives\" & theStarName & ".png"
                Dim PNGactivePath As String = PhotoRT.IDCardsFolder & "\" & theStarName & ".png"

                Try
                    ' MoveFile throws when the source is missing or the target already exists.
                    ' Each move has its own Try, so the PNG move is still tried, and the memory
                    ' state is still updated, when the XML move fails.
                    My.Computer.FileSystem.MoveFile(XMLinactivesPath, XMLactivePath)
                Catch ex As Exception

                End Try
                Try
                    My.Computer.FileSystem.MoveFile(PNGinactivesPath, PNGactivePath)
                Catch ex As Exception

                End Try

                ' Update status in mIDCardsMemory
                PhotoRT.mIDCardsMemory.UpdateIDCardState(theStarName, True)

                ' Any card that was inactive counts as a change, whether or not its files moved.
                ChangeMade = True

            Next

            If ChangeMade Then
                ' Refills the page so the Status column shows the new state, then saves the memory
                ' file.
                DGV_Populate()
                ' Save mIDCardsMemory to file
                PhotoRT.mIDCardsMemory.SaveToFile()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Mirror of Active_Handler: moves the selected active cards' files into Inactives and marks
    ''' them inactive in memory. Cards already inactive are skipped.
    ''' </summary>
    Private Sub Inactive_Handler(sender As Object, e As EventArgs)
        Try
            Dim ChangeMade As Boolean = False

            ' Retrieve the StarName
            For Each SelectedRowIndex As Integer In mRowSelectionManager.ListOfSelectedRowIndices
                Dim TheList As New List(Of String)(PhotoRT.mIDCardsMemory.IDCardDict.Keys)
                Dim KeyString As String = TheList(SelectedRowIndex)

                ' Get the IDCard and StarName from the Dictionary
                Dim theIDCard As IDCard = PhotoRT.mIDCardsMemory.IDCardDict(KeyString)
                Dim theStarName As String = theIDCard.TargetName
                Dim isActive As Boolean = theIDCard.Active

                ' Skip ID Cards that are already inactive
                If Not isActive Then
                    Continue For
                End If

                Dim XMLactivePath, XMLinactivesPath As String
                Dim PNGactivePath, PNGinactivesPath As String

                XMLinactivesPath = PhotoRT.IDCardsFolder & "\Inactives\" & theStarName & ".xml"
                XMLactivePath = PhotoRT.IDCardsFolder & "\" & theStarName & ".xml"

                PNGinactivesPath = PhotoRT.IDCardsFolder & "\Inactives\" & theStarName & ".png"
                PNGactivePath = PhotoRT.IDCardsFolder & "\" & theStarName & ".png"

                Try
                    My.Computer.FileSystem.MoveFile(XMLactivePath, XMLinactivesPath)
                Catch ex As Exception

                End Try
                Try
                    My.Computer.FileSystem.MoveFile(PNGactivePath, PNGinactivesPath)
                Catch ex As Exception

                End Try

                ' Update status in mIDCardsMemory
                PhotoRT.mIDCardsMemory.UpdateIDCardState(theStarName, False)

                ChangeMade = True

            Next

            If ChangeMade Then
                DGV_Populate()
                ' Save mIDCardsMemory to file
                PhotoRT.mIDCardsMemory.SaveToFile()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The three star items act on the first star of each list, which is the one the row's combo
    ''' box shows.
    ''' </summary>
    Private Sub Initialize_Delete_DDBTN()
        Dim newMenu As New ContextMenuStrip
        Delete_DDBtn.ContextMenuStrip = newMenu

        AddContextMenuItem(newMenu, "Complete ID Card", NameOf(Complete_ID_Card_Handler))
        AddContextMenuItem(newMenu, "Selected Ref Star", NameOf(Ref_Stars_Handler))
        AddContextMenuItem(newMenu, "Check Star", NameOf(Check_Star_Handler))
        AddContextMenuItem(newMenu, "Selected Comp Star", NameOf(Comp_Stars_Handler))
        AddContextMenuItem(newMenu, "Png Image", NameOf(Png_Image_Handler))
        AddContextMenuItem(newMenu, "Comment", NameOf(Comment_Handler))
    End Sub

    ''' <summary>
    ''' After a Yes/No prompt, deletes each selected card's XML and PNG and its memory entry, and
    ''' blanks its grid row. Then it clears the selection, refills the page, saves and resizes the
    ''' grid to the smaller count.
    ''' </summary>
    Private Sub Complete_ID_Card_Handler(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            If mRowSelectionManager.ListOfSelectedRowIndices.Count = 0 Then
                Exit Sub
            End If

            ' Make sure the user really wants to erase the id cards
            Dim Resp As MsgBoxResult
            ' Only the wording differs, singular for one card and plural for more.
            If mRowSelectionManager.ListOfSelectedRowIndices.Count = 1 Then
                Resp = MsgBox(mRowSelectionManager.ListOfSelectedRowIndices.Count.ToString & " ID Card will be deleted. This operation can not be undone. Do you want to proceed?", MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation Or MsgBoxStyle.DefaultButton1, "Warning")
            Else
                Resp = MsgBox(mRowSelectionManager.ListOfSelectedRowIndices.Count.ToString & " ID Cards will be deleted. This operation can not be undone. Do you want to proceed?", MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation Or MsgBoxStyle.DefaultButton1, "Warning")
            End If
            If Resp = MsgBoxResult.No Then
                Exit Sub
            End If

            WaitCursor(True)
            Dim ChangeMade As Boolean = False

            ' Retrieve the StarName
            mRowSelectionManager.ListOfSelectedRowIndices.Sort()
            mRowSelectionManager.ListOfSelectedRowIndices.Reverse() ' reverse the list so that we always delete starts for the largest index. This will ensure that the entries in the list of remaining selected rows remain valid
            ' DeleteIDCard changes IDCardDict, and TheList is rebuilt from it on every pass.
            ' Processing the highest index first keeps the lower indices that are still pending
            ' pointing at the same cards. Sort and Reverse work in place, so the selection list
            ' stays in descending order after this handler.
            For Each SelectedRowIndex As Integer In mRowSelectionManager.ListOfSelectedRowIndices
                Dim TheList As New List(Of String)(PhotoRT.mIDCardsMemory.IDCardDict.Keys)
                ' The key list is rebuilt after every DeleteIDCard. It is read by an index that is
                ' still valid only because the higher indices were processed first.
                Dim KeyString As String = TheList(SelectedRowIndex)

                ' Get the IDCard and StarName from the Dictionary
                Dim theIDCard As IDCard = PhotoRT.mIDCardsMemory.IDCardDict(KeyString)
                Dim theStarName As String = theIDCard.TargetName
                Dim isActive As Boolean = theIDCard.Active

                ' Delete the XML file
                Dim XMLfilePath, PNGfilePath As String
                If isActive Then
                    XMLfilePath = PhotoRT.IDCardsFolder & "\" & theStarName & ".xml"
                    PNGfilePath = PhotoRT.IDCardsFolder & "\" & theStarName & ".png"
                Else
                    XMLfilePath = PhotoRT.IDCardsFolder & "\Inactives\" & theStarName & ".xml"
                    PNGfilePath = PhotoRT.IDCardsFolder & "\Inactives\" & theStarName & ".png"
                End If

                Try
                    My.Computer.FileSystem.DeleteFile(XMLfilePath)
                    ' DeleteFile throws for a file that is not there, so ChangeMade records that
                    ' at least one of the selected cards' files was actually deleted.
                    ChangeMade = True
                Catch ex As Exception

                End Try
                Try
                    My.Computer.FileSystem.DeleteFile(PNGfilePath)
                    ChangeMade = True
                Catch ex As Exception

                End Try

                ' Delete entry from mIDCardsMemory
                PhotoRT.mIDCardsMemory.DeleteIDCard(theStarName)

                ' Erase row in DGV
                DGV_EraseRow(SelectedRowIndex - StartIndexShown)

            Next

            ' The deleted cards' indices now point at other cards.
            mRowSelectionManager.Clear()

            If ChangeMade Then
                DGV_Populate()
                ' Save mIDCardsMemory to file
                PhotoRT.mIDCardsMemory.SaveToFile()
                ' Deleting cards can lower the number of rows that fit under the Min in
                ' Form_Resize. DGV_Populate has already refreshed NbrDictEntries, so the resize
                ' uses the new count.
                PerformResize()
            End If

            WaitCursor(False)

        Catch ex As Exception
            WaitCursor(False)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the first Ref star of each selected card, which is the one the row's combo box
    ''' shows: DGV_AddRow displays Items(0), and ComboBox_SelectedIndexChanged moves a chosen star
    ''' to the front of the list. The card is then written back to its XML file.
    ''' </summary>
    Private Sub Ref_Stars_Handler(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            If mRowSelectionManager.ListOfSelectedRowIndices.Count = 0 Then
                Exit Sub
            End If

            WaitCursor(True)

            Dim ChangeMade As Boolean = False

            ' Retrieve the StarName
            For Each SelectedRowIndex As Integer In mRowSelectionManager.ListOfSelectedRowIndices

                Dim TheList As New List(Of String)(PhotoRT.mIDCardsMemory.IDCardDict.Keys)
                Dim KeyString As String = TheList(SelectedRowIndex)

                ' Get the IDCard and StarName from the Dictionary
                Dim theIDCard As IDCard = PhotoRT.mIDCardsMemory.IDCardDict(KeyString)
                Dim theStarName As String = theIDCard.TargetName
                Dim isActive As Boolean = theIDCard.Active

                ' Remove the selected Ref star from the IDCard's ListOfRefStars; a card without any is passed over
                If theIDCard.ListOfRefStars.Count = 0 Then Continue For
                ' With ListOfRefStars = {A, B, C} this leaves {B, C}, and B becomes the star the
                ' combo shows after the page is refilled.
                theIDCard.ListOfRefStars.Remove(theIDCard.ListOfRefStars.Item(0))
                ' Update the IDCard in mIDCardsMemory 
                PhotoRT.mIDCardsMemory.UpdateIDCardRefStars(theStarName, theIDCard.ListOfRefStars)
                ChangeMade = True

                ' Save IDCard to file
                Dim TheFile As String
                If isActive Then
                    TheFile = PhotoRT.IDCardsFolder & "\" & theStarName & ".xml"
                Else
                    TheFile = PhotoRT.IDCardsFolder & "\Inactives\" & theStarName & ".xml"
                End If

                ' The whole card is rewritten to the XML file in the folder that matches its
                ' status.
                Dim IDCardWriter As New IDCardWriter
                IDCardWriter.SaveIDCard(theIDCard, TheFile)
            Next

            If ChangeMade Then
                DGV_Populate()
                ' Save mIDCardsMemory to file
                PhotoRT.mIDCardsMemory.SaveToFile()
            End If

            WaitCursor(False)
        Catch ex As Exception
            WaitCursor(False)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the check star from the card object and from the memory, then rewrites the card's XML
    ''' file. Cards without a check star are processed the same way.
    ''' </summary>
    Private Sub Check_Star_Handler(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            If mRowSelectionManager.ListOfSelectedRowIndices.Count = 0 Then
                Exit Sub
            End If

            WaitCursor(True)

            Dim ChangeMade As Boolean = False

            ' Retrieve the StarName
            For Each SelectedRowIndex As Integer In mRowSelectionManager.ListOfSelectedRowIndices

                Dim TheList As New List(Of String)(PhotoRT.mIDCardsMemory.IDCardDict.Keys)
                Dim KeyString As String = TheList(SelectedRowIndex)

                ' Get the IDCard and StarName from the Dictionary
                Dim theIDCard As IDCard = PhotoRT.mIDCardsMemory.IDCardDict(KeyString)
                Dim theStarName As String = theIDCard.TargetName
                Dim isActive As Boolean = theIDCard.Active

                ' Remove the Check star from the IDCard
                theIDCard.CheckStar = Nothing
                ' Update the IDCard in mIDCardsMemory 
                PhotoRT.mIDCardsMemory.IDCardRemoveCheckStar(theStarName)
                ChangeMade = True

                ' Save IDCard to file
                Dim TheFile As String
                If isActive Then
                    TheFile = PhotoRT.IDCardsFolder & "\" & theStarName & ".xml"
                Else
                    TheFile = PhotoRT.IDCardsFolder & "\Inactives\" & theStarName & ".xml"
                End If

                Dim IDCardWriter As New IDCardWriter
                IDCardWriter.SaveIDCard(theIDCard, TheFile)
            Next

            If ChangeMade Then
                DGV_Populate()
                ' Save mIDCardsMemory to file
                PhotoRT.mIDCardsMemory.SaveToFile()
            End If

            WaitCursor(False)
        Catch ex As Exception
            WaitCursor(False)
        End Try
    End Sub

    ''' <summary>
    ''' Same as Ref_Stars_Handler, applied to ListOfCompStars, which is shown in grid column 10.
    ''' </summary>
    Private Sub Comp_Stars_Handler(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            If mRowSelectionManager.ListOfSelectedRowIndices.Count = 0 Then
                Exit Sub
            End If

            WaitCursor(True)

            Dim ChangeMade As Boolean = False

            ' Retrieve the StarName
            For Each SelectedRowIndex As Integer In mRowSelectionManager.ListOfSelectedRowIndices

                Dim TheList As New List(Of String)(PhotoRT.mIDCardsMemory.IDCardDict.Keys)
                Dim KeyString As String = TheList(SelectedRowIndex)

                ' Get the IDCard and StarName from the Dictionary
                Dim theIDCard As IDCard = PhotoRT.mIDCardsMemory.IDCardDict(KeyString)
                Dim theStarName As String = theIDCard.TargetName
                Dim isActive As Boolean = theIDCard.Active

                ' Remove the selected Comp star from the IDCard's ListOfCompStars; a card without any is passed over
                If theIDCard.ListOfCompStars.Count = 0 Then Continue For
                theIDCard.ListOfCompStars.Remove(theIDCard.ListOfCompStars.Item(0))
                ' Update the IDCard in mIDCardsMemory 
                PhotoRT.mIDCardsMemory.UpdateIDCardCompStars(theStarName, theIDCard.ListOfCompStars)
                ChangeMade = True

                ' Save IDCard to file
                Dim TheFile As String
                If isActive Then
                    TheFile = PhotoRT.IDCardsFolder & "\" & theStarName & ".xml"
                Else
                    TheFile = PhotoRT.IDCardsFolder & "\Inactives\" & theStarName & ".xml"
                End If

                Dim IDCardWriter As New IDCardWriter
                IDCardWriter.SaveIDCard(theIDCard, TheFile)
            Next

            If ChangeMade Then
                DGV_Populate()
                ' Save mIDCardsMemory to file
                PhotoRT.mIDCardsMemory.SaveToFile()
            End If

            WaitCursor(False)
        Catch ex As Exception
            WaitCursor(False)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the PNG of each selected card and reports how many were deleted. The XML files and
    ''' the memory entries are left untouched.
    ''' </summary>
    Private Sub Png_Image_Handler(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            If mRowSelectionManager.ListOfSelectedRowIndices.Count = 0 Then
                Exit Sub
            End If

            WaitCursor(True)

            Dim ChangeMade As Boolean = False
            Dim NbrOfPngFilesErased As Integer = 0

            ' Retrieve the StarName
            For Each SelectedRowIndex As Integer In mRowSelectionManager.ListOfSelectedRowIndices

                Dim TheList As New List(Of String)(PhotoRT.mIDCardsMemory.IDCardDict.Keys)
                Dim KeyString As String = TheList(SelectedRowIndex)

                ' Get the IDCard and StarName from the Dictionary
                Dim theIDCard As IDCard = PhotoRT.mIDCardsMemory.IDCardDict(KeyString)
                Dim theStarName As String = theIDCard.TargetName
                Dim isActive As Boolean = theIDCard.Active

                ' Delete the PNG file
                Dim PNGfilePath As String
                If isActive Then
                    PNGfilePath = PhotoRT.IDCardsFolder & "\" & theStarName & ".png"
                Else
                    PNGfilePath = PhotoRT.IDCardsFolder & "\Inactives\" & theStarName & ".png"
                End If

                Try
                    ' A missing PNG throws here and is not counted.
                    My.Computer.FileSystem.DeleteFile(PNGfilePath)
                    NbrOfPngFilesErased += 1
                    ChangeMade = True
                Catch ex As Exception

                End Try

            Next

            If ChangeMade Then
                DGV_Populate()
                ' ChangeMade implies at least one deletion, so the Else branch covers exactly one
                ' file.
                If NbrOfPngFilesErased > 1 Then
                    MsgBox(NbrOfPngFilesErased.ToString & " Png files successfully deleted", MsgBoxStyle.OkOnly, "Zentatia " & ConvertZentatiaProductVersionToAutoUpdaterVersion())
                Else
                    MsgBox("1 Png file successfully deleted", MsgBoxStyle.OkOnly, "Zentatia " & ConvertZentatiaProductVersionToAutoUpdaterVersion())
                End If
            Else
                MsgBox("No Png files deleted", MsgBoxStyle.OkOnly, "Zentatia " & ConvertZentatiaProductVersionToAutoUpdaterVersion())
            End If

            WaitCursor(False)
        Catch ex As Exception
            WaitCursor(False)
        End Try
    End Sub

    ''' <summary>
    ''' Empties the Comment node in each selected card's XML file and the comment in memory, then
    ''' refills the page and saves.
    ''' </summary>
    Private Sub Comment_Handler(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            If mRowSelectionManager.ListOfSelectedRowIndices.Count = 0 Then
                Exit Sub
            End If

            WaitCursor(True)

            Dim ChangeMade As Boolean = False

            ' Retrieve the StarName
            For Each SelectedRowIndex As Integer In mRowSelectionManager.ListOfSelectedRowIndices

                Dim TheList As New List(Of String)(PhotoRT.mIDCardsMemory.IDCardDict.Keys)
                Dim KeyString As String = TheList(SelectedRowIndex)

                ' Get the IDCard and StarName from the Dictionary
                Dim theIDCard As IDCard = PhotoRT.mIDCardsMemory.IDCardDict(KeyString)
                Dim theStarName As String = theIDCard.TargetName
                Dim isActive As Boolean = theIDCard.Active

                ' Erase the comment
                ' Update xml file
                Dim theComment As String = theIDCard.Comment ' save comment in case the update of the cml file fails

                Dim TheFile As String
                If isActive Then
                    TheFile = PhotoRT.IDCardsFolder & "\" & theStarName & ".xml"
                Else
                    TheFile = PhotoRT.IDCardsFolder & "\Inactives\" & theStarName & ".xml"
                End If

                Try
                    ' A failed file update is swallowed, and the memory comment is still cleared
                    ' below.
                    ReWriteCommentNodeInXmlFile(TheFile, "")
                Catch ex As Exception

                End Try

                ' Update IDCard in memory
                PhotoRT.mIDCardsMemory.UpdateIDCardComment(theStarName, "") ' erase the comment
                ChangeMade = True

            Next

            If ChangeMade Then
                DGV_Populate()
                ' Save mIDCardsMemory to file
                PhotoRT.mIDCardsMemory.SaveToFile()
            End If

            WaitCursor(False)
        Catch ex As Exception
            WaitCursor(False)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the card XML, sets the text of /Settings/AAVSOinfo/Comment and saves the file in
    ''' place. Load throws for a missing or malformed file, and the callers catch this.
    ''' </summary>
    Private Sub ReWriteCommentNodeInXmlFile(ByVal TheFile As String, ByVal NewComment As String)

        Dim document As New XmlDocument
        ' With no resolver, Load fetches no external DTDs or entities that the file refers to.
        document.XmlResolver = Nothing

        document.Load(TheFile)

        Dim XmlElem As XmlElement = CType(document.SelectSingleNode("/Settings/AAVSOinfo/Comment"), XmlElement)

        ' When the node is absent the document is still saved, with its content unchanged.
        If XmlElem IsNot Nothing Then
            XmlElem.InnerText = NewComment
        End If

        ' Save the document
        document.Save(TheFile)
    End Sub


    Private Sub Initialize_Import_DDBTN()
        Dim newMenu As New ContextMenuStrip
        Import_DDBtn.ContextMenuStrip = newMenu

        AddContextMenuItem(newMenu, "From folder...", NameOf(Import_FromFolder_Handler))
        AddContextMenuItem(newMenu, "From zip file...", NameOf(Import_FromZipFile_Handler))
    End Sub

    ''' <summary>
    ''' Walks every file under the chosen folder and its subfolders. Each XML is offered to
    ''' AddIDCardFromFolder, and on success it is copied, with a PNG of the same name if there is
    ''' one, into the matching ID card folder. Files whose last folder is "Inactives" are imported
    ''' as inactive cards. PNGs are never handled on their own, only next to their XML.
    ''' </summary>
    Private Sub Import_FromFolder_Handler(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Import id cards from folder
        Try
            Dim theFolder As String = MyFolderSelector("Select folder with ID Cards and PNG images to be imported in Variable Star Database")
            Dim IDCardCount As Integer = 0

            Dim OverwriteFile As Boolean = False

            If IsSomething(theFolder) Then
                ' Subfolders are included, so the layout written by Export_ToFolder_Handler
                ' (active cards in the root, inactive ones under Inactives) is read back as it was
                ' written.
                For Each TheFile As String In Directory.GetFiles(theFolder, "*.*", SearchOption.AllDirectories)

                    ' Reset for every file, so a Yes to overwrite one card does not carry over to
                    ' the next.
                    OverwriteFile = False

                    ' Import ID cards from \Inactives folder
                    If IsLastFolderEqualTo(TheFile, "Inactives") Then
                        If Path.GetExtension(TheFile).ToUpper = ".XML" Then
                            ' The card name is the file name without its extension, for example
                            ' "Star1" for "Star1.xml". Answering No skips that XML, and with it
                            ' its PNG.
                            If PhotoRT.mIDCardsMemory.InactiveIDCardExists(RemoveFileExtension(ExtractFileNameFromPath(TheFile))) Then
                                Dim Resp As MsgBoxResult = MsgBox("ID Card of " & RemoveFileExtension(ExtractFileNameFromPath(TheFile)) & " already exists. Do you want to overwrite it?", MsgBoxStyle.YesNo, "Zentatia " & ConvertZentatiaProductVersionToAutoUpdaterVersion())
                                If Resp = MsgBoxResult.No Then
                                    Continue For
                                Else
                                    OverwriteFile = True
                                End If
                            End If
                        End If

                        ' Test to see whether the xml file is a valid ID Card. If OK
                        ' make sure the file is also copied to the Inactives folder
                        If Path.GetExtension(TheFile).ToUpper = ".XML" AndAlso Not PhotoRT.mIDCardsMemory.AddIDCardFromFolder(TheFile, OverwriteFile, Nothing) Then
                            ' Reached when AddIDCardFromFolder rejects the XML; the loop goes on
                            ' with the next file.
                            MsgBox("Import of ID Card " & ExtractFileNameFromPath(TheFile) & " failed", MsgBoxStyle.OkOnly, "Zentatia " & ConvertZentatiaProductVersionToAutoUpdaterVersion())
                        Else
                            ' Non-XML files fail the check above through AndAlso and land in this
                            ' Else, where this test filters them out.
                            If Path.GetExtension(TheFile).ToUpper = ".XML" Then
                                ' Cards taken from an Inactives folder are marked inactive in
                                ' memory, whatever state their XML holds.
                                PhotoRT.mIDCardsMemory.UpdateIDCardState(RemoveFileExtension(ExtractFileNameFromPath(TheFile)), False)

                                Dim Destination As String = PhotoRT.IDCardsFolder & "\Inactives\" & ExtractFileNameFromPath(TheFile)
                                File.Copy(TheFile, Destination, True)

                                ' Example: for "<folder>\Inactives\Star1.xml" the PNG looked for
                                ' is "<folder>\Inactives\Star1.png".
                                Dim PNGfile As String = ExtractPathFromFileName(TheFile) & "\" & RemoveFileExtension(ExtractFileNameFromPath(TheFile)) & ".png"
                                If My.Computer.FileSystem.FileExists(PNGfile) Then
                                    Destination = PhotoRT.IDCardsFolder & "\Inactives\" & RemoveFileExtension(ExtractFileNameFromPath(TheFile)) & ".png"
                                    File.Copy(PNGfile, Destination, True)
                                End If
                                IDCardCount += 1
                            End If
                        End If
                    Else ' Import ID cards from main folder
                        If Path.GetExtension(TheFile).ToUpper = ".XML" Then
                            If PhotoRT.mIDCardsMemory.IDCardExists(RemoveFileExtension(ExtractFileNameFromPath(TheFile))) Then
                                Dim Resp As MsgBoxResult = MsgBox("ID Card of " & RemoveFileExtension(ExtractFileNameFromPath(TheFile)) & " already exists. Do you want to overwrite it?", MsgBoxStyle.YesNo, "Zentatia " & ConvertZentatiaProductVersionToAutoUpdaterVersion())
                                If Resp = MsgBoxResult.No Then
                                    Continue For
                                Else
                                    OverwriteFile = True
                                End If
                            End If
                        End If

                        ' Test to see whether the xml file is a valid ID Card. If OK
                        ' make sure the file is also copied to the main folder
                        If Path.GetExtension(TheFile).ToUpper = ".XML" AndAlso Not PhotoRT.mIDCardsMemory.AddIDCardFromFolder(TheFile, OverwriteFile, Nothing) Then
                            MsgBox("Import of ID Card " & ExtractFileNameFromPath(TheFile) & " failed", MsgBoxStyle.OkOnly, "Zentatia " & ConvertZentatiaProductVersionToAutoUpdaterVersion())
                        Else
                            If Path.GetExtension(TheFile).ToUpper = ".XML" Then
                                Dim Destination As String = PhotoRT.IDCardsFolder & "\" & ExtractFileNameFromPath(TheFile)
                                File.Copy(TheFile, Destination, True)

                                Dim PNGfile As String = ExtractPathFromFileName(TheFile) & "\" & RemoveFileExtension(ExtractFileNameFromPath(TheFile)) & ".png"
                                If My.Computer.FileSystem.FileExists(PNGfile) Then
                                    Destination = PhotoRT.IDCardsFolder & "\" & RemoveFileExtension(ExtractFileNameFromPath(TheFile)) & ".png"
                                    File.Copy(PNGfile, Destination, True)
                                End If
                                IDCardCount += 1
                            End If
                        End If
                    End If
                Next

                ' Only a successful import scrolls to the last page and saves the memory file.
                If IDCardCount = 0 Then
                    MsgBox("No ID Cards found", MsgBoxStyle.Exclamation, "Zentatia " & ConvertZentatiaProductVersionToAutoUpdaterVersion())
                Else
                    DGV_ScrollToBottom()
                    PhotoRT.mIDCardsMemory.SaveToFile()
                    MsgBox("Successfully imported " & IDCardCount.ToString & " ID Cards in Variable Star Database", MsgBoxStyle.OkOnly, "Zentatia " & ConvertZentatiaProductVersionToAutoUpdaterVersion())
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Same per-file logic as Import_FromFolder_Handler, run on the contents of a zip unpacked into
    ''' a new temporary folder. The wait cursor is turned off around every dialog, so the user does
    ''' not answer prompts under a busy cursor.
    ''' </summary>
    Private Sub Import_FromZipFile_Handler(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Import id cards from zip file
        Try
            Dim theZipFile As Object = MyFileSelector(False, "Zip files (*.zip)|*.zip", "Select zip file with ID Cards to be imported in Variable Star Database", False)
            Dim IDCardCount As Integer = 0
            Dim OverwriteFile As Boolean = False

            If IsSomething(theZipFile) Then
                ' A new GUID gives a folder no earlier run has used, so the extraction never meets
                ' files left from before.
                Dim TempXtractFolder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
                CreateSubfolderWithPermissionsOfParentFolder(TempXtractFolder)

                Try
                    WaitCursor(True)
                    ' MyFileSelector returns an Object, hence the CStr.
                    System.IO.Compression.ZipFile.ExtractToDirectory(CStr(theZipFile), TempXtractFolder) 'Uncompress the zip.

                    Dim FilesForImport As List(Of String) = Directory.GetFiles(TempXtractFolder, "*.*", SearchOption.AllDirectories).ToList

                    For Each TheFile As String In FilesForImport

                        OverwriteFile = False

                        ' Import ID cards from \Inactives folder
                        If IsLastFolderEqualTo(TheFile, "Inactives") Then
                            If Path.GetExtension(TheFile).ToUpper = ".XML" Then
                                If PhotoRT.mIDCardsMemory.InactiveIDCardExists(RemoveFileExtension(ExtractFileNameFromPath(TheFile))) Then
                                    WaitCursor(False)
                                    Dim Resp As MsgBoxResult = MsgBox("ID Card of " & RemoveFileExtension(ExtractFileNameFromPath(TheFile)) & " already exists. Do you want to overwrite it?", MsgBoxStyle.YesNo, "Zentatia " & ConvertZentatiaProductVersionToAutoUpdaterVersion())
                                    WaitCursor(True)
                                    If Resp = MsgBoxResult.No Then
                                        Continue For
                                    Else
                                        OverwriteFile = True
                                    End If
                                End If
                            End If

                            ' Test to see whether the xml file is a valid ID Card. If OK
                            ' make sure the file is also copied to the Inactives folder
                            If Path.GetExtension(TheFile).ToUpper = ".XML" AndAlso Not PhotoRT.mIDCardsMemory.AddIDCardFromFolder(TheFile, OverwriteFile, Nothing) Then
                                WaitCursor(False)
                                MsgBox("Import of ID Card " & ExtractFileNameFromPath(TheFile) & " failed", MsgBoxStyle.OkOnly, "Zentatia " & ConvertZentatiaProductVersionToAutoUpdaterVersion())
                                WaitCursor(True)
                            Else
                                ' Only XML files are cards; a PNG is copied together with its XML
                                ' below.
                                If Path.GetExtension(TheFile).ToUpper <> ".XML" Then
                                    Continue For
                                End If
                                PhotoRT.mIDCardsMemory.UpdateIDCardState(RemoveFileExtension(ExtractFileNameFromPath(TheFile)), False)

                                Dim Destination As String = PhotoRT.IDCardsFolder & "\Inactives\" & ExtractFileNameFromPath(TheFile)
                                File.Copy(TheFile, Destination, True)

                                Dim PNGfile As String = ExtractPathFromFileName(TheFile) & "\" & RemoveFileExtension(ExtractFileNameFromPath(TheFile)) & ".png"
                                If My.Computer.FileSystem.FileExists(PNGfile) Then
                                    Destination = PhotoRT.IDCardsFolder & "\Inactives\" & RemoveFileExtension(ExtractFileNameFromPath(TheFile)) & ".png"
                                    File.Copy(PNGfile, Destination, True)
                                End If
                                IDCardCount += 1
                            End If
                        Else ' Import ID cards from main folder
                            If Path.GetExtension(TheFile).ToUpper = ".XML" Then
                                If PhotoRT.mIDCardsMemory.IDCardExists(RemoveFileExtension(ExtractFileNameFromPath(TheFile))) Then
                                    WaitCursor(False)
                                    Dim Resp As MsgBoxResult = MsgBox("ID Card of " & RemoveFileExtension(ExtractFileNameFromPath(TheFile)) & " already exists. Do you want to overwrite it?", MsgBoxStyle.YesNo, "Zentatia " & ConvertZentatiaProductVersionToAutoUpdaterVersion())
                                    WaitCursor(True)
                                    If Resp = MsgBoxResult.No Then
                                        Continue For
                                    Else
                                        OverwriteFile = True
                                    End If
                                End If
                            End If

                            ' Test to see whether the xml file is a valid ID Card. If OK
                            ' make sure the file is also copied to the main folder
                            If Path.GetExtension(TheFile).ToUpper = ".XML" AndAlso Not PhotoRT.mIDCardsMemory.AddIDCardFromFolder(TheFile, OverwriteFile, Nothing) Then
                                WaitCursor(False)
                                MsgBox("Import of ID Card " & ExtractFileNameFromPath(TheFile) & " failed", MsgBoxStyle.OkOnly, "Zentatia " & ConvertZentatiaProductVersionToAutoUpdaterVersion())
                                WaitCursor(True)
                            Else
                                If Path.GetExtension(TheFile).ToUpper <> ".XML" Then
                                    Continue For
                                End If
                                Dim Destination As String = PhotoRT.IDCardsFolder & "\" & ExtractFileNameFromPath(TheFile)
                                File.Copy(TheFile, Destination, True)

                                Dim PNGfile As String = ExtractPathFromFileName(TheFile) & "\" & RemoveFileExtension(ExtractFileNameFromPath(TheFile)) & ".png"
                                If My.Computer.FileSystem.FileExists(PNGfile) Then
                                    Destination = PhotoRT.IDCardsFolder & "\" & RemoveFileExtension(ExtractFileNameFromPath(TheFile)) & ".png"
                                    File.Copy(PNGfile, Destination, True)
                                End If
                                IDCardCount += 1
                            End If
                        End If
                    Next
                    WaitCursor(False)

                    If IDCardCount = 0 Then
                        MsgBox("No ID Cards imported", MsgBoxStyle.Exclamation, "Zentatia " & ConvertZentatiaProductVersionToAutoUpdaterVersion())
                    Else
                        DGV_ScrollToBottom()
                        PhotoRT.mIDCardsMemory.SaveToFile()
                        MsgBox("Successfully imported " & IDCardCount.ToString & " ID Cards in Variable Star Database", MsgBoxStyle.OkOnly, "Zentatia " & ConvertZentatiaProductVersionToAutoUpdaterVersion())
                    End If

                    ' The temporary folder is removed on success and in the inner Catch. If
                    ' removing it fails there, the outer Catch shows the failure message.
                    Directory.Delete(TempXtractFolder, True)
                Catch ex As Exception
                    Directory.Delete(TempXtractFolder, True)
                    WaitCursor(False)
                    MsgBox("Import of ID Cards failed", MsgBoxStyle.OkOnly, "Zentatia " & ConvertZentatiaProductVersionToAutoUpdaterVersion())
                End Try

            End If

        Catch ex As Exception
            WaitCursor(False)
            MsgBox("Import of ID Cards failed", MsgBoxStyle.OkOnly, "Zentatia " & ConvertZentatiaProductVersionToAutoUpdaterVersion())
        End Try
    End Sub

    Private Sub Initialize_Export_DDBTN()
        Dim newMenu As New ContextMenuStrip
        Export_DDBtn.ContextMenuStrip = newMenu

        AddContextMenuItem(newMenu, "To folder...", NameOf(Export_ToFolder_Handler))
        AddContextMenuItem(newMenu, "To zip file...", NameOf(Export_ToZipFile_Handler))
    End Sub

    ''' <summary>
    ''' Copies each selected card's XML, and its PNG if one exists, into the chosen folder. Active
    ''' cards go to the root, inactive ones to an Inactives subfolder, which is the layout the
    ''' import handlers expect.
    ''' </summary>
    Private Sub Export_ToFolder_Handler(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Export id cards to folder
        Try
            If mRowSelectionManager.ListOfSelectedRowIndices.Count = 0 Then
                Exit Sub
            End If

            Dim theFolder As String = MyFolderSelector("Choose the export folder for the ID Cards") ' provide export folder for selected ID Cards
            If IsSomething(theFolder) Then
                WaitCursor(True)
                For Each SelectedRowIndex As Integer In mRowSelectionManager.ListOfSelectedRowIndices

                    Dim TheList As New List(Of String)(PhotoRT.mIDCardsMemory.IDCardDict.Keys)
                    Dim KeyString As String = TheList(SelectedRowIndex)

                    ' Get the IDCard and StarName from the Dictionary
                    Dim theIDCard As IDCard = PhotoRT.mIDCardsMemory.IDCardDict(KeyString)
                    Dim theStarName As String = theIDCard.TargetName
                    Dim isActive As Boolean = theIDCard.Active

                    Dim XMLfilePath, PNGfilePath As String

                    ' Copy xml file
                    If isActive Then
                        XMLfilePath = PhotoRT.IDCardsFolder & "\" & theStarName & ".xml"
                        PNGfilePath = PhotoRT.IDCardsFolder & "\" & theStarName & ".png"

                        Dim Destination As String = theFolder & "\" & theStarName & ".xml"
                        ' A missing XML throws, which ends the export at that card. Files already
                        ' copied stay, and the outer Catch only resets the cursor.
                        File.Copy(XMLfilePath, Destination, True)

                        ' Copy PNG file if it exists
                        If My.Computer.FileSystem.FileExists(PNGfilePath) Then
                            Destination = theFolder & "\" & theStarName & ".png"
                            File.Copy(PNGfilePath, Destination, True)
                        End If
                    Else
                        XMLfilePath = PhotoRT.IDCardsFolder & "\Inactives\" & theStarName & ".xml"
                        PNGfilePath = PhotoRT.IDCardsFolder & "\Inactives\" & theStarName & ".png"

                        ' The Inactives subfolder is only created when an inactive card is
                        ' exported.
                        CreateSubfolderWithPermissionsOfParentFolder(theFolder & "\Inactives")
                        Dim Destination As String = theFolder & "\Inactives\" & theStarName & ".xml"
                        File.Copy(XMLfilePath, Destination, True)

                        ' Copy PNG file if it exists
                        If My.Computer.FileSystem.FileExists(PNGfilePath) Then
                            Destination = theFolder & "\Inactives\" & theStarName & ".png"
                            File.Copy(PNGfilePath, Destination, True)
                        End If
                    End If
                Next
                WaitCursor(False)
                MsgBox("ID Cards successfully exported", MsgBoxStyle.OkOnly, "Zentatia " & ConvertZentatiaProductVersionToAutoUpdaterVersion())
            End If
        Catch ex As Exception
            WaitCursor(False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the same layout as Export_ToFolder_Handler in a temporary folder, then zips it to a
    ''' fixed file name in the chosen folder.
    ''' </summary>
    Private Sub Export_ToZipFile_Handler(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Export id cards to zip file
        Try
            If mRowSelectionManager.ListOfSelectedRowIndices.Count = 0 Then
                Exit Sub
            End If

            Dim theFolder As String = MyFolderSelector("Choose the folder to store the exported ID Cards zip file") ' provide export folder for selected ID Cards
            If IsSomething(theFolder) Then
                WaitCursor(True)
                Dim TempXtractFolder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
                CreateSubfolderWithPermissionsOfParentFolder(TempXtractFolder)

                For Each SelectedRowIndex As Integer In mRowSelectionManager.ListOfSelectedRowIndices

                    Dim TheList As New List(Of String)(PhotoRT.mIDCardsMemory.IDCardDict.Keys)
                    Dim KeyString As String = TheList(SelectedRowIndex)

                    ' Get the IDCard and StarName from the Dictionary
                    Dim theIDCard As IDCard = PhotoRT.mIDCardsMemory.IDCardDict(KeyString)
                    Dim theStarName As String = theIDCard.TargetName
                    Dim isActive As Boolean = theIDCard.Active

                    Dim XMLfilePath, PNGfilePath As String

                    ' Copy xml file
                    If isActive Then
                        XMLfilePath = PhotoRT.IDCardsFolder & "\" & theStarName & ".xml"
                        PNGfilePath = PhotoRT.IDCardsFolder & "\" & theStarName & ".png"

                        Dim Destination As String = TempXtractFolder & "\" & theStarName & ".xml"
                        File.Copy(XMLfilePath, Destination, True)

                        ' Copy PNG file if it exists
                        If My.Computer.FileSystem.FileExists(PNGfilePath) Then
                            Destination = TempXtractFolder & "\" & theStarName & ".png"
                            File.Copy(PNGfilePath, Destination, True)
                        End If
                    Else
                        XMLfilePath = PhotoRT.IDCardsFolder & "\Inactives\" & theStarName & ".xml"
                        PNGfilePath = PhotoRT.IDCardsFolder & "\Inactives\" & theStarName & ".png"

                        CreateSubfolderWithPermissionsOfParentFolder(TempXtractFolder & "\Inactives")
                        Dim Destination As String = TempXtractFolder & "\Inactives\" & theStarName & ".xml"
                        File.Copy(XMLfilePath, Destination, True)

                        ' Copy PNG file if it exists
                        If My.Computer.FileSystem.FileExists(PNGfilePath) Then
                            Destination = TempXtractFolder & "\Inactives\" & theStarName & ".png"
                            File.Copy(PNGfilePath, Destination, True)
                        End If
                    End If
                Next

                Dim ZipFileName As String = "ZentatiaIDCards.zip"
                Dim ZipFilePath As String = Path.Combine(theFolder, ZipFileName)
                ' ZipFile.CreateFromDirectory throws when the archive already exists, so an
                ' earlier export under the same name is removed first.
                If File.Exists(ZipFilePath) Then File.Delete(ZipFilePath) 'Delete any existing old zip file

                ' This overload leaves out the temporary folder itself, so the archive's root
                ' holds the active cards and the Inactives folder, ready for
                ' Import_FromZipFile_Handler.
                System.IO.Compression.ZipFile.CreateFromDirectory(TempXtractFolder, ZipFilePath) ' create the zip
                Directory.Delete(TempXtractFolder, True)

                WaitCursor(False)
                MsgBox("ID Cards successfully exported to zip file " & ZipFileName, MsgBoxStyle.OkOnly, "Zentatia " & ConvertZentatiaProductVersionToAutoUpdaterVersion())
            End If
        Catch ex As Exception
            WaitCursor(False)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the position dialog in its sort mode (False); the sort itself runs in
    ''' SortByDistanceFrom_Int.
    ''' </summary>
    Private Sub SortByDistanceFrom_Btn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SortByDistanceFrom_Btn.Click
        Try
            mLocationForm = New RaDeForm
            mLocationForm.Initialize(Me, False)
            mLocationForm.Show()
            ParentChildWindowPlacement(Me, mLocationForm, eWindowPlacementMethod.cBottomLeftPlacement)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reorders the live dictionary by angular separation from the position entered in the dialog,
    ''' nearest first, then shows the first page. A parse failure is swallowed and leaves the order
    ''' unchanged.
    ''' </summary>
    Public Sub SortByDistanceFrom_Int()

        Try
            Dim RA As Double
            Dim DE As Double
            Dim array_StarName_Ra_Dec() As String = PhotoRT.PM.IDCard.RaDePosition_StarName.Split(CChar(" "))
            RA = CType(array_StarName_Ra_Dec(0), Double)
            DE = CType(array_StarName_Ra_Dec(1), Double)

            ' LINQ's Order By is stable, so cards at equal separation keep their previous relative
            ' order.
            Dim mySortedList = (From entry In PhotoRT.mIDCardsMemory.IDCardDict
                            Order By AngularSeparation(entry.Value.TargetStar.RAd, entry.Value.TargetStar.DEd, RA, DE)).ToList()

            ' Row order follows the order the dictionary enumerates its keys, so the sorted pairs
            ' are put into a new dictionary in sorted order. With the field-of-view filter on,
            ' only the filtered dictionary is reordered, and mOriginalIDCardDict keeps its order.
            PhotoRT.mIDCardsMemory.IDCardDict = mySortedList.ToDictionary(Function(entry As KeyValuePair(Of String, IDCard)) entry.Key,
                                                             Function(entry As KeyValuePair(Of String, IDCard)) entry.Value)

            ' The stored indices would now name different cards, so DGV_ScrollToTop also clears
            ' the selection.
            DGV_ScrollToTop()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' For each selected card without a valid AUID, runs AAVSO_GetAUIDandOID. If TargetStar.ID is
    ''' still empty afterwards, the request page for the retrieved OID is opened in the browser, the
    ''' code waits, and the lookup runs again. A non-empty ID is then written to the card's XML and
    ''' to memory.
    ''' </summary>
    Private Sub AUID_Btn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AUID_Btn.Click
        Try
            Dim ChangeMade As Boolean = False

            ' Check whether the user did select one or more ID Card rows
            If mRowSelectionManager.ListOfSelectedRowIndices.Count = 0 Then
                Exit Sub
            End If

            Dim DidGetAlert As Boolean = False

            ' Retrieve AUID via web for selected ID Cards
            WaitCursor(True)
            For Each SelectedRowIndex As Integer In mRowSelectionManager.ListOfSelectedRowIndices

                Dim TheList As New List(Of String)(PhotoRT.mIDCardsMemory.IDCardDict.Keys)
                Dim KeyString As String = TheList(SelectedRowIndex)

                ' Get the IDCard and StarName from the Dictionary
                Dim theIDCard As IDCard = PhotoRT.mIDCardsMemory.IDCardDict(KeyString)
                Dim theStarName As String = theIDCard.TargetName
                Dim isActive As Boolean = theIDCard.Active

                ' Skip if a valid AUID is already present
                If IsValidAUID(theIDCard.TargetStar.ID) Then
                    Continue For
                End If

                ' Retrieve AUID
                Dim RetrievedOID As String
                Dim DidSucceed As Boolean = AAVSO_GetAUIDandOID(theStarName, theIDCard.TargetStar.ID, RetrievedOID)
                If Not DidSucceed Then
                    Continue For
                End If

                ' The browser notice is shown once per click, guarded by DidGetAlert, however many
                ' cards need a request.
                If theIDCard.TargetStar.ID = "" Then
                    If Not DidGetAlert Then
                        WaitCursor(False)
                        MsgBox("Zentatia will execute the AUID requests through your web browser. This may take some time", MsgBoxStyle.OkOnly, "Zentatia " & ConvertZentatiaProductVersionToAutoUpdaterVersion())
                        WaitCursor(True)
                        DidGetAlert = True
                    End If

                    Dim Link As String = PhotoRT.PM.IDCard.VSXAddress & "/vsx/index.php?view=detail.requestauid&oid=" & RetrievedOID

                    Try
                        WaitCursor(True)
                        Process.Start(Link)
                        ' After the wait the lookup is repeated, in the hope that the request has
                        ' been handled by then.
                        Wait(10, False)  ' give the web page request some time to process
                        DidSucceed = AAVSO_GetAUIDandOID(theStarName, theIDCard.TargetStar.ID, RetrievedOID)
                    Catch ex As Exception

                    End Try

                    ' Counts as a change even when the second lookup finds nothing, so the page is
                    ' refilled in either case.
                    ChangeMade = True
                End If

                If theIDCard.TargetStar.ID <> "" Then

                    ' Update xml file
                    Dim TheFile As String
                    If isActive Then
                        TheFile = PhotoRT.IDCardsFolder & "\" & theStarName & ".xml"
                    Else
                        TheFile = PhotoRT.IDCardsFolder & "\Inactives\" & theStarName & ".xml"
                    End If

                    Try
                        ReWriteDesignationNodeInXmlFile(TheFile, theIDCard.TargetStar.ID)
                    Catch ex As Exception

                    End Try

                    ' Update IDCard in memory
                    PhotoRT.mIDCardsMemory.UpdateIDCardDesignation(theStarName, theIDCard.TargetStar.ID) ' insert the AUID 
                    ChangeMade = True
                End If
            Next
            WaitCursor(False)

            If ChangeMade Then
                DGV_Populate()
                ' Save mIDCardsMemory to file
                PhotoRT.mIDCardsMemory.SaveToFile()
                If DidGetAlert Then
                    MsgBox("AUID requests completed. Check your browser for completion status", MsgBoxStyle.OkOnly, "Zentatia " & ConvertZentatiaProductVersionToAutoUpdaterVersion())
                End If
            End If

        Catch ex As Exception
            WaitCursor(False)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as ReWriteCommentNodeInXmlFile, aimed at /Settings/AAVSOinfo/Designation: a
    ''' missing node leaves the content unchanged, and Load errors go to the caller.
    ''' </summary>
    Private Sub ReWriteDesignationNodeInXmlFile(ByVal TheFile As String, ByVal NewDesignation As String)

        Dim document As New XmlDocument
        document.XmlResolver = Nothing

        document.Load(TheFile)

        Dim XmlElem As XmlElement = CType(document.SelectSingleNode("/Settings/AAVSOinfo/Designation"), XmlElement)

        If XmlElem IsNot Nothing Then
            XmlElem.InnerText = NewDesignation
        End If

        ' Save the document
        document.Save(TheFile)
    End Sub

    ''' <summary>
    ''' Scans the cards in dictionary order for the first one whose trimmed target name equals the
    ''' trimmed search text, selects it and shows the page starting at it.
    ''' </summary>
    Private Sub Search_Btn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Search_Btn.Click
        Try
            ' Check whether a valid value is typed in the text box
            If Search_TB.Text.Trim = "" Then
                MsgBox("Enter a Target star name in the search field", MsgBoxStyle.Critical, "Zentatia " & ConvertZentatiaProductVersionToAutoUpdaterVersion())
                Exit Sub
            End If

            ' Find the entry with the specified StarName in the Dictionary
            Dim theList As String() = PhotoRT.mIDCardsMemory.IDCardDict.Keys.ToArray 'values is an ICollection(Of String)
            For index As Integer = 0 To theList.Length - 1
                ' Retrieve the IDCard from the Dictionary
                Dim KeyString As String = theList(index)
                Dim theIDCard As IDCard = PhotoRT.mIDCardsMemory.IDCardDict(KeyString)
                Dim theStarName As String = theIDCard.TargetName
                ' Option Compare Text makes this = comparison case-insensitive, so "star1" finds
                ' "STAR1".
                If theStarName.Trim = Search_TB.Text.Trim Then
                    ' Found the Variable 
                    StartIndexShown = index
                    mRowSelectionManager.Clear()
                    ' Row 0 plus StartIndexShown stores the found index itself. Example: 500
                    ' cards, 40 rows, a match at 480. The index 480 is stored, DGV_Populate clamps
                    ' the start to 460, and the card appears highlighted in grid row 20.
                    mRowSelectionManager.AddSelectedRow(DGV.Rows(0), StartIndexShown)
                    DGV_Populate()
                    Exit Sub
                End If
            Next
            ' NOT found the Variable 
            MsgBox("Target star not present in ID Cards Manager", MsgBoxStyle.Critical, "Zentatia " & ConvertZentatiaProductVersionToAutoUpdaterVersion())

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Binds a menu item to a handler given by name. NameOf at the call sites ties the names to
    ''' real methods when the code is compiled.
    ''' </summary>
    Private Sub AddContextMenuItem(parentMenu As ContextMenuStrip, displayText As String, handlerName As String)
        Dim newMenuItem As New ToolStripMenuItem(displayText, Nothing, CType(Nothing, EventHandler), displayText)
        ' Instance plus NonPublic finds this form's private handlers. If no method has the name,
        ' the item is still added, but clicking it does nothing.
        Dim theHandler As Reflection.MethodInfo = Me.GetType().GetMethod(handlerName, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        If theHandler IsNot Nothing Then
            ' The lambda captures theHandler and passes the click's sender and arguments, so the
            ' handler gets the usual event signature.
            AddHandler newMenuItem.Click, Sub(sender As Object, e As EventArgs) theHandler.Invoke(Me, New Object() {sender, e})
        End If
        parentMenu.Items.Add(newMenuItem)
    End Sub

    ''' <summary>
    ''' The bar works upside down: Value = NbrDictEntries - StartIndexShown - NbrAllowedRows, so the
    ''' top page sits at Maximum. The page start is read back from the bar, and the page is
    ''' refilled.
    ''' </summary>
    Private Sub CustomScrollBar1_ValueChanged() Handles CustomScrollBar1.ValueChanged
        If ByPassValueChanged Then
            Exit Sub
        End If
        ' The designer and Initialize set the bar before the grid is set up.
        If Not DGV_Initialized Then Exit Sub
        ' With fewer cards than rows everything fits on one page, and there is nothing to scroll.
        If NbrDictEntries < NbrAllowedRows Then Exit Sub
        ' Example: 500 cards and 40 rows. Value 460 (the Maximum) gives start 0, Value 0 gives
        ' start 460, and Value 200 gives start 260.
        StartIndexShown = CInt(Max(0, NbrDictEntries - CustomScrollBar1.Value - NbrAllowedRows))
        mRowSelectionManager.HandleSelectedRows(NbrDictEntries - OldStartIndex, StartIndexShown, NbrAllowedRows)


        ' Warning of canditare star selection handler call must stay before it is used in the next call to DGV_populate
        OldStartIndex = CInt(Max(0, CustomScrollBar1.Value))
        DGV_Populate()

    End Sub

    ''' <summary>
    ''' Gives the form its first height from the starting NbrAllowedRows, before any card count is
    ''' known. It records FixedFormHeight, which Form_Resize waits for.
    ''' </summary>
    Private Sub DGV_SetHeight()

        ' Set DGV.Height
        Dim WindowsFrameAndTitleHeight As Integer = SystemInformation.BorderSize.Height + _
                                            SystemInformation.FrameBorderSize.Height + _
                                            SystemInformation.CaptionHeight + _
                                            SY(6)

        ' Example: 40 rows with rowHeight 18 gives (18 + 1) × 40 = 760, unless SY(950) is smaller.
        DGV.Height = CInt(Min((rowHeight + 1) * NbrAllowedRows, SY(950)))

        ' Set the scroll bar's position and height
        CustomScrollBar1.Height = DGV.Height
        CustomScrollBar1.Left = DGV.Width


        ' Adjust the form height if required for full display
        Me.Height = DGV.Height + WindowsFrameAndTitleHeight + Panel1.Height
        ' From here on Form_Resize runs, once DGV_Initialized is also set.
        FixedFormHeight = Me.Height


        ' Set DGV.Width
        Dim WindowsVerticalBorderWidth As Integer = SystemInformation.BorderSize.Width + 2 * SystemInformation.FrameBorderSize.Width + SX(8)
        Me.Width = FixedFormWidth
        DGV.Width = Me.Width - CustomScrollBar1.Width - WindowsVerticalBorderWidth
        Panel1.Width = Me.Width

        ' Give the system some time to compute the set height
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' When the form was sized with no cards, Form_Resize left NbrAllowedRows at Min(..., 0) = 0
    ''' and showed no rows. Once cards exist, this re-reads the count and sizes the grid again.
    ''' </summary>
    Private Sub ResizeIfSizedForNoCards()
        If NbrDictEntries = 0 Then
            NbrDictEntries = PhotoRT.mIDCardsMemory.IDCardDict.Count
            PerformResize()
        End If
    End Sub

    ''' <summary>
    ''' Shows the first card's page, with an optional selection clear, then sets the bar so its
    ''' Maximum and Value match that page. Callers use it after any change to the dictionary's
    ''' contents or order.
    ''' </summary>
    Public Sub DGV_ScrollToTop(Optional ClearSelectedRows As Boolean = True)

        ResizeIfSizedForNoCards()

        ' Set StartIndexShown to the requested value
        StartIndexShown = 0

        ' Clear expanded choice from Cand Star Selections DGV rows, if any exist
        If ClearSelectedRows Then mRowSelectionManager.Clear()

        ' Populate DGV
        DGV_Populate()

        CustomScrollBar1.Maximum = NbrDictEntries - NbrAllowedRows

        ' Under the bar's upside-down mapping, Value = Maximum is the top page.
        CustomScrollBar1.Value = NbrDictEntries - NbrAllowedRows

    End Sub

    ''' <summary>
    ''' Sorts IDCardDict by target star name in ascending order.
    ''' </summary>
    Public Sub DGV_SortTargetStarNameAscending()

        ' Only reorders the dictionary. It neither refills the grid nor clears the selection, so
        ' callers must call DGV_Populate or DGV_ScrollToTop afterwards.
        With PhotoRT.mIDCardsMemory
            Dim newIDCardDict As Dictionary(Of String, IDCard) = (From kvp In PhotoRT.mIDCardsMemory.IDCardDict
                                                                  Order By kvp.Value.TargetName Ascending
                                                                  Select kvp).ToDictionary(Function(kvp) kvp.Key,
                                                                                           Function(kvp) kvp.Value)
            .IDCardDict = newIDCardDict
        End With

    End Sub

    ''' <summary>
    ''' Example: 500 cards and 40 rows. The start is set to 500, DGV_Populate clamps it to 460 and
    ''' shows cards 460 to 499, and Value 0 puts the bar at the bottom.
    ''' </summary>
    Private Sub DGV_ScrollToBottom(Optional ClearSelectedRows As Boolean = True)

        ResizeIfSizedForNoCards()

        ' Set StartIndexShown to the requested value
        StartIndexShown = PhotoRT.mIDCardsMemory.IDCardDict.Count

        ' Clear expanded choice from Cand Star Selections DGV rows, if any exist
        If ClearSelectedRows Then mRowSelectionManager.Clear()

        ' Populate DGV
        DGV_Populate()

        CustomScrollBar1.Value = 0

    End Sub

    ''' <summary>
    ''' Drops cards whose TargetName is Nothing or empty from the live dictionary. The grid rows and
    ''' NbrDictEntries are not refreshed until the next DGV_Populate.
    ''' </summary>
    Public Sub DGV_RemoveEntriesWithEmptyStarNames()
        ' Removes entries with empty StarNames, if any exist
        Try
            ' find entries with empty StarNames
            Dim ListOfEmptyStarNamesEntries As New List(Of String)
            ' Keys are gathered first and removed in a second loop, because removing while the
            ' dictionary is being enumerated would invalidate the enumerator.
            For Each idCardEntry As KeyValuePair(Of String, IDCard) In PhotoRT.mIDCardsMemory.IDCardDict
                If String.IsNullOrEmpty(idCardEntry.Value.TargetName) Then
                    ' store the empty entry name in a list
                    ListOfEmptyStarNamesEntries.Add(idCardEntry.Key)
                End If
            Next

            ' remove the entries with the empty StarNames
            For Each entry As String In ListOfEmptyStarNamesEntries
                PhotoRT.mIDCardsMemory.IDCardDict.Remove(entry)
            Next

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Chooses the first page size from PhotoRT.ClockSpeed: below 15000 gives 35 rows, below 20000
    ''' gives 40, and anything higher gives 45. For example, 18000 gives 40. Form_Resize later
    ''' replaces this with what fits the window.
    ''' </summary>
    Private Function NbrRowsFromClockSpeed() As Integer
        Dim clockSpeed As Long = PhotoRT.ClockSpeed

        If clockSpeed < 15000 Then
            Return 35
        ElseIf clockSpeed < 20000 Then
            Return 40
        Else
            Return 45
        End If
    End Function

    ''' <summary>
    ''' Fits the grid to the form width less a SX(16) margin and the scroll bar, and moves the bar
    ''' to the grid's right edge.
    ''' </summary>
    Private Sub DGV_CalculateWidth()

        DGV.Width = Me.Width - SX(16) - CustomScrollBar1.Width
        Panel1.Width = Me.Width
        CustomScrollBar1.Left = DGV.Width

    End Sub

#Region "DGV"

    ''' <summary>
    ''' Builds the context menu, the event wiring and the 13 columns. It runs only once; the
    ''' DGV_Initialized guard makes later calls return at once.
    ''' </summary>
    Private Sub DGV_Initialize()
        Try

            If DGV_Initialized Then
                Exit Sub
            End If

            DGV_CMS.Items.AddRange(New ToolStripItem() {DGV_CMS_Copy})

            AddHandler DGV.CellValueChanged, AddressOf DGV_CellValueChanged
            ' Committing at once makes a combo choice take effect without the user leaving the
            ' cell.
            AddHandler DGV.CurrentCellDirtyStateChanged, AddressOf DGV_CellDirtyChanged
            AddHandler DGV_CMS_Copy.Click, AddressOf DGV_CopyCell
            ' Combo cells whose Value is not among their Items raise DataError; DGV_DataError
            ' suppresses the error.
            AddHandler DGV.DataError, AddressOf DGV_DataError

            With DGV 'Initilization and first-time only set-up
                .ContextMenuStrip = DGV_CMS
                .AllowUserToAddRows = False
                .AllowUserToDeleteRows = False
                .AllowUserToResizeColumns = True
                .AllowUserToResizeRows = False
                .AllowUserToOrderColumns = False
                ' Full-row selection with MultiSelect lets HandleSelectedRows highlight several
                ' rows of the page at once.
                .MultiSelect = True

                ' The combo columns open for editing as soon as a cell is entered, so one click
                ' shows the star list.
                .EditMode = DataGridViewEditMode.EditOnEnter
                .RowHeadersVisible = False

                .RowsDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft

                .RowTemplate.Height = SY(18)
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect
                .EnableHeadersVisualStyles = False ' Makes Selected Mode same as Column Header Mode (if false)

                .ColumnHeadersDefaultCellStyle.SelectionBackColor = DGV.ColumnHeadersDefaultCellStyle.BackColor
                .ColumnHeadersVisible = True
                .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize

                .ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

                .Columns.Clear()
            End With

            Dim Col As Integer = 0
            ' Eleven text columns plus the two combo columns inserted below give 13 columns,
            ' indices 0 to 12, the layout DGV_AddRow writes by position.
            DGV.ColumnCount = 11
            DGV.Columns(Col).Name = "Target Star name"
            DGV.Columns(Col).HeaderText = DGV.Columns(Col).Name
            DGV.Columns(Col).ToolTipText = "Target star name"
            DGV.Columns(Col).Width = 160
            DGV.Columns(Col).ReadOnly = True
            ' Each Tag names the IDCard member that column shows. ColumnSortingManager passes it
            ' to SortDictionaryByFunction as the sort key.
            DGV.Columns(Col).Tag = "GetTargetName"

            Col += 1
            DGV.Columns(Col).Name = "Status"
            DGV.Columns(Col).HeaderText = DGV.Columns(Col).Name
            DGV.Columns(Col).ToolTipText = "Active or inactive target"
            DGV.Columns(Col).Width = 50
            DGV.Columns(Col).ReadOnly = True
            DGV.Columns(Col).Tag = "GetStatus"

            Col += 1
            DGV.Columns(Col).Name = "RA"
            DGV.Columns(Col).HeaderText = "RA"
            DGV.Columns(Col).ToolTipText = "RA (J2000.0) coordinate of target"
            DGV.Columns(Col).Width = 80
            DGV.Columns(Col).ReadOnly = True
            DGV.Columns(Col).Tag = "GetRAd"

            Col += 1
            DGV.Columns(Col).Name = "Dec"
            DGV.Columns(Col).HeaderText = "Dec"
            DGV.Columns(Col).ToolTipText = "Dec (J2000.0) coordinate of target"
            DGV.Columns(Col).Width = 80
            DGV.Columns(Col).ReadOnly = True
            DGV.Columns(Col).Tag = "GetDEd"

            Col += 1
            DGV.Columns(Col).Name = "Type"
            DGV.Columns(Col).HeaderText = "Type"
            DGV.Columns(Col).ToolTipText = "Variability type of target"
            DGV.Columns(Col).Width = 60
            DGV.Columns(Col).ReadOnly = True
            DGV.Columns(Col).Tag = "GetVarType"

            Col += 1
            DGV.Columns(Col).Name = "Mag Range"
            DGV.Columns(Col).HeaderText = "Mag range"
            DGV.Columns(Col).ToolTipText = "Magnitude range of target"
            DGV.Columns(Col).Width = 110
            DGV.Columns(Col).ReadOnly = True
            DGV.Columns(Col).Tag = "GetMagRange"

            Col += 1
            DGV.Columns(Col).Name = "Period"
            DGV.Columns(Col).HeaderText = "Period (d)"
            DGV.Columns(Col).ToolTipText = "Period of target"
            DGV.Columns(Col).Width = 80
            DGV.Columns(Col).ReadOnly = True
            DGV.Columns(Col).Tag = "GetPeriod"

            Col += 1
            DGV.Columns(Col).Name = "AUID"
            DGV.Columns(Col).HeaderText = "AUID"
            DGV.Columns(Col).ToolTipText = "AUID"
            DGV.Columns(Col).Width = 80
            DGV.Columns(Col).ReadOnly = True
            DGV.Columns(Col).Tag = "GetDesignation"

            Col += 1
            RefStarsComboCol.FlatStyle = FlatStyle.Flat
            ' Inserting at 8 shifts the remaining text columns right, so the next column set up,
            ' index 9, is the check star.
            DGV.Columns.Insert(Col, RefStarsComboCol)
            DGV.Columns(Col).Name = "Ref Stars"
            DGV.Columns(Col).HeaderText = DGV.Columns(Col).Name
            DGV.Columns(Col).ToolTipText = "RefStars associated with Target Var"
            DGV.Columns(Col).Width = 130
            DGV.Columns(Col).Tag = "GetRefStars"

            Col += 1
            DGV.Columns(Col).Name = "Check Star"
            DGV.Columns(Col).HeaderText = "CheckStar"
            DGV.Columns(Col).ToolTipText = "CheckStar associated with Target Var"
            DGV.Columns(Col).Width = 120
            DGV.Columns(Col).ReadOnly = True
            DGV.Columns(Col).Tag = "GetCheckStar"

            Col += 1
            CompStarsComboCol.FlatStyle = FlatStyle.Flat
            ' After this second insert, the remaining text columns are 11 (creation date) and 12
            ' (comment).
            DGV.Columns.Insert(Col, CompStarsComboCol)
            DGV.Columns(Col).Name = "Comp Stars"
            DGV.Columns(Col).HeaderText = DGV.Columns(Col).Name
            DGV.Columns(Col).ToolTipText = "CompStars associated with Target Var"
            DGV.Columns(Col).Width = 130
            DGV.Columns(Col).Tag = "GetCompStars"

            Col += 1
            DGV.Columns(Col).Name = "Creation date"
            DGV.Columns(Col).HeaderText = "Creation date"
            DGV.Columns(Col).ToolTipText = "Creation date"
            DGV.Columns(Col).Width = 120
            DGV.Columns(Col).ReadOnly = True
            DGV.Columns(Col).Tag = "GetCreationDate"

            Col += 1
            DGV.Columns(Col).Name = "Comment"
            DGV.Columns(Col).HeaderText = "Comment"
            DGV.Columns(Col).ToolTipText = "Comment"
            DGV.Columns(Col).Width = 200
            DGV.Columns(Col).ReadOnly = True
            DGV.Columns(Col).Tag = "GetComment"

            ' place the form at the proper location on the screen
            Me.Show()
            ' The form is shown and placed here, so DGV_Populate's Me.Show finds it already
            ' positioned.
            ParentChildWindowPlacement(PhotoRT, Me, eWindowPlacementMethod.cTopLeftPlacement)

            DGV_Initialized = True

            ' Init reads each column's Index and Tag, so it has to follow the column setup above.
            mSortingManager.Init(Me, PhotoRT.mIDCardsMemory)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Copies the cards of the current page into grid rows 0 upward, clamping StartIndexShown
    ''' first. It then re-applies the stored selection and moves the bar to match. Rows past the
    ''' last card written are left as they were, so callers that shrink the dictionary clear the
    ''' rows first.
    ''' </summary>
    Public Sub DGV_Populate()

        Try
            Me.Show()
            WaitCursor(True)

            DGV_UpdateTitle()

            DGV_RowCounter = 0

            ' A snapshot of the keys in enumeration order: position i names the card at dictionary
            ' index i.
            Dim theList As String() = PhotoRT.mIDCardsMemory.IDCardDict.Keys.ToArray 'values is an ICollection(Of String)

            ' Example: 500 cards, 40 rows, StartIndexShown 500. The start becomes Min(500, 460) =
            ' 460 and the end Min(499, 499) = 499, so the last page is full.
            Dim startIndex As Integer = CInt(Min(StartIndexShown, NbrDictEntries - NbrAllowedRows))
            ' Grid row r shows card StartIndexShown + r, so StartIndexShown follows the clamp.
            StartIndexShown = CInt(Max(0, startIndex))
            Dim endIndex As Integer = CInt(Min(startIndex + NbrAllowedRows - 1, NbrDictEntries - 1))

            For index As Integer = startIndex To endIndex
                ' With fewer cards than rows, startIndex goes negative. For 10 cards and 40 rows
                ' the loop runs from -30 to 9, skips -30 to -1 and fills grid rows 0 to 9.
                If index < 0 Then
                    Continue For
                End If

                ' Retrieve the IDCard from the Dictionary
                Dim KeyString As String = theList(index)
                Dim theIDCard As IDCard = PhotoRT.mIDCardsMemory.IDCardDict(KeyString)
                If mClosing Then Exit For
                Dim Name As String = theIDCard.TargetName
                ' RA is held in degrees and shown in hours: 360° over 24 hours gives 15° per hour,
                ' so 150° is shown as 10h.
                Dim RAs As String = PrettyPrintRA(Hours_Double_To_HHMMSS_String(theIDCard.TargetStar.RAd / 15, 2), True, 2)
                Dim DEs As String = PrettyPrintDeg(Hours_Double_To_HHMMSS_String(theIDCard.TargetStar.DEd, 2), True, 2)
                Dim VarType As String = theIDCard.VariabilityType
                Dim MinMag As String = theIDCard.MinMag
                ' Magnitudes may carry an XML-escaped "<", which is shown as the plain character:
                ' "&lt;15.2" becomes "<15.2".
                MinMag = Replace(MinMag, "&lt;", "<")
                Dim MaxMag As String = theIDCard.MaxMag
                MaxMag = Replace(MaxMag, "&lt;", "<")
                ' Shown as maximum then minimum; for example MaxMag "12.1" and MinMag "&lt;15.2"
                ' display as "12.1 - <15.2".
                Dim MagRange As String = MaxMag & " - " & MinMag
                Dim Period As String = theIDCard.Period
                Dim Desig As String = theIDCard.Designation
                Dim RefStarsList As List(Of APR.PhotometricStar) = theIDCard.ListOfRefStars
                Dim CompStarsList As List(Of APR.PhotometricStar) = theIDCard.ListOfCompStars

                Dim CheckStarID As String
                If IsSomething(theIDCard.CheckStar) Then
                    CheckStarID = theIDCard.CheckStar.ID
                Else
                    CheckStarID = ""
                End If
                If CheckStarID <> "" Then
                    ' Every star ID shown goes through UCAC4NameConverter.
                    ' ComboBox_SelectedIndexChanged compares with the same conversion to find the
                    ' chosen star.
                    CheckStarID = UCAC4NameConverter(CheckStarID)
                End If
                Dim Comment As String = theIDCard.Comment

                Dim RefStarsStrings As New List(Of String)
                For Each ps As APR.PhotometricStar In RefStarsList
                    RefStarsStrings.Add(UCAC4NameConverter(ps.ID))
                Next

                Dim CompStarsStrings As New List(Of String)
                For Each ps As APR.PhotometricStar In CompStarsList
                    CompStarsStrings.Add(UCAC4NameConverter(ps.ID))
                Next

                Dim Active As String = "Active" : If Not theIDCard.Active Then Active = "Inactive"
                Dim CreationDate As String = theIDCard.CreationDate

                ' DGV_AddRow writes to grid row DGV_RowCounter and advances it, so the cards land
                ' in consecutive rows.
                DGV_AddRow(Name, Active, RAs, DEs, VarType, MagRange, Period, Desig, RefStarsStrings, CheckStarID, CompStarsStrings, CreationDate, Comment)

                ' Set DGV.Height
                If Not DGVHeightSet Then
                    ' Only reached when no earlier call has sized the form; Initialize sets the
                    ' flag itself before its first fill.
                    DGV_SetHeight()
                    DGVHeightSet = True
                End If

            Next

            ' The highlight shows the stored selection, and the bar the page shown.
            mRowSelectionManager.HandleSelectedRows(StartIndexShown, StartIndexShown, NbrAllowedRows)
            ' Set around the assignment below, so moving the bar to match the page does not make
            ' CustomScrollBar1_ValueChanged refill it again.
            ByPassValueChanged = True
            CustomScrollBar1.Value = NbrDictEntries - StartIndexShown - NbrAllowedRows
            ByPassValueChanged = False

            WaitCursor(False)
        Catch ex As Exception
            WaitCursor(False)
        End Try
    End Sub

    ''' <summary>
    ''' Also refreshes NbrDictEntries. DGV_Populate calls it first, so the page arithmetic uses the
    ''' current count.
    ''' </summary>
    Public Sub DGV_UpdateTitle()
        NbrDictEntries = PhotoRT.mIDCardsMemory.IDCardDict.Count
        Me.Text = "ID Cards Manager (showing " & NbrDictEntries.ToString & " ID Cards)"
    End Sub

    ''' <summary>
    ''' Refills the current page in place, for callers that changed card contents but not the order.
    ''' </summary>
    Public Sub DGV_UpdateCells()
        DGV_RowCounter = 0
        DGV_Populate()
    End Sub

    ''' <summary>
    ''' Writes one card's values into grid row DGV_RowCounter by column position, growing the grid
    ''' by one row while it has fewer than NbrAllowedRows. All errors are swallowed, and the counter
    ''' then does not advance.
    ''' </summary>
    Private Sub DGV_AddRow(ByVal Name As String, _
                           ByVal Status As String, _
                           ByVal RAs As String, _
                           ByVal DEs As String, _
                           ByVal VarType As String, _
                           ByVal MagRange As String, _
                           ByVal Period As String, _
                           ByVal Designation As String, _
                           ByVal RefStarsStrings As List(Of String), _
                           ByVal CheckStarId As String, _
                           ByVal CompStarsStrings As List(Of String), _
                           ByVal CreationDate As String, _
                           ByVal Comment As String)
        Try
            Dim dgvcmb As DataGridViewComboBoxCell
            Try
                ' Example: on a fresh grid the first card raises RowCount from 0 to 1, the second
                ' from 1 to 2, and so on. Once the grid holds NbrAllowedRows rows, later fills
                ' reuse them.
                If DGV.RowCount < NbrAllowedRows Then
                    DGV.RowCount = DGV_RowCounter + 1
                End If
                DGV.Rows(DGV_RowCounter).Cells(0).Value = Name
                DGV.Rows(DGV_RowCounter).Cells(1).Value = Status
                DGV.Rows(DGV_RowCounter).Cells(2).Value = RAs
                DGV.Rows(DGV_RowCounter).Cells(3).Value = DEs
                DGV.Rows(DGV_RowCounter).Cells(4).Value = VarType
                DGV.Rows(DGV_RowCounter).Cells(5).Value = MagRange
                DGV.Rows(DGV_RowCounter).Cells(6).Value = Period
                DGV.Rows(DGV_RowCounter).Cells(7).Value = Designation
                dgvcmb = CType(DGV.Rows(DGV_RowCounter).Cells(8), DataGridViewComboBoxCell)
                ' Rows are reused for different cards, so the old card's stars are removed before
                ' the new ones are added.
                dgvcmb.Items.Clear()
                For Each RefStar As String In RefStarsStrings
                    dgvcmb.Items.Add(RefStar)
                Next
                ' The first star is shown, the one the delete menu acts on and the one
                ' ComboBox_SelectedIndexChanged moves a choice to.
                If dgvcmb.Items.Count > 0 Then dgvcmb.Value = dgvcmb.Items(0)
                DGV.Rows(DGV_RowCounter).Cells(9).Value = CheckStarId
                dgvcmb = CType(DGV.Rows(DGV_RowCounter).Cells(10), DataGridViewComboBoxCell)
                dgvcmb.Items.Clear()
                For Each CompStar As String In CompStarsStrings
                    dgvcmb.Items.Add(CompStar)
                Next
                Try
                    ' The Try covers cards without comp stars, where Items(0) throws.
                    dgvcmb.Value = dgvcmb.Items(0)
                Catch ex As Exception

                End Try
                DGV.Rows(DGV_RowCounter).Cells(11).Value = CreationDate
                DGV.Rows(DGV_RowCounter).Cells(12).Value = Comment
                DGV_RowCounter += 1

            Catch ex As Exception
            End Try

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Header clicks report RowIndex -1; anything else is ignored here.
    ''' </summary>
    Private Sub DGV_ColumnHeaderMouseClick(ByVal sender As Object, ByVal e As DataGridViewCellMouseEventArgs) Handles DGV.ColumnHeaderMouseClick
        If e.RowIndex <> -1 Then Exit Sub
        mSortingManager.SortColumn(e.ColumnIndex)
    End Sub

    Private Sub DGV_CellMouseEnter(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles DGV.CellMouseEnter
        ' Disable showing tooltip if cursor is over a cell, to avoid tooltips that lie extremely close to the cursor stalling the UI
        DGV.ShowCellToolTips = False
    End Sub

    ' Individual cell selection
    Private RowSelected As Integer
    ''' <summary>
    ''' Grid row and column of the last right-click, relative to the page. DGV_CopyCell reads them.
    ''' </summary>
    Private ColSelected As Integer

    ''' <summary>
    ''' Keeps RowSelectionManager in step with the mouse, using absolute indices. Right-click only
    ''' records the cell for Copy, shift-click selects a range, ctrl-click toggles a row and a plain
    ''' click selects one row.
    ''' </summary>
    Private Sub DGV_CellMouseDown(sender As Object, e As DataGridViewCellMouseEventArgs) Handles DGV.CellMouseDown
        If e.RowIndex = -1 OrElse e.ColumnIndex = -1 Then
            Exit Sub
        End If

        If e.Button = Windows.Forms.MouseButtons.Right Then
            ' Retrieve the position of the mouse click
            RowSelected = e.RowIndex
            ColSelected = e.ColumnIndex
        ElseIf e.Button = MouseButtons.Left AndAlso (Control.ModifierKeys And Keys.Shift) = Keys.Shift Then
            ' Shift-click: select the range from the last selected row
            If mRowSelectionManager.LastSelectedRow = -1 Then
                Exit Sub
            End If

            Dim increment As Integer = 1
            Dim startValue As Integer = mRowSelectionManager.LastSelectedRow
            ' Example: anchor 5 and a shift-click on grid row 2 of the page starting at 40 select
            ' indices 5 through 42. An anchor of 50 would instead step down from 50 to 42.
            If startValue > e.RowIndex + StartIndexShown Then increment = -1
            mRowSelectionManager.Clear()
            For index As Integer = startValue To e.RowIndex + StartIndexShown Step increment
                ' Each added index overwrites LastSelectedRow, so the anchor is put back after the
                ' loop and the next shift-click extends from the same row.
                mRowSelectionManager.AddSelectedRowIndex(index)
            Next

            ' Record last selected row
            mRowSelectionManager.LastSelectedRow = startValue
        ElseIf e.Button = MouseButtons.Left AndAlso Control.ModifierKeys = Keys.Control Then
            ' Ctrl-click: toggle the row selection
            mRowSelectionManager.ToggleSelectedRow(DGV.Rows(e.RowIndex), StartIndexShown)
        ElseIf e.Button = MouseButtons.Left Then
            ' Plain click: select the single row
            mRowSelectionManager.Clear()
            ' The stored index is the grid row plus StartIndexShown, so it stays valid when the
            ' user pages away.
            mRowSelectionManager.AddSelectedRow(DGV.Rows(e.RowIndex), StartIndexShown)
        End If
    End Sub

    ''' <summary>
    ''' Opens the card of the double-clicked row in an IDCardPngForm and runs that form's search for
    ''' the target name.
    ''' </summary>
    Private Sub DGV_CellDoubleClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles DGV.CellDoubleClick
        Try
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then
                Exit Sub
            End If

            ' retrieve the StarName
            Dim TheList As New List(Of String)(PhotoRT.mIDCardsMemory.IDCardDict.Keys)
            ' Grid row plus page start gives the dictionary index; for grid row 3 on the page
            ' starting at 40 this is card 43.
            Dim KeyString As String = TheList(e.RowIndex + StartIndexShown)

            ' Get the IDCard and StarName from the Dictionary
            Dim theIDCard As IDCard = PhotoRT.mIDCardsMemory.IDCardDict(KeyString)
            Dim theStarName As String = theIDCard.TargetName

            ' Open the corresponding ID Card form
            Dim frm As New IDCardPngForm
            frm.Show()
            frm.Initialize()

            frm.VarStarName_TB.Text = theStarName

            frm.Search_Btn.PerformClick()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Moves a whole page per wheel notch, clamped to the range 0 to NbrDictEntries -
    ''' NbrAllowedRows. Only the bar is set here; the refill is left to
    ''' CustomScrollBar1_ValueChanged. Example: 500 cards, 40 rows, start 450, wheel down gives 490,
    ''' clamped to 460, so Value becomes 0.
    ''' </summary>
    Private Sub DGV_MouseWheel(sender As Object, e As MouseEventArgs) Handles DGV.MouseWheel
        If NbrDictEntries < NbrAllowedRows Then Exit Sub

        If e.Delta > 0 Then
            StartIndexShown -= NbrAllowedRows
        Else
            StartIndexShown += NbrAllowedRows
        End If
        StartIndexShown = CInt(Max(0, StartIndexShown))
        ' The upper clamp is the last page's start, so Value stays in range and matches the page.
        StartIndexShown = CInt(Min(NbrDictEntries - NbrAllowedRows, StartIndexShown))

        CustomScrollBar1.Value = CInt(Max(0, NbrDictEntries - StartIndexShown - NbrAllowedRows))
    End Sub

    ''' <summary>
    ''' Copies the text of the right-clicked cell. An empty cell makes ToString throw, and then
    ''' nothing is copied.
    ''' </summary>
    Private Sub DGV_CopyCell(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Clipboard.SetText(DGV.Rows(RowSelected).Cells(ColSelected).Value.ToString)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub DGV_CellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)

    End Sub

    ''' <summary>
    ''' The grid reuses its combo editing control for every combo cell.
    ''' </summary>
    Private Sub DGV_EditingControlShowing(sender As Object, e As DataGridViewEditingControlShowingEventArgs) Handles DGV.EditingControlShowing
        If TypeOf (e.Control) Is ComboBox Then
            Dim combo As ComboBox = CType(e.Control, ComboBox)
            ' Removing the handler before adding it keeps it attached only once to the reused
            ' control, so one selection change runs the handler once.
            RemoveHandler combo.SelectedIndexChanged, AddressOf Me.ComboBox_SelectedIndexChanged
            AddHandler combo.SelectedIndexChanged, AddressOf Me.ComboBox_SelectedIndexChanged
        End If
    End Sub

    ''' <summary>
    ''' Moves the star chosen in a Ref or Comp Stars cell to the front of that card's list in
    ''' memory. The combo then shows it after a refill, and the delete menu acts on it. No file is
    ''' written here.
    ''' </summary>
    Private Sub ComboBox_SelectedIndexChanged(sender As Object, e As EventArgs)
        Dim combo As ComboBox = CType(sender, ComboBox)
        Dim theEditingControl As Control = DGV.EditingControl
        Dim currentCell As DataGridViewCell = DGV.CurrentCell
        If currentCell Is Nothing Then
            Exit Sub
        End If
        Dim RowIndex As Integer = currentCell.RowIndex
        Dim ColIndex As Integer = currentCell.ColumnIndex

        ' Reorder the Ref or Comp Star list
        Dim SelectionString As String = combo.SelectedItem.ToString

        Dim TheList As New List(Of String)(PhotoRT.mIDCardsMemory.IDCardDict.Keys)
        ' Current cell row plus page start gives the card the row shows.
        Dim KeyString As String = TheList(RowIndex + StartIndexShown)

        ' Get the Selected IDCard and StarName from the Dictionary
        Dim theIDCard As IDCard = PhotoRT.mIDCardsMemory.IDCardDict(KeyString)

        ' Column 10 holds the comp stars and column 8 the ref stars, as built by DGV_Initialize.
        If ColIndex = 10 Then ' reorder the Comp Stars
            For index As Integer = theIDCard.ListOfCompStars.Count - 1 To 0 Step -1
                ' Under Option Compare Text the names match regardless of case.
                If UCAC4NameConverter(theIDCard.ListOfCompStars.Item(index).ID) = SelectionString Then
                    Dim theStar As APR.PhotometricStar = theIDCard.ListOfCompStars.Item(index)
                    theIDCard.ListOfCompStars.Remove(theStar)
                    ' Example: ListOfCompStars = {A, B, C} with C chosen becomes {C, A, B}.
                    theIDCard.ListOfCompStars.Insert(0, theStar)
                    Exit For
                End If
            Next
        ElseIf ColIndex = 8 Then ' reorder the Ref Stars
            For index As Integer = theIDCard.ListOfRefStars.Count - 1 To 0 Step -1
                If UCAC4NameConverter(theIDCard.ListOfRefStars.Item(index).ID) = SelectionString Then
                    Dim theStar As APR.PhotometricStar = theIDCard.ListOfRefStars.Item(index)
                    theIDCard.ListOfRefStars.Remove(theStar)
                    theIDCard.ListOfRefStars.Insert(0, theStar)
                    Exit For
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Pushes the cell's new value through at once, instead of waiting for the user to leave the
    ''' cell.
    ''' </summary>
    Private Sub DGV_CellDirtyChanged(sender As Object, e As System.EventArgs)
        If DGV.IsCurrentCellDirty Then
            DGV.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub

    ''' <summary>
    ''' Covers combo cells left with a Value that is not in their Items once the Items have been
    ''' refilled.
    ''' </summary>
    Private Sub DGV_DataError(sender As Object, e As System.Windows.Forms.DataGridViewDataErrorEventArgs)
        ' Suppress the error message to be displayed.
        e.ThrowException = False
    End Sub

    ''' <summary>
    ''' Blanks grid row mIndex, which is relative to the page. An index outside the grid, for a
    ''' deleted card on another page, throws and is ignored, and the later DGV_Populate fixes the
    ''' display.
    ''' </summary>
    Private Sub DGV_EraseRow(ByVal mIndex As Integer)
        Try
            ' Erase starname up to magnitude cells
            For col As Integer = 0 To 7
                DGV.Rows(mIndex).Cells(col).Value = ""
            Next

            ' Erase Ref Stars, check stasr, comp stars, creation date and comment cells
            DGV.Rows(mIndex).Cells(8).Value = Nothing
            DGV.Rows(mIndex).Cells(9).Value = ""
            DGV.Rows(mIndex).Cells(10).Value = Nothing
            DGV.Rows(mIndex).Cells(11).Value = ""
            DGV.Rows(mIndex).Cells(12).Value = ""
        Catch ex As Exception

        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Sorts the live dictionary by the IDCard member named in a column's Tag. The first click on a
    ''' column sorts ascending and the next reverses it; every other column is marked unsorted.
    ''' Afterwards the page is refilled.
    ''' </summary>
    Private Class ColumnSortingManager
        Private mIDCardsMemoryForm As IDCardManagerForm
        Private mIDCardsMemory As IDCardsMemory

        Private SortedColumnsList As New List(Of SortedColumn)

        Enum SortingMode
            None
            Ascending
            Descending
        End Enum

        ''' <summary>
        ''' A value type: reading it from the list gives a copy, so SortColumn changes the copy and
        ''' stores it back.
        ''' </summary>
        Structure SortedColumn
            Dim Index As Integer
            Dim Name As String
            Dim Sorting As SortingMode
        End Structure

        ''' <summary>
        ''' Must run after the columns exist; it keeps one entry per column with its Index and its
        ''' Tag as the sort key.
        ''' </summary>
        Public Sub Init(ByVal IDCardsMemForm As IDCardManagerForm, ByVal IDCardsMem As IDCardsMemory)
            SortedColumnsList.Clear()
            mIDCardsMemoryForm = IDCardsMemForm
            mIDCardsMemory = IDCardsMem
            For Each col As DataGridViewColumn In mIDCardsMemoryForm.DGV.Columns
                Dim theColumn As New SortedColumn
                theColumn.Sorting = SortingMode.None
                theColumn.Index = col.Index
                theColumn.Name = CStr(col.Tag)
                SortedColumnsList.Add(theColumn)
            Next
        End Sub

        ''' <summary>
        ''' Example: clicking Period gives ascending, clicking it again gives descending, and a
        ''' third click gives ascending. Clicking Type in between marks Period as unsorted, so the
        ''' next Period click sorts ascending. The state changes only when SortDictionaryByFunction
        ''' reports success.
        ''' </summary>
        Public Sub SortColumn(ByVal ColIndex As Integer)
            WaitCursor(True)
            For index As Integer = SortedColumnsList.Count - 1 To 0 Step -1
                Dim theSortedColumn As SortedColumn = SortedColumnsList(index)
                If theSortedColumn.Index = ColIndex Then
                    If theSortedColumn.Sorting = SortingMode.None OrElse theSortedColumn.Sorting = SortingMode.Descending Then
                        Dim PartialSuccess As Boolean = SortDictionaryByFunction(Of IDCard)(mIDCardsMemory.IDCardDict, theSortedColumn.Name, True)
                        If PartialSuccess Then
                            theSortedColumn.Sorting = SortingMode.Ascending
                        End If
                    Else
                        Dim PartialSuccess As Boolean = SortDictionaryByFunction(Of IDCard)(mIDCardsMemory.IDCardDict, theSortedColumn.Name, False)
                        If PartialSuccess Then
                            theSortedColumn.Sorting = SortingMode.Descending
                        End If
                    End If
                Else
                    theSortedColumn.Sorting = SortingMode.None
                End If
                ' Without this write-back the change to the copied structure would be lost.
                SortedColumnsList(index) = theSortedColumn
            Next

            ' Clear all DGV rows and repopulate the DGV
            mIDCardsMemoryForm.mRowSelectionManager.Clear()
            ' Clear expanded choice from Cand Star Selections DGV rows, if any exist
            mIDCardsMemoryForm.DGV.ClearSelection()

            ' The selection was cleared first, because the stored indices would now name different
            ' cards.
            mIDCardsMemoryForm.DGV_Populate()
            WaitCursor(False)
        End Sub

    End Class

    ''' <summary>
    ''' Holds the selection as absolute dictionary indices and shows the part that falls on the
    ''' current page. The mutating members return without effect while mUpdateOngoing is set.
    ''' </summary>
    Private Class RowSelectionManager
        ''' <summary>
        ''' Absolute indices, not grid rows; the menu handlers read them to find their cards.
        ''' </summary>
        Public ListOfSelectedRowIndices As New List(Of Integer)
        ''' <summary>
        ''' -1 means no anchor, and a shift-click then does nothing.
        ''' </summary>
        Public LastSelectedRow As Integer = -1
        Private mDGV As DataGridView
        ''' <summary>
        ''' Raised by HandleSelectedRows while it changes the grid's own selection; Clear and the
        ''' Add and Toggle members return at once while it is set.
        ''' </summary>
        Private mUpdateOngoing As Boolean = False

        Sub New()
            ' currently does nothing
        End Sub

        ''' <summary>
        ''' Initialize calls this before the first HandleSelectedRows, which needs the grid.
        ''' </summary>
        Public Sub SetDGV(theDGV As DataGridView)
            mDGV = theDGV
        End Sub

        ''' <summary>
        ''' Also drops the shift-click anchor.
        ''' </summary>
        Public Sub Clear()
            If mUpdateOngoing Then Exit Sub
            ListOfSelectedRowIndices.Clear()
            LastSelectedRow = -1
        End Sub

        ''' <summary>
        ''' Example: grid row 3 on the page starting at 40 stores 43 and makes it the anchor.
        ''' </summary>
        Public Sub AddSelectedRow(theRow As DataGridViewRow, StartIndex As Integer)
            Try
                If mUpdateOngoing Then Exit Sub
                ListOfSelectedRowIndices.Add(theRow.Index + StartIndex)
                LastSelectedRow = theRow.Index + StartIndex
            Catch ex As Exception

            End Try
        End Sub

        Public Sub AddSelectedRowIndex(ByVal theIndex As Integer)
            Try
                If mUpdateOngoing Then Exit Sub
                ListOfSelectedRowIndices.Add(theIndex)
                LastSelectedRow = theIndex
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Removing a row leaves the anchor where it was; adding one moves the anchor to it.
        ''' </summary>
        Public Sub ToggleSelectedRow(ByVal theRow As DataGridViewRow, ByVal StartIndex As Integer)
            Try
                If mUpdateOngoing Then Exit Sub
                If ListOfSelectedRowIndices.Contains(theRow.Index + StartIndex) Then
                    ListOfSelectedRowIndices.Remove(theRow.Index + StartIndex)
                Else
                    ListOfSelectedRowIndices.Add(theRow.Index + StartIndex)
                    LastSelectedRow = theRow.Index + StartIndex
                End If
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Clears the grid's highlight, then re-highlights each stored index that falls on the page
        ''' from NewStartIndex to NewStartIndex + NbrAllowedRows - 1. Example: stored {3, 45}, start
        ''' 40 and 40 rows highlight only grid row 5.
        ''' </summary>
        Public Sub HandleSelectedRows(ByVal OldStartIndex As Integer, ByVal NewStartIndex As Integer, ByVal NbrAllowedRows As Integer)
            Try
                mUpdateOngoing = True
                mDGV.ClearSelection()
                mUpdateOngoing = False
                For Each row As Integer In ListOfSelectedRowIndices
                    If InBetween(row, NewStartIndex, NewStartIndex + NbrAllowedRows - 1, False) Then
                        mUpdateOngoing = True
                        ' The grid row is the absolute index less the page start.
                        mDGV.Rows(row - NewStartIndex).Selected = True
                        mUpdateOngoing = False
                    End If
                Next
            Catch ex As Exception

            End Try
        End Sub
    End Class


End Class
End Namespace
