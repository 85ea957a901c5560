''' <summary>
''' Drives the EPAR4Handler grid callbacks on rows built through Host. Each test makes a fresh Host
''' and calls Attach, which sets host.Format, so Attach must run before the GridRow helper. The
''' helper wraps a new section row so the handler can be given CellEventArgs on its cells, with
''' Nothing as sender and a new Edp. Each test then checks cell values, cell error text parsed by
''' EddError, or the dialog's settings.
''' </summary>
Public Class GridTests
    ' The grid row of a new section row that holds the values given as "column=value;..." pairs.
    Private Shared Function GridRow(host As Host, section As String, values As String) As GridRow
        Dim pairs As New List(Of Object)
        ' Empty pieces are skipped, so an empty values string adds no pairs;
        ' "end_depth=3;depth_unit=ft" becomes the flat list end_depth, 3, depth_unit, ft that
        ' Host.Row reads two at a time.
        For Each pair As String In values.Split(";"c)
            If pair <> String.Empty Then pairs.AddRange(pair.Split("="c))
        Next
        Dim row As DataRow = host.Row(section, pairs.ToArray())
        ' The row's position in Rows is used as its index in the table's DefaultView, which holds
        ' only while the view has no sort or filter that reorders rows.
        Return New GridRow(host.Format.Tables(section).DefaultView(host.Format.Tables(section).Rows.IndexOf(row)))
    End Function

    ''' <summary>
    ''' Each case names a section, its preset values, the edited column and new value, the column
    ''' whose error text should change, and the comma-joined codes expected there.
    ''' </summary>
    <Theory>
    <InlineData("VELBEVIK_FieldResults_v1", "", "detect_flag", "N", "quantitation_limit", "RESULT_MISSING_DETECTION")>
    <InlineData("VELBEVIK_FSample_v1", "end_depth=3;depth_unit=ft", "start_depth", "5", "end_depth", "BEGIN_END_DEPTH")>
    <InlineData("VELBEVIK_Location_v1", "sys_loc_code=L1", "surf_elev", "100", "elev_unit", "customError22")>
    <InlineData("VELBEVIK_RES_v1", "", "reporting_detection_limit", "1", "detection_limit_unit", "MISSING_DET_LIMIT_UNIT")>
    <InlineData("VELBEVIK_StaticProps_v1", "", "K", "1", "K_unit", "UNIT_REQUIRED")>
    <InlineData("VELBEVIK_TST_v1", "", "analysis_location", "LB", "lab_sample_id", "MISSING_LAB_ID")>
    <InlineData("VELBEVIK_WaterTable_v1", "", "temperature", "5", "temperature_unit", "UNIT_REQUIRED")>
    <InlineData("VI_Bldg_Address_v1", "building_code=B1;county=999", "state", "CA", "county", "customError28")>
    <InlineData("VI_Locations_v1", "sys_loc_code=VL1", "x_coord", "0", "remark", "customError29")>
    <InlineData("VI_Samples_v1", "", "sample_type_code", "N", "sys_loc_code", "MISSING_LOCATION")>
    <InlineData("VI_Test", "", "analysis_location", "LB", "lab_sample_id", "MISSING_LAB_ID")>
    <InlineData("VI_Results", "", "reporting_detection_limit", "1", "detection_limit_unit", "MISSING_DET_LIMIT_UNIT")>
    Public Sub AnEditRefreshesTheRelatedCells(section As String, values As String, edited As String, value As String, related As String, expected As String)
        Dim host As New Host()
        Dim handler As EPAR4Handler = host.Attach()
        Dim row As GridRow = GridRow(host, section, values)
        row.Cells.Item(edited).Value = value
        ' Setting the value alone leaves the related cell's error text empty, so any codes seen
        ' afterwards come from Grid_AfterCellUpdate.
        Assert.Equal(String.Empty, row.Cells.Item(related).ErrorText)

        handler.Grid_AfterCellUpdate(Nothing, New CellEventArgs(row.Cells.Item(edited)), New Edp())

        Dim errors As New EddError()
        errors.Parse(row.Cells.Item(related).ErrorText)
        Assert.Equal(expected, String.Join(",", errors.Codes))
    End Sub

    <Fact>
    Public Sub ChoosingACasNumberCopiesItsChemicalName()
        Dim host As New Host()
        ' The parameter is inserted before Attach, and the test later takes row 0 of the package's
        ' VW_Lab_Parameters table as the list's selection.
        host.Insert("VW_Lab_Parameters", "71-43-2", "Benzene")
        Dim handler As EPAR4Handler = host.Attach()
        Dim result As GridRow = GridRow(host, "VELBEVIK_RES_v1", "cas_rn=71-43-2")
        Dim cas As GridCell = result.Cells.Item("cas_rn")

        handler.Grid_AfterCellListCloseUp(Nothing, New CellEventArgs(cas), New Edp())
        ' With nothing selected in the cas_rn value list, closing it leaves chemical_name null.
        Assert.Equal(DBNull.Value, result.Cells.Item("chemical_name").Value)

        Dim parameters As DataTable = host.Format.Package.Tables("VW_Lab_Parameters")
        cas.Column.ValueList.SelectedRow = New GridRow(parameters.DefaultView(0))
        handler.Grid_AfterCellListCloseUp(Nothing, New CellEventArgs(result.Cells.Item("result_value")), New Edp())
        ' A row is selected now, but a close-up reported for result_value still copies nothing, so
        ' only the cas_rn cell triggers the copy.
        Assert.Equal(DBNull.Value, result.Cells.Item("chemical_name").Value)
        handler.Grid_AfterCellListCloseUp(Nothing, New CellEventArgs(cas), New Edp())
        Assert.Equal("Benzene", result.Cells.Item("chemical_name").Value)
    End Sub

    <Fact>
    Public Sub AnAttachedFileFillsItsFields()
        Dim host As New Host()
        Dim handler As EPAR4Handler = host.Attach()
        Dim file As String = Path.Combine(host.Folder, "report.pdf")
        IO.File.WriteAllText(file, "report")
        Dim row As GridRow = GridRow(host, "Files_v1", "file_name=report.pdf")
        Dim e As New CellEventArgs(row.Cells.Item("file_name"))

        ' The first call fills file_type with the bare extension, file_date with the creation time
        ' as text, and content with Base64 of the UTF-16 text "edp.file::" followed by the path.
        handler.PopulatedFileFields(e, file)
        Assert.Equal(".pdf", row.Cells.Item("file_type").Value)
        Assert.Equal(IO.File.GetCreationTime(file).ToString(), row.Cells.Item("file_date").Value)
        Assert.Equal("edp.file::" & file, Text.Encoding.Unicode.GetString(Convert.FromBase64String(CStr(row.Cells.Item("content").Value))))

        Dim types As New DataTable()
        types.Columns.Add("extension")
        types.Columns.Add("file_type")
        types.Rows.Add(".pdf", "PDF")
        ' Once the file_type column has this lookup, sorted by extension, the same call writes
        ' "PDF" for ".pdf" instead of the extension.
        DirectCast(host.Format.Tables("Files_v1").Columns("file_type"), EddColumn).Lookup = New DataView(types, "", "extension", DataViewRowState.CurrentRows)
        handler.PopulatedFileFields(e, file)
        Assert.Equal("PDF", row.Cells.Item("file_type").Value)

        ' A path with no file behind it sets file_type, file_date and content back to DBNull
        ' rather than keeping the earlier values.
        handler.PopulatedFileFields(e, Path.Combine(host.Folder, "gone.pdf"))
        For Each column As String In {"file_type", "file_date", "content"}
            Assert.Equal(DBNull.Value, row.Cells.Item(column).Value)
        Next
    End Sub

    <Fact>
    Public Sub TheOpenDialogAsksForOneDataFile()
        Using dialog As New Windows.Forms.OpenFileDialog()
            ' Multiselect starts True so the assertion shows SetupOpenFileDialog turning it off,
            ' not just keeping the default.
            dialog.Multiselect = True
            Dim handler As EPAR4Handler = New Host().Attach()
            handler.SetupOpenFileDialog(dialog, "EPAR4")
            Assert.Equal("Select EPAR4 Data File", dialog.Title)
            Assert.False(dialog.Multiselect)
        End Using
    End Sub
End Class
