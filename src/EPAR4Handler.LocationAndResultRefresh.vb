' Reacts to an edited cell in a location or result grid row by passing other cells of the same row
' to edp.AfterCellUpdate, so the dependent columns are processed again. Each handler lowercases
' the edited column's key and picks dependent cells with a Select Case, and other columns do
' nothing. All arguments are Object, so member calls are late bound and resolved at run time.
Imports EarthSoft.Edp

Partial Public Class EPAR4Handler
    Inherits EDDCustomHandler

#Region "Refresh Methods"
    Private Sub Location_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' An edit to surf_elev refreshes the elevation unit, datum and collection method cells, in
        ' that order.
        Select Case e.Cell.Column.Key.ToLower()
            Case "surf_elev"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells().Item("elev_unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells().Item("elev_datum_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells().Item("elev_collect_method_code"))
        End Select
    End Sub


    'RES CODE
    Private Sub Res_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)

        ' Some columns refresh each other, such as test_batch_id and test_batch_type, so an edit
        ' to either one refreshes the other.
        Select Case e.Cell.Column.Key.ToLower
            Case "cas_rn"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells().Item("detect_flag"))
            Case "detect_flag"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells().Item("quantitation_limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells().Item("result_value"))
            Case "result_value"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells().Item("detect_flag"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells().Item("quantitation_limit"))
            Case "reporting_detection_limit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells().Item("detection_limit_unit"))
            Case "result_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells().Item("detect_flag"))
            Case "test_batch_id"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells().Item("test_batch_type"))
            Case "test_batch_type"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells().Item("test_batch_id"))
            Case "quantitation_limit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells().Item("result_value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells().Item("detect_flag"))
        End Select

    End Sub

#End Region

End Class
