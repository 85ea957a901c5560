Imports EarthSoft.Common.Resources
Imports EarthSoft.Common.Windows.Forms
Imports EarthSoft.EDP
Imports System.Windows.Forms
Imports EarthSoft.Common.Data
Imports EarthSoft.Common.Windows

Partial Public Class EPAR4Handler
    Inherits EddCustomHandler

    ''' <summary>
    ''' Returns one COC magnitude member id for each distinct mix of COC id, magnitude id, CAS
    ''' number, analytic method, total-or-dissolved and contract method, so rows that repeat a mix
    ''' share an id.
    ''' </summary>
    Public Function CreateCOCMagMemberId(ByVal eddRow As DataRow) As Integer

        Dim coc_id As Integer = GetCOCId(eddRow)
        Dim coc_mag_id As Integer = GetCOCMagId(eddRow)
        Dim cas_rn As String = eddRow("cas_rn").ToString()
        Dim cacheString As String = String.Format("{0}-{1}-{2}-{3}-{4}-{5}", _
                                                  coc_id, coc_mag_id, cas_rn, eddRow("analytic_method").ToString(), eddRow("total_or_dissolved").ToString(), eddRow("spm_contract_method_id").ToString())

        ' A new id comes from the connection only the first time a key is seen, and later rows
        ' reuse the cached value.
        If Not CocMagMembersIdsCache.ContainsKey(cacheString) Then
            CocMagMembersIdsCache.Add(cacheString, _formatDefinition.package.Connection.NewId(Connection.Ids.COCMagMember))
        End If

        Return CocMagMembersIdsCache(cacheString)

    End Function

    ''' <summary>
    ''' Returns one container id for each mix of magnitude id, container code, turnaround days,
    ''' filtered flag and preservative.
    ''' </summary>
    Public Function CreateCOCMagContId(ByVal eddRow As DataRow) As Integer

        Dim container_code As String = eddRow("container_code").ToString()
        Dim tat_days As String = eddRow("tat_days").ToString()
        Dim filtered As String = eddRow("filtered").ToString()
        Dim preserv As String = eddRow("preserv").ToString()

        Dim coc_mag_id As Integer = GetCOCMagId(eddRow)
        Dim key As String = String.Format("{0}-{1}-{2}-{3}-{4}", coc_mag_id, container_code, tat_days, filtered, preserv)
        If Not CocMagContIdsCache.ContainsKey(key) Then
            ' Unlike member ids, this id is requested with no id type argument.
            CocMagContIdsCache.Add(key, _formatDefinition.package.Connection.NewId())
        End If
        Return CocMagContIdsCache(key)
    End Function

    ''' <summary>
    ''' The dialog arrives as Object, so title and multiselect are bound late at run time. Only one
    ''' file may be picked, and the dialog is kept in _OpenDialog.
    ''' </summary>
    Public Overrides Sub SetupOpenFileDialog(ByVal dialog As Object, ByVal FormatName As String)
        dialog.title = String.Format("Select {0} Data File", FormatName)
        dialog.multiselect = False
        _OpenDialog = dialog

    End Sub
End Class
