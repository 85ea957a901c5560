''' <summary>
''' Checks what EPAR4Handler reads from the host when it is attached: the parent-sample message
''' built from rt_sample_type, unit codes cut from horz_accuracy_unit enumeration values, the keys
''' of the parameter views, and its messages and statuses. Each test fills reference rows before it
''' attaches.
''' </summary>
Public Class AttachTests
    <Fact>
    Public Sub AttachBindsTheFormatAndReadsItsLists()
        Dim host As New Host()
        host.Insert("rt_sample_type", "FD", "FQ", "Y")
        host.Insert("rt_sample_type", "N", "FQ", "N")
        host.Insert("rt_sample_type", "MS", "FQ", "Y")
        Dim handler As EPAR4Handler = host.Attach()

        ' Only FD and MS carry Y in the third field, so the message ends with those two codes,
        ' comma-joined in insertion order, and N is left out.
        Assert.EndsWith("sample_type_code= FD,MS", handler.ErrorMessage(EddErrors.customError10))
        Dim location As DataRow = host.Row("VELBEVIK_Location_v1", "sys_loc_code", "L1", "horz_accuracy_unit", "ft - feet")
        ' The code is the text before the " - " of the value: "ft - feet" gives "ft".
        Assert.Equal("ft", handler.GetHorzAccuracyUnit(location))
        Assert.Equal("cas_rn", host.Format.Package.Tables("VW_Field_Parameters").PrimaryKey(0).ColumnName)
        Assert.Equal("cas_rn", host.Format.Package.Tables("VW_Lab_Parameters").PrimaryKey(0).ColumnName)
    End Sub

    <Fact>
    Public Sub WithoutParentTypesTheMessageIsThePrefixAlone()
        Dim handler As EPAR4Handler = New Host().Attach()
        ' With no type marked Y the list is empty, and the message keeps its trailing space.
        Assert.Equal("Parent_sample_code is required where sample_type_code= ", handler.ErrorMessage(EddErrors.customError10))
    End Sub

    <Fact>
    Public Sub EnumValuesWithoutADashAfterTheCodeAreIgnored()
        Dim host As New Host()
        Dim handler As EPAR4Handler = host.Attach(
            "<xs:schema xmlns:xs=""http://www.w3.org/2001/XMLSchema""><xs:simpleType name=""horz_accuracy_unit""><xs:restriction base=""xs:string"">" &
            "<xs:enumeration value=""yd"" /><xs:enumeration value=""-x"" /><xs:enumeration value=""m - meters"" /></xs:restriction></xs:simpleType></xs:schema>")
        ' "yd" has no dash and "-x" has no code before its dash, so both come back unchanged.
        Assert.Equal("yd", handler.GetHorzAccuracyUnit(host.Row("VELBEVIK_Location_v1", "sys_loc_code", "L1", "horz_accuracy_unit", "yd")))
        Assert.Equal("-x", handler.GetHorzAccuracyUnit(host.Row("VELBEVIK_Location_v1", "sys_loc_code", "L2", "horz_accuracy_unit", "-x")))
        Assert.Equal("m", handler.GetHorzAccuracyUnit(host.Row("VELBEVIK_Location_v1", "sys_loc_code", "L3", "horz_accuracy_unit", "m - meters")))
    End Sub

    <Fact>
    Public Sub MessagesAndTheAcceptedWarning()
        Dim handler As EPAR4Handler = New Host().Attach()
        Assert.StartsWith("Percent_moisture cannot be null", handler.ErrorMessage(EddErrors.customError1))
        Assert.StartsWith("Warning:", handler.ErrorMessage(EddErrors.customError24))
        Assert.Equal("If air_volume is populated then air_volume_unit is required.", handler.ErrorMessage(EddErrors.customError46))
        Assert.Equal(String.Empty, handler.ErrorMessage(EddErrors.customError42))
        Assert.Equal(String.Empty, handler.ErrorMessage(EddErrors.MISSING_SITE))
        ' customError24, the warning, is accepted.
        Assert.Equal(EddError.ErrorStatus.accepted, handler.Err.GetStatus(EddErrors.customError24))
        Assert.Equal(EddError.ErrorStatus.error, handler.Err.GetStatus(EddErrors.customError1))
    End Sub
End Class
