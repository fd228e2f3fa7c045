Imports System.IO

''' <summary>The rules that the jobs rest on: Intel HEX records, the file loaders, EEPROM words and the point list.</summary>
Public Class RuleTests

    ''' <summary>
    ''' xUnit builds a new RuleTests instance for each test, so each test gets its own FormUI and no
    ''' EEPROM, file name or point state carries over between tests.
    ''' </summary>
    Private ReadOnly form As New FormUI()

    ''' <summary>
    ''' Only the first record is valid: length 02, offset 0000, type 02, data 1000, and bytes
    ''' summing to 14 hex, whose two's complement EC is the checksum. The others break that record
    ''' with a wrong checksum, a non-hex digit, a cut-off record or a missing colon.
    ''' </summary>
    <Theory>
    <InlineData(":020000021000EC", True)>
    <InlineData(":020000021000ED", False)>
    <InlineData(":02000002G000EC", False)>
    <InlineData(":0200000210", False)>
    <InlineData("020000021000EC", False)>
    Public Sub BuildOutBuffChecksTheRecord(ByVal record As String, ByVal valid As Boolean)
        Assert.Equal(valid, form.BuildOutBuff(record))
    End Sub

    <Fact>
    Public Sub BuildOutBuffAndBuildOutstringAgreeOnTheFields()
        ' The checksum traces as 04+80+0C+00+41+42+43+FF = 255 hex, low byte 55, two's complement
        ' AB.
        Assert.True(form.BuildOutBuff(":04800C00414243FFAB"))
        Assert.Equal(4, Member(form, "out_record_length"))
        Assert.Equal(&H800C, Member(form, "out_load_offset"))
        Assert.Equal(0, Member(form, "out_record_type"))
        ' Take(4) compares only the record's data bytes, since the data buffer can hold more.
        Assert.Equal({&H41, &H42, &H43, &HFF}, CType(Member(form, "out_data_buff"), Integer()).Take(4))
        ' Rebuilding the text from the parsed fields must give back the same record, checksum
        ' included.
        Assert.Equal(":04800C00414243FFAB", form.BuildOutstring())
    End Sub

    ''' <summary>
    ''' The helper returns the loader's message, where an empty string means the file loaded.
    ''' </summary>
    Private Function LoadHex(ByVal ParamArray lines() As String) As String
        Dim path As String = TempFile(".backup")
        File.WriteAllLines(path, lines)
        SetField(form, "g_strFileName", path)
        Return form.LoadEEPROMfromHEXfile()
    End Function

    <Fact>
    Public Sub LoadEEPROMfromHEXfileLoadsOnlyTheEepromSectionAtItsSegment()
        Dim eeprom() As Integer = Member(form, "g_eeprom")
        ' Records of type 80 select a target memory. Data after selector 00 (the 11) must not
        ' reach g_eeprom, while data after selector 02 does. The segment record 1000 moves offset
        ' 10 to 1000*16+10 = 10010 hex.
        Assert.Equal("", LoadHex(":01000080007F", ":0100100011DE", ":01000080027D", ":0100100022CD",
                                 ":020000021000EC", ":0100100033BC", ":00000001FF"))
        Assert.Equal(&H22, eeprom(&H10))
        Assert.Equal(&H33, eeprom(&H10010))
        ' The segment value itself is kept as 1000, not the shifted address.
        Assert.Equal(&H1000, Member(form, "g_intAddrsUSBA"))
    End Sub

    <Theory>
    <InlineData("No target memory found.", ":01000080007F", ":00000001FF")>
    <InlineData("Invalid target memory specified.", ":01000080037C", ":00000001FF")>
    <InlineData("Invalid EXTENDED SEGMENT ADDRESS.", ":01000080027D", ":020000021001EB")>
    <InlineData("No end record encountered.", ":01000080027D", ":0100100022CD")>
    <InlineData("Invalid HEX record :0100100022CE", ":01000080027D", ":0100100022CE")>
    Public Sub LoadEEPROMfromHEXfileReportsBadFiles(ByVal message As String, ByVal first As String, ByVal second As String)
        Assert.Equal(message, LoadHex(first, second))
    End Sub

    ''' <summary>
    ''' "Illegal" cases are values that are not numbers, and "Invalid" cases are numbers such as 201
    ''' or -201 that the test expects to be out of range.
    ''' </summary>
    <Theory>
    <InlineData("End quote not found.", """Tri")>
    <InlineData("Too many quotes found.", """T""r""")>
    <InlineData("End slash not found.", "/ConstantDwell")>
    <InlineData("Too many slashes found.", "/Constant/Dwell/")>
    <InlineData("Invalid Velocity/Dwell specifier.", "/Fast/")>
    <InlineData("Too many comma seperators found.", "1, 2, 3")>
    <InlineData("Illegal Lat value.", "x, 2")>
    <InlineData("Invalid Lat value.", "201, 2")>
    <InlineData("Illegal Long value.", "1, y")>
    <InlineData("Invalid Long value.", "1, -201")>
    Public Sub LoadEEPROMfromNotHEXfileReportsBadLines(ByVal message As String, ByVal line As String)
        Dim path As String = TempFile(".csv")
        File.WriteAllLines(path, {line})
        SetField(form, "g_strFileName", path)
        Assert.Equal(message, form.LoadEEPROMfromNotHEXfile())
    End Sub

    <Fact>
    Public Sub LoadEEPROMfromNotHEXfileTakesAtMost360Points()
        Dim path As String = TempFile(".csv")
        ' With 361 lines, one more than the limit, the loader must refuse the file.
        File.WriteAllLines(path, Enumerable.Repeat("1, 2", 361))
        SetField(form, "g_strFileName", path)
        Assert.Equal("Too many points.", form.LoadEEPROMfromNotHEXfile())
    End Sub

    <Fact>
    Public Sub SignedWordsAreStoredHighByteFirstInTwosComplement()
        Dim eeprom() As Integer = Member(form, "g_eeprom")
        ' -5 as a 16-bit two's complement word is FFFB, stored high byte first at the lower
        ' address.
        CallMember(form, "PutEEPROMsignedWord16", &H2008, -5)
        Assert.Equal({&HFF, &HFB}, {eeprom(&H2008), eeprom(&H2009)})
        Assert.Equal(-5, form.GetEEPROMsignedWord16(&H2008))
        ' 300 is 012C, a positive value that spans both bytes, and it must round-trip.
        CallMember(form, "PutEEPROMsignedWord16", &H200A, 300)
        Assert.Equal(300, form.GetEEPROMsignedWord16(&H200A))
    End Sub

    <Fact>
    Public Sub InsertPointOpensAGapAndDeletePointClosesIt()
        Dim xs() As Integer = Member(form, "g_intPointsX")
        For i = 0 To 2
            CallMember(form, "InsertPoint", i)
            xs(i) = 10 * (i + 1)
        Next
        ' Inserting at 1 shifts 20 and 30 up a slot, leaving 10, 15, 20, 30 once the gap is
        ' filled.
        CallMember(form, "InsertPoint", 1)
        xs(1) = 15
        Assert.Equal("10,0 15,0 20,0 30,0", Points(form))
        ' After DeletePoint(1), the test expects the list to lose 10, with the later points moving
        ' down to close the gap.
        CallMember(form, "DeletePoint", 1)
        Assert.Equal("15,0 20,0 30,0", Points(form))
    End Sub

End Class
