' Per-row mapping callbacks for an EDD custom handler: boolean functions decide whether a target
' row is created from an incoming row, and value functions compute codes, surrogate keys and
' database IDs for target columns. The ID lookups share one pattern: search the package's
' in-memory target tables and/or the database through the package connection, then memoize the
' answer in a dictionary or Static local so later rows with the same key skip the search, with -1
' standing for not found. The chain-of-custody lookups build on each other: GetCOCId and
' FindSampleId feed GetCOCMagId, whose results seed the container cache built by
' GenerateCOCMagContCache. Some functions also add a missing reference row to an rt_ table before
' returning the code they map.
Imports EarthSoft.Common
Imports EarthSoft.Common.Data
Imports EarthSoft.EDP
Imports System.Text

Partial Public Class EPAR4Handler : Inherits EddCustomHandler
    ''' <summary>
    ''' Joins project_id, sample_name and a 14-digit timestamp (two-digit month, day, four-digit
    ''' year, then 24-hour hour, minute, second). FSample rows take the date from GetSampleDate and
    ''' all other tables from result_date. Any failure returns the exception message cut to 40
    ''' characters instead of throwing, and that text then becomes the code FindSampleId(eddrow,
    ''' targetRow) searches for in dt_sample.
    ''' </summary>
    Public Function CreateFieldResultSampleCode(ByVal eddRow As DataRow) As Object
        Try
            If eddRow.Table.TableName = FSample.TableName Then
                Return String.Format("{0}{1}{2:MMddyyyyHHmmss}", eddRow("project_id"), eddRow("sample_name"), GetSampleDate(eddRow))
            End If
            Return String.Format("{0}{1}{2:MMddyyyyHHmmss}", eddRow("project_id"), eddRow("sample_name"), CDate(eddRow("result_date")))
        Catch ex As Exception
            Return ex.Message.Substring(0, Math.Min(ex.Message.Length, 40))
        End Try
    End Function

    ''' <summary>
    ''' True only when sample_type_code equals "LQ"; any other value gives False.
    ''' </summary>
    Public Function CreateLabSample(eddRow As DataRow) As Boolean
        If eddRow("sample_type_code") = "LQ" Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' The counter lives in the "next" extended property of dt_test.test_surrogate_key and is
    ''' shared by every table. A dt_test row takes the current value and advances it, while
    ''' dt_test_batch_assign and dt_result rows take one less, which is the key most recently issued
    ''' to a dt_test row. Those rows therefore have to be mapped after their dt_test row. Example:
    ''' next=5 gives the dt_test row 5 and sets next to 6, and the following dt_result row also gets
    ''' 5. Other tables get the current value without advancing it.
    ''' </summary>
    Public Function CreateTestSurrogateKey(ByVal eddRow As DataRow, targetRow As DataRow) As Integer
        Try
            Dim surrogate_key As Integer
            Dim ext As PropertyCollection = targetRow.Table.DataSet.Tables("dt_test").Columns("test_surrogate_key").ExtendedProperties
            surrogate_key = CInt(ext.Item("next"))
            Select Case targetRow.Table.TableName.ToLower
                Case "dt_test"
                    ext.Item("next") = surrogate_key + 1
                Case "dt_test_batch_assign", "dt_result"
                    surrogate_key = surrogate_key - 1
            End Select
            Return surrogate_key
        Catch ex As Exception
            ' A missing table or column, or a "next" value that cannot be read as an integer, ends
            ' up here as -1.
            Return -1
        End Try
    End Function
    Public Function GetSampleId(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Integer
        ' Static locals in an instance method persist between calls on this handler, so
        ' consecutive rows with the same sample code reuse the last ID without filtering. Because
        ' the saved code starts out empty, a first row with an empty code returns 0 without any
        ' lookup.
        Static _lastSampleCode As String = String.Empty
        Static _lastSampleId As Integer
        Dim dv As DataView

        Dim sysSampleCode As String
        ' VELBEVIK_Atterberg_v1 rows carry the sample code in geo_sample_code instead of
        ' sys_sample_code.
        If (eddRow.Table.TableName = "VELBEVIK_Atterberg_v1") Then
            sysSampleCode = eddRow("geo_sample_code").ToString
        Else
            sysSampleCode = eddRow("sys_sample_code").ToString
        End If
        If Not _lastSampleCode.Equals(sysSampleCode) Then
            _lastSampleCode = sysSampleCode
            dv = targetRow.Table.DataSet.Tables("dt_sample").DefaultView
            ' Quotes are doubled so a code containing an apostrophe stays inside the filter
            ' literal. The filter is set on dt_sample's shared DefaultView, so it replaces any
            ' filter another caller left on that view.
            dv.RowFilter = "sys_sample_code = '" & _lastSampleCode.Replace("'", "''") & "'"
            If dv.Count > 0 Then
                ' Takes the first matching row; when nothing matches, -1 is cached for this code
                ' as well.
                _lastSampleId = CInt(dv(0)("sample_id"))
            Else
                _lastSampleId = -1
            End If
        End If
        Return _lastSampleId

    End Function
    ''' <summary>
    ''' Same memoized dt_sample lookup as GetSampleId, but it searches for the generated code from
    ''' CreateFieldResultSampleCode. Field results therefore link to sample rows whose
    ''' sys_sample_code was built the same way. Its Static locals are separate from GetSampleId's,
    ''' so the two caches do not overwrite each other.
    ''' </summary>
    Public Function FindSampleId(ByVal eddrow As DataRow, ByVal targetRow As DataRow) As Integer
        Static _lastSampleCode As String = String.Empty
        Static _lastSampleId As Integer
        Dim sysSampleCode As String
        Dim dv As DataView
        Dim code As Object = CreateFieldResultSampleCode(eddrow)
        If Not TypeOf _lastSampleCode Is String Then
            Return -1
        End If

        sysSampleCode = code.ToString
        If Not _lastSampleCode.Equals(sysSampleCode) Then
            _lastSampleCode = sysSampleCode
            dv = targetRow.Table.DataSet.Tables("dt_sample").DefaultView
            dv.RowFilter = "sys_sample_code = '" & _lastSampleCode.Replace("'", "''") & "'"
            If dv.Count > 0 Then
                _lastSampleId = CInt(dv(0)("sample_id"))
            Else
                _lastSampleId = -1
            End If
        End If
        Return _lastSampleId

    End Function
    ''' <summary>
    ''' Builds the test alternate key for the row and finds the matching dt_test row. Field results
    ''' use the generated-code sample lookup and fixed method, fraction, type and column values. Res
    ''' and VI_Result rows read their columns directly, and every other table goes through
    ''' GetTAKValue.
    ''' </summary>
    Public Function FindTestId(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Integer

        Dim dv As DataView
        ' The key's fields are assigned without New, so it is a value type, and the Equals on
        ' _testAlternateKey compares the field values.
        Dim tak As EddCustomHandler.TestAlternateKey

        Select Case eddRow.Table.TableName
            Case FieldResults.TableName
                'results should be associated with the 'FIELD MEASURE' Test
                tak.sample_id = FindSampleId(eddRow, targetRow)
                tak.analytic_method = "FIELD MEASURE"
                tak.analysis_date = CDate(eddRow("result_date"))
                tak.fraction = "N"
                tak.test_type = "NA"
                tak.column_number = "NA"
            Case Res.TableName, VI_Result.TableName
                tak.sample_id = GetSampleId(eddRow, targetRow)
                tak.analytic_method = CStr(eddRow("lab_anl_method_name"))
                tak.analysis_date = GetAnalysisDate(eddRow)
                tak.fraction = CStr(eddRow("total_or_dissolved"))
                tak.test_type = CStr(eddRow("test_type"))
                tak.column_number = CStr(eddRow("column_number"))
            Case Else
                tak.sample_id = GetSampleId(eddRow, targetRow)
                tak.analytic_method = CType(GetTAKValue(eddRow, "lab_anl_method_name"), String)
                tak.analysis_date = CDate(GetTAKValue(eddRow, "analysis_date"))
                tak.fraction = CType(GetTAKValue(eddRow, "total_or_dissolved"), String)
                tak.test_type = CStr(GetTAKValue(eddRow, "test_type"))
                tak.column_number = CStr(GetTAKValue(eddRow, "column_number"))
        End Select

        ' Only a key that differs from the previous row's triggers a new filter; repeated keys
        ' return the cached _testId.
        If Not _testAlternateKey.Equals(tak) Then
            _testAlternateKey = tak
            ' The filter template is built once from dt_test's constraint and reused for as long
            ' as TestIdFilter is non-empty.
            If TestIdFilter.Length = 0 Then
                TestIdFilter = GetTestIdFilter(targetRow.Table.DataSet.Tables("dt_test"))
            End If
            dv = targetRow.Table.DataSet.Tables("dt_test").DefaultView
            ' Arguments {0} to {5} follow the placeholder numbers in GetTestIdFilter, and any
            ' placeholder the template leaves out is ignored by String.Format. The date is written
            ' as yyyy-MM-dd HH:mm:ss so it parses between the # delimiters, and text values have
            ' their quotes doubled.
            dv.RowFilter = String.Format(TestIdFilter, tak.sample_id, tak.analytic_method.Replace("'", "''"), tak.analysis_date.ToString("yyyy-MM-dd HH:mm:ss"), tak.fraction.Replace("'", "''"), tak.column_number.Replace("'", "''"), tak.test_type.Replace("'", "''"))
            If dv.Count > 0 Then
                _testId = CInt(dv(0)("test_id"))
            Else
                _testId = -1
            End If
        End If
        Return _testId
    End Function

    ''' <summary>
    ''' sample_id and analytic_method are always filtered. A clause is added for analysis_date,
    ''' fraction, column_number or test_type only when that column belongs to the TestAlternateKey
    ''' constraint, and any other constraint column is ignored. dt_test must carry a unique
    ''' constraint with that name. isnull maps a null column to the minimum date or an empty string,
    ''' so a dt_test row with null fraction matches a key whose fraction is "".
    ''' </summary>
    Public Function GetTestIdFilter(dt_test As DataTable) As String
        Dim dtuk As UniqueConstraint = CType(dt_test.Constraints("TestAlternateKey"), UniqueConstraint)
        Dim sb As StringBuilder = New StringBuilder(255)
        sb.Append("sample_id = '{0}' AND analytic_method = '{1}'")
        For Each column As DataColumn In dtuk.Columns
            Select Case column.ColumnName.ToLower
                Case "analysis_date"
                    sb.Append(" and isnull(analysis_date, #0001-01-01 00:00:00#) = #{2}#")
                Case "fraction"
                    sb.Append(" and isnull(fraction, '') = '{3}'")
                Case "column_number"
                    sb.Append(" and isnull(column_number, '') = '{4}'")
                Case "test_type"
                    sb.Append(" and isnull(test_type, '') = '{5}'")
            End Select
        Next
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' A coordinate row is mapped only when coord_type_code is present.
    ''' </summary>
    Public Function Populate_dt_coordinate(eddrow As DataRow) As Boolean
        Return Not eddrow.IsNull("coord_type_code")
    End Function
    ''' <summary>
    ''' This and the following Is...Populated functions each gate a mapping on a single column being
    ''' non-null; an empty string still counts as populated.
    ''' </summary>
    Public Function IsData_ProviderPopulated(ByVal eddRow As DataRow) As Boolean
        If eddRow.IsNull("data_provider") Then
            Return False
        End If
        Return True
    End Function
    Public Function IsDrilling_SubcontractorPopulated(ByVal eddRow As DataRow) As Boolean
        If eddRow.IsNull("drilling_subcontractor") Then
            Return False
        End If
        Return True
    End Function
    Public Function IsEngineer_SubcontractorPopulated(ByVal eddRow As DataRow) As Boolean
        If eddRow.IsNull("engineer_subcontractor") Then
            Return False
        End If
        Return True
    End Function
    Public Function IsInspect_ContractorPopulated(ByVal eddRow As DataRow) As Boolean
        If eddRow.IsNull("inspect_contractor") Then
            Return False
        End If
        Return True
    End Function
    Public Function IsEstab_Company_CodePopulated(ByVal eddRow As DataRow) As Boolean
        If eddRow.IsNull("estab_company_code") Then
            Return False
        End If
        Return True
    End Function
    Public Function IsExcav_Company_CodePopulated(ByVal eddRow As DataRow) As Boolean
        If eddRow.IsNull("excav_company_code") Then
            Return False
        End If
        Return True
    End Function
    Public Function IsConstruct_ContractorPopulated(ByVal eddRow As DataRow) As Boolean
        If eddRow.IsNull("construct_contractor") Then
            Return False
        End If
        Return True
    End Function
    Public Function IsSubcontractor_Name_CodePopulated(ByVal eddRow As DataRow) As Boolean
        If eddRow.IsNull("subcontractor_name_code") Then
            Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' Adds an rt_analyte_detail row for a CAS number the table does not hold yet, with three nulls
    ''' and status R, then returns the CAS number for the mapped column.
    ''' </summary>
    Public Function Populate_lnapl_analyte_detail(ByVal eddRow As DataRow, targetRow As DataRow) As String
        ' The existence check reads rt_analyte_detail's cas_rn column, while Rows.Add fills
        ' columns by position. Column 0 must therefore be cas_rn, or later rows with the same CAS
        ' number will not see the added row and will add it again.
        Dim details As DataTable = targetRow.Table.DataSet.Tables("rt_analyte_detail")
        If details.Select(String.Format("cas_rn='{0}'", eddRow("lnapl_cas_rn").ToString().Replace("'", "''"))).Length = 0 Then
            details.Rows.Add(eddRow("lnapl_cas_rn"), DBNull.Value, DBNull.Value, DBNull.Value, "R")
        End If
        Return CStr(eddRow("lnapl_cas_rn"))
    End Function

    ''' <summary>
    ''' Same behaviour as the lnapl function, driven by dnapl_cas_rn.
    ''' </summary>
    Public Function Populate_dnapl_analyte_detail(ByVal eddRow As DataRow, targetRow As DataRow) As String
        Dim details As DataTable = targetRow.Table.DataSet.Tables("rt_analyte_detail")
        If details.Select(String.Format("cas_rn='{0}'", eddRow("dnapl_cas_rn").ToString().Replace("'", "''"))).Length = 0 Then
            details.Rows.Add(eddRow("dnapl_cas_rn"), DBNull.Value, DBNull.Value, DBNull.Value, "R")
        End If
        Return CStr(eddRow("dnapl_cas_rn"))
    End Function


    ''' <summary>
    ''' This and the following Has... functions return True when the named column is non-null,
    ''' gating the mappings that need it.
    ''' </summary>
    Public Function HasSiteTaskCode(eddrow As DataRow) As Boolean
        Return Not eddrow.IsNull("site_task_code")
    End Function

    Public Function HasLabSdg(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("lab_SDG")
    End Function

    Public Function HasCOC(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("chain_of_custody")
    End Function


    Public Function HasTaskCode(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("task_code")
    End Function

    Public Function HasSampleDeliveryGroup(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("sample_delivery_group")
    End Function

    ''' <summary>
    ''' Non-detects (detect_flag "N", in any case) report their quantitation_limit; detects and a
    ''' null flag give DBNull, so the target column stays empty.
    ''' </summary>
    Public Function GetReportingDetectionLimit(eddRow As DataRow) As Object
        With eddRow
            If .Item("detect_flag").ToString.ToUpper() = "N" Then
                GetReportingDetectionLimit = .Item("quantitation_limit")
            Else
                GetReportingDetectionLimit = DBNull.Value
            End If
        End With
    End Function

    ''' <summary>
    ''' Returns True only when the task code is not yet in dt_task for the current facility, meaning
    ''' a new task row should be mapped. A null column returns False. Each code's answer is stored
    ''' in dbTaskCodes, so the database is queried once per distinct code.
    ''' </summary>
    Public Function CheckDbTaskCode(ByVal eddRow As DataRow, ByVal column As String) As Boolean
        With eddRow
            If .IsNull(column) Then
                Return False
            End If
            Dim taskCode As String = .Item(column).ToString()
            If dbTaskCodes.ContainsKey(taskCode) Then
                Return dbTaskCodes(taskCode)
            Else
                Dim tds As New DataSet()
                ' The rows are loaded into a throwaway DataSet, and only their count is used.
                _package.Connection.Fill(tds, "dt_task", New SafeSqlString(String.Format("select * from dt_task where task_code = '{0}' and facility_id = '{1}'", taskCode.Replace("'", "''"), _formatDefinition.package.Connection.FacilityId)))
                If tds.Tables("dt_task").Rows.Count > 0 Then
                    dbTaskCodes.Add(taskCode, False)
                    Return False
                Else
                    dbTaskCodes.Add(taskCode, True)
                    Return True
                End If
            End If
        End With
    End Function

    Public Function GetHorzAccuracyUnit(ByVal eddRow As DataRow) As Object
        With eddRow
            ' Values longer than one character that appear in horzUnits are translated.
            ' Single-character values, unknown values and null pass through unchanged.
            If Not .IsNull("horz_accuracy_unit") AndAlso .Item("horz_accuracy_unit").ToString().Length > 1 AndAlso horzUnits.ContainsKey(.Item("horz_accuracy_unit").ToString()) Then
                Return horzUnits(.Item("horz_accuracy_unit").ToString())
            Else
                Return .Item("horz_accuracy_unit")
            End If
        End With
    End Function

    ''' <summary>
    ''' Ensures rt_matrix_class holds a LAB row, added positionally with LAB in the first two
    ''' columns, status A in the third and the current target row's ebatch in the fourth. If the
    ''' table is absent, "LAB" is still returned.
    ''' </summary>
    Public Function MatrixClass_LAB(eddRow As DataRow, targetRow As DataRow) As String
        Dim rt_matrix As DataTable = targetRow.Table.DataSet.Tables("rt_matrix_class")
        If rt_matrix IsNot Nothing AndAlso rt_matrix.Select(" matrix_class = 'LAB' ").Length = 0 Then
            rt_matrix.Rows.Add("LAB", "LAB", "A", targetRow.Item("ebatch"))
        End If
        Return "LAB"
    End Function

    ''' <summary>
    ''' Same pattern as MatrixClass_LAB, for a CONSULTANT row in rt_company_type.
    ''' </summary>
    Public Function CompanyType_CONSULTANT(eddRow As DataRow, targetRow As DataRow) As String
        Dim rt As DataTable = targetRow.Table.DataSet.Tables("rt_company_type")
        If rt IsNot Nothing AndAlso rt.Select(" company_type = 'CONSULTANT' ").Length = 0 Then
            rt.Rows.Add("CONSULTANT", "CONSULTANT", "A", targetRow.Item("ebatch"))
        End If
        Return "CONSULTANT"
    End Function


    ''' <summary>
    ''' The cache properties build on first read. This one and CocMagIdsCache share
    ''' GenerateCOCAnalysisDataCache, so reading either fills both.
    ''' </summary>
    Public ReadOnly Property CocMagMembersIdsCache As Dictionary(Of String, Integer)
        Get
            If _cocMagMembersIdsCache Is Nothing Then
                GenerateCOCAnalysisDataCache()
            End If
            Return _cocMagMembersIdsCache
        End Get
    End Property

    Public ReadOnly Property CocMagIdsCache As Dictionary(Of String, Integer)
        Get
            If _cocMagIdsCache Is Nothing Then
                GenerateCOCAnalysisDataCache()
            End If
            Return _cocMagIdsCache
        End Get
    End Property

    ''' <summary>
    ''' Built by its own generator, which itself reads CocMagIdsCache through GetCOCMagId and can
    ''' trigger the other cache build first.
    ''' </summary>
    Public ReadOnly Property CocMagContIdsCache As Dictionary(Of String, Integer)
        Get
            If _cocMagContIdsCache Is Nothing Then
                GenerateCOCMagContCache()
            End If
            Return _cocMagContIdsCache
        End Get
    End Property

    ''' <summary>
    ''' Gathers the distinct mag IDs of every non-comment ContractMagSPM_Bottles row in lookup-only
    ''' mode, then loads the matching dt_chain_of_custody_mag_cont rows into a dictionary keyed on
    ''' mag ID, container, turnaround days, filtered and preservative.
    ''' </summary>
    Public Sub GenerateCOCMagContCache()
        _cocMagContIdsCache = New Dictionary(Of String, Integer)

        Dim sbWhere As New StringBuilder
        Dim cocMagIds As New List(Of Integer)
        For Each eddRow As DataRow In _formatDefinition.Tables("ContractMagSPM_Bottles").Rows
            If Not _formatDefinition.IsCommentRow(eddRow) Then
                Dim cocMagId As Integer = GetCOCMagId(eddRow)
                ' Not-found IDs (-1) are dropped, and the Contains check keeps the IN list free of
                ' repeats.
                If cocMagId >= 0 AndAlso Not cocMagIds.Contains(cocMagId) Then
                    cocMagIds.Add(cocMagId)
                End If
            End If
        Next

        If cocMagIds.Count > 0 Then
            sbWhere.Append(" and chain_of_custody_mag_id IN (")
            For Each cocMagId As Integer In cocMagIds
                sbWhere.Append(cocMagId.ToString() + ", ")
            Next
            ' Strips the trailing ", ", so IDs 7 and 9 give " and chain_of_custody_mag_id IN (7,
            ' 9)".
            sbWhere.Remove(sbWhere.Length - 2, 2)
            sbWhere.Append(")")
        End If

        ' With no IDs, no query runs and the cache stays empty but non-Nothing, so the property
        ' does not try to rebuild it.
        If sbWhere.Length > 0 Then
            Dim sql As String = String.Format("select chain_of_custody_mag_id, container_code, max_turnaround_days, filtered, preservative, chain_of_custody_mag_cont_id from dt_chain_of_custody_mag_cont where facility_id={0} {1}", _formatDefinition.package.Connection.FacilityId, sbWhere.ToString())

            _formatDefinition.package.Connection.Open()
            Using reader As IDataReader = _formatDefinition.package.Connection.OpenReader(sql)
                If reader IsNot Nothing Then
                    Do While reader.Read()
                        ' Null text columns become empty strings, so mag ID 12, container G1 and
                        ' three nulls give the key "12-G1---". Any lookup must build keys in the
                        ' same way.
                        Dim key As String = String.Format("{0}-{1}-{2}-{3}-{4}", reader.GetInt32(0).ToString(), reader.GetString(1), If(reader.IsDBNull(2), String.Empty, reader.GetString(2)), If(reader.IsDBNull(3), String.Empty, reader.GetString(3)), If(reader.IsDBNull(4), String.Empty, reader.GetString(4)))

                        ' Dictionary.Add throws on a repeated key, so two rows with the same five
                        ' values stop the build.
                        _cocMagContIdsCache.Add(key, reader.GetInt32(5))
                    Loop
                End If
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Collects the distinct chain-of-custody IDs of the COC_Analysis_v1 rows, then runs two
    ''' queries restricted to those IDs: one fills the mag cache and the other fills the mag-member
    ''' cache. GetCOCId runs in lookup-only mode here, so an unknown name is logged once and left
    ''' out of the IN list.
    ''' </summary>
    Public Sub GenerateCOCAnalysisDataCache()
        'Perf issue for large files, need to use cache
        _cocMagIdsCache = New Dictionary(Of String, Integer)
        _cocMagMembersIdsCache = New Dictionary(Of String, Integer)

        Dim sbWhere As New StringBuilder
        Dim cocIds As New List(Of Integer)

        For Each eddRow As DataRow In _formatDefinition.Tables("COC_Analysis_v1").Rows
            Dim cocId As Integer = GetCOCId(eddRow)
            If cocId >= 0 AndAlso Not cocIds.Contains(cocId) Then
                cocIds.Add(cocId)
            End If
        Next

        If cocIds.Count > 0 Then
            sbWhere.Append(" and chain_of_custody_id IN (")
            For Each cocId As Integer In cocIds
                sbWhere.Append(cocId.ToString() + ", ")
            Next
            sbWhere.Remove(sbWhere.Length - 2, 2)
            sbWhere.Append(")")
        End If

        If sbWhere.Length > 0 Then
            Dim key As String = String.Empty
            Dim sql As String = String.Empty

            sql = String.Format("select chain_of_custody_id, sample_id, method_analyte_group_code, spm_contract_mag_id, chain_of_custody_mag_id from dt_chain_of_custody_mag where facility_id={0} {1}", _formatDefinition.package.Connection.FacilityId, sbWhere.ToString())

            _formatDefinition.package.Connection.Open()
            Using reader As IDataReader = _formatDefinition.package.Connection.OpenReader(sql)
                If reader IsNot Nothing Then
                    Do While reader.Read()
                        ' Key format is cocId-sampleId-groupCode-contractMagId, which matches the
                        ' key GetCOCMagId builds from a row. For example, COC 3 and sample 41 with
                        ' null group and contract mag give "3-41--".
                        key = String.Format("{0}-{1}-{2}-{3}", reader.GetInt32(0).ToString(), reader.GetInt32(1).ToString(), If(reader.IsDBNull(2), String.Empty, reader.GetString(2)), If(reader.IsDBNull(3), String.Empty, reader.GetInt32(3)))

                        _cocMagIdsCache.Add(key, reader.GetInt32(4))
                    Loop
                End If
            End Using

            ' The same IN clause restricts the member query to the COC IDs from the file.
            sql = String.Format("select chain_of_custody_id, chain_of_custody_mag_id, cas_rn, analytic_method, total_or_dissolved, spm_contract_method_id, chain_of_custody_mag_member_id from dt_chain_of_custody_mag_member where facility_id={0} {1}", _formatDefinition.package.Connection.FacilityId, sbWhere.ToString())

            _formatDefinition.package.Connection.Open()
            Using reader As IDataReader = _formatDefinition.package.Connection.OpenReader(sql)
                If reader IsNot Nothing Then
                    Do While reader.Read()
                        ' cas_rn is read without a null check, so member rows must have it. The
                        ' other nullable parts become empty strings.
                        key = String.Format("{0}-{1}-{2}-{3}-{4}-{5}", reader.GetInt32(0).ToString(), reader.GetInt32(1).ToString(), reader.GetString(2), If(reader.IsDBNull(3), String.Empty, reader.GetString(3)), If(reader.IsDBNull(4), String.Empty, reader.GetString(4)), If(reader.IsDBNull(5), String.Empty, reader.GetInt32(5).ToString()))

                        ' As with the mag cache, a repeated six-part key makes Add throw.
                        _cocMagMembersIdsCache.Add(key, reader.GetInt32(6))
                    Loop
                End If
            End Using
        End If
    End Sub

    ''' <summary>
    ''' True only when cocCreateEnum is "coc_analysis", ignoring case; a null or empty setting gives
    ''' False.
    ''' </summary>
    Public Function COCAnalysisCreate(ByVal eddRow As DataRow) As Boolean
        Return If(Not String.IsNullOrEmpty(cocCreateEnum), cocCreateEnum.ToLower.Equals("coc_analysis"), False)
    End Function

    ''' <summary>
    ''' Also requires cas_rn, total_or_dissolved and analytic_method to be non-null. The
    ''' non-short-circuit And evaluates all three checks.
    ''' </summary>
    Public Function COCAnalysisCreateMagMember(eddRow As DataRow) As Boolean
        If Not String.IsNullOrEmpty(cocCreateEnum) Then
            If Not eddRow.IsNull("cas_rn") And Not eddRow.IsNull("total_or_dissolved") And Not eddRow.IsNull("analytic_method") Then
                Return cocCreateEnum.ToLower.Equals("coc_analysis")
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Accepts either "coc_analysis" or "coc_only", ignoring case.
    ''' </summary>
    Public Function COCCreate(ByVal eddRow As DataRow) As Boolean
        Return If(Not String.IsNullOrEmpty(cocCreateEnum), cocCreateEnum.ToLower.Equals("coc_analysis") OrElse cocCreateEnum.ToLower.Equals("coc_only"), False)
    End Function

    Public Function GetCreateCOCId(eddRow As DataRow) As Integer
        Return GetCOCId(eddRow, True)
    End Function

    ''' <summary>
    ''' Memoized per chain_of_custody name in _cocIdCache. The search order is the package's
    ''' dt_chain_of_custody, then the database, then a newly reserved ID in create mode, otherwise
    ''' -1.
    ''' </summary>
    Public Function GetCOCId(eddRow As DataRow, create As Boolean) As Integer
        Dim cocName As String = eddRow("chain_of_custody").ToString()

        ' In create mode, a -1 remembered from an earlier lookup-only call is dropped so the name
        ' can receive a real or new ID.
        If create AndAlso _cocIdCache.ContainsKey(cocName) AndAlso _cocIdCache(cocName) = -1 Then
            _cocIdCache.Remove(cocName)
        End If

        If Not _cocIdCache.ContainsKey(cocName) Then
            ' COC_v1 rows skip the package table and go straight to the database query.
            If Not eddRow.Table.TableName.Equals("COC_v1") Then
                Dim tgt_cocRow() As DataRow = _formatDefinition.package.Tables("dt_chain_of_custody").Select(String.Format("facility_id={0} and chain_of_custody='{1}'", _formatDefinition.package.Connection.FacilityId, eddRow("chain_of_custody").ToString().Replace("'", "''")))
                If tgt_cocRow.Length > 0 Then
                    _cocIdCache.Add(cocName, CInt(tgt_cocRow(0)("chain_of_custody_id")))
                End If
            End If
            If Not _cocIdCache.ContainsKey(cocName) Then
                _formatDefinition.package.Connection.Open()

                Dim cmd As IDbCommand = _formatDefinition.package.Connection.CreateCommand
                cmd.CommandText = "select chain_of_custody_id from dt_chain_of_custody where facility_id=@facility_id and chain_of_custody=@chain_of_custody"

                Dim p As IDbDataParameter = cmd.CreateParameter
                p.DbType = DbType.Int64
                p.ParameterName = "@facility_id"
                p.Value = _formatDefinition.package.Connection.FacilityId
                cmd.Parameters.Add(p)

                p = cmd.CreateParameter
                p.DbType = DbType.String
                p.ParameterName = "@chain_of_custody"
                p.Value = eddRow("chain_of_custody")
                cmd.Parameters.Add(p)

                Dim result As Object = cmd.ExecuteScalar()

                _formatDefinition.package.Connection.Close()

                If result IsNot Nothing AndAlso result IsNot DBNull.Value Then
                    _cocIdCache.Add(cocName, CInt(result))
                ElseIf create Then
                    ' The reserved ID is cached under the name, so every later row with the same
                    ' chain of custody reuses it.
                    _cocIdCache.Add(cocName, _formatDefinition.package.Connection.NewId(Connection.Ids.Chain_of_custody_id))
                Else
                    ' Caching -1 means the error is logged only once per unknown name.
                    _cocIdCache.Add(cocName, -1)
                    _Log.Error("Unable to find chain_of_custody_id for " + cocName)
                End If
            End If
        End If

        Return _cocIdCache.Item(cocName)
    End Function

    Public Function GetCreateCOCMagId(ByVal eddRow As DataRow) As Integer
        Return GetCOCMagId(eddRow, True)
    End Function
    Public Function GetCOCMagId(ByVal eddRow As DataRow) As Integer
        Return GetCOCMagId(eddRow, False)
    End Function
    ''' <summary>
    ''' Keys the cache on COC ID, sample ID (database-first FindSampleId), group code and contract
    ''' mag ID. It looks in the package's dt_chain_of_custody_mag, then the database, then reserves
    ''' a new ID in create mode, otherwise caches -1.
    ''' </summary>
    Public Function GetCOCMagId(ByVal eddRow As DataRow, create As Boolean) As Integer
        Dim cocId As Integer = GetCOCId(eddRow)
        Dim sampleId As Integer = FindSampleId(eddRow)
        Dim MagGroupCode As String = eddRow("method_analyte_group_code").ToString()
        Dim MagId As String = eddRow("spm_contract_mag_id").ToString()
        Dim key As String = String.Format("{0}-{1}-{2}-{3}", cocId, sampleId, MagGroupCode, MagId)

        ' As in GetCOCId, create mode discards a remembered -1 before searching again.
        If create AndAlso CocMagIdsCache.ContainsKey(key) AndAlso CocMagIdsCache.Item(key) = -1 Then
            CocMagIdsCache.Remove(key)
        End If

        If Not CocMagIdsCache.ContainsKey(key) Then
            ' An empty group code also accepts a null one, producing
            ' "(method_analyte_group_code='' or method_analyte_group_code is null)".
            Dim extendMagGroupCode As String = If(String.IsNullOrEmpty(MagGroupCode), " or method_analyte_group_code is null", String.Empty)

            Dim extendMagId As String
            If String.IsNullOrEmpty(MagId) Then
                extendMagId = " and spm_contract_mag_id is null"
            Else
                ' MagId is inserted without quotes, so it must be numeric text for the filter to
                ' parse.
                extendMagId = String.Format(" and spm_contract_mag_id={0}", MagId)
            End If

            Dim tgt_magRowFilter As String = String.Format("facility_id={0} and chain_of_custody_id={1} and sample_id={2} and (method_analyte_group_code='{3}'{4}){5}", _formatDefinition.package.Connection.FacilityId, cocId, sampleId, MagGroupCode.Replace("'", "''"), extendMagGroupCode, extendMagId)
            Dim tgt_magRows() As DataRow = _formatDefinition.package.Tables("dt_chain_of_custody_mag").Select(tgt_magRowFilter)
            Dim result As Integer = 0
            If tgt_magRows.Length > 0 Then
                result = CInt(tgt_magRows(0)("chain_of_custody_mag_id"))
            Else
                _formatDefinition.package.Connection.Open()

                Dim cmd As IDbCommand = _formatDefinition.package.Connection.CreateCommand

                Dim extendMagIdWhere As String
                If String.IsNullOrEmpty(MagId) Then
                    extendMagIdWhere = " and spm_contract_mag_id is null"
                Else
                    extendMagIdWhere = " and spm_contract_mag_id=@spm_contract_mag_id"
                End If

                ' Mirrors the in-memory filter with parameters. When MagId is empty, the
                ' @spm_contract_mag_id parameter is still added but the SQL does not use it.
                cmd.CommandText = String.Format("select chain_of_custody_mag_id from dt_chain_of_custody_mag where facility_id=@facility_id and chain_of_custody_id=@chain_of_custody_id and sample_id=@sample_id and (method_analyte_group_code=@group_code{0}){1}", extendMagGroupCode, extendMagIdWhere)

                Dim p As IDbDataParameter = cmd.CreateParameter
                p.DbType = DbType.Int64
                p.ParameterName = "@facility_id"
                p.Value = _formatDefinition.package.Connection.FacilityId.ToString()
                cmd.Parameters.Add(p)

                p = cmd.CreateParameter
                p.DbType = DbType.Int64
                p.ParameterName = "@sample_id"
                p.Value = sampleId
                cmd.Parameters.Add(p)

                p = cmd.CreateParameter
                p.DbType = DbType.String
                p.ParameterName = "@group_code"
                p.Value = MagGroupCode
                cmd.Parameters.Add(p)

                p = cmd.CreateParameter
                p.DbType = DbType.Int64
                p.ParameterName = "@chain_of_custody_id"
                p.Value = cocId
                cmd.Parameters.Add(p)

                p = cmd.CreateParameter
                p.DbType = DbType.Int64
                p.ParameterName = "@spm_contract_mag_id"
                ' Visual Basic copies the parsed Long back into p.Value; empty or unparsable text
                ' leaves 0.
                Long.TryParse(MagId, p.Value)
                cmd.Parameters.Add(p)

                Dim dbResult As Object = cmd.ExecuteScalar()

                _formatDefinition.package.Connection.Close()

                ' Only a positive ID is accepted, so result stays 0 and the row counts as not
                ' found.
                If dbResult > 0 Then
                    result = CInt(dbResult)
                End If
            End If

            If result > 0 Then
                CocMagIdsCache.Add(key, result)
            ElseIf create Then
                ' A newly reserved ID is stored under the key, so later rows with the same COC,
                ' sample and mag values share it.
                CocMagIdsCache(key) = _formatDefinition.package.Connection.NewId(Connection.Ids.Chain_of_custody_mag_id)
            Else
                _Log.Error("Unable to find coc_mag_id for: (COCId-SAMPLEID-MAG)" + key)
                ' -1 is cached so the error is logged once per key.
                CocMagIdsCache.Add(key, -1)
            End If
        End If


        Return CocMagIdsCache.Item(key)
    End Function

    Public Function GetCOCId(eddRow As DataRow) As Integer
        Return GetCOCId(eddRow, False)
    End Function


    ''' <summary>
    ''' Memoized per sys_sample_code in _sampleIdCache for the life of the handler. The database is
    ''' asked first, then the package's own dt_sample, which covers samples arriving in the same
    ''' package. -1 is stored when neither has the code. This overload uses the raw sys_sample_code,
    ''' not the generated field-result code.
    ''' </summary>
    Public Function FindSampleId(ByVal eddRow As DataRow) As Integer
        Dim sys_sample_code As String = eddRow("sys_sample_code").ToString()

        If Not _sampleIdCache.ContainsKey(sys_sample_code) Then
            _formatDefinition.package.Connection.Open()

            Dim cmd As IDbCommand = _formatDefinition.package.Connection.CreateCommand
            cmd.CommandText = "select sample_id from dt_sample where facility_id=@facility_id and sys_sample_code=@sys_sample_code"
            Dim p As IDbDataParameter = cmd.CreateParameter
            p.DbType = DbType.Int64
            p.ParameterName = "@facility_id"
            p.Value = _formatDefinition.package.Connection.FacilityId
            cmd.Parameters.Add(p)
            p = cmd.CreateParameter
            p.DbType = DbType.String
            p.ParameterName = "@sys_sample_code"
            p.Value = sys_sample_code
            cmd.Parameters.Add(p)
            Dim result As Object = cmd.ExecuteScalar()
            _formatDefinition.package.Connection.Close()

            If result IsNot Nothing AndAlso result IsNot DBNull.Value Then
                _sampleIdCache.Add(sys_sample_code, CInt(result))
            Else
                ' The package may have no dt_sample table, in which case the code is cached as not
                ' found.
                If _formatDefinition.package.Tables.Contains("dt_sample") Then
                    Dim tgt_sampleRows() As DataRow = _formatDefinition.package.Tables("dt_sample").Select(String.Format("facility_id={0} and sys_sample_code='{1}'", _formatDefinition.package.Connection.FacilityId, sys_sample_code.Replace("'", "''")))
                    If tgt_sampleRows.Length > 0 Then
                        _sampleIdCache.Add(sys_sample_code, CInt(tgt_sampleRows(0)("sample_id")))
                    Else
                        _sampleIdCache.Add(sys_sample_code, -1)
                    End If
                Else
                    _sampleIdCache.Add(sys_sample_code, -1)
                End If
            End If
        End If

        Return _sampleIdCache(sys_sample_code)
    End Function

End Class
