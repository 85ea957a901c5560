' Per-table refresh routines for the handler. Each one reads the edited cell from e and compares
' its lowercased column key; for the listed columns it passes a dependent cell in the same row to
' edp.AfterCellUpdate so that cell is reprocessed. The parameters are typed Object, so e.Cell and
' edp.AfterCellUpdate are bound at run time. Any other column falls through the Select and nothing
' happens.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports EarthSoft.EDP

Partial Public Class EPAR4Handler
    Inherits EddCustomHandler

#Region "Custom Handler routines"

    Private Sub StaticProps_Refresh(sender As Object, e As Object, edp As Object)

        ' Lowercasing the key makes the match case-insensitive, so each Case label must be written
        ' in lowercase or it will never match.
        Select Case e.Cell.Column.Key.ToLower
            Case "organic_carbon" ' set default property value for unit
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("organic_carbon_unit"))
            Case "k" ' set default property value for unit
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("k_unit"))
            ' Either weight column reprocesses the same density_unit cell.
            Case "sat_unit_wt", "dry_unit_wt"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("density_unit"))
        End Select

    End Sub

    ''' <summary>
    ''' Same logic as VI_Test_Refresh: a change to analysis_location reprocesses lab_sample_id.
    ''' </summary>
    Private Sub TST_Refresh(sender As Object, e As Object, edp As Object)

        Select Case e.Cell.Column.Key.ToLower
            Case "analysis_location"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_sample_id"))
        End Select

    End Sub

    Private Sub WaterTable_Refresh(sender As Object, e As Object, edp As Object)

        Select Case e.Cell.Column.Key.ToLower
            Case "capped_pressure"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("capped_pressure_unit"))
            Case "temperature"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("temperature_unit"))
        End Select

    End Sub
    ''' <summary>
    ''' Editing state reprocesses the county cell of the same row.
    ''' </summary>
    Private Sub VI_Bldg_Address_Refresh(sender As Object, e As Object, edp As Object)
        Select Case e.Cell.Column.Key.ToLower
            Case "state"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("county"))
        End Select
    End Sub
    Private Sub VI_Locations_Refresh(sender As Object, e As Object, edp As Object)
        Select Case e.Cell.Column.Key.ToLower
            ' A change to either coordinate reprocesses remark.
            Case "x_coord", "y_coord"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("remark"))
        End Select
    End Sub
    Private Sub VI_Sample_Refresh(sender As Object, e As Object, edp As Object)
        Select Case e.Cell.Column.Key.ToLower
            Case "sample_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
        End Select
    End Sub

    Private Sub VI_Test_Refresh(sender As Object, e As Object, edp As Object)

        Select Case e.Cell.Column.Key.ToLower
            Case "analysis_location"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_sample_id"))
        End Select

    End Sub

#End Region
End Class
