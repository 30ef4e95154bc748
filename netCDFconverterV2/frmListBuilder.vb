' Builds an ordered list of files, each row holding a label and a path, in a two-column ListView
' that the user fills by browsing, by loading a comma-separated list file, or from an array or
' file set before the form is shown. Rows can be moved up or down, deleted, relabelled in bulk and
' saved back as one "label,path" line each. The ListView is the working copy. Browsing and loading
' also overwrite listarray, but only OK rebuilds listarray from every row, after the user's edits.
' Callers set OpenWithArray or OpenWithFile, FilesFilter and MustSaveFile before showing the form,
' and read listarray and datatype after it returns OK.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Drawing
Imports System.Math
Imports gisfunctions.MapWinUtility
Imports gisfunctions.GISfunctions

Imports netCDFconverterV2.General_Functions
Imports netCDFconverterV2.HabTypes

Public Class frmListBuilder
    Dim HiLiteColumn As Integer = -1
    Dim HiLiteValue As String = ""
    Dim HiLiteComparer As String = "="

    Dim HiLiteForeColor As Integer = 1
    Dim HiLiteBackColor As Integer = 5

    ''' <summary>
    ''' Set from the browse dialog's filter index (1 to 4). Any other index leaves the previous
    ''' value in place.
    ''' </summary>
    Public datatype As Integer
    ''' <summary>
    ''' Uses the first dimension at indexes 1 (row label) and 2 (file path); index 0 is never
    ''' written. Items run along the second dimension, because ReDim Preserve can only grow the last
    ''' dimension.
    ''' </summary>
    Public listarray(,) As String
    ''' <summary>
    ''' When True, OK is refused until filename names a file that exists on disk, i.e. after a
    ''' successful save or load.
    ''' </summary>
    Public MustSaveFile As Boolean = False
    ''' <summary>
    ''' Set only after a list file has been fully read by LoadFile or written by a save.
    ''' </summary>
    Public filename As String
    Public OpenWithFile As String ' filename to open with listing (to simplify process for user)
    Public OpenWithArray(,) As String

    ''' <summary>
    ''' Folder of the last file picked in the browse dialog, reused as the starting folder for the
    ''' next browse.
    ''' </summary>
    Private aDefaultPath As String ' file path

    Dim ColumnHeaders() As String
    Dim ColumnWidths() As Integer
    Dim totalColWidth As Integer

    ''' <summary>
    ''' Guards the one-time column setup in Load, so the columns are not added twice if the form is
    ''' loaded again.
    ''' </summary>
    Public WasLoadedBefore As Boolean = False

    ''' <summary>
    ''' When non-empty, replaces the default browse filter. Its entries are still mapped to datatype
    ''' by position 1 to 4.
    ''' </summary>
    Public FilesFilter As String

    'list file
    Dim imagesarray(,) As String

    ''' <summary>
    ''' Lets the first browse force file-name labels, while later browses reapply whichever relabel
    ''' choice was last made.
    ''' </summary>
    Dim AddAlreadyPressed As Boolean = False
    ''' <summary>
    ''' Mirrors the relabel combo's index; -1 when nothing is selected.
    ''' </summary>
    Dim FixRowNamesIndexCurrentStatus As Short

#Region "File Selection Routines"

    ''' <summary>
    ''' Relabels every row, not just new ones. Choice 0 numbers rows from 1 in display order; choice
    ''' 1 uses the path's file name without extension, so "C:\data\rain_01.bil" becomes "rain_01".
    ''' Any other choice changes nothing.
    ''' </summary>
    Private Sub cmdFixRowNames_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdFixRowNames.Click
        If ListView1.Items.Count > 0 Then


            Dim i As Integer
            If cmbFixRowNames.SelectedIndex = 0 Then
                For i = 0 To ListView1.Items.Count - 1
                    ListView1.Items(i).SubItems(0).Text = CStr(i + 1)
                Next
            ElseIf cmbFixRowNames.SelectedIndex = 1 Then
                For i = 0 To ListView1.Items.Count - 1
                    ListView1.Items(i).SubItems(0).Text = Path.GetFileNameWithoutExtension(ListView1.Items(i).SubItems(1).Text)
                Next
            End If
        End If
    End Sub
    Private Sub btnbrowseRaster_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnbrowseRaster.Click
        OpenFileDialog1.CheckFileExists = True
        OpenFileDialog1.Title = "Please select files for list"

        If FilesFilter = "" Then

            OpenFileDialog1.Filter = "BIL image files (*.bil)|*.bil|Windisp image files (*.*)|*.*|Shapefiles (*.shp)|*.shp|BNA Files (*.bna)|*.bna|All files (*.*)|*.*"
        Else
            OpenFileDialog1.Filter = FilesFilter
        End If

        If aDefaultPath <> "" Then
            OpenFileDialog1.InitialDirectory = aDefaultPath
        End If

        OpenFileDialog1.Multiselect = True
        OpenFileDialog1.FileName = ""
        If OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then

            ' FileNames is zero-based, so maxi is the count minus one; picking 2 files gives 1.
            Dim maxi As Integer = OpenFileDialog1.FileNames.GetUpperBound(0)

            If maxi >= 0 Then

                Dim oldupper As Integer = ListView1.Items.Count

                ' listarray is replaced by only the newly picked files, not the whole list.
                ReDim listarray(2, maxi)
                Dim i As Integer
                For i = 0 To maxi
                    ' Provisional labels continue the existing numbering: with 3 rows present and
                    ' 2 files picked, the labels are "4" and "5". The relabel step below may
                    ' overwrite them.
                    listarray(1, i) = CStr(oldupper + i + 1)
                    listarray(2, i) = OpenFileDialog1.FileNames(i)
                Next i

                ' The folder is taken from the last selected name; with multi-select, all names
                ' share one folder.
                aDefaultPath = Path.GetDirectoryName(OpenFileDialog1.FileNames(maxi))

                If OpenFileDialog1.FilterIndex = 1 Then ' bil file selected
                    datatype = FileDataType.BIL
                ElseIf OpenFileDialog1.FilterIndex = 2 Then ' windisp file type selected
                    datatype = FileDataType.WINDISP
                ElseIf OpenFileDialog1.FilterIndex = 3 Then ' shapefile selected
                    datatype = FileDataType.SHAPEFILE
                ElseIf OpenFileDialog1.FilterIndex = 4 Then ' BNA file selected
                    datatype = FileDataType.BNA
                End If

                Dim oListViewItem As ListViewItem
                Dim j As Integer
                Dim arraytouse(,) As String = listarray

                ListView1.BeginUpdate()

                For i = 0 To arraytouse.GetUpperBound(1)

                    oListViewItem = New ListViewItem(arraytouse(1, i))

                    If arraytouse.GetUpperBound(1) >= 0 Then
                        For j = 2 To arraytouse.GetUpperBound(0)
                            oListViewItem.SubItems.Add(arraytouse(j, i))
                        Next j
                        ListView1.Items.Add(oListViewItem)
                    End If

                Next i

                ListView1.EndUpdate()

                If AddAlreadyPressed = False Then

                    ' Setting SelectedIndex in code also raises SelectedIndexChanged, so
                    ' FixRowNamesIndexCurrentStatus becomes 1 here. PerformClick then runs the
                    ' relabel over all rows.
                    cmbFixRowNames.SelectedIndex = 1
                    cmdFixRowNames.PerformClick()

                    AddAlreadyPressed = True
                Else
                    cmbFixRowNames.SelectedIndex = FixRowNamesIndexCurrentStatus
                    cmdFixRowNames.PerformClick()
                End If

            End If
        End If
    End Sub

    Private Sub frmListBuilder_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If WasLoadedBefore = False Then
            ' Arrays are used from index 1, so index 0 of both stays empty.
            ReDim ColumnHeaders(2)

            ReDim ColumnWidths(2)

            ColumnHeaders(1) = "Row"
            ColumnHeaders(2) = "FileName"

            ColumnWidths(1) = 50
            ColumnWidths(2) = 340

            Dim i As Integer

            ListView1.GridLines = True
            With ListView1
                .View = View.Details

                ' The two columns' widths add up to a totalColWidth of 390. All columns start
                ' centred, and the file-name column is then left-aligned.
                For i = 1 To ColumnHeaders.GetUpperBound(0)
                    .Columns.Add(ColumnHeaders(i), ColumnWidths(i), HorizontalAlignment.Center)

                    totalColWidth = totalColWidth + ColumnWidths(i)
                Next i

                ' align name column to left
                .Columns(1).TextAlign = HorizontalAlignment.Left

                .FullRowSelect = True
            End With
            WasLoadedBefore = True
        End If

        'IF WERE OPENING WITH A LIST FILE, THEN LOAD IT UP
        If Not IsNothing(OpenWithArray) Then
            LoadArray(OpenWithArray)
        Else
            If OpenWithFile <> "" Then
                If IO.File.Exists(OpenWithFile) Then
                    LoadFile(OpenWithFile)
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Each line of the file is added as one row. A line with no comma yields a single part, so
    ''' reading listdata(1) throws; the Finally block still ends the update and closes the reader,
    ''' but filename is left unchanged. The text box shows the path before reading starts. An empty
    ''' file leaves the ListView empty and listarray holding one blank item.
    ''' </summary>
    Public Sub LoadFile(ByVal alistfile As String)

        Me.txtImageListFile.Text = alistfile

        ListView1.BeginUpdate()
        ListView1.Items.Clear()

        Dim datafilestream As New System.IO.FileStream(alistfile, IO.FileMode.Open, IO.FileAccess.Read)

        Dim tempstreamreader As New System.IO.StreamReader(datafilestream)

        Try

        Dim i, j As Integer
        Dim itemtypename As String
        Dim listdata() As String

        ReDim listarray(2, 0)

        i = 0
        While tempstreamreader.EndOfStream = False

            i = i + 1

            itemtypename = tempstreamreader.ReadLine()

            ' Each line is read as "label,path" and is split at the first comma only, so the path
            ' may itself contain commas. This is the format cmdSaveImageListFile writes.
            listdata = itemtypename.Split(New Char() {","c}, 2)


            ' Grows the item dimension by one per line, keeping earlier lines: the third line
            ' makes it (2, 2).
            ReDim Preserve listarray(2, i - 1)

            listarray(1, i - 1) = listdata(0)
            listarray(2, i - 1) = listdata(1)


            'add to listview

            Dim oListViewItem As New ListViewItem(listarray(1, i - 1))

            For j = 2 To listarray.GetUpperBound(0)
                oListViewItem.SubItems.Add(listarray(j, i - 1))
            Next j

            ListView1.Items.Add(oListViewItem)

        End While

        filename = alistfile

        Finally
            ListView1.EndUpdate()

            tempstreamreader.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Copies label and path from rows 1 and 2 of the OpenWithArray field, one item per
    ''' second-dimension index. OpenWithArray must therefore be set, and its first dimension must
    ''' reach index 2.
    ''' </summary>
    Public Sub LoadArray(ByVal anarray(,) As String)

        ListView1.BeginUpdate()
        ListView1.Items.Clear()

        ReDim listarray(2, 0)

        Dim listdata() As String

        Dim i, j As Integer

        Dim itemcount As Integer = OpenWithArray.GetUpperBound(1) + 1

        ReDim Preserve listarray(2, itemcount - 1)

        For i = 0 To itemcount - 1

            listarray(1, i) = OpenWithArray(1, i)
            listarray(2, i) = OpenWithArray(2, i)


            'add to listview

            Dim oListViewItem As New ListViewItem(listarray(1, i))

            For j = 2 To listarray.GetUpperBound(0)
                oListViewItem.SubItems.Add(listarray(j, i))
            Next j

            ListView1.Items.Add(oListViewItem)

        Next i

        ListView1.EndUpdate()


    End Sub

    ''' <summary>
    ''' Only the first selected row moves. It swaps places with the row above, using clones of both
    ''' rows, and is then reselected at its new index. On the top row, the row is only refocused and
    ''' reselected.
    ''' </summary>
    Private Sub cmdListItemUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdListItemUp.Click

        If ListView1.SelectedItems.Count > 0 Then

            Dim lViewIND As Integer = ListView1.SelectedItems(0).Index
            Dim oListSource As ListViewItem = CType(ListView1.SelectedItems(0).Clone(), System.Windows.Forms.ListViewItem)
            If (lViewIND > 0) Then

                Dim oListTarget As ListViewItem = CType(ListView1.Items(lViewIND - 1).Clone(), System.Windows.Forms.ListViewItem)

                ListView1.BeginUpdate()
                ListView1.Items(lViewIND) = oListTarget
                ListView1.Items(lViewIND - 1) = oListSource

                ListView1.EndUpdate()
                ListView1.Focus()

                ListView1.Items(lViewIND - 1).Selected = True
            Else
                ListView1.Focus()
                ListView1.Items(lViewIND).Selected = True
            End If
        End If

    End Sub
    ''' <summary>
    ''' Mirror of the move-up handler: swaps the first selected row with the row below. On the last
    ''' row, the row is only refocused and reselected.
    ''' </summary>
    Private Sub cmdListItemDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdListItemDown.Click

        If ListView1.SelectedItems.Count > 0 Then

            Dim lViewIND As Integer = ListView1.SelectedItems(0).Index
            Dim oListSource As ListViewItem = CType(ListView1.SelectedItems(0).Clone(), System.Windows.Forms.ListViewItem)
            If (lViewIND < ListView1.Items.Count - 1) Then

                Dim oListTarget As ListViewItem = CType(ListView1.Items(lViewIND + 1).Clone(), System.Windows.Forms.ListViewItem)

                ListView1.BeginUpdate()
                ListView1.Items(lViewIND) = oListTarget
                ListView1.Items(lViewIND + 1) = oListSource

                ListView1.EndUpdate()
                ListView1.Focus()

                ListView1.Items(lViewIND + 1).Selected = True
            Else
                ListView1.Focus()
                ListView1.Items(lViewIND).Selected = True
            End If
        End If

    End Sub
    Private Sub cmdDeleteFiles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDeleteFiles.Click

        If ListView1.SelectedItems.Count > 0 Then

            Dim i As Integer
            Dim listviewindex As Integer
            ' Remembers where the first selected row was, so that a row near it can be selected
            ' after the deletion.
            listviewindex = ListView1.SelectedItems(0).Index

            ListView1.BeginUpdate()

            ' Removes rows from the end backwards, because SelectedItems shrinks with each removal
            ' and a forward loop would skip entries.
            For i = ListView1.SelectedItems.Count - 1 To 0 Step -1

                ListView1.Items.Remove(ListView1.SelectedItems(i))

            Next i

            ListView1.EndUpdate()


            ListView1.Focus()

            ' Clamps the index to the new last row. For example, deleting row index 4 from 5 rows
            ' leaves 4 rows, so index 3 is selected. An emptied list gives -1, and nothing is
            ' selected.
            If listviewindex >= ListView1.Items.Count - 1 Then
                listviewindex = ListView1.Items.Count - 1
            End If

            If listviewindex >= 0 Then
                ListView1.Items(listviewindex).Selected = True
            End If

        End If

    End Sub
    ''' <summary>
    ''' Writes each row as "label,path", the format LoadFile splits at its first comma, so a label
    ''' containing a comma would not load back the same. An empty list writes no file and leaves
    ''' filename unchanged, though the text box still shows the chosen name. FileMode.Create
    ''' overwrites an existing file.
    ''' </summary>
    Private Sub cmdSaveImageListFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSaveImageListFile.Click
        SaveFileDialog1.CheckFileExists = False
        SaveFileDialog1.Title = "Please Select a List File"

        SaveFileDialog1.Filter = "List File (*.lst)|*.lst|Text File(*.txt)|*.txt|All files (*.*)|*.*"
        SaveFileDialog1.OverwritePrompt = True
        SaveFileDialog1.AddExtension = True
        If Me.txtImageListFile.Text <> "" Then
            SaveFileDialog1.InitialDirectory() = txtImageListFile.Text
            SaveFileDialog1.FileName = txtImageListFile.Text
        Else
            SaveFileDialog1.FileName = ""
        End If

        If SaveFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            Dim alistfile As String = SaveFileDialog1.FileName

            Me.txtImageListFile.Text = SaveFileDialog1.FileName

            If ListView1.Items.Count > 0 Then

                Dim categorystream As New System.IO.FileStream(alistfile, IO.FileMode.Create)

                Dim tempstreamwriter As New System.IO.StreamWriter(categorystream)

                Dim i As Integer

                For i = 0 To Me.ListView1.Items.Count - 1

                    Dim itemtypename As String

                    itemtypename = Me.ListView1.Items(i).SubItems(0).Text & "," & Me.ListView1.Items(i).SubItems(1).Text


                    tempstreamwriter.WriteLine(itemtypename)

                Next i

                tempstreamwriter.Close()

                filename = SaveFileDialog1.FileName

            End If

        End If
    End Sub
    ''' <summary>
    ''' Picks a single list file and hands it to LoadFile, which replaces the current rows.
    ''' </summary>
    Private Sub cmdLoadImageListFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLoadImageListFile.Click
        OpenFileDialog1.CheckFileExists = True
        OpenFileDialog1.Title = "Please Select a List File"

        OpenFileDialog1.Filter = "List File (*.lst)|*.lst|Text File(*.txt)|*.txt|All files (*.*)|*.*"
        If txtImageListFile.Text <> "" Then
            OpenFileDialog1.InitialDirectory() = txtImageListFile.Text
            OpenFileDialog1.FileName = txtImageListFile.Text
        Else
            OpenFileDialog1.FileName = ""
        End If

        OpenFileDialog1.Multiselect = False
        If OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            Dim alistfile As String = OpenFileDialog1.FileName


            LoadFile(alistfile)
        End If
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click

        If MustSaveFile Then
            If filename = "" OrElse IO.File.Exists(filename) = False Then
                MsgBox("Please save the list file before exiting", MsgBoxStyle.Exclamation)
                Exit Sub
            End If
        End If

        ' Rebuilt from the ListView so that reorders, deletions and relabels are all reflected.
        ' With no rows, this gives an empty item dimension (upper bound -1).
        ReDim listarray(2, ListView1.Items.Count - 1)

        Dim i As Integer

        For i = 0 To ListView1.Items.Count - 1
            listarray(1, i) = ListView1.Items(i).SubItems(0).Text
            listarray(2, i) = ListView1.Items(i).SubItems(1).Text
        Next i

        ' Setting DialogResult before closing is what lets the caller tell OK apart from Cancel,
        ' which closes without touching listarray.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub cmdTimeSeries_Click(sender As System.Object, e As System.EventArgs) Handles cmdTimeSeries.Click

    End Sub

#End Region

    ''' <summary>
    ''' Reads the same "label,path" format as LoadFile and fills the ListView, but stores the items
    ''' in imagesarray rather than listarray, and does not set filename. A line with no comma throws
    ''' in the same way.
    ''' </summary>
    Public Sub LoadListFile(ByVal alistfile As String)


        Me.txtImageListFile.Text = alistfile

        ListView1.BeginUpdate()
        ListView1.Items.Clear()

        Dim datafilestream As New System.IO.FileStream(alistfile, IO.FileMode.Open, IO.FileAccess.Read)

        Dim tempstreamreader As New System.IO.StreamReader(datafilestream)

        Dim i, j As Integer
        Dim itemtypename As String
        Dim listdata() As String

        Try
        ReDim imagesarray(2, 0)

        i = 0
        While tempstreamreader.EndOfStream = False

            i = i + 1

            itemtypename = tempstreamreader.ReadLine()

            listdata = itemtypename.Split(New Char() {","c}, 2)


            ReDim Preserve imagesarray(2, i - 1)

            imagesarray(1, i - 1) = listdata(0)
            imagesarray(2, i - 1) = listdata(1)


            'add to listview

            Dim oListViewItem As New ListViewItem(imagesarray(1, i - 1))

            For j = 2 To imagesarray.GetUpperBound(0)
                oListViewItem.SubItems.Add(imagesarray(j, i - 1))
            Next j

            ListView1.Items.Add(oListViewItem)

        End While

        Finally
            ListView1.EndUpdate()

            tempstreamreader.Close()
        End Try

    End Sub

    Private Sub cmbFixRowNames_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbFixRowNames.SelectedIndexChanged
        ' Also fires when the browse handler sets the index in code, so the stored value always
        ' matches the combo.
        FixRowNamesIndexCurrentStatus = CShort(cmbFixRowNames.SelectedIndex)

    End Sub
End Class
