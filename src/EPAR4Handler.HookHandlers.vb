Imports EarthSoft.Common.Utilities.String
Imports EarthSoft.EDP
Imports EarthSoft.EDP.Checks
Imports System.Collections.Specialized
Imports System.Runtime.CompilerServices
Imports EarthSoft.Common

Partial Public Class EPAR4Handler
    Inherits EddCustomHandler


#Region "Member Variables"
#Region "EDD Tables"
#End Region
#Region "Validate Only"
#End Region

    Private _testId As Integer
#End Region

#Region "EDD Hook Handlers"
#Region "Field Checks"
    ''' <summary>
    ''' Checks for null value in surf_elev and not null value in elev_unit/ elev_datum_code/ elev_collect_method_code
    ''' </summary>
    ''' <param name="e">DataColumnChangeEventArgs</param>
    ''' <remarks>Error 35</remarks>
    Friend Sub ERR35(e As System.Data.DataColumnChangeEventArgs)
        Dim drow As DataRow = e.Row
        ' When surf_elev has a value, each of the three elevation columns is checked on its own
        ' and carries its own customError22.
        If Not drow("surf_elev") Is DBNull.Value Then
            If drow("elev_unit") Is DBNull.Value Then
                AddError(e.Row, drow.Table.Columns("elev_unit"), EddErrors.customError22)
            Else
                RemoveError(e.Row, drow.Table.Columns("elev_unit"), EddErrors.customError22)
            End If
            If drow("elev_datum_code") Is DBNull.Value Then
                AddError(e.Row, drow.Table.Columns("elev_datum_code"), EddErrors.customError22)
            Else
                RemoveError(e.Row, drow.Table.Columns("elev_datum_code"), EddErrors.customError22)
            End If
            If drow("elev_collect_method_code") Is DBNull.Value Then
                AddError(e.Row, drow.Table.Columns("elev_collect_method_code"), EddErrors.customError22)
            Else
                RemoveError(e.Row, drow.Table.Columns("elev_collect_method_code"), EddErrors.customError22)
            End If
        Else
            RemoveError(e.Row, drow.Table.Columns("elev_unit"), EddErrors.customError22)
            RemoveError(e.Row, drow.Table.Columns("elev_datum_code"), EddErrors.customError22)
            RemoveError(e.Row, drow.Table.Columns("elev_collect_method_code"), EddErrors.customError22)
        End If
        drow = Nothing
    End Sub
    ''' <summary>
    ''' Checks for not null value in capped_pressure and null value in capped_pressure_unit
    ''' </summary>
    ''' <param name="e">DataColumnChangeEventArgs</param>
    ''' <remarks>Error 36</remarks>
    Friend Sub ERR36(e As System.Data.DataColumnChangeEventArgs)
        Dim drow As DataRow = e.Row
        If Not drow("capped_pressure") Is DBNull.Value Then
            If drow("capped_pressure_unit") Is DBNull.Value Then
                AddError(e.Row, drow.Table.Columns("capped_pressure_unit"), CType(66, EddErrors))
            Else
                RemoveError(e.Row, drow.Table.Columns("capped_pressure_unit"), CType(66, EddErrors))
            End If
        Else
            RemoveError(e.Row, drow.Table.Columns("capped_pressure_unit"), CType(66, EddErrors))
        End If
        drow = Nothing
    End Sub
    ''' <summary>
    ''' Checks for not null value in temperature and null value in temperature_unit
    ''' </summary>
    ''' <param name="e">DataColumnChangeEventArgs</param>
    ''' <remarks>Error 37</remarks>
    Friend Sub ERR37(e As System.Data.DataColumnChangeEventArgs)
        Dim drow As DataRow = e.Row
        If Not drow("temperature") Is DBNull.Value Then
            If drow("temperature_unit") Is DBNull.Value Then
                AddError(e.Row, drow.Table.Columns("temperature_unit"), CType(66, EddErrors))
            Else
                RemoveError(e.Row, drow.Table.Columns("temperature_unit"), CType(66, EddErrors))
            End If
        Else
            RemoveError(e.Row, drow.Table.Columns("temperature_unit"), CType(66, EddErrors))
        End If
        drow = Nothing
    End Sub
    ''' <summary>
    ''' Checks for not null value in k and null value in k_unit
    ''' </summary>
    ''' <param name="e">DataColumnChangeEventArgs</param>
    ''' <remarks>Error 38</remarks>
    Friend Sub ERR38(e As System.Data.DataColumnChangeEventArgs)
        Dim drow As DataRow = e.Row
        If Not drow("K") Is DBNull.Value Then
            If drow("K_unit") Is DBNull.Value Then
                AddError(e.Row, drow.Table.Columns("K_unit"), CType(66, EddErrors))
            Else
                RemoveError(e.Row, drow.Table.Columns("K_unit"), CType(66, EddErrors))
            End If
        Else
            RemoveError(e.Row, drow.Table.Columns("K_unit"), CType(66, EddErrors))
        End If

        drow = Nothing
    End Sub
    ''' <summary>
    ''' Checks for not null value in sat_unit_wt/ dry_unit_wt and null value in density_unit
    ''' </summary>
    ''' <param name="e">DataColumnChangeEventArgs</param>
    ''' <remarks>Error 39</remarks>
    Friend Sub ERR39(e As System.Data.DataColumnChangeEventArgs)
        Dim drow As DataRow = e.Row
        ' Either weight on its own requires density_unit.
        If Not drow("sat_unit_wt") Is DBNull.Value OrElse Not drow("dry_unit_wt") Is DBNull.Value Then
            If drow("density_unit") Is DBNull.Value Then
                AddError(e.Row, drow.Table.Columns("density_unit"), CType(66, EddErrors))
            Else
                RemoveError(e.Row, drow.Table.Columns("density_unit"), CType(66, EddErrors))
            End If
        Else
            RemoveError(e.Row, drow.Table.Columns("density_unit"), CType(66, EddErrors))
        End If
        drow = Nothing
    End Sub
    ''' <summary>
    ''' Checks for not null value in organic_carbon and null value in organic_carbon_unit
    ''' </summary>
    ''' <param name="e">DataColumnChangeEventArgs</param>
    ''' <remarks>Error 40</remarks>
    Friend Sub ERR40(e As System.Data.DataColumnChangeEventArgs)
        Dim drow As DataRow = e.Row
        If Not drow("organic_carbon") Is DBNull.Value Then
            If drow("organic_carbon_unit") Is DBNull.Value Then
                AddError(e.Row, drow.Table.Columns("organic_carbon_unit"), CType(66, EddErrors))
            Else
                RemoveError(e.Row, drow.Table.Columns("organic_carbon_unit"), CType(66, EddErrors))
            End If
        Else
            RemoveError(e.Row, drow.Table.Columns("organic_carbon_unit"), CType(66, EddErrors))
        End If
        drow = Nothing
    End Sub
    ''' <summary>
    ''' Checks county_code value exists in r_county table for matching state_code
    ''' </summary>
    ''' <param name="e">DataColumnChangeEventArgs</param>
    ''' <param name="countyName">the name for the county column</param>
    ''' <param name="stateName">the name for the state table</param>
    ''' <remarks>Error 41</remarks>
    Private Sub ERR41(e As System.Data.DataColumnChangeEventArgs, countyName As String, stateName As String)
        Dim drow As DataRow = e.Row

        ' This loads the county column's existing errors so the check can see whether error 69 is
        ' already set.
        _Err.Parse(e.Row.GetColumnError(e.Row.Table.Columns(countyName)))
        ' The county lookup runs only when state and county are both present and error 69 is not
        ' on the column. In every other case customError28 is cleared.
        If (Not drow.IsNull(stateName)) AndAlso (Not drow.IsNull(countyName)) AndAlso Not _Err.Check(CType(69, EddErrors)) Then
            Dim dv As DataView = New DataView(_package.Tables("rt_county"))
            ' The county must match together with its state. The same county_code under another
            ' state_code still fails.
            dv.RowFilter = ($"county_code = '{e.Row(countyName).ToString().Replace("'", "''")}' and state_code = '{e.Row(stateName).ToString().Replace("'", "''")}'")
            If Not dv.ToTable.Rows.Count > 0 Then
                AddError(e.Row, e.Row.Table.Columns(countyName), EddErrors.customError28)
            Else
                RemoveError(e.Row, e.Row.Table.Columns(countyName), EddErrors.customError28)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns(countyName), EddErrors.customError28)
        End If

        drow = Nothing
    End Sub
    ''' <summary>
    ''' Checks for null value in remark when x_coord or y_coord is zero
    ''' </summary>
    ''' <param name="e">DataColumnChangeEventArgs</param>
    ''' <remarks>Error 42</remarks>
    Private Sub ERR42(e As System.Data.DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row

        If row.IsNull("remark") Then
            Dim d As Double, str As String
            Dim isX As Boolean = False, isY As Boolean = False
            str = row("x_coord").ToString()

            ' A coordinate counts only when it is non-null and parses to exactly zero. For example
            ' "0", "0.0" and "-0" all trigger, while "abc" or 0.0001 do not.
            If Not row.IsNull("x_coord") AndAlso Double.TryParse(str, d) AndAlso d = 0.0 Then
                isX = True
            End If

            str = row("y_coord").ToString()
            If Not row.IsNull("y_coord") AndAlso Double.TryParse(str, d) AndAlso d = 0.0 Then
                isY = True
            End If

            ' One zero coordinate is enough to require a remark.
            If isX OrElse isY Then
                AddError(e.Row, e.Row.Table.Columns("remark"), EddErrors.customError29)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("remark"), EddErrors.customError29)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("remark"), EddErrors.customError29)

        End If
        row = Nothing
    End Sub
    ''' <summary>
    ''' Checks sys_loc_code exists in the VI location table, or is already present in the database.
    ''' </summary>
    ''' <param name="e">DataColumnChangeEventArgs</param>
    ''' <remarks>Error 43</remarks>
    Private Sub ERR43(e As System.Data.DataColumnChangeEventArgs)
        Dim drow As DataRow = e.Row

        If Not drow.IsNull("sys_loc_code") Then
            '******************Check VI first***********************
            Dim key As String = drow("sys_loc_code").ToString()
            ' DataRowCollection.Find needs a primary key on VI_Locations, or it throws. A hit here
            ' clears customError30 without touching the database.
            Dim viRow As DataRow = VI_Locations.Rows.Find(key)
            If viRow IsNot Nothing Then
                RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.customError30)
                Exit Sub
            End If

            '*********************************************************
            '*************Check database location table***************
            If _package.Connection Is Nothing Then
                AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.customError30)
            ElseIf Not _package.Tables("dt_location").Select($"facility_id={_package.Connection.FacilityId} and sys_loc_code='{key.Replace("'", "''")}'").Length <> 0 Then
                ' Only codes the database confirmed are cached. A miss is queried again on every
                ' later edit of the same value.
                If Not dbSysLocCodes.Contains(key) Then
                    Dim result As Object = _package.Connection.ExecuteScalar($"select sys_loc_code from dt_location where facility_id={_package.Connection.FacilityId} and sys_loc_code='{key.Replace("'", "''")}'")
                    If result Is Nothing Then
                        AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.customError30)
                    Else
                        dbSysLocCodes.Add(key)
                        RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.customError30)
                    End If
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.customError30)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.customError30)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.customError30)
        End If

        drow = Nothing
    End Sub
    ''' <summary>
    ''' Checks building_code exists in the VI building address table, or is already present in the database as a subfacility.
    ''' </summary>
    ''' <param name="e">DataColumnChangeEventArgs</param>
    ''' <remarks>Error 44</remarks>
    Friend Sub ERR44(e As System.Data.DataColumnChangeEventArgs)
        Dim drow As DataRow = e.Row

        If Not drow.IsNull("building_code") Then
            '******************Check VI first***********************
            Dim key As String = drow("building_code").ToString()
            Dim viRow As DataRow = VI_Bldg_Address.Rows.Find(key)
            If viRow IsNot Nothing Then
                RemoveError(e.Row, e.Row.Table.Columns("building_code"), EddErrors.customError31)
                Exit Sub
            End If

            '*********************************************************
            '*************Check database subfacility table************
            If _package.Connection Is Nothing Then
                AddError(e.Row, e.Row.Table.Columns("building_code"), EddErrors.customError31)
            ElseIf Not _package.Tables("dt_subfacility").Select($"facility_id={_package.Connection.FacilityId} and subfacility_code='{key.Replace("'", "''")}'").Length <> 0 Then
                ' Only confirmed subfacility codes are cached, so misses are queried again on each
                ' edit.
                If Not dbSubfacilities.Contains(key) Then
                    Dim result As Object = _package.Connection.ExecuteScalar($"select subfacility_code from dt_subfacility where facility_id={_package.Connection.FacilityId} and subfacility_code='{key.Replace("'", "''")}'")
                    If result Is Nothing Then
                        AddError(e.Row, e.Row.Table.Columns("building_code"), EddErrors.customError31)
                    Else
                        dbSubfacilities.Add(key)
                        RemoveError(e.Row, e.Row.Table.Columns("building_code"), EddErrors.customError31)
                    End If
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("building_code"), EddErrors.customError31)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("building_code"), EddErrors.customError31)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("building_code"), EddErrors.customError31)
        End If

        drow = Nothing
    End Sub
    ''' <summary>
    ''' Checks for a value in duration_unit if duration exists
    ''' </summary>
    ''' <param name="e">DataColumnChangeEventArgs</param>
    ''' <remarks>Error 45</remarks>
    Private Sub ERR45(e As System.Data.DataColumnChangeEventArgs)
        Dim drow As DataRow = e.Row
        ' The error is cleared whenever duration is empty or duration_unit has a value.
        If (Not drow.IsNull("duration")) AndAlso drow.IsNull("duration_unit") Then
            AddError(e.Row, e.Row.Table.Columns("duration_unit"), EddErrors.customError45)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("duration_unit"), EddErrors.customError45)
        End If
        drow = Nothing
    End Sub
    ''' <summary>
    ''' Checks for a value in air_volume_unit if air_volume exists
    ''' </summary>
    ''' <param name="e">DataColumnChangeEventArgs</param>
    ''' <remarks>Error 46</remarks>
    Private Sub ERR46(e As System.Data.DataColumnChangeEventArgs)
        Dim drow As DataRow = e.Row

        ' The error is cleared whenever air_volume is empty or air_volume_unit has a value.
        If (Not drow.IsNull("air_volume")) AndAlso drow.IsNull("air_volume_unit") Then
            AddError(e.Row, e.Row.Table.Columns("air_volume_unit"), EddErrors.customError46)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("air_volume_unit"), EddErrors.customError46)
        End If
        drow = Nothing
    End Sub
