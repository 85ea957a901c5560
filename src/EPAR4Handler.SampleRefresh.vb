' When a cell in a row changes, these handlers pass related cells of the same row to
' edp.AfterCellUpdate so they are processed again against the new value. All parameters are
' Object, so members are resolved late at runtime.
Imports EarthSoft.EDP
Imports EarthSoft.Common.DB

Partial Public Class EPAR4Handler
    Inherits EarthSoft.EDP.EddCustomHandler


    Private Sub FieldResults_Refresh(sender As Object, e As Object, edp As Object)

        ' Column keys are lowercased before matching, so "Detect_Flag" and "detect_flag" reach the
        ' same case. Any column not listed triggers nothing.
        Select Case e.Cell.Column.Key.ToString().ToLower
            Case "detect_flag"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("quantitation_limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
            ' The edited cell is one of the three, so it is processed again along with its two
            ' partners.
            Case "sample_name", "project_id", "result_date"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_name"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("project_id"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_date"))
            Case "start_depth", "end_depth"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))
        End Select

    End Sub


    Private Sub FSample_Refresh(sender As Object, e As Object, edp As Object)
        ' Keys are lowercased here too.
        Select Case e.Cell.Column.Key.ToLower
            Case "parent_sample_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
            Case "sample_matrix_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("start_depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("end_depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))
            Case "sample_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
            ' Only start_depth refreshes end_depth. Editing end_depth itself refreshes nothing.
            Case "start_depth"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("end_depth"))
        End Select
    End Sub

End Class
