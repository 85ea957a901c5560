' Validates rows of a data package as their values change. Each Check_ or CheckVI_ handler
' receives a column-change event for one table, matches the lower-cased column name, and calls the
' rules that read that column. Each rule re-reads the whole row and then adds or removes one error
' code on one column through AddError and RemoveError, so fixing a value clears its flag as well
' as setting it. The sys_loc_code and parent_loc_code checks look in memory first, then in
' per-handler dictionaries, and only then query the database, caching each answer.
' check_SiteLocation and ERR20 run on row-change events instead.
Imports EarthSoft.EDP
Imports EarthSoft.Common
Imports EarthSoft.Common.ExceptionTools
Imports System.Windows.Forms
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports log4net
Imports EarthSoft.EDP.Checks

Partial Public Class EPAR4Handler
    Inherits EarthSoft.EDP.EddCustomHandler

#Region "Field Results errors"
    ''' <summary>
    ''' The column name is lower-cased before matching, so the schema's casing does not matter. A
    ''' rule can flag a column other than the one edited: changing result_value runs ERR15, which
    ''' may place its error on quantitation_limit.
    ''' </summary>
    Private Sub Check_FieldResults(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "depth_unit", "start_depth", "end_depth"
                ERR34(e)
            Case "detect_flag", "quantitation_limit", "result_value"
                ERR15(e)
            Case "qualifier"
                VerifyQualifiers(e)
            Case "sys_loc_code"
                ERR13(e)
            Case "project_id", "sample_name", "result_date"
                ERR19(e)
        End Select
    End Sub

#End Region

#Region "Location errors"
    ''' <summary>
    ''' Any of the four elevation columns runs the same ERR35 rule, because that rule reads the
    ''' group together. A parent_loc_code change runs the lookup in ERR29.
    ''' </summary>
    Private Sub check_Location(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "surf_elev", "elev_unit", "elev_datum_code", "elev_collect_method_code"
                ERR35(e)
            Case "parent_loc_code"
                ERR29(e)
        End Select
    End Sub
    ''' <summary>
    ''' Runs per changed row, not per column. A null site_code reads as "" and is skipped, so a
    ''' blank site_code leaves any earlier MISSING_SITE flag as it was.
    ''' </summary>
    Private Sub check_SiteLocation(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        If e.Row.Item("site_code").ToString <> "" Then
            ' Single quotes are doubled for the DataTable filter syntax, so a code such as A'B is
            ' matched as 'A''B' and does not end the literal early.
            If Location.Select("site_code='" + e.Row.Item("site_code").ToString.Replace("'", "''") + "'").Length = 0 Then
                Me.AddError(e.Row, e.Row.Table.Columns("site_code"), EddErrors.MISSING_SITE)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("site_code"), EddErrors.MISSING_SITE)
            End If
        End If
    End Sub
#End Region

#Region "StaticProperties errors"
    ''' <summary>
    ''' Each value and its unit are routed to the same rule, so editing either one re-checks the
    ''' pair.
    ''' </summary>
    Private Sub Check_StaticProps(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "k", "k_unit"
                ERR38(e)
            Case "sat_unit_wt", "dry_unit_wt", "density_unit"
                ERR39(e)
            Case "organic_carbon", "organic_carbon_unit"
                ERR40(e)
        End Select
    End Sub
    Private Sub Check_WaterLevel(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
        End Select
    End Sub
    ''' <summary>
    ''' Each value is routed together with its unit column, so the paired rule runs whichever of the
    ''' two changes.
    ''' </summary>
    Private Sub Check_WaterTable(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "capped_pressure", "capped_pressure_unit"
                ERR36(e)
            Case "temperature", "temperature_unit"
                ERR37(e)
        End Select
    End Sub
#End Region

#Region "Vapor intrusion errors"

    ''' <summary>
    ''' Both branches pass the pair in the same order, county first and state second. ERR41
    ''' therefore sees the same arguments whichever column was edited, and the edited column keeps
    ''' its actual name casing.
    ''' </summary>
    Private Sub CheckVI_Bldg_Address(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "county"
                ERR41(e, e.Column.ColumnName, "state")
            Case "state"
                ERR41(e, "county", e.Column.ColumnName)
        End Select
    End Sub

    ''' <summary>
    ''' remark and the two coordinates all run ERR42, so an edit to any of them re-evaluates the
    ''' rule.
    ''' </summary>
    Private Sub CheckVI_Locations(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "remark"
                ERR42(e)
            Case "x_coord", "y_coord"
                ERR42(e)
        End Select
    End Sub

    Private Sub CheckVI_Outdoor_Locations(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "sys_loc_code"
                ERR43(e)
            Case "building_code"
                ERR44(e)
        End Select
    End Sub

    Private Sub CheckVI_Sample(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "sample_type_code", "sys_loc_code"
                ERR33(e)
        End Select
    End Sub

    ''' <summary>
    ''' analysis_location affects two rules: the lab_sample_id requirement in ERR28 and the
    ''' lab_name_code requirement. For that reason it runs both rules.
    ''' </summary>
    Private Sub CheckVITest(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "percent_moisture"
                ' The Sample_Tst table is passed along with the event, so the moisture check can
                ' look beyond the edited row.
                ValidatePercentMoisture(e, Sample_Tst)
            Case "lab_name_code"
                ValidateLabNameCode(e)
            Case "analysis_location"
                ERR28(e)
                ValidateLabNameCode(e)
            Case "lab_sample_id"
                ERR28(e)

            Case "qc_level"
                ERR14(e)
        End Select

    End Sub

    ''' <summary>
    ''' detect_flag and result_type_code feed both ERR22 and ERR23, so each runs both rules. cas_rn
    ''' only matters to ERR22 because of that rule's exempt code, and quantitation_limit only
    ''' matters to ERR23.
    ''' </summary>
    Private Sub CheckVIResult(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower

            Case "result_value", "cas_rn"
                ERR22(e)
            Case "detect_flag"
                ERR22(e)
                ERR23(e)
            Case "reporting_detection_limit", "detection_limit_unit"
                ERR30(e)
            Case "interpreted_qualifiers"
                VerifyQualifiers(e)
            Case "result_type_code"
                ERR22(e)
                ERR23(e)
            Case "test_batch_type"
                ERR31(e)
            Case "test_batch_id"
                ERR32(e)
            Case "quantitation_limit"
                ERR23(e)
        End Select
    End Sub


#End Region
#Region "New Errors"
    ''' <summary>
    ''' Resolves sys_loc_code in three steps: the in-memory Location table, then the _dbLocations
    ''' cache, then a count query. Each step returns as soon as it has an answer. A null value, or a
    ''' package with no connection, clears the error.
    ''' </summary>
    Private Sub ERR13(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If Not row.IsNull(e.Column) AndAlso Not _package.Connection Is Nothing Then
            Dim value As String = e.Row(e.Column).ToString
            ' The Location table is searched first, so codes added in this package pass without
            ' any database round trip.
            Dim locFound() As DataRow = Location.Select(String.Format("sys_loc_code='{0}'", value.Replace("'", "''")))

            If locFound.Length > 0 Then
                Me.RemoveError(e.Row, e.Column, EddErrors.INVALID_LOCATION)
                Return
            End If

            ' Holds the result of an earlier query for this exact string. A second row with the
            ' same code is answered here without querying again.
            If _dbLocations.ContainsKey(value) Then
                If _dbLocations(value) Then
                    Me.RemoveError(e.Row, e.Column, EddErrors.INVALID_LOCATION)
                Else
                    Me.AddError(e.Row, e.Column, EddErrors.INVALID_LOCATION)
                End If
                Return
            End If

            ' Counts dt_coordinate rows for this facility, not dt_location rows as ERR29 does. The
            ' code's quotes are doubled inside the SQL literal.
            Dim obj As Object = _package.Connection.ExecuteScalar(String.Format("select count(*) from dt_coordinate where facility_id={0} and sys_loc_code='{1}'", _package.Connection.FacilityId, value.Replace("'", "''")))

            ' No scalar at all is treated the same as a count of zero.
            If obj Is Nothing OrElse CInt(obj) <= 0 Then
                Me.AddError(e.Row, e.Column, EddErrors.INVALID_LOCATION)
                ' Add cannot hit an existing key, because the ContainsKey branch above has already
                ' returned for cached codes.
                _dbLocations.Add(value, False)
            Else
                Me.RemoveError(e.Row, e.Column, EddErrors.INVALID_LOCATION)
                _dbLocations.Add(value, True)
            End If
        Else
            Me.RemoveError(e.Row, e.Column, EddErrors.INVALID_LOCATION)
        End If
    End Sub

    ''' <summary>
    ''' Only clears INAPPROPRIATE_QC_LEVEL, and only when qc_level is R4C or R4E in any case. Other
    ''' values leave whatever flag the column already had.
    ''' </summary>
    Private Sub ERR14(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If Not row.IsNull("qc_level") AndAlso (row("qc_level").ToString.ToUpper() = "R4C" OrElse row("qc_level").ToString.ToUpper() = "R4E") Then
            Me.RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.INAPPROPRIATE_QC_LEVEL)
        End If
    End Sub

    ''' <summary>
    ''' Chooses which column must be filled from detect_flag. N requires quantitation_limit, and any
    ''' other non-null flag requires result_value. The column that is not required is always
    ''' cleared. Example: with flag Y and result_value null, the error sits on result_value. Change
    ''' the flag to N with a quantitation limit present, and both errors are gone.
    ''' </summary>
    Private Sub ERR15(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If Not row.IsNull("detect_flag") Then
            If row("detect_flag").ToString.ToUpper = "N" Then
                Me.RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.RESULT_MISSING_DETECTION)
                If row.IsNull("quantitation_limit") Then
                    Me.AddError(e.Row, e.Row.Table.Columns("quantitation_limit"), EddErrors.RESULT_MISSING_DETECTION)
                Else
                    Me.RemoveError(e.Row, e.Row.Table.Columns("quantitation_limit"), EddErrors.RESULT_MISSING_DETECTION)
                End If
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("quantitation_limit"), EddErrors.RESULT_MISSING_DETECTION)
                If row.IsNull("result_value") Then
                    Me.AddError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.RESULT_MISSING_DETECTION)
                Else
                    Me.RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.RESULT_MISSING_DETECTION)
                End If
            End If
        Else
            ' A null detect_flag requires neither column, so both flags are cleared.
            Me.RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.RESULT_MISSING_DETECTION)
            Me.RemoveError(e.Row, e.Row.Table.Columns("quantitation_limit"), EddErrors.RESULT_MISSING_DETECTION)
        End If
    End Sub

    ''' <summary>
    ''' Runs only when all three columns are filled. result_date must be present, but its length is
    ''' not counted. Example: a project_id of 10 characters plus a sample_name of 17 gives 27, which
    ''' is over 26, so all three columns are flagged. With 16 the total is 26 and the flags clear.
    ''' </summary>
    Private Sub ERR19(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If Not row.IsNull("project_id") AndAlso Not row.IsNull("sample_name") AndAlso Not row.IsNull("result_date") Then
            If row("project_id").ToString.Length + row("sample_name").ToString.Length > 26 Then
                Me.AddError(e.Row, e.Row.Table.Columns("project_id"), EddErrors.OTHER)
                Me.AddError(e.Row, e.Row.Table.Columns("sample_name"), EddErrors.OTHER)
                Me.AddError(e.Row, e.Row.Table.Columns("result_date"), EddErrors.OTHER)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("project_id"), EddErrors.OTHER)
                Me.RemoveError(e.Row, e.Row.Table.Columns("sample_name"), EddErrors.OTHER)
                Me.RemoveError(e.Row, e.Row.Table.Columns("result_date"), EddErrors.OTHER)
            End If
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("project_id"), EddErrors.OTHER)
            Me.RemoveError(e.Row, e.Row.Table.Columns("sample_name"), EddErrors.OTHER)
            Me.RemoveError(e.Row, e.Row.Table.Columns("result_date"), EddErrors.OTHER)
        End If
    End Sub

    ''' <summary>
    ''' Row-level handler that sets or clears MISSING_CHILD on the row as a whole, not on a column.
    ''' The flag depends only on whether Res holds any rows. An exception leaves the row's errors
    ''' unchanged.
    ''' </summary>
    Private Sub ERR20(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        Try

            If Res.Rows.Count = 0 Then
                Me.RemoveError(e.Row, EddErrors.MISSING_CHILD)
            Else
                Me.AddError(e.Row, EddErrors.MISSING_CHILD)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' VB's And does not short-circuit, so sample_type_code is read and upper-cased even when
    ''' parent_sample_code is filled. The error is raised only when the parent is DBNull and the
    ''' type is in sampleTypeCode_for_ERR21.
    ''' </summary>
    Friend Sub ERR21(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If row("parent_sample_code") Is DBNull.Value And sampleTypeCode_for_ERR21.Contains(EarthSoft.Common.Utilities.String.ToUpper(row("sample_type_code"))) Then
            Me.AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.MISSING_PARENT_SAMPLE)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.MISSING_PARENT_SAMPLE)
        End If
    End Sub

    ''' <summary>
    ''' Flags detect_flag when it is Y, result_value is null, the result type is TRG or TIC, and
    ''' cas_rn is not R4-6500. Example: Y, null, TIC, and any other CAS is flagged; the same row
    ''' with cas_rn R4-6500 is cleared. A null result_type_code reads as "" and also clears.
    ''' </summary>
    Friend Sub ERR22(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If Not row.IsNull("detect_flag") AndAlso row("detect_flag").ToString.ToUpper = "Y" AndAlso row.IsNull("result_value") AndAlso (row("result_type_code").ToString.ToUpper = "TRG" OrElse row("result_type_code").ToString.ToUpper = "TIC") AndAlso row("cas_rn").ToString.ToUpper <> "R4-6500" Then
            Me.AddError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.RESULT_MISSING_VALUE)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.RESULT_MISSING_VALUE)
        End If
    End Sub

    ''' <summary>
    ''' A null detect_flag or result_type_code reads as "" here, so the error is cleared. Unlike
    ''' ERR22, the SC type also counts. The MISSING_QUANT error is placed on detect_flag, not on
    ''' quantitation_limit.
    ''' </summary>
    Friend Sub ERR23(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row, result_type_code As String = row("result_type_code").ToString.ToUpper
        If row("detect_flag").ToString.ToUpper = "N" AndAlso (result_type_code = "TRG" OrElse result_type_code = "TIC" OrElse result_type_code = "SC") Then
            If row.IsNull("quantitation_limit") Then
                Me.AddError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.MISSING_QUANT)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.MISSING_QUANT)
            End If
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.MISSING_QUANT)
        End If
    End Sub

    ''' <summary>
    ''' Flags sample_date with MISSING_REPLICATE when it is null and the upper-cased sample type is
    ''' in sampleTypeCode_for_ERR24.
    ''' </summary>
    Friend Sub ERR24(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If row.IsNull("sample_date") AndAlso sampleTypeCode_for_ERR24.Contains(row("sample_type_code").ToString.ToUpper) Then
            Me.AddError(e.Row, row.Table.Columns("sample_date"), EddErrors.MISSING_REPLICATE)
        Else
            Me.RemoveError(e.Row, row.Table.Columns("sample_date"), EddErrors.MISSING_REPLICATE)
        End If
    End Sub
    ''' <summary>
    ''' For matrices SF, SB and SD, each depth column is checked separately, so only the missing
    ''' ones are flagged. Any other matrix, including null, clears all three.
    ''' </summary>
    Friend Sub ERR25(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        Select Case row("sample_matrix_code").ToString.ToUpper
            Case "SF", "SB", "SD"
                If row.IsNull("start_depth") Then
                    Me.AddError(e.Row, e.Row.Table.Columns("start_depth"), EddErrors.MISSING_MIGRATION_DATA)
                Else
                    Me.RemoveError(e.Row, e.Row.Table.Columns("start_depth"), EddErrors.MISSING_MIGRATION_DATA)
                End If

                If row.IsNull("end_depth") Then
                    Me.AddError(e.Row, e.Row.Table.Columns("end_depth"), EddErrors.MISSING_MIGRATION_DATA)
                Else
                    Me.RemoveError(e.Row, e.Row.Table.Columns("end_depth"), EddErrors.MISSING_MIGRATION_DATA)
                End If

                If row.IsNull("depth_unit") Then
                    Me.AddError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors.MISSING_MIGRATION_DATA)
                Else
                    Me.RemoveError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors.MISSING_MIGRATION_DATA)
                End If
            Case Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("start_depth"), EddErrors.MISSING_MIGRATION_DATA)
                Me.RemoveError(e.Row, e.Row.Table.Columns("end_depth"), EddErrors.MISSING_MIGRATION_DATA)
                Me.RemoveError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors.MISSING_MIGRATION_DATA)
        End Select
    End Sub
    ''' <summary>
    ''' Both depths are parsed with NumberStyles.Any and the current culture, because the provider
    ''' is Nothing. A value that fails to parse stays 0. Example: start 5 and end 3 is flagged;
    ''' start 5 and end null is flagged; a null start clears the error whatever end holds.
    ''' </summary>
    Friend Sub ERR26(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row, start_depth, end_depth As Double
        If Not row("end_depth") Is DBNull.Value Then Double.TryParse(row("end_depth"), Globalization.NumberStyles.Any, Nothing, end_depth)
        If Not row("start_depth") Is DBNull.Value Then Double.TryParse(row("start_depth"), Globalization.NumberStyles.Any, Nothing, start_depth)
        If (row("end_depth") Is DBNull.Value AndAlso Not row("start_depth") Is DBNull.Value) OrElse (Not row("start_depth") Is DBNull.Value AndAlso Not row("end_depth") Is DBNull.Value AndAlso end_depth < start_depth) Then
            Me.AddError(e.Row, row.Table.Columns("end_depth"), EddErrors.BEGIN_END_DEPTH)
        Else
            Me.RemoveError(e.Row, row.Table.Columns("end_depth"), EddErrors.BEGIN_END_DEPTH)
        End If
    End Sub

    ''' <summary>
    ''' Looks up the parent among rows of the same table by sys_sample_code and compares
    ''' sys_loc_code case-insensitively with the first match. A parent that is not in this table
    ''' clears the error rather than raising it.
    ''' </summary>
    Friend Sub ERR27(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If Not row.IsNull("parent_sample_code") Then
            Dim parentRows() As DataRow = e.Row.Table.Select("sys_sample_code='" + row("parent_sample_code").ToString.Replace("'", "''") + "'")
            If parentRows.Length > 0 Then
                If parentRows(0)("sys_loc_code").ToString.ToLower <> row("sys_loc_code").ToString.ToLower Then
                    Me.AddError(e.Row, row.Table.Columns("sys_loc_code"), EddErrors.WRONG_PARENT)
                Else
                    Me.RemoveError(e.Row, row.Table.Columns("sys_loc_code"), EddErrors.WRONG_PARENT)
                End If
            Else
                Me.RemoveError(e.Row, row.Table.Columns("sys_loc_code"), EddErrors.WRONG_PARENT)
            End If
        Else
            Me.RemoveError(e.Row, row.Table.Columns("sys_loc_code"), EddErrors.WRONG_PARENT)
        End If
    End Sub

    ''' <summary>
    ''' An analysis_location of LB in any case requires lab_sample_id. A null location reads as ""
    ''' and never requires it.
    ''' </summary>
    Friend Sub ERR28(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If row("analysis_location").ToString.ToUpper = "LB" AndAlso row.IsNull("lab_sample_id") Then
            Me.AddError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.MISSING_LAB_ID)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.MISSING_LAB_ID)
        End If
    End Sub

    ''' <summary>
    ''' A null analysis_location reads as "" here, so it never requires a lab name code.
    ''' </summary>
    Friend Sub ValidateLabNameCode(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        ' An analysis location of LB or FL requires a lab name code, as customError14 says.
        Dim analysisLocation As String = row("analysis_location").ToString.ToUpper
        If (analysisLocation = "LB" OrElse analysisLocation = "FL") AndAlso row.IsNull("lab_name_code") Then
            Me.AddError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.customError14)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.customError14)
        End If
    End Sub

    ''' <summary>
    ''' Checks parent_loc_code against four sources in order. Each source returns early, and a null
    ''' code or no connection clears the error.
    ''' </summary>
    Private Sub ERR29(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If Not row.IsNull("parent_loc_code") AndAlso Not _package.Connection Is Nothing Then
            Dim value As String = row("parent_loc_code").ToString

            ' Rows.Find looks up by the primary key, so Location must have a one-column key on the
            ' location code for this lookup.
            If Not Location.Rows.Find(value) Is Nothing Then
                Me.RemoveError(e.Row, e.Column, EddErrors.INVALID_PARENT_LOCATION)
                Return
            End If

            ' The next source is the package's dt_location, keyed by facility id and code. After
            ' that come this check's own cache and then the database.
            If Not _formatDefinition.package.Tables("dt_location").Rows.Find(New Object() {_package.Connection.FacilityId, value}) Is Nothing Then
                Me.RemoveError(e.Row, e.Column, EddErrors.INVALID_PARENT_LOCATION)
                Return
            End If

            If _dbParentLocations.ContainsKey(value) Then
                If _dbParentLocations(value) Then
                    Me.RemoveError(e.Row, e.Column, EddErrors.INVALID_PARENT_LOCATION)
                Else
                    Me.AddError(e.Row, e.Column, EddErrors.INVALID_PARENT_LOCATION)
                End If
                Return
            End If

            ' Counts dt_location rows for the facility, with quotes doubled. The answer is cached
            ' in _dbParentLocations, so each code is queried once per cache.
            Dim sql As String = String.Format("select count(*) from dt_location where facility_id={0} and sys_loc_code='{1}'", _package.Connection.FacilityId, value.Replace("'", "''"))

            Dim obj As Object = _package.Connection.ExecuteScalar(sql)

            If Not obj Is Nothing AndAlso CInt(obj) > 0 Then
                Me.RemoveError(e.Row, e.Column, EddErrors.INVALID_PARENT_LOCATION)
                _dbParentLocations.Add(value, True)
            Else
                Me.AddError(e.Row, e.Column, EddErrors.INVALID_PARENT_LOCATION)
                _dbParentLocations.Add(value, False)
            End If
        Else
            Me.RemoveError(e.Row, e.Column, EddErrors.INVALID_PARENT_LOCATION)
        End If
    End Sub

    ''' <summary>
    ''' A reporting_detection_limit without a unit puts the error on detection_limit_unit. A unit
    ''' without a limit is accepted.
    ''' </summary>
    Friend Sub ERR30(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If Not row("reporting_detection_limit") Is DBNull.Value AndAlso row("detection_limit_unit") Is DBNull.Value Then
            Me.AddError(e.Row, e.Row.Table.Columns("detection_limit_unit"), EddErrors.MISSING_DET_LIMIT_UNIT)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("detection_limit_unit"), EddErrors.MISSING_DET_LIMIT_UNIT)
        End If
    End Sub

    ''' <summary>
    ''' ERR31 and ERR32 mirror each other, each flagging the column that is missing. Together they
    ''' require both test batch fields or neither. Example: a type with no id flags test_batch_id.
    ''' Filling the id clears that flag, but only the next run of this rule sees it.
    ''' </summary>
    Friend Sub ERR31(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If Not row("test_batch_type") Is DBNull.Value AndAlso row("test_batch_id") Is DBNull.Value Then
            Me.AddError(e.Row, e.Row.Table.Columns("test_batch_id"), EddErrors.MISSING_PREP_ID)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("test_batch_id"), EddErrors.MISSING_PREP_ID)
        End If
    End Sub

    ''' <summary>
    ''' A test_batch_id without a test_batch_type flags test_batch_type. Any other combination,
    ''' including both null, clears the error.
    ''' </summary>
    Friend Sub ERR32(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If Not row("test_batch_id") Is DBNull.Value AndAlso row("test_batch_type") Is DBNull.Value Then
            Me.AddError(e.Row, e.Row.Table.Columns("test_batch_type"), EddErrors.MISSING_PREP_ID)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("test_batch_type"), EddErrors.MISSING_PREP_ID)
        End If
    End Sub

    ''' <summary>
    ''' A sample type of N in any case requires sys_loc_code. A null sample type is checked first,
    ''' so it never raises the error.
    ''' </summary>
    Friend Sub ERR33(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If row("sample_type_code") IsNot DBNull.Value AndAlso EarthSoft.Common.Utilities.String.ToUpper(row("sample_type_code")) = "N" AndAlso row("sys_loc_code") Is DBNull.Value Then
            Me.AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.MISSING_LOCATION)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.MISSING_LOCATION)
        End If
    End Sub

    ''' <summary>
    ''' Either depth being filled requires depth_unit. With both depths null, the flag on depth_unit
    ''' is cleared.
    ''' </summary>
    Friend Sub ERR34(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If (row("start_depth") IsNot DBNull.Value OrElse row("end_depth") IsNot DBNull.Value) AndAlso row("depth_unit") Is DBNull.Value Then
            Me.AddError(e.Row, row.Table.Columns("depth_unit"), EddErrors.MISSING_PREP_ID)
        Else
            Me.RemoveError(e.Row, row.Table.Columns("depth_unit"), EddErrors.MISSING_PREP_ID)
        End If
    End Sub
#End Region

End Class