#End Region
#Region "EDD Grid Checks"
    Private Sub ValidatePercentMoisture(e As System.Data.DataColumnChangeEventArgs, relation As EddRelation)
        ' Without sample rows there is no parent to resolve, so nothing is checked or cleared.
        If FSample.Rows.Count > 0 Then
            Dim drow As DataRow = e.Row

            Try
                ' The parent sample is reused while sys_sample_code is unchanged. A different
                ' code, or a non-string value, forces a new lookup through the relation.
                If (sampleRow Is Nothing) OrElse (Not sampleRow("sys_sample_code").ToString().Equals(drow("sys_sample_code"))) Then
                    sampleRow = relation.GetParentRow(e.Row)
                    ' With no parent sample the existing error state is left as it is.
                    If sampleRow Is Nothing Then
                        Exit Sub
                    End If
                End If

                ' The matrix and type codes are upper-cased before comparing. Entries in
                ' sampleTypeCode_for_DQM21 must therefore be upper-case to match. A null
                ' percent_moisture is flagged for SO and SE samples of the listed types only.
                If (drow("percent_moisture") Is DBNull.Value) AndAlso (ToUpper(sampleRow("sample_matrix_code")) = "SO" OrElse ToUpper(sampleRow("sample_matrix_code")) = "SE") AndAlso sampleTypeCode_for_DQM21.Contains(ToUpper(sampleRow("sample_type_code"))) Then
                    AddError(e.Row, e.Row.Table.Columns("percent_moisture"), EddErrors.customError1)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("percent_moisture"), EddErrors.customError1)
                End If
            Catch ex As Exception

            End Try

            drow = Nothing
        End If
    End Sub

    Private Sub VerifyQualifiers(e As System.Data.DataColumnChangeEventArgs)
        Me.resultChecker.VerifyQualifiers(e)
        ' Error 69 is cleared on the edited column after every qualifier check, whatever
        ' VerifyQualifiers found.
        RemoveError(e.Row, e.Column, CType(69, EddErrors))
    End Sub

    Private Function IsCommentRow(row As DataRow) As Boolean
        Dim indicators() As String = _formatDefinition.CommentIndicator
        ' A row is a comment when the text of its first column starts with any configured
        ' indicator.
        For Each ind As String In indicators
            If row(0).ToString().StartsWith(ind) Then
                Return True
            End If
        Next
        Return False
    End Function
