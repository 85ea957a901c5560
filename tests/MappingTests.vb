''' <summary>
''' Checks the EPAR4Handler methods that map section rows into package rows: id lookups, built
''' sample codes, column predicates and added reference rows. Each test seeds the SQLite host
''' database with Host.Insert before Attach, adds rows straight into host.Format.Package where a
''' package-side match is needed, then calls the handler with rows made by Host.Row. The tests show
''' the order in which package and database are searched, that new ids in these tests start at 1001
''' and count up, and that created or queried answers are kept for later calls. CocHost and Analysis
''' build the shared chain-of-custody fixture.
''' </summary>
Public Class MappingTests
    <Fact>
    Public Sub FileIdIsTheStoredOneOrANewOne()
        Dim host As New Host()
        host.Insert("dt_file", 1, 5, "a.pdf", ".pdf")
        host.Insert("dt_file", 2, 6, "b.pdf", ".pdf")
        Dim handler As EPAR4Handler = host.Attach()
        ' a.pdf with type .pdf matches the first stored row and gets its stored id, 5.
        Assert.Equal(5, handler.GetFileID(host.Row("Files_v1", "file_name", "a.pdf", "file_type", ".pdf")))
        ' The b.pdf row was stored with 2 in its first column, and b.pdf still gets a new id,
        ' 1001.
        Assert.Equal(1001, handler.GetFileID(host.Row("Files_v1", "file_name", "b.pdf", "file_type", ".pdf")))
        ' The same name with another type is no match, so file_type is part of the lookup; the
        ' next new id is 1002.
        Assert.Equal(1002, handler.GetFileID(host.Row("Files_v1", "file_name", "a.pdf", "file_type", ".doc")))
    End Sub

    <Fact>
    Public Sub SampleDecisionsAndCodes()
        Dim host As New Host()
        ' With these types, N and TB lead to a field sample, LQ to a lab sample instead, and the
        ' unlisted XX to no field sample.
        host.Insert("rt_sample_type", "N", "FQ", "N")
        host.Insert("rt_sample_type", "TB", "NF", "N")
        host.Insert("rt_sample_type", "LQ", "LQ", "N")
        Dim handler As EPAR4Handler = host.Attach()
        Dim sample As DataRow = host.Row("VELBEVIK_FSample_v1", "project_number", "P1", "sample_name", "MW1", "sample_type_code", "N", "sample_date", "2024-05-01", "sample_time", "10:30")
        Assert.True(handler.CreateFieldSample(sample))
        Assert.False(handler.CreateLabSample(sample))
        ' The code joins project_number P1, sample_name MW1, the date as MMddyyyy (05012024) and
        ' the time as HHmmss (103000).
        Assert.Equal("P1MW105012024103000", handler.CreateFieldSampleCode(sample))
        sample("sample_type_code") = "TB"
        Assert.True(handler.CreateFieldSample(sample))
        sample("sample_type_code") = "LQ"
        Assert.False(handler.CreateFieldSample(sample))
        Assert.True(handler.CreateLabSample(sample))
        sample("sample_type_code") = "XX"
        Assert.False(handler.CreateFieldSample(sample))

        Dim result As DataRow = host.Row("VELBEVIK_FieldResults_v1", "project_id", "P2", "sample_name", "FR1", "result_date", "2024-05-02 08:15")
        ' For field results both parts come from result_date, so 2024-05-02 08:15 gives 05022024
        ' and 081500 after P2FR1.
        Assert.Equal("P2FR105022024081500", handler.CreateFieldResultSampleCode(result))
        ' A failure gives at most 40 characters of the error's text instead of a code.
        sample("sample_date") = DBNull.Value
        Dim failure As String = CStr(handler.CreateFieldSampleCode(sample))
        Assert.InRange(failure.Length, 1, 40)
        Assert.False(failure.StartsWith("P1MW1"))
        Assert.InRange(CStr(handler.CreateFieldResultSampleCode(sample)).Length, 1, 40)
    End Sub

    <Fact>
    Public Sub SampleIdsFromTheDatabaseAndThePackage()
        Dim host As New Host()
        host.Insert("dt_sample", 1, 7, "S-DB", Nothing, Nothing, Nothing)
        host.Insert("dt_sample", 1, 8, "S1", Nothing, Nothing, Nothing)
        Dim handler As EPAR4Handler = host.Attach()
        ' Rows added here after Attach exist only in the package, while S-DB and the S1 with id 8
        ' exist only in the database.
        Dim samples As DataTable = host.Format.Package.Tables("dt_sample")
        samples.Rows.Add(1, 11, "S1", 1)
        samples.Rows.Add(1, 12, "G1", 1)
        samples.Rows.Add(1, 13, "P1FR105012024000000", 1)
        Dim target As DataRow = host.Format.Package.Tables("dt_test").NewRow()

        ' With a target row, S1 resolves to the package's 11, not the database's 8.
        Assert.Equal(11, handler.GetSampleId(host.Row("VELBEVIK_TST_v1", "sys_sample_code", "S1"), target))
        ' Atterberg rows are matched by geo_sample_code rather than sys_sample_code.
        Assert.Equal(12, handler.GetSampleId(host.Row("VELBEVIK_Atterberg_v1", "geo_sample_code", "G1"), target))
        Assert.Equal(-1, handler.GetSampleId(host.Row("VELBEVIK_TST_v1", "sys_sample_code", "S9"), target))
        ' P1, FR1 and a date with no time build P1FR105012024000000, which matches the package
        ' sample 13; FR2 builds a code with no match.
        Assert.Equal(13, handler.FindSampleId(host.Row("VELBEVIK_FieldResults_v1", "project_id", "P1", "sample_name", "FR1", "result_date", "2024-05-01"), target))
        Assert.Equal(-1, handler.FindSampleId(host.Row("VELBEVIK_FieldResults_v1", "project_id", "P1", "sample_name", "FR2", "result_date", "2024-05-01"), target))

        ' Without a target the database is asked first: S1 gives its 8 rather than the package's
        ' 11, while G1, found only in the package, still gives 12.
        Assert.Equal(7, handler.FindSampleId(host.Row("COC_Analysis_v1", "sys_sample_code", "S-DB")))
        Assert.Equal(8, handler.FindSampleId(host.Row("COC_Analysis_v1", "sys_sample_code", "S1")))
        Assert.Equal(12, handler.FindSampleId(host.Row("COC_Analysis_v1", "sys_sample_code", "G1")))
        Assert.Equal(-1, handler.FindSampleId(host.Row("COC_Analysis_v1", "sys_sample_code", "S9")))
    End Sub

    <Fact>
    Public Sub TestIdsAndSurrogateKeys()
        Dim host As New Host()
        Dim handler As EPAR4Handler = host.Attach()
        Dim package As DataSet = host.Format.Package
        package.Tables("dt_sample").Rows.Add(1, 11, "S1", 1)
        package.Tables("dt_sample").Rows.Add(1, 13, "P1FR105012024000000", 1)
        ' Test 21 belongs to sample 11 (S1) and test 22 to sample 13, the built field-result code.
        package.Tables("dt_test").Rows.Add(1, 21, 11, "8260B", #5/3/2024#, "T", "NA", "INITIAL")
        package.Tables("dt_test").Rows.Add(1, 22, 13, "FIELD MEASURE", #5/1/2024#, "N", "NA", "NA")
        Dim target As DataRow = package.Tables("dt_result").NewRow()
        Dim test As String = "sys_sample_code|S1|lab_anl_method_name|8260B|analysis_date|2024-05-03|total_or_dissolved|T|test_type|INITIAL|column_number|NA"

        ' The RES row matches test 21 on sample, method, date, fraction, test type and column
        ' number.
        Assert.Equal(21, handler.FindTestId(host.Row("VELBEVIK_RES_v1", test.Split("|"c)), target))
        ' The field-result row reaches test 22 through its built sample code.
        Assert.Equal(22, handler.FindTestId(host.Row("VELBEVIK_FieldResults_v1", "project_id", "P1", "sample_name", "FR1", "result_date", "2024-05-01"), target))
        Assert.Equal(21, handler.FindTestId(host.Row("VELBEVIK_TST_v1", test.Split("|"c)), target))
        ' Changing only test_type to DILUTION leaves no matching test.
        Assert.Equal(-1, handler.FindTestId(host.Row("VI_Results", test.Replace("INITIAL", "DILUTION").Split("|"c)), target))
        ' The filter wraps nullable columns in isnull, so a null analysis_date compares as
        ' 0001-01-01 and null text columns as empty strings.
        Assert.Equal("sample_id = '{0}' AND analytic_method = '{1}' and isnull(analysis_date, #0001-01-01 00:00:00#) = #{2}# and isnull(fraction, '') = '{3}' and isnull(column_number, '') = '{4}' and isnull(test_type, '') = '{5}'",
                     handler.GetTestIdFilter(package.Tables("dt_test")))

        ' A test takes the next key and advances it; its batch and result rows get the test's key.
        Assert.Equal(1, handler.CreateTestSurrogateKey(Nothing, package.Tables("dt_test").NewRow()))
        Assert.Equal(1, handler.CreateTestSurrogateKey(Nothing, package.Tables("dt_result").NewRow()))
        Assert.Equal(1, handler.CreateTestSurrogateKey(Nothing, package.Tables("dt_test_batch_assign").NewRow()))
        Assert.Equal(2, handler.CreateTestSurrogateKey(Nothing, package.Tables("dt_test").NewRow()))
        ' A dt_sample row gets 3, the key after the second test's 2.
        Assert.Equal(3, handler.CreateTestSurrogateKey(Nothing, package.Tables("dt_sample").NewRow()))
        ' A row of a standalone table named dt_test, not the package's, gets -1, so the table name
        ' alone does not choose the key.
        Assert.Equal(-1, handler.CreateTestSurrogateKey(Nothing, New DataTable("dt_test").NewRow()))
    End Sub

    <Theory>
    <InlineData("Populate_dt_coordinate", "VELBEVIK_Location_v1", "coord_type_code")>
    <InlineData("IsData_ProviderPopulated", "VELBEVIK_Location_v1", "data_provider")>
    <InlineData("IsEstab_Company_CodePopulated", "VELBEVIK_Location_v1", "estab_company_code")>
    <InlineData("IsExcav_Company_CodePopulated", "VELBEVIK_Location_v1", "excav_company_code")>
    <InlineData("IsDrilling_SubcontractorPopulated", "VELBEVIK_WellConstruction_v1", "drilling_subcontractor")>
    <InlineData("IsEngineer_SubcontractorPopulated", "VELBEVIK_WellConstruction_v1", "engineer_subcontractor")>
    <InlineData("IsConstruct_ContractorPopulated", "VELBEVIK_WellConstruction_v1", "construct_contractor")>
    <InlineData("IsInspect_ContractorPopulated", "VI_Building_Inspection_v1", "inspect_contractor")>
    <InlineData("IsSubcontractor_Name_CodePopulated", "VELBEVIK_FSample_v1", "subcontractor_name_code")>
    <InlineData("HasSiteTaskCode", "VELBEVIK_FSample_v1", "site_task_code")>
    <InlineData("HasTaskCode", "VI_Task_Parameters_v1", "task_code")>
    <InlineData("HasCOC", "VELBEVIK_FSample_v1", "chain_of_custody")>
    <InlineData("HasLabSdg", "VELBEVIK_TST_v1", "lab_SDG")>
    <InlineData("HasSampleDeliveryGroup", "VELBEVIK_TST_v1", "sample_delivery_group")>
    Public Sub PredicatesTellWhetherTheColumnIsFilled(predicate As String, section As String, column As String)
        Dim host As New Host()
        Dim handler As EPAR4Handler = host.Attach()
        Dim row As DataRow = host.Format.Tables(section).NewRow()
        ' A fresh row has the column null, and every predicate gives False for it.
        Assert.False(CBool(CallByName(handler, predicate, CallType.Method, row)))
        row(column) = String.Empty
        ' An empty string gives True, so the predicates check for DBNull rather than for text.
        Assert.True(CBool(CallByName(handler, predicate, CallType.Method, row)))
    End Sub

    <Fact>
    Public Sub ReportingLimitAndAccuracyUnitValues()
        Dim host As New Host()
        Dim handler As EPAR4Handler = host.Attach()
        ' A lowercase "n" flag still returns the quantitation_limit; "Y" or a null flag gives
        ' DBNull.
        Dim result As DataRow = host.Row("VELBEVIK_RES_v1", "detect_flag", "n", "quantitation_limit", "0.5")
        Assert.Equal("0.5", handler.GetReportingDetectionLimit(result))
        result("detect_flag") = "Y"
        Assert.Equal(DBNull.Value, handler.GetReportingDetectionLimit(result))
        result("detect_flag") = DBNull.Value
        Assert.Equal(DBNull.Value, handler.GetReportingDetectionLimit(result))

        Dim location As DataRow = host.Row("VELBEVIK_Location_v1", "sys_loc_code", "L1", "horz_accuracy_unit", "m - meters")
        ' "m - meters" is cut to "m", while "yd - yards" comes back whole.
        Assert.Equal("m", handler.GetHorzAccuracyUnit(location))
        location("horz_accuracy_unit") = "yd - yards"
        Assert.Equal("yd - yards", handler.GetHorzAccuracyUnit(location))
        location("horz_accuracy_unit") = DBNull.Value
        Assert.Equal(DBNull.Value, handler.GetHorzAccuracyUnit(location))
    End Sub

    <Fact>
    Public Sub ReferenceRowsAreAdded()
        Dim host As New Host()
        Dim handler As EPAR4Handler = host.Attach()
        Dim package As DataSet = host.Format.Package
        ' The target's fourth value, 9, reappears in the rt_matrix_class row checked below.
        Dim target As DataRow = package.Tables("dt_sample").Rows.Add(1, 11, "S1", 9)
        Dim water As DataRow = host.Row("VELBEVIK_WaterTable_v1", "lnapl_cas_rn", "8006-61-9", "dnapl_cas_rn", "79-01-6")
        ' Each call returns the CAS number and adds an rt_analyte_detail row whose status_flag is
        ' R.
        Assert.Equal("8006-61-9", handler.Populate_lnapl_analyte_detail(water, target))
        Assert.Equal("79-01-6", handler.Populate_dnapl_analyte_detail(water, target))
        Dim details As DataRowCollection = package.Tables("rt_analyte_detail").Rows
        Assert.Equal({"8006-61-9", "R", "79-01-6", "R"}, {details(0)("cas_rn"), details(0)("status_flag"), details(1)("cas_rn"), details(1)("status_flag")})
        ' A CAS number already there is not added again.
        Assert.Equal("8006-61-9", handler.Populate_lnapl_analyte_detail(host.Row("VELBEVIK_WaterTable_v1", "lnapl_cas_rn", "8006-61-9"), target))
        Assert.Equal(2, details.Count)

        For i As Integer = 1 To 2
            ' Each method returns its text on both passes but leaves one row in its table, as the
            ' counts below show.
            Assert.Equal("LAB", handler.MatrixClass_LAB(water, target))
            Assert.Equal("CONSULTANT", handler.CompanyType_CONSULTANT(water, target))
        Next
        ' The matrix class row holds LAB, A and the target's 9 in its first, third and fourth
        ' columns.
        Assert.Equal({"LAB", "A", "9"}, {package.Tables("rt_matrix_class").Rows(0)(0), package.Tables("rt_matrix_class").Rows(0)(2), package.Tables("rt_matrix_class").Rows(0)(3).ToString()})
        Assert.Equal(1, package.Tables("rt_matrix_class").Rows.Count)
        Assert.Equal(1, package.Tables("rt_company_type").Rows.Count)
    End Sub

    <Fact>
    Public Sub TaskCodesAreAskedOfTheDatabaseOnce()
        Dim host As New Host()
        host.Insert("dt_task", 1, "T1")
        host.Insert("dt_task", 2, "T2")
        Dim handler As EPAR4Handler = host.Attach()
        Dim sample As DataRow = host.Row("VELBEVIK_FSample_v1", "task_code", "T1", "site_task_code", "T2")
        ' T1 and T2 are stored under first columns 1 and 2; task_code T1 gives False and
        ' site_task_code T2 gives True.
        Assert.False(handler.CheckDbTaskCode(sample, "task_code"))
        Assert.True(handler.CheckDbTaskCode(sample, "site_task_code"))
        host.Insert("dt_task", 1, "T2")
        ' After a row (1, T2) is inserted, site_task_code still gives True, so the first answer is
        ' kept rather than asked again.
        Assert.True(handler.CheckDbTaskCode(sample, "site_task_code"))
        sample("task_code") = DBNull.Value
        ' A null task_code gives False.
        Assert.False(handler.CheckDbTaskCode(sample, "task_code"))
    End Sub

    ' A host database with a COC, its MAG, member and container, and a second COC with a MAG.
    Private Shared Function CocHost() As Host
        ' All rows go in before Attach; the tests then reach the handler through host.Handler.
        Dim host As New Host()
        host.Insert("dt_chain_of_custody", 1, 31, "COC-DB")
        host.Insert("dt_chain_of_custody", 1, 33, "COC-B")
        host.Insert("dt_sample", 1, 7, "S-DB", Nothing, Nothing, Nothing)
        host.Insert("dt_chain_of_custody_mag", 1, 41, 31, 7, "VOC", Nothing)
        host.Insert("dt_chain_of_custody_mag", 1, 42, 33, 7, "SVOC", 5)
        host.Insert("dt_chain_of_custody_mag_member", 1, 51, 31, 41, "71-43-2", "8260B", "T", Nothing)
        host.Insert("dt_chain_of_custody_mag_cont", 1, 61, 41, "VOA", "7", "N", "HCL")
        host.Attach()
        Return host
    End Function

    Private Shared Function Analysis(host As Host, coc As String, group As String, Optional cas As String = "71-43-2") As DataRow
        ' Every analysis row uses sample S-DB, method 8260B and fraction T; only the COC, group
        ' and CAS number vary.
        Return host.Row("COC_Analysis_v1", "chain_of_custody", coc, "sys_sample_code", "S-DB", "method_analyte_group_code", group, "cas_rn", cas, "analytic_method", "8260B", "total_or_dissolved", "T")
    End Function

    <Fact>
    Public Sub CocIdsFromThePackageThenTheDatabaseAndNewOnlyWhenCreating()
        Dim host As Host = CocHost()
        ' These COC rows are added after Attach, so COC-PKG and COC-PKG2 exist only in the
        ' package.
        host.Format.Package.Tables("dt_chain_of_custody").Rows.Add(1, 32, "COC-PKG")
        host.Format.Package.Tables("dt_chain_of_custody").Rows.Add(1, 34, "COC-PKG2")
        Dim handler As EPAR4Handler = host.Handler
        Assert.Equal(31, handler.GetCOCId(Analysis(host, "COC-DB", "VOC")))
        Assert.Equal(32, handler.GetCOCId(Analysis(host, "COC-PKG", "VOC")))
        ' A COC_v1 row for COC-PKG2 gets -1 although the package holds that COC with id 34.
        Assert.Equal(-1, handler.GetCOCId(host.Row("COC_v1", "chain_of_custody", "COC-PKG2")))
        Dim fresh As DataRow = Analysis(host, "COC-NEW", "VOC")
        Assert.Equal(-1, handler.GetCOCId(fresh))
        ' GetCreateCOCId makes 1001, and GetCOCId then returns it for the same row instead of -1.
        Assert.Equal(1001, handler.GetCreateCOCId(fresh))
        Assert.Equal(1001, handler.GetCOCId(fresh))
    End Sub

    <Fact>
    Public Sub MagIdsFromTheCacheThePackageOrTheDatabase()
        Dim host As Host = CocHost()
        Dim handler As EPAR4Handler = host.Handler
        Dim cached As DataRow = Analysis(host, "COC-DB", "VOC")
        Dim missing As DataRow = Analysis(host, "COC-DB", "METALS")
        ' The PFAS group for COC 31 exists only in the package, with id 43.
        host.Format.Package.Tables("dt_chain_of_custody_mag").Rows.Add(1, 43, 31, 7, "PFAS", DBNull.Value)
        Assert.Equal(41, handler.GetCOCMagId(cached))
        Assert.Equal(43, handler.GetCOCMagId(Analysis(host, "COC-DB", "PFAS")))
        ' The bottles row for COC-B and SVOC matches MAG 42, which the database stores with 5 in
        ' its last column.
        Assert.Equal(42, handler.GetCOCMagId(host.Row("ContractMagSPM_Bottles", "chain_of_custody", "COC-B", "sys_sample_code", "S-DB", "method_analyte_group_code", "SVOC", "spm_contract_mag_id", "5")))
        Assert.Equal(-1, handler.GetCOCMagId(missing))
        ' VOC is stored only under COC 31, so COC-B with VOC gives -1.
        Assert.Equal(-1, handler.GetCOCMagId(Analysis(host, "COC-B", "VOC")))
        Assert.Equal(1001, handler.GetCreateCOCMagId(missing))
        Assert.Equal(1001, handler.GetCOCMagId(missing))
    End Sub

    <Fact>
    Public Sub MemberAndContainerIdsAreFoundOrMadeOnce()
        Dim host As Host = CocHost()
        Dim handler As EPAR4Handler = host.Handler
        Dim bottle As String = "chain_of_custody|COC-DB|sys_sample_code|S-DB|method_analyte_group_code|VOC|container_code|VOA|tat_days|7|filtered|N|preserv|HCL"
        ' Member 51 matches the stored member for COC 31, MAG 41, CAS 71-43-2, method 8260B and
        ' fraction T.
        Assert.Equal(51, handler.CreateCOCMagMemberId(Analysis(host, "COC-DB", "VOC")))
        ' Container 61 matches the stored container of MAG 41 with VOA, 7, N and HCL.
        Assert.Equal(61, handler.CreateCOCMagContId(host.Row("ContractMagSPM_Bottles", bottle.Split("|"c))))
        Assert.Equal(1001, handler.CreateCOCMagMemberId(Analysis(host, "COC-DB", "VOC", "108-88-3")))
        ' Asking again for CAS 108-88-3 returns the same 1001 instead of making another id.
        Assert.Equal(1001, handler.CreateCOCMagMemberId(Analysis(host, "COC-DB", "VOC", "108-88-3")))
        ' A new AMB container gets 1002, after the member's 1001, so members and containers draw
        ' from one counter; the repeat returns 1002 again.
        Assert.Equal(1002, handler.CreateCOCMagContId(host.Row("ContractMagSPM_Bottles", bottle.Replace("VOA", "AMB").Split("|"c))))
        Assert.Equal(1002, handler.CreateCOCMagContId(host.Row("ContractMagSPM_Bottles", bottle.Replace("VOA", "AMB").Split("|"c))))
    End Sub
End Class
