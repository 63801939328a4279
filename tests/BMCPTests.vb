''' <summary>
''' One test per job of the library, then the rules those jobs rest on.
''' </summary>
Public Class BMCPTests

    ' Modules AI_OUT, AO_SP, AO_SP_READBACK_POS_D; Add_Tab empty; Slave_User_Data AB; Ext_Prm_Data CDEF.
    Private Const SAMPLE As String = "002D8000000000000000006400000000000E80050A0B1234008000000102000694A496A400020003AB0004CDEF"
    ''' <summary>
    ''' Same bytes as SAMPLE without the trailing "0004CDEF" extended section, so the declared total
    ''' drops by four, from 0x2D (45) to 0x29 (41).
    ''' </summary>
    Private Const SAMPLE_NO_EXT As String = "00298000000000000000006400000000000E80050A0B1234008000000102000694A496A400020003AB"

    ''' <summary>
    ''' Builds a slave with the 52-type catalogue loaded and fails the calling test at once if the
    ''' string is refused, so later assertions always start from a parsed slave.
    ''' </summary>
    Private Shared Function Slave(Optional ByVal aBMCP As String = SAMPLE) As CSlaveBMCP
        Dim s As New CSlaveBMCP(True)
        Assert.True(s.SetBMCP(aBMCP))
        Return s
    End Function

#Region "Jobs"

    <Fact>
    Public Sub HexValueRefusesInvalidAndChecksWidth()
        Dim h As New CHexString("0a1B")
        ' Each of the next three assignments is refused: "ABC" has an odd digit count, "ZZ" is not
        ' hex, and "0A 1" holds a space. The value keeps its original case, and Length counts
        ' bytes, not digits.
        h.Value = "ABC"
        h.Value = "ZZ"
        h.Value = "0A 1"
        Assert.Equal("0a1B", h.Value)
        Assert.Equal(2, h.Length)
        Assert.True(CHexString.IsValidHexString("00FF", 2))
        Assert.False(CHexString.IsValidHexString("00FF", 1))
    End Sub

    <Fact>
    Public Sub HexBytesAreCutAndJoined()
        Dim h As New CHexString("11223344")
        Dim part As CHexString = Nothing
        ' ExtractHex with an out parameter removes the leading byte into part, leaving "223344";
        ' without one it just drops a byte, leaving "3344". GetSubHex reads without removing, and
        ' ExtractGetSubHex both reads and removes, leaving "44".
        Assert.True(h.ExtractHex(1, part))
        Assert.Equal("11", part.Value)
        Assert.True(h.ExtractHex(1))
        Assert.Equal("33", h.GetSubHex(1).Value)
        Assert.Equal("3344", h.Value)
        Assert.Equal("33", h.ExtractGetSubHex(1).Value)
        ' Asking for more bytes than remain gives Nothing or False, and only one byte is left
        ' here.
        Assert.Null(h.ExtractGetSubHex(2))
        Assert.False(h.ExtractHex(2, part))
        ' True puts the new bytes in front and False appends them: "44" becomes "AA44", then
        ' "AA44BB".
        Assert.True(h.Attach(New CHexString("AA"), True))
        Assert.True(h.Attach(New CHexString("BB"), False))
        Assert.Equal("AA44BB", h.Value)
    End Sub

    <Fact>
    Public Sub HexConvertsToAndFromNumbers()
        Dim n As Long
        ' Bytes are read big-endian, so 01 02 gives 1*256+2 = 258. Eight FF bytes fill the Long's
        ' two's complement and give -1, while nine bytes or none are refused.
        Assert.True(New CHexString("0102").ConvertToNumber(n))
        Assert.Equal(258L, n)
        Assert.True(New CHexString("FFFFFFFFFFFFFFFF").ConvertToNumber(n))
        Assert.Equal(-1L, n)
        Assert.False(New CHexString("010203040506070809").ConvertToNumber(n))
        Assert.False(New CHexString().ConvertToNumber(n))

        Dim h As New CHexString()
        ' With a byte width the number is zero-padded to that width. Without one, &HABC takes the
        ' fewest whole bytes, giving "0ABC", and -1 takes all eight.
        Assert.True(h.ConvertFromNumber(255, 2))
        Assert.Equal("00FF", h.Value)
        Assert.True(h.ConvertFromNumber(&HABC))
        Assert.Equal("0ABC", h.Value)
        Assert.True(h.ConvertFromNumber(-1))
        Assert.Equal("FFFFFFFFFFFFFFFF", h.Value)
        ' 0x1234 needs two bytes, so a one-byte width fails and leaves the previous value in
        ' place.
        Assert.False(h.ConvertFromNumber(&H1234, 1))
        Assert.Equal("FFFFFFFFFFFFFFFF", h.Value)
    End Sub

    <Fact>
    Public Sub CatalogueOfModuleTypes()
        ' True loads the built-in catalogue of 52 types; False starts with none. Entries come back
        ' as "ID,hex code,description".
        Assert.Equal(52, New CSlaveBMCP(True).GetModuleTypesCount())
        Dim s As New CSlaveBMCP(False)
        Assert.Empty(s.GetModuleTypes())
        Assert.True(s.AddModuleType("X", "1234", "Type X"))
        Assert.True(s.ModuleTypeExists("X"))
        Assert.Equal({"X,1234,Type X"}, s.GetModuleTypes())
        Assert.True(s.RemoveModuleType("X"))
        Assert.False(s.RemoveModuleType("X"))
        Assert.Equal(0, s.GetModuleTypesCount())
    End Sub

    <Fact>
    Public Sub TypesAreLookedUpByCodeOrID()
        Dim s As New CSlaveBMCP(True)
        ' Hex code lookup ignores case ("a4" finds AO_SP), codes are returned in upper case, and
        ' every lookup gives an empty string when nothing matches.
        Assert.Equal("AO (SP)", s.GetDescriptionFromHexCode("a4"))
        Assert.Equal("AO_SP", s.GetModuleTypeIDFromHexCode("a4"))
        Assert.Equal("AO (SP)", s.GetDescriptionFromModuleTypeID("AO_SP"))
        Assert.Equal("96A4", s.GetHexCodeFromModuleTypeID("AO_SP_READBACK_POS_D"))
        Assert.Equal("", s.GetDescriptionFromHexCode("FF"))
        Assert.Equal("", s.GetModuleTypeIDFromHexCode("FF"))
        Assert.Equal("", s.GetDescriptionFromModuleTypeID("NONE"))
        Assert.Equal("", s.GetHexCodeFromModuleTypeID("NONE"))
    End Sub

    <Fact>
    Public Sub ValidBMCPIsAccepted()
        Assert.True(CSlaveBMCP.IsValidBMCP(SAMPLE))
        Assert.True(CSlaveBMCP.IsValidBMCP(SAMPLE_NO_EXT))
    End Sub

    <Fact>
    Public Sub SetBMCPReadsEveryField()
        Dim s As CSlaveBMCP = Slave()
        ' Each field of SAMPLE lands in its own property in byte order. The three Cfg_Data codes
        ' 94, A4 and 96A4 become three modules.
        Assert.Equal("80", s.Std_Sl_Flag)
        Assert.Equal("0064", s.Std_C1_Timeout)
        Assert.Equal("00000000", s.Std_Reserved)
        Assert.Equal("80", s.Prm_Station_Status)
        Assert.Equal("05", s.Prm_WD_Fact_1)
        Assert.Equal("0A", s.Prm_WD_Fact_2)
        Assert.Equal("0B", s.Prm_Min_Tsdr)
        Assert.Equal("1234", s.Prm_Ident_Number)
        Assert.Equal("80", s.Prm_DPV1_Status_1)
        Assert.Equal("0102", s.Prm_User_Prm_Data)
        Assert.Equal(3, s.GetModulesCount())
        Assert.Equal("AI_OUT", s.GetModuleTypeID(1))
        Assert.Equal("AO_SP", s.GetModuleTypeID(2))
        Assert.Equal("AO_SP_READBACK_POS_D", s.GetModuleTypeID(3))
        Assert.Equal("", s.Add_Tab)
        Assert.Equal("AB", s.Slave_User_Data)
        Assert.Equal("CDEF", s.Ext_Prm_Data)
    End Sub

    <Fact>
    Public Sub GetBMCPWritesTheSlaveBack()
        Dim s As CSlaveBMCP = Slave()
        Assert.Equal(SAMPLE, s.GetBMCP())
        ' The length reported is the 0x2D = 45 written in the first two bytes.
        Assert.Equal(45, s.GetBMCPLength())
    End Sub

    <Fact>
    Public Sub FixedFieldsAreCheckedForTheirWidth()
        Dim s As CSlaveBMCP = Slave()
        ' Wrong widths (one byte for a two-byte timeout, three for the ident number) and non-hex
        ' text are refused, and the old values stay.
        s.Std_C1_Timeout = "01"
        s.Prm_Ident_Number = "123456"
        s.Std_Slave_Type = "G0"
        Assert.Equal("0064", s.Std_C1_Timeout)
        Assert.Equal("1234", s.Prm_Ident_Number)
        Assert.Equal("00", s.Std_Slave_Type)
        s.Std_C1_Timeout = "00C8"
        s.Prm_Ident_Number = "ABCD"
        s.Prm_User_Prm_Data = ""
        ' Emptying Prm_User_Prm_Data shrinks the parameter section length from 000E to 000C and
        ' the total from 2D to 2B. Each section length counts its own two length bytes.
        Assert.Equal("002B8000000000000000" & "00C8" & "00000000000C80050A0B" & "ABCD" & "0080000000" & "0694A496A400020003AB0004CDEF", s.GetBMCP())
    End Sub

    <Fact>
    Public Sub ModuleListIsEdited()
        Dim s As New CSlaveBMCP(True)
        ' A new slave reports -1 modules; after RemoveAllModules the count is 0. SetModuleTypeID
        ' may only replace an existing module or append the next one, so index 2 on an empty list
        ' and index 3 on a one-module list both fail.
        Assert.Equal(-1, s.GetModulesCount())
        Assert.False(s.SetModuleTypeID(2, "AI_OUT"))
        Assert.True(s.SetModuleTypeID(1, "AI_OUT"))
        Assert.False(s.SetModuleTypeID(3, "AO_SP"))
        Assert.False(s.SetModuleTypeID(2, "NONE"))
        Assert.True(s.SetModuleTypeID(2, "AO_SP"))
        ' Replacing module 1 rewrites Cfg_Data, which is rebuilt from the module codes in order:
        ' 91 then A4.
        Assert.True(s.SetModuleTypeID(1, "DI_OUT_D"))
        Assert.Equal("91A4", s.Cfg_Data)
        Assert.Equal("DI (OUT_D)", s.GetModuleDescription(1))
        Assert.Equal("A4", s.GetModuleHexCode(2))
        Assert.Equal("", s.GetModuleTypeID(3))
        Assert.True(s.RemoveLastModule())
        Assert.Equal(1, s.GetModulesCount())
        Assert.True(s.RemoveAllModules())
        Assert.Equal(0, s.GetModulesCount())
        Assert.Equal("", s.Cfg_Data)
        Assert.False(s.RemoveLastModule())
    End Sub

    <Fact>
    Public Sub CfgDataIsSplitShortestFirstOrKeptRaw()
        Dim s As New CSlaveBMCP(True)
        ' Codes are matched shortest first. No type has the one-byte code 96, so "96A4" is one
        ' module, while 94 matches AI_OUT alone, so "94A4" splits into two.
        s.Cfg_Data = "96A4"
        Assert.Equal(1, s.GetModulesCount())
        Assert.Equal("AO_SP_READBACK_POS_D", s.GetModuleTypeID(1))
        s.Cfg_Data = "94A4"
        Assert.Equal(2, s.GetModulesCount())
        Assert.Equal("AI_OUT", s.GetModuleTypeID(1))
        Assert.Equal("AO_SP", s.GetModuleTypeID(2))
        ' One byte that matches no type keeps the whole value raw.
        s.Cfg_Data = "94FFA4"
        ' -1 marks Cfg_Data held raw, unlike 0 for an empty module list.
        Assert.Equal(-1, s.GetModulesCount())
        Assert.Equal("94FFA4", s.Cfg_Data)
        ' Invalid hex changes nothing.
        s.Cfg_Data = "9"
        Assert.Equal("94FFA4", s.Cfg_Data)
    End Sub

    <Fact>
    Public Sub VariableSectionsAreEdited()
        Dim s As CSlaveBMCP = Slave()
        ' An empty Slave_User_Data is still written as its bare length "0002". An empty
        ' Ext_Prm_Data drops its whole section, and "X" is refused as invalid hex.
        s.Add_Tab = "0102"
        s.Slave_User_Data = ""
        s.Ext_Prm_Data = "X"
        Assert.Equal("0102", s.Add_Tab)
        Assert.Equal("", s.Slave_User_Data)
        Assert.Equal("CDEF", s.Ext_Prm_Data)
        s.Ext_Prm_Data = ""
        ' 45 bytes, minus the four-byte extended section, minus the AB byte, plus two Add_Tab
        ' bytes, gives 0x2A = 42.
        Assert.Equal("002A8000000000000000006400000000000E80050A0B1234008000000102000694A496A4" & "00040102" & "0002", s.GetBMCP())
    End Sub

#End Region
#Region "Rules"

    <Fact>
    Public Sub AddModuleTypeRefusesKnownIDBadHexAndKnownLeadingCode()
        Dim s As New CSlaveBMCP(True)
        ' An ID already in the catalogue, an odd digit count, or a code that equals, starts with,
        ' or begins another code are all refused. This keeps the shortest-first split of Cfg_Data
        ' unambiguous.
        Assert.False(s.AddModuleType("AO_SP", "FE", "again"))
        Assert.False(s.AddModuleType("BAD", "F", "odd digits"))
        Assert.False(s.AddModuleType("DUP", "a4", "known code"))
        Assert.False(s.AddModuleType("LONGER", "94FE", "starts with AI_OUT"))
        Assert.False(s.ModuleTypeExists("LONGER"))
        Assert.False(s.AddModuleType("SHORTER", "42", "leading part of AI_OUT_EXT"))
        Assert.True(s.AddModuleType("NEW", "FEFE", "new"))
    End Sub

    <Fact>
    Public Sub IsValidBMCPRefusesBadStructure()
        ' Declared total length one byte too long.
        Assert.False(CSlaveBMCP.IsValidBMCP("002E" & SAMPLE.Substring(4)))
        ' Slave_User_Data, a required section, missing.
        Assert.False(CSlaveBMCP.IsValidBMCP("00268000000000000000006400000000000E80050A0B1234008000000102000694A496A40002"))
        ' Parameter section of 9 fixed bytes.
        Assert.False(CSlaveBMCP.IsValidBMCP("00218000000000000000006400000000000B80050A0B1234008000000200020002"))
        ' Slave_User_Data length 0, below its own two bytes.
        Assert.False(CSlaveBMCP.IsValidBMCP("00288000000000000000006400000000000E80050A0B1234008000000102000694A496A400020000"))
        ' A declared length of 3 with no sections after it, and a string shorter than the two
        ' length bytes, are both refused.
        Assert.False(CSlaveBMCP.IsValidBMCP("0003AA"))
        Assert.False(CSlaveBMCP.IsValidBMCP("00"))
    End Sub

    <Fact>
    Public Sub SetBMCPOfInvalidStringChangesNothing()
        Dim s As CSlaveBMCP = Slave()
        ' Validation runs before any field is touched, so a refused string leaves the slave
        ' writing back exactly SAMPLE.
        Assert.False(s.SetBMCP("002E" & SAMPLE.Substring(4)))
        Assert.Equal(SAMPLE, s.GetBMCP())
    End Sub

    <Fact>
    Public Sub SetBMCPWithoutExtendedSectionEmptiesExtPrmData()
        Dim s As CSlaveBMCP = Slave()
        ' Reading a string with no extended section clears the Ext_Prm_Data left from SAMPLE
        ' instead of keeping it, so the write-back matches the shorter input.
        Assert.True(s.SetBMCP(SAMPLE_NO_EXT))
        Assert.Equal("", s.Ext_Prm_Data)
        Assert.Equal(SAMPLE_NO_EXT, s.GetBMCP())
    End Sub

    <Fact>
    Public Sub GetBMCPIsEmptyWhileAFixedFieldIsUnset()
        Dim s As New CSlaveBMCP(True)
        ' GetBMCP returns an empty string until every fixed field has a value. Std_Reserved is
        ' never set here, yet it is written as four zero bytes.
        Assert.Equal("", s.GetBMCP())
        s.Std_Sl_Flag = "80" : s.Std_Slave_Type = "00" : s.Std_Max_Diag_Data_Len = "00" : s.Std_Max_Alarm_Len = "00"
        s.Std_Max_Channel_Data_Len = "00" : s.Std_Diag_Update_Delay = "00" : s.Std_Alarm_Mode = "00" : s.Std_Add_Sl_Flag = "00"
        s.Std_C1_Timeout = "0064"
        s.Prm_Station_Status = "80" : s.Prm_WD_Fact_1 = "05" : s.Prm_WD_Fact_2 = "0A" : s.Prm_Min_Tsdr = "0B"
        s.Prm_Ident_Number = "1234" : s.Prm_Group_Ident = "00" : s.Prm_DPV1_Status_1 = "80" : s.Prm_DPV1_Status_2 = "00"
        Assert.Equal("", s.GetBMCP())
        s.Prm_DPV1_Status_3 = "00"
        ' The variable sections all default to empty: parameter length 000C, then three bare
        ' "0002" sections and no extended section, for a total of 0x22 = 34 bytes.
        Assert.Equal("00228000000000000000006400000000000C80050A0B123400800000000200020002", s.GetBMCP())
    End Sub

#End Region
End Class