#End Region
#Region "Package Events"
    Public Overrides Sub Grid_AfterCellListCloseUp(sender As Object, e As Object, edp As Object)
        ' Choosing a cas_rn from the drop-down copies that row's chemical_name into the grid row.
        ' If nothing is selected, the name is left unchanged.
        If e.Cell.Column.Key = "cas_rn" Then
            If e.Cell.Column.ValueList.SelectedRow IsNot Nothing Then
                ' The grid objects are late-bound, so the column keys "cas_rn" and "chemical_name"
                ' are checked only at run time.
                Dim row As Object = e.Cell.Column.ValueList.SelectedRow
                e.Cell.Row.Cells.Item("chemical_name").Value = row.Cells.Item("chemical_name").Value
            End If
        End If
    End Sub
    Public Overrides Sub Grid_AfterCellUpdate(sender As Object, e As Object, edp As Object)
        Try
            ' The table is resolved from the grid row's bound DataRowView and dispatched by name.
            ' The first matching case wins. A table field that is Nothing throws when reached, and
            ' the catch below then drops the refresh silently.
            Select Case CType(e.cell.row.listObject, DataRowView).DataView.Table.TableName
                Case FieldResults.TableName
                    FieldResults_Refresh(sender, e, edp)
                Case FSample.TableName
                    FSample_Refresh(sender, e, edp)
                Case Location.TableName
                    Location_Refresh(sender, e, edp)
                Case Res.TableName
                    Res_Refresh(sender, e, edp)
                Case StaticProps.TableName
                    StaticProps_Refresh(sender, e, edp)
                Case _testTable.TableName
                    TST_Refresh(sender, e, edp)
                Case WaterTable.TableName
                    WaterTable_Refresh(sender, e, edp)
                Case VI_Bldg_Address.TableName
                    VI_Bldg_Address_Refresh(sender, e, edp)
                Case VI_Locations.TableName
                    VI_Locations_Refresh(sender, e, edp)
                Case VI_Sample.TableName
                    VI_Sample_Refresh(sender, e, edp)
                Case VI_Test.TableName
                    VI_Test_Refresh(sender, e, edp)
                Case VI_Result.TableName
                    VI_Result_Refresh(sender, e, edp)
            End Select
        Catch ex As Exception

        End Try
    End Sub
#End Region
#End Region

End Class
