' Adds format-specific validation and data filling to a loaded format definition. AddDataHandlers
' must run first: it caches the tables, columns and relation the other members read, builds the
' parent-sample type list and the unit maps from package data and the schema, and wires a change
' handler to each checked table. After an FSample load, AfterDataLoad fills in missing
' cat_sample_code values and, when a database connection exists, copies depths from dt_sample into
' rows that have none. Each later cell edit reaches a Check_ dispatcher, which picks the checks to
' rerun by the lowercased column name. ErrorMessage turns custom error codes into text, and one
' message is built from the list gathered during setup.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports EarthSoft.Common.Utilities
Imports EarthSoft.EDP.EddErrors
Imports log4net
Imports EarthSoft.Common.Security
Imports EarthSoft.Common.Platform
Imports EarthSoft.Common.Application
Imports EarthSoft.EDP
Imports EarthSoft.Common.Collections
Imports EarthSoft.EDP.Checks
Imports EarthSoft.Common
Imports EarthSoft.Common.IO
Imports System.Text
Imports EarthSoft.Common.Data
Imports System.Windows.Forms
Imports System.Xml.Schema

Partial Public Class EPAR4Handler
    Inherits EarthSoft.EDP.EddCustomHandler

    Private _OpenDialog As Object
    ''' <summary>
    ''' Set by AddDataHandlers and read by AfterDataLoad for the package connection; it stays
    ''' Nothing until that setup has run.
    ''' </summary>
    Private _formatDefinition As EarthSoft.EDP.EddFormatDefinition
    Private _package As EarthSoft.EDP.EddPackage
    ''' <summary>
    ''' Every table field below is looked up by name in AddDataHandlers; FSample is kept as an
    ''' EddTable because its AfterDataLoad event is subscribed.
    ''' </summary>
    Private Location As System.Data.DataTable
    Private FSample As EarthSoft.EDP.EddTable
    Private Res As System.Data.DataTable
    Private _testTable As System.Data.DataTable
    Private FieldResults As System.Data.DataTable
    Private StaticProps As System.Data.DataTable
    Private WaterTable As System.Data.DataTable
    Private VI_Test As System.Data.DataTable
    Private VI_Result As System.Data.DataTable
    Private VI_Task_Parameters As System.Data.DataTable
    Private VI_Sample As System.Data.DataTable
    Private VI_Bldg_Address As EarthSoft.EDP.EddTable
    Private VI_Locations As System.Data.DataTable
    Private VI_Outdoor_Locations As System.Data.DataTable
    Private VI_Building_Inspection As System.Data.DataTable
    Private Files As System.Data.DataTable
    ''' <summary>
    ''' Columns of VELBEVIK_WellConstruction_v1, captured in AddDataHandlers; the table itself is
    ''' not kept in a field.
    ''' </summary>
    Private materialTypeCode As EarthSoft.EDP.EddColumn
    Private segmentType As EarthSoft.EDP.EddColumn
    ''' <summary>
    ''' Parent relation FK_TST_FSample of the TST table; the FSample and TST handlers both pass it
    ''' to ValidatePercentMoisture, so the same relation reaches that check whichever side was
    ''' edited.
    ''' </summary>
    Private Sample_Tst As EarthSoft.EDP.EddRelation
    Private sampleRow As System.Data.DataRow
    Private _testAlternateKey As EarthSoft.EDP.EddCustomHandler.TestAlternateKey

    ''' <summary>
    ''' Sample type codes whose rt_sample_type row has needs_parent_sample='Y', stored in upper
    ''' case; the list stays empty if that table or column is absent from the package.
    ''' </summary>
    Private sampleTypeCode_for_ERR21 As System.Collections.Specialized.StringCollection = New System.Collections.Specialized.StringCollection()
    ''' <summary>
    ''' Fixed in the constructor to TB, N, MB, FD, FB, EB and AB, the same codes named in the
    ''' customError11 and customError19 messages.
    ''' </summary>
    Private sampleTypeCode_for_ERR24 As System.Collections.Specialized.StringCollection = New System.Collections.Specialized.StringCollection()
    ''' <summary>
    ''' Fixed in the constructor to N, FD, FR, FS, LR, MS, SD and MSD, the sample types listed in
    ''' the customError1 and customError8 messages.
    ''' </summary>
    Private sampleTypeCode_for_DQM21 As System.Collections.Specialized.StringCollection = New System.Collections.Specialized.StringCollection()
    ''' <summary>
    ''' Comma-separated codes from the same rt_sample_type rows as sampleTypeCode_for_ERR21, kept in
    ''' their original case and appended to the customError10 message; it stays Nothing when no such
    ''' rows are read, and the message then ends after its equals sign.
    ''' </summary>
    Private customError10Message As String
    Private dbSysLocCodes As List(Of String) = New List(Of String)()
    Private dbSubfacilities As List(Of String) = New List(Of String)()
    ' units extracted from schema enumns
    Private horzUnits As Dictionary(Of String, String) = New Dictionary(Of String, String)
    ''' <summary>
    ''' Both unit maps are keyed by the full enumeration value of the horz_accuracy_unit or
    ''' elev_accuracy_unit schema type, with the trimmed text before the first hyphen as the value;
    ''' values with no hyphen after position 0 are left out.
    ''' </summary>
    Private elevUnits As Dictionary(Of String, String) = New Dictionary(Of String, String)
    ''' <summary>
    ''' Created once in the constructor with this handler as its argument.
    ''' </summary>
    Private resultChecker As EarthSoft.EDP.Checks.Result
    ''' <summary>
    ''' Filter text for DataTable.Select with six placeholders, in the order sys_sample_code,
    ''' lab_anl_method_name, analysis_date, fraction, test_type, column_number; each value sits
    ''' inside single quotes, so any quote in a value must be doubled before formatting.
    ''' </summary>
    Private Const VI_TEST_CRITERIA As String = "sys_sample_code = '{0}' AND lab_anl_method_name = '{1}' AND analysis_date = '{2}' AND fraction = '{3}' AND test_type = '{4}' and column_number = '{5}'"
    Private _dbLocations As Dictionary(Of String, Boolean) = New Dictionary(Of String, Boolean)()
    Private _dbParentLocations As Dictionary(Of String, Boolean) = New Dictionary(Of String, Boolean)()
    Private TestIdFilter As String = String.Empty
    Private dbTaskCodes As Dictionary(Of String, Boolean) = New Dictionary(Of String, Boolean)()
    Private cocCreateEnum As String = String.Empty
    Private _sampleIdCache As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)()
    Private _cocIdCache As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)()
    Private _cocMagIdsCache As Dictionary(Of String, Integer)
    Private _cocMagMembersIdsCache As Dictionary(Of String, Integer)
    Private _cocMagContIdsCache As Dictionary(Of String, Integer)

    ''' <summary>
    ''' Two shared loggers for this class type, one from log4net's LogManager and one from the
    ''' common library's wrapper.
    ''' </summary>
    Private Shared Log As ILog = log4net.LogManager.GetLogger(GetType(EPAR4Handler))
    Private Shared _Log As ILog = EarthSoft.Common.log4net.GetLogger(GetType(EPAR4Handler))

    ''' <summary>
    ''' Fills the two fixed sample-type lists and creates the result checker; the parent-sample list
    ''' and its message depend on package data, so AddDataHandlers fills them later.
    ''' </summary>
    Public Sub New()
        sampleTypeCode_for_ERR24.Add("TB")
        sampleTypeCode_for_ERR24.Add("N")
        sampleTypeCode_for_ERR24.Add("MB")
        sampleTypeCode_for_ERR24.Add("FD")
        sampleTypeCode_for_ERR24.Add("FB")
        sampleTypeCode_for_ERR24.Add("EB")
        sampleTypeCode_for_ERR24.Add("AB")
        sampleTypeCode_for_DQM21.Add("N")
        sampleTypeCode_for_DQM21.Add("FD")
        sampleTypeCode_for_DQM21.Add("FR")
        sampleTypeCode_for_DQM21.Add("FS")
        sampleTypeCode_for_DQM21.Add("LR")
        sampleTypeCode_for_DQM21.Add("MS")
        sampleTypeCode_for_DQM21.Add("SD")
        sampleTypeCode_for_DQM21.Add("MSD")
        resultChecker = New EarthSoft.EDP.Checks.Result(Me)
    End Sub

    ''' <summary>
    ''' Binds the handler to a format definition and must run before any other member, because the
    ''' rest read the fields it sets. Every table named here must exist: a missing one leaves
    ''' Nothing, and the column lookups or AddHandler calls then fail.
    ''' </summary>
    Public Overrides Sub AddDataHandlers(ByRef efd As EarthSoft.EDP.EddFormatDefinition)
        _formatDefinition = efd
        _package = efd.package
        ' assign database columns 
        Dim wellconstruct As EarthSoft.EDP.EddTable = DirectCast(efd.Tables("VELBEVIK_WellConstruction_v1"), EarthSoft.EDP.EddTable)
        materialTypeCode = DirectCast(wellconstruct.Columns("material_type_code"), EarthSoft.EDP.EddColumn)
        segmentType = DirectCast(wellconstruct.Columns("segment_type"), EarthSoft.EDP.EddColumn)

        ' assign tables and datatables 
        Location = efd.Tables("VELBEVIK_Location_v1")
        Res = efd.Tables("VELBEVIK_RES_v1")
        FSample = DirectCast(efd.Tables("VELBEVIK_FSample_v1"), EarthSoft.EDP.EddTable)
        _testTable = efd.Tables("VELBEVIK_TST_v1")
        FieldResults = efd.Tables("VELBEVIK_FieldResults_v1")
        StaticProps = efd.Tables("VELBEVIK_StaticProps_v1")
        WaterTable = efd.Tables("VELBEVIK_WaterTable_v1")
        VI_Bldg_Address = DirectCast(efd.Tables("VI_Bldg_Address_v1"), EarthSoft.EDP.EddTable)
        VI_Locations = efd.Tables("VI_Locations_v1")
        VI_Outdoor_Locations = efd.Tables("VI_Outdoor_Locations_v1")
        VI_Building_Inspection = efd.Tables("VI_Building_Inspection_v1")
        VI_Task_Parameters = efd.Tables("VI_Task_Parameters_v1")
        VI_Sample = efd.Tables("VI_Samples_v1")
        VI_Test = efd.Tables("VI_Test")
        VI_Result = efd.Tables("VI_Results")
        Files = efd.Tables("Files_v1")

        ' The load handler runs once per FSample load, while each ColumnChanged handler fires on
        ' every single cell assignment, including assignments made by this class itself.
        AddHandler FSample.AfterDataLoad, AddressOf AfterDataLoad
        AddHandler Location.ColumnChanged, AddressOf check_Location
        AddHandler Res.ColumnChanged, AddressOf Check_RES
        AddHandler FSample.ColumnChanged, AddressOf Check_FSample
        AddHandler _testTable.ColumnChanged, AddressOf Check_TST
        AddHandler FieldResults.ColumnChanged, AddressOf Check_FieldResults
        AddHandler StaticProps.ColumnChanged, AddressOf Check_StaticProps
        AddHandler WaterTable.ColumnChanged, AddressOf Check_WaterTable
        AddHandler VI_Bldg_Address.ColumnChanged, AddressOf CheckVI_Bldg_Address
        AddHandler VI_Locations.ColumnChanged, AddressOf CheckVI_Locations
        AddHandler VI_Outdoor_Locations.ColumnChanged, AddressOf CheckVI_Outdoor_Locations
        AddHandler VI_Sample.ColumnChanged, AddressOf CheckVI_Sample
        AddHandler VI_Test.ColumnChanged, AddressOf CheckVITest
        AddHandler VI_Result.ColumnChanged, AddressOf CheckVIResult
        ' The SiteLoc table is checked per row through RowChanged rather than per column, and it
        ' is not kept in a field.
        AddHandler efd.Tables("VELBEVIK_SiteLoc_v1").RowChanged, AddressOf check_SiteLocation

        ' Found by name; the result is Nothing if the TST table has no relation named
        ' FK_TST_FSample.
        Sample_Tst = _testTable.ParentRelations("FK_TST_FSample")
        ' Both the rt_sample_type table and its needs_parent_sample column are optional; without
        ' them, the parent-sample list stays empty and customError10Message stays Nothing.
        If efd.package.Tables.Contains("rt_sample_type") Then
            If efd.package.Tables("rt_sample_type").Columns.Contains("needs_parent_sample") Then
                Dim rows As DataRow() = efd.package.Tables("rt_sample_type").Select("needs_parent_sample='Y'")
                For Each row As DataRow In rows
                    ' The list gets the upper-case form for comparison, while the message keeps
                    ' the code as stored.
                    sampleTypeCode_for_ERR21.Add(EarthSoft.Common.Utilities.String.ToUpper(row("sample_type_code")))
                    customError10Message &= row("sample_type_code").ToString() & ","
                Next
                ' Drops the trailing comma; for example, rows FD and MS build "FD,MS," and become
                ' "FD,MS".
                If customError10Message IsNot Nothing AndAlso customError10Message.Length > 0 Then
                    customError10Message = customError10Message.Substring(0, customError10Message.Length - 1)
                End If
            End If
        End If
        ' Get horz and vert units from schema
        For Each incl As XmlSchemaObject In efd.Schema.Includes
            Dim xsi As XmlSchemaInclude = DirectCast(incl, XmlSchemaInclude)
            ' Only included schemas whose location contains "-enum" (compared in lower case) are
            ' scanned, and every item in them is cast to a simple type.
            If xsi.SchemaLocation.ToLower.Contains("-enum") Then
                For Each simp As XmlSchemaObject In xsi.Schema.Items
                    Select Case DirectCast(simp, XmlSchemaSimpleType).Name
                        Case "horz_accuracy_unit"
                            For Each facet As XmlSchemaObject In DirectCast(DirectCast(simp, XmlSchemaSimpleType).Content, XmlSchemaSimpleTypeRestriction).Facets
                                ' Only enumeration facets are read; a value such as "ft - feet"
                                ' has its hyphen at index 3 and maps to "ft", while a value with
                                ' no hyphen, or with one at index 0, is skipped.
                                If facet.GetType().Name = "XmlSchemaEnumerationFacet" Then
                                    Dim val As String = DirectCast(facet, XmlSchemaEnumerationFacet).Value
                                    Dim index As Integer = val.IndexOf("-")
                                    If val.Length > 0 AndAlso index >= 1 Then
                                        ' Dictionary.Add throws on a repeated key, so each
                                        ' enumeration value must be unique within the type.
                                        horzUnits.Add(val, val.Substring(0, index).Trim())
                                    End If
                                End If
                            Next
                            Exit Select
                        Case "elev_accuracy_unit"
                            For Each facet As XmlSchemaObject In DirectCast(DirectCast(simp, XmlSchemaSimpleType).Content, XmlSchemaSimpleTypeRestriction).Facets
                                If facet.GetType().Name = "XmlSchemaEnumerationFacet" Then
                                    Dim val As String = DirectCast(facet, XmlSchemaEnumerationFacet).Value
                                    Dim index As Integer = val.IndexOf("-")
                                    If val.Length > 0 AndAlso index >= 1 Then
                                        ' Same rule as the horizontal units: a repeated
                                        ' enumeration value makes Add throw.
                                        elevUnits.Add(val, val.Substring(0, index).Trim())
                                    End If
                                End If
                            Next
                            Exit Select
                    End Select
                Next
            End If
        Next

        ' add primary key for reference tables
        efd.package.Tables("VW_Field_Parameters").PrimaryKey = {efd.package.Tables("VW_Field_Parameters").Columns("cas_rn")}
        ' Like the field parameters view, the lab parameters view gets cas_rn as its primary key
        ' so rows can be found by that value; setting the key fails if loaded rows already hold a
        ' null or repeated cas_rn.
        efd.package.Tables("VW_Lab_Parameters").PrimaryKey = {efd.package.Tables("VW_Lab_Parameters").Columns("cas_rn")}

    End Sub


    ''' <summary>
    ''' Fills in cat_sample_code for rows that lack it, and gathers the new codes of rows with no
    ''' depths into one IN query against dt_sample. Depths found there are then copied back into the
    ''' matching rows.
    ''' </summary>
    Private Sub AfterDataLoad(ByVal table As EddTable)
        Dim samplesMissingDepths As List(Of String) = New List(Of String)()
        Dim sampleCode As String
        Dim builder As StringBuilder = New StringBuilder()
        ' The query prefix is built only when a connection exists, and codes are queued under the
        ' same condition, so the Fill below never runs without one.
        If Not _formatDefinition.package.Connection Is Nothing Then
            builder.Append(String.Format("select sys_sample_code, start_depth, end_depth, depth_unit from dt_sample where facility_id = {0} and (start_depth is not null or end_depth is not null) and sys_sample_code in (", _formatDefinition.package.Connection.FacilityId))
        End If

        For Each row As DataRow In table.Rows
            ' Rows that already carry a cat_sample_code are left unchanged, and so are comment
            ' rows.
            If row.IsNull("cat_sample_code") AndAlso Not IsCommentRow(row) Then
                sampleCode = CStr(CreateFieldSampleCode(row))
                ' Assigning the generated code raises FSample's ColumnChanged, which Check_FSample
                ' ignores for this column.
                row("cat_sample_code") = sampleCode
                If Not _formatDefinition.package.Connection Is Nothing AndAlso Not String.IsNullOrEmpty(sampleCode) Then
                    ' Only rows with neither depth are queued, and each code only once; any quote
                    ' is doubled, so O'B becomes 'O''B' and the literal stays inside the IN list.
                    If row.IsNull("start_depth") AndAlso row.IsNull("end_depth") Then
                        If Not samplesMissingDepths.Contains(sampleCode) Then
                            samplesMissingDepths.Add(sampleCode)
                            builder.Append(String.Format("'{0}',", sampleCode.Replace("'", "''")))
                        End If
                    End If
                End If
            End If
        Next

        ' For queued codes A1 and B2, the text ends "in ('A1','B2'," and becomes "in ('A1','B2')"
        ' once the trailing comma is trimmed and the parenthesis is closed.
        If samplesMissingDepths.Count > 0 Then
            Dim ds As DataSet = New DataSet()
            _formatDefinition.package.Connection.Fill(ds, "dt_sample", New SafeSqlString(builder.ToString().TrimEnd(","c) & ")"))
            ' The query returns only database samples with at least one depth, so codes absent
            ' from the result keep null depths.
            For Each row As DataRow In ds.Tables("dt_sample").Rows
                ' Every loaded row with this cat_sample_code that still lacks both depths is
                ' filled, so repeated rows for one code all receive the values; each assignment
                ' raises ColumnChanged, which reruns Check_FSample's depth checks.
                Dim rows As DataRow() = table.Select(String.Format("cat_sample_code = '{0}' and start_depth is null and end_depth is null", row.Item("sys_sample_code").ToString().Replace("'", "''")))
                For Each fsRow As DataRow In rows
                    fsRow.Item("start_depth") = row.Item("start_depth")
                    fsRow.Item("end_depth") = row.Item("end_depth")
                    fsRow.Item("depth_unit") = row.Item("depth_unit")
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Every error object assigned here gets customError24 set to accepted, which fits the
    ''' "Warning:" wording of that message; reads go through the base property.
    ''' </summary>
    Public Overrides Property Err As EarthSoft.EDP.EddError
        Get
            Return MyBase.Err
        End Get
        Set(ByVal value As EddError)
            _Err = value
            _Err.SetStatus(EarthSoft.EDP.EddErrors.customError24, EarthSoft.EDP.EddError.ErrorStatus.accepted)
        End Set
    End Property


    ''' <summary>
    ''' Maps each custom error code to its text; codes not listed, such as customError42 to
    ''' customError44, return an empty string.
    ''' </summary>
    Public Overrides Function ErrorMessage(ByVal err As EarthSoft.EDP.EddErrors) As String
        Select Case err
            Case EarthSoft.EDP.EddErrors.customError1
                Return "Percent_moisture cannot be null when sample matrix='SO' or 'SE' and sample type='N', 'FD', 'FR', 'FS', 'LR', 'MS', 'SD' or 'MSD'."
            Case EarthSoft.EDP.EddErrors.customError2
                Return "Reportable_result cannot be 'Yes' where lab_qualifiers=E, G, P, or R."
            Case EarthSoft.EDP.EddErrors.customError3
                Return "Datum_unit cannot be null if datum_value is not null."
            Case EarthSoft.EDP.EddErrors.customError4
                Return "Sample must have related test/result."
            Case EarthSoft.EDP.EddErrors.customError5
                Return "If detect_flag='N' and result_type_code='TRG', 'TIC' or 'SC' then quantitation_limit is required."
            Case EarthSoft.EDP.EddErrors.customError6
                Return "Result_value is required where detect_flag='Y' and result_type_code='TRG', 'TIC' and CAS_RN <> 'R4-6500'."
            Case EarthSoft.EDP.EddErrors.customError7
                Return "Cannot be less than the original concentration."
            Case EarthSoft.EDP.EddErrors.customError8
                Return "Subsample_amount and subsample_amount_unit cannot be null when sample type='N', 'FD', 'FR', 'FS', 'LR', 'MS', 'SD' or 'MSD'."
            Case EarthSoft.EDP.EddErrors.customError9
                Return "Date cannot precede sample_date."
            Case EarthSoft.EDP.EddErrors.customError10
                ' Uses the list built in AddDataHandlers, so the text names codes only after that
                ' method has run.
                Return "Parent_sample_code is required where sample_type_code= " & customError10Message
            Case EarthSoft.EDP.EddErrors.customError11
                Return "Sample_date cannot be null when sample_type_code='TB', 'N', 'MB', 'FD', 'FB', 'EB', 'AB'."
            Case EarthSoft.EDP.EddErrors.customError12
                Return "If sample_matrix_code='SF', 'SB', or 'SD' then start_depth, end_depth and depth_unit are required."
            Case EarthSoft.EDP.EddErrors.customError13
                Return "If start_depth is not null, end_depth must be greater than start_depth."
            Case EarthSoft.EDP.EddErrors.customError14
                Return "Lab_name_code cannot be null when analysis_location='LB' or 'FL'."
            Case EarthSoft.EDP.EddErrors.customError15
                Return "Lab_sample_id cannot be null when analysis_location='LB'."
            Case EarthSoft.EDP.EddErrors.customError16
                Return "Result_unit cannot be null when result_value is not null."
            Case EarthSoft.EDP.EddErrors.customError17
                Return "Detection_limit_unit cannot be null when reporting_detection_limit is not null."
            Case EarthSoft.EDP.EddErrors.customError18
                Return "Depth_unit cannot be null if start_depth is not null."
            Case EarthSoft.EDP.EddErrors.customError19
                Return "Sample_time cannot be null when sample_type_code='TB', 'N', 'MB', 'FD', 'FB', 'EB', 'AB'."
            Case EarthSoft.EDP.EddErrors.customError20
                Return "If analysis_location=LB, sample_delivery_group, sent_to_lab_date, and sample_receipt_date cannot be null."
            Case EarthSoft.EDP.EddErrors.customError21
                Return "Sys_loc_code is required where sample_type_code='N'."
            Case EarthSoft.EDP.EddErrors.customError22
                Return "If surf_elev is populated then elev_unit, elev_datum_code, and elev_collect_method_code is required."
            Case EarthSoft.EDP.EddErrors.customError23
                Return "Child and parent sample must have the same sys_loc_code."
            Case EarthSoft.EDP.EddErrors.customError24
                Return "Warning: project_id, sample_name, and result_date combined cannot exceed 40 characters."
            Case EarthSoft.EDP.EddErrors.customError25
                Return "If detect_flag='N' then quantitation_limit is required otherwise result_value is required."
            Case EarthSoft.EDP.EddErrors.customError26
                Return "If sample_type_code does not equal 'N' then sys_loc_code is required."
            Case EarthSoft.EDP.EddErrors.customError27
                Return "Sys_loc_code must exist in the location section or the database and have coordinates."
            Case EarthSoft.EDP.EddErrors.customError28
                Return "County code does not belong to the selected state code."
            Case EarthSoft.EDP.EddErrors.customError29
                Return "If x_coord or y_coord is zero then remark is required."
            Case EarthSoft.EDP.EddErrors.customError30
                Return "Sys_loc_code must exist in the VI_Locations section or the database."
            Case EarthSoft.EDP.EddErrors.customError31
                Return "Building_code must exist in the VI_Bldg_Address section, package, or the database."
            Case EarthSoft.EDP.EddErrors.customError32
                Return "Reporting_detection_limit cannot be negative unless one of the radiological fields (minimum_detectable_conc, counting_error, uncertainty, critical_value) are populated."
            Case EarthSoft.EDP.EddErrors.customError33
                Return "Samples with more than one result with the same cas_rn cannot have reportable_result='Yes'."
            Case EarthSoft.EDP.EddErrors.customError34
                Return "If method_detection_limit, reporting_detection_limit, or quantitation_limit is populated then detection_limit_unit is required."
            Case EarthSoft.EDP.EddErrors.customError35
                Return "If result_value is populated then result_unit is required."
            Case EarthSoft.EDP.EddErrors.customError36
                Return "Result_value is required where detect_flag=Y."
            Case EarthSoft.EDP.EddErrors.customError37
                Return "If detect_flag='N' then result_value should be null."
            Case EarthSoft.EDP.EddErrors.customError38
                Return "If result_type_code='TIC' then tic_retention_time is required."
            Case EarthSoft.EDP.EddErrors.customError39
                Return "Reporting_detection_limit cannot be null when detect_flag=N."
            Case EarthSoft.EDP.EddErrors.customError40
                Return "If analysis_location does not equal 'FI', then lab_name_code, qc_level, lab_sample_id, lab_matrix_code and dilution_factor are required."
            Case EarthSoft.EDP.EddErrors.customError41
                Return "Parent location must exist in the same section or the database."
            Case EarthSoft.EDP.EddErrors.customError45
                Return "If duration is populated then duration_unit is required."
            Case EarthSoft.EDP.EddErrors.customError46
                Return "If air_volume is populated then air_volume_unit is required."
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Lowercasing the column name makes the match case-insensitive. A check tied to several
    ''' columns is listed under each of them, so it reruns whichever input changes; for example,
    ''' ERR22 runs on edits to result_value, cas_rn, detect_flag or result_type_code. Columns not
    ''' listed trigger nothing.
    ''' </summary>
    Private Sub Check_RES(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "result_value", "cas_rn"
                ERR22(e)

            Case "detect_flag"
                ERR22(e)
                ERR23(e)

            ' Edits to either the limit or its unit rerun ERR30.
            Case "reporting_detection_limit"
                ERR30(e)

            Case "detection_limit_unit"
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

    ''' <summary>
    ''' Routes FSample edits by lowercased column name; columns not listed, including
    ''' cat_sample_code, trigger nothing.
    ''' </summary>
    Private Sub Check_FSample(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "depth_unit"
                ERR25(e)
            Case "end_depth"
                ERR25(e)
                ERR26(e)
            Case "parent_sample_code"
                ERR21(e)
                ERR27(e)
            Case "sample_type_code"
                ERR21(e)
                ERR24(e)
                ERR33(e)
                ' Percent moisture is rechecked on sample_type_code and sample_matrix_code edits
                ' here, and on percent_moisture edits in Check_TST.
                ValidatePercentMoisture(e, Sample_Tst)
            Case "sample_matrix_code"
                ERR25(e)
                ValidatePercentMoisture(e, Sample_Tst)
            Case "sample_date"
                ERR24(e)
            ' start_depth and end_depth both rerun ERR25 and ERR26, while depth_unit reruns only
            ' ERR25; these also fire when AfterDataLoad copies depths from the database.
            Case "start_depth"
                ERR25(e)
                ERR26(e)
            Case "sys_loc_code"
                ERR13(e)
                ERR27(e)
                ERR33(e)
            ' Each value and its unit column share one check, so changing either side reruns it.
            Case "duration"
                ERR45(e)
            Case "duration_unit"
                ERR45(e)
            Case "air_volume"
                ERR46(e)
            Case "air_volume_unit"
                ERR46(e)
        End Select
    End Sub

    ''' <summary>
    ''' Routes TST edits by lowercased column name; other columns are ignored.
    ''' </summary>
    Private Sub Check_TST(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "percent_moisture"
                ValidatePercentMoisture(e, Sample_Tst)
            Case "lab_name_code"
                ValidateLabNameCode(e)
            ' analysis_location and lab_sample_id both rerun ERR28 together with the lab name
            ' validation, so an edit to either input re-evaluates both.
            Case "analysis_location", "lab_sample_id"
                ERR28(e)
                ValidateLabNameCode(e)
            Case "qc_level"
                ERR14(e)
        End Select
    End Sub

End Class
