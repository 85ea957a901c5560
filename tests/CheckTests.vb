''' <summary>
''' Loads small EDDs through Host and checks the error codes EPAR4Handler puts on columns: each test
''' fills stored rows, attaches, writes pipe-separated rows per section after a header, loads, and
''' reads each column's errors by code name. Most tests then set values in place and expect errors
''' to be added or cleared, showing that the checks run again on each change. Theories run the same
''' rows through two sections with the same rules.
''' </summary>
Public Class CheckTests
    <Fact>
    Public Sub FieldSampleLoadMakesCodesAndFillsDepths()
        Dim host As New Host()
        ' A stored sample whose code matches S3 below, with depths 1 to 4 ft.
        host.Insert("dt_sample", 1, 7, "P1DEPTH05022024080000", 1, 4, "ft")
        host.Attach()
        ' The #note row gets no code. S1's code is project_number, sample_name, date as MMddyyyy
        ' and a six-digit time: P1 + MW1 + 05012024 + 103000. S2's given code KEEP stays.
        host.Write("VELBEVIK_FSample_v1", "sys_sample_code|project_number|sample_name|cat_sample_code|sample_date|sample_time",
                   "#note|P1|X|||", "S1|P1|MW1||2024-05-01|10:30", "S2|P1|MW2|KEEP|2024-05-01|", "S3|P1|DEPTH||2024-05-02|08:00")
        Dim rows As DataRowCollection = host.Load("VELBEVIK_FSample_v1")
        Assert.True(rows(0).IsNull("cat_sample_code"))
        Assert.Equal("P1MW105012024103000", rows(1)("cat_sample_code"))
        Assert.True(rows(1).IsNull("start_depth"))
        Assert.Equal("KEEP", rows(2)("cat_sample_code"))
        ' S3 builds P1 + DEPTH + 05022024 + 080000, the stored code, so its depths are copied; the
        ' columns are text, hence "1" and "4".
        Assert.Equal({"P1DEPTH05022024080000", "1", "4", "ft"}, {rows(3)("cat_sample_code"), rows(3)("start_depth"), rows(3)("end_depth"), rows(3)("depth_unit")})
    End Sub

    <Theory, InlineData("VELBEVIK_RES_v1"), InlineData("VI_Results")>
    Public Sub ResultChecks(section As String)
        Dim host As New Host()
        host.Insert("rt_qualifier", "J")
        Dim handler As EPAR4Handler = host.Attach()
        host.Write(section, "cas_rn|result_value|result_type_code|detect_flag|reporting_detection_limit|detection_limit_unit|quantitation_limit|interpreted_qualifiers|test_batch_type|test_batch_id",
                   "A|5|TRG|Y|1|ug/L|1|J|PREP|B1", "B||TRG|Y|1|||JX|PREP|", "R4-6500||TIC|Y||||||B2", "C||SC|N||||||")
        Dim rows As DataRowCollection = host.Load(section)
        Assert.False(rows(0).HasErrors)
        Assert.Equal("RESULT_MISSING_VALUE", Host.Errors(rows(1), "detect_flag"))
        Assert.Equal("MISSING_DET_LIMIT_UNIT", Host.Errors(rows(1), "detection_limit_unit"))
        Assert.Equal("INVALID_QUALIFIER", Host.Errors(rows(1), "interpreted_qualifiers"))
        Assert.Equal("MISSING_PREP_ID", Host.Errors(rows(1), "test_batch_id"))
        Assert.Equal("", Host.Errors(rows(2), "detect_flag"))
        Assert.Equal("MISSING_PREP_ID", Host.Errors(rows(2), "test_batch_type"))
        Assert.Equal("MISSING_QUANT", Host.Errors(rows(3), "detect_flag"))

        ' Mended values clear their errors; the qualifier check also clears error 69.
        handler.AddError(rows(1), rows(1).Table.Columns("interpreted_qualifiers"), CType(69, EddErrors))
        ' With every letter known, the qualifier check clears INVALID_QUALIFIER and the 69 added
        ' above.
        rows(1)("interpreted_qualifiers") = "J"
        rows(1)("result_value") = "3"
        ' Row D's detect_flag error clears on a change to quantitation_limit, a different column.
        rows(3)("quantitation_limit") = "1"
        Assert.Equal("", Host.Errors(rows(1), "interpreted_qualifiers"))
        Assert.Equal("", Host.Errors(rows(1), "detect_flag"))
        Assert.Equal("", Host.Errors(rows(3), "detect_flag"))
    End Sub

    <Fact>
    Public Sub FieldSampleChecks()
        Dim host As New Host()
        host.Insert("rt_sample_type", "FD", "FQ", "Y")
        ' MW-DB exists only as a stored coordinate, yet S2 gets no location error for it.
        host.Insert("dt_coordinate", 1, "MW-DB", 0, 0)
        host.Attach()
        host.Write("VELBEVIK_Location_v1", "sys_loc_code", "MW-1", "MW-2")
        ' S2 is FD, which needs a parent, and has none; S3 lacks a location, has SB with no
        ' depths, and a duration and air volume without units; S4's parent S1 is at MW-1 while S4
        ' is at MW-2, and its depth runs 5 to 3; MW-9 is known nowhere; S6 starts at 5 with no
        ' end.
        host.Write("VELBEVIK_FSample_v1", "sys_sample_code|sample_date|sys_loc_code|sample_type_code|sample_matrix_code|parent_sample_code|start_depth|end_depth|depth_unit|duration|duration_unit|air_volume|air_volume_unit",
                   "S1|2024-05-01|MW-1|N|SO||0|2|ft|1|h|2|L", "S2||MW-DB|FD|WG||||||||", "S3|||N|SB|||||2||5|",
                   "S4|2024-05-01|MW-2|N|WG|S1|5|3|ft||||", "S5|2024-05-01|MW-9|N|WG||||||||", "S6|2024-05-01|MW-1|N|WG||5||ft||||")
        Dim rows As DataRowCollection = host.Load("VELBEVIK_FSample_v1")
        Assert.False(rows(0).HasErrors)
        Assert.Equal("MISSING_PARENT_SAMPLE", Host.Errors(rows(1), "parent_sample_code"))
        ' S2's empty sample_date is reported as MISSING_REPLICATE.
        Assert.Equal("MISSING_REPLICATE", Host.Errors(rows(1), "sample_date"))
        Assert.Equal("", Host.Errors(rows(1), "sys_loc_code"))
        Assert.Equal("MISSING_LOCATION", Host.Errors(rows(2), "sys_loc_code"))
        For Each column As String In {"start_depth", "end_depth", "depth_unit"}
            Assert.Equal("MISSING_MIGRATION_DATA", Host.Errors(rows(2), column))
        Next
        Assert.Equal("customError45", Host.Errors(rows(2), "duration_unit"))
        Assert.Equal("customError46", Host.Errors(rows(2), "air_volume_unit"))
        Assert.Equal("WRONG_PARENT", Host.Errors(rows(3), "sys_loc_code"))
        Assert.Equal("BEGIN_END_DEPTH", Host.Errors(rows(3), "end_depth"))
        Assert.Equal("INVALID_LOCATION", Host.Errors(rows(4), "sys_loc_code"))
        Assert.Equal("BEGIN_END_DEPTH", Host.Errors(rows(5), "end_depth"))

        rows(1)("parent_sample_code") = "S1"
        rows(3)("sys_loc_code") = "MW-1"
        ' Equal depths, 5 to 5, are accepted.
        rows(3)("end_depth") = "5"
        Assert.Equal("", Host.Errors(rows(1), "parent_sample_code"))
        Assert.Equal("", Host.Errors(rows(3), "sys_loc_code") & Host.Errors(rows(3), "end_depth"))
    End Sub

    <Theory, InlineData("VELBEVIK_TST_v1"), InlineData("VI_Test")>
    Public Sub TestChecks(section As String)
        Dim host As New Host()
        Dim handler As EPAR4Handler = host.Attach()
        ' LB needs a lab id and lab name, FI neither, and FL a lab name.
        host.Write(section, "sys_sample_code|analysis_location|lab_sample_id|qc_level|lab_name_code", "S1|LB|||", "S2|LB|L2||LAB1", "S3|FI|||", "S4|FL|||")
        Dim rows As DataRowCollection = host.Load(section)
        Assert.Equal("MISSING_LAB_ID", Host.Errors(rows(0), "lab_sample_id"))
        Assert.Equal("customError14", Host.Errors(rows(0), "lab_name_code"))
        Assert.False(rows(1).HasErrors OrElse rows(2).HasErrors)
        Assert.Equal("customError14", Host.Errors(rows(3), "lab_name_code"))

        ' The lab name rule runs again when the lab name or the analysis location changes.
        rows(1)("lab_name_code") = DBNull.Value
        ' S4's lab name error clears when only its analysis location changes to FI.
        rows(3)("analysis_location") = "FI"
        Assert.Equal("customError14", Host.Errors(rows(1), "lab_name_code"))
        Assert.Equal("", Host.Errors(rows(3), "lab_name_code"))
        rows(1)("lab_name_code") = "LAB1"
        Assert.Equal("", Host.Errors(rows(1), "lab_name_code"))

        ' The qc level check only clears its error, for R4C or R4E.
        Dim qcLevel As DataColumn = rows(1).Table.Columns("qc_level")
        handler.AddError(rows(1), qcLevel, EddErrors.INAPPROPRIATE_QC_LEVEL)
        rows(1)("qc_level") = "R5"
        Assert.Equal("INAPPROPRIATE_QC_LEVEL", Host.Errors(rows(1), "qc_level"))
        ' "r4e" clears it, so case is ignored.
        rows(1)("qc_level") = "r4e"
        Assert.Equal("", Host.Errors(rows(1), "qc_level"))
    End Sub

    <Fact>
    Public Sub PercentMoistureIsNeededForSoilAndSedimentOfTheListedTypes()
        Dim host As New Host()
        host.Attach()
        ' S1 (N on SO) and S2 (FD on SE) need a value; S3 (TB) and S4 (WG) do not; S5 has one.
        host.Write("VELBEVIK_FSample_v1", "sys_sample_code|sample_type_code|sample_matrix_code", "S1|N|SO", "S2|FD|SE", "S3|TB|SO", "S4|N|WG", "S5|MS|SE")
        host.Write("VELBEVIK_TST_v1", "sys_sample_code|percent_moisture", "S1|", "S2|", "S3|", "S4|", "S5|12")
        Dim rows As DataRowCollection = host.Load("VELBEVIK_TST_v1")
        Assert.Equal("customError1", Host.Errors(rows(0), "percent_moisture"))
        Assert.Equal("customError1", Host.Errors(rows(1), "percent_moisture"))
        For i As Integer = 2 To 4
            Assert.Equal("", Host.Errors(rows(i), "percent_moisture"))
        Next
        rows(0)("percent_moisture") = "20"
        Assert.Equal("", Host.Errors(rows(0), "percent_moisture"))
    End Sub

    <Fact>
    Public Sub FieldResultChecks()
        Dim host As New Host()
        host.Insert("rt_qualifier", "J")
        host.Attach()
        host.Write("VELBEVIK_Location_v1", "sys_loc_code", "MW-1")
        host.Write("VELBEVIK_FieldResults_v1", "sys_loc_code|project_id|sample_name|result_date|result_value|detect_flag|quantitation_limit|qualifier|start_depth|depth_unit",
                   "MW-1|PROJECT-01|FIELD-READING-02|2024-05-01|7|Y||J|1|ft", "MW-9|PROJECT-01|FIELD-READING-002|2024-05-01||N||Q|1|", "MW-1|P1|FR3|2024-05-01||Y||||")
        Dim rows As DataRowCollection = host.Load("VELBEVIK_FieldResults_v1")
        Assert.False(rows(0).HasErrors)
        Assert.Equal("INVALID_LOCATION", Host.Errors(rows(1), "sys_loc_code"))
        For Each column As String In {"project_id", "sample_name", "result_date"}
            Assert.Equal("OTHER", Host.Errors(rows(1), column))
        Next
        Assert.Equal("RESULT_MISSING_DETECTION", Host.Errors(rows(1), "quantitation_limit"))
        Assert.Equal("INVALID_QUALIFIER", Host.Errors(rows(1), "qualifier"))
        Assert.Equal("MISSING_PREP_ID", Host.Errors(rows(1), "depth_unit"))
        Assert.Equal("RESULT_MISSING_DETECTION", Host.Errors(rows(2), "result_value"))

        rows(1)("detect_flag") = "Y"
        ' As a detect, row 2 no longer needs a quantitation limit but now needs a result value.
        Assert.Equal("", Host.Errors(rows(1), "quantitation_limit"))
        Assert.Equal("RESULT_MISSING_DETECTION", Host.Errors(rows(1), "result_value"))
    End Sub

    <Fact>
    Public Sub LocationChecks()
        Dim host As New Host()
        ' PARENT-DB is stored in the database and PARENT-PKG added to the package after attaching;
        ' both are accepted as parents, as is MW-1 from this EDD.
        host.Insert("dt_location", 1, "PARENT-DB")
        host.Insert("dt_coordinate", 1, "COORD-ONLY", 1, 1)
        host.Attach()
        host.Format.Package.Tables("dt_location").Rows.Add(1, "PARENT-PKG")
        host.Write("VELBEVIK_Location_v1", "sys_loc_code|site_code|parent_loc_code|surf_elev|elev_unit|elev_datum_code|elev_collect_method_code",
                   "MW-1|SITE1||100|ft|NAVD88|SURVEY", "MW-2|SITE1|PARENT-DB|90|||", "MW-3|SITE1|NOPE||||", "MW-4|SITE1|MW-1||||", "MW-5|SITE1|PARENT-PKG||||")
        host.Write("VELBEVIK_SiteLoc_v1", "site_code", "SITE1", "SITE9")
        Dim rows As DataRowCollection = host.Load("VELBEVIK_Location_v1")
        Assert.False(rows(0).HasErrors OrElse rows(3).HasErrors OrElse rows(4).HasErrors)
        For Each column As String In {"elev_unit", "elev_datum_code", "elev_collect_method_code"}
            Assert.Equal("customError22", Host.Errors(rows(1), column))
        Next
        Assert.Equal("", Host.Errors(rows(1), "parent_loc_code"))
        Assert.Equal("INVALID_PARENT_LOCATION", Host.Errors(rows(2), "parent_loc_code"))
        ' A sample location known from dt_coordinate alone is no parent location.
        host.Row("VELBEVIK_FSample_v1", "sys_sample_code", "S1")("sys_loc_code") = "COORD-ONLY"
        rows(3)("parent_loc_code") = "COORD-ONLY"
        Assert.Equal("INVALID_PARENT_LOCATION", Host.Errors(rows(3), "parent_loc_code"))
        Dim sites As DataRowCollection = host.Format.Tables("VELBEVIK_SiteLoc_v1").Rows
        Assert.Equal("", Host.Errors(sites(0), "site_code"))
        ' No location names SITE9.
        Assert.Equal("MISSING_SITE", Host.Errors(sites(1), "site_code"))
    End Sub

    <Fact>
    Public Sub StaticPropertyAndWaterTableUnits()
        Dim host As New Host()
        host.Attach()
        ' Each second row leaves units empty beside values: K, dry unit weight (on density_unit),
        ' organic carbon, pressure and temperature.
        host.Write("VELBEVIK_StaticProps_v1", "K|K_unit|sat_unit_wt|dry_unit_wt|density_unit|organic_carbon|organic_carbon_unit", "1|cm/s||110|pcf|0.5|%", "1|||110||0.5|")
        host.Write("VELBEVIK_WaterTable_v1", "capped_pressure|capped_pressure_unit|temperature|temperature_unit", "5|psi|12|C", "5||12|")
        Dim props As DataRowCollection = host.Load("VELBEVIK_StaticProps_v1")
        Dim water As DataRowCollection = host.Format.Tables("VELBEVIK_WaterTable_v1").Rows
        Assert.False(props(0).HasErrors OrElse water(0).HasErrors)
        For Each column As String In {"K_unit", "density_unit", "organic_carbon_unit"}
            Assert.Equal("UNIT_REQUIRED", Host.Errors(props(1), column))
        Next
        Assert.Equal("UNIT_REQUIRED", Host.Errors(water(1), "capped_pressure_unit"))
        Assert.Equal("UNIT_REQUIRED", Host.Errors(water(1), "temperature_unit"))
    End Sub

    <Fact>
    Public Sub VapourIntrusionChecks()
        Dim host As New Host()
        host.Insert("rt_county", "CA", "001")
        host.Insert("dt_location", 1, "LOC-DB")
        host.Insert("dt_subfacility", 1, "BLDG-DB")
        Dim handler As EPAR4Handler = host.Attach()
        ' rt_county holds only CA with 001, so B2's 999 and B3's NV both fail.
        host.Write("VI_Bldg_Address_v1", "building_code|state|county", "B1|CA|001", "B2|CA|999", "B3|NV|001")
        ' VL2 has a zero coordinate and no remark; VL3's zeros pass because it has a remark.
        host.Write("VI_Locations_v1", "sys_loc_code|x_coord|y_coord|remark", "VL1|10|20|", "VL2|0|5|", "VL3|0|0|slab")
        ' VL9 and B9 are known nowhere; LOC-DB and BLDG-DB pass from dt_location and
        ' dt_subfacility.
        host.Write("VI_Outdoor_Locations_v1", "sys_loc_code|building_code", "VL1|B1", "VL9|B9", "LOC-DB|BLDG-DB")
        host.Write("VI_Samples_v1", "sys_sample_code|sample_type_code|sys_loc_code", "VS1|N|VL1", "VS2|N|")
        Dim buildings As DataRowCollection = host.Load("VI_Bldg_Address_v1")
        Dim locations As DataRowCollection = host.Format.Tables("VI_Locations_v1").Rows
        Dim outdoor As DataRowCollection = host.Format.Tables("VI_Outdoor_Locations_v1").Rows
        Dim samples As DataRowCollection = host.Format.Tables("VI_Samples_v1").Rows
        Assert.False(buildings(0).HasErrors OrElse locations(0).HasErrors OrElse locations(2).HasErrors OrElse outdoor(0).HasErrors OrElse outdoor(2).HasErrors OrElse samples(0).HasErrors)
        Assert.Equal("customError28", Host.Errors(buildings(1), "county"))
        Assert.Equal("customError28", Host.Errors(buildings(2), "county"))
        Assert.Equal("customError29", Host.Errors(locations(1), "remark"))
        Assert.Equal("customError30", Host.Errors(outdoor(1), "sys_loc_code"))
        Assert.Equal("customError31", Host.Errors(outdoor(1), "building_code"))
        Assert.Equal("MISSING_LOCATION", Host.Errors(samples(1), "sys_loc_code"))

        ' A county already outside its lookup list (error 69) is not checked against its state.
        handler.AddError(buildings(1), buildings(1).Table.Columns("county"), CType(69, EddErrors))
        buildings(1)("state") = "CA"
        ' Only 69's name remains, so B2's earlier customError28 is cleared too.
        Assert.Equal("NOT_IN_LOOKUP", Host.Errors(buildings(1), "county"))
    End Sub
End Class
