' Holds one slave's BMCP parameter block as hex strings. SetBMCP checks a whole block with
' IsValidBMCP and splits it into fixed fields and length-prefixed sections. The properties read
' and write single fields, and GetBMCP joins them back with freshly computed length prefixes. The
' configuration section is decoded into a numbered module list through a registry of module types,
' filled by the constructor and AddModuleType; if the bytes cannot be split into registered codes
' they are kept raw instead. m_Modules and m_Cfg_Data form two modes, told apart by m_Modules
' being Nothing, and types must be registered before SetBMCP or Cfg_Data is called, because
' decoding uses the registry as it stands at that moment.
Option Strict On
Imports LANTAVIA.DTM.Global_Definitions.Globals
Public Class CSlaveBMCP

    ''' <summary>
    ''' One registry entry: the ID it is stored under, its code bytes and a display text. Instances
    ''' are created only in AddModuleType, and this class never reassigns their fields.
    ''' </summary>
    Private Class CModuleType

        Public ModuleTypeID As String

        Public HexCode As CHexString

        Public Description As String

        Public Sub New(ByVal newModuleTypeID As String, ByVal newHexCode As CHexString, ByVal newDescription As String)

            Me.ModuleTypeID = newModuleTypeID
            Me.HexCode = newHexCode
            Me.Description = newDescription
        End Sub
    End Class

    ''' <summary>
    ''' Byte width of every length prefix. Each prefix counts its own two bytes, so a section whose
    ''' prefix reads 6 holds 4 bytes of data.
    ''' </summary>
    Private Const LEN_LENGTH As Integer = 2
    ''' <summary>
    ''' Byte width of the standard block: eight one-byte fields, the two-byte C1 timeout and the
    ''' four reserved bytes, 8 + 2 + 4 = 14. No length prefix precedes this block.
    ''' </summary>
    Private Const STD_DATA_LENGTH As Integer = 14
    ''' <summary>
    ''' Byte width of the fixed part of the parameter section: eight one-byte fields plus the
    ''' two-byte ident number, 8 + 2 = 10. The user parameter bytes follow in the same section.
    ''' </summary>
    Private Const PRM_DATA_LENGTH As Integer = 10

    Private m_Std_Sl_Flag As New CHexString
    Private m_Std_Slave_Type As New CHexString
    Private m_Std_Max_Diag_Data_Len As New CHexString
    Private m_Std_Max_Alarm_Len As New CHexString
    Private m_Std_Max_Channel_Data_Len As New CHexString
    Private m_Std_Diag_Update_Delay As New CHexString
    Private m_Std_Alarm_Mode As New CHexString
    Private m_Std_Add_Sl_Flag As New CHexString
    Private m_Std_C1_Timeout As New CHexString
    ''' <summary>
    ''' The only standard field given a start value, four zero bytes. The other fields are created
    ''' without a value, so GetBMCP's 14-byte check fails until they are set or loaded by SetBMCP.
    ''' </summary>
    Private m_Std_Reserved As New CHexString("00000000")

    Private m_Prm_Station_Status As New CHexString
    Private m_Prm_WD_Fact_1 As New CHexString
    Private m_Prm_WD_Fact_2 As New CHexString
    Private m_Prm_Min_Tsdr As New CHexString
    Private m_Prm_Ident_Number As New CHexString
    Private m_Prm_Group_Ident As New CHexString
    Private m_Prm_DPV1_Status_1 As New CHexString
    Private m_Prm_DPV1_Status_2 As New CHexString
    Private m_Prm_DPV1_Status_3 As New CHexString
    Private m_Prm_User_Prm_Data As New CHexString

    ''' <summary>
    ''' Registry of module types keyed by type ID, each value a CModuleType. Lookups by code scan
    ''' every entry, since codes are not keys.
    ''' </summary>
    Private m_ModuleTypes As New Hashtable()
    ''' <summary>
    ''' Numbered modules, with keys "1" to "n" and no gaps, each value a type ID. Nothing means the
    ''' configuration bytes are held raw in m_Cfg_Data; an empty table means decoded but with no
    ''' modules.
    ''' </summary>
    Private m_Modules As Hashtable
    ''' <summary>
    ''' Raw configuration bytes, used only while m_Modules is Nothing; set to Nothing whenever a
    ''' module list takes over.
    ''' </summary>
    Private m_Cfg_Data As New CHexString()
    ''' <summary>
    ''' Byte length of the longest registered code. It bounds how many leading bytes the Cfg_Data
    ''' setter tries per module, and it only ever grows.
    ''' </summary>
    Private m_nMaxHexCodeLength As Integer = 0

    Private m_Add_Tab As New CHexString()
    Private m_Slave_User_Data As New CHexString()
    Private m_Ext_Prm_Data As New CHexString()

    ''' <summary>
    ''' Builds an empty block; with bInitDefaultData True it also registers a built-in table of
    ''' module types. The fields are filled later by SetBMCP or the properties.
    ''' </summary>
    Public Sub New(bInitDefaultData As Boolean)

        ' Without defaults the registry stays empty and m_nMaxHexCodeLength stays 0, so any
        ' non-empty Cfg_Data value is kept raw until types are added.
        If bInitDefaultData = False Then
            Exit Sub
        End If
        ' AddModuleType's result is ignored, so an entry refused for a clashing ID or code is
        ' dropped without notice. Order matters, since each code is checked only against those
        ' registered before it.
        Me.AddModuleType("EMPTY_MODULE", "00", "Empty Module")
        Me.AddModuleType("AI_OUT", "94", "AI (OUT)")
        Me.AddModuleType("AI_OUT_EXT", "42840805", "AI  (OUT) (Ext.)")
        Me.AddModuleType("AI_OUT_IDF", "42848181", "AI  (OUT) (Id.F.)")
        Me.AddModuleType("AI_OUT_NC", "14", "AI  (OUT) (AI/nc)")
        Me.AddModuleType("AO_SP", "A4", "AO (SP)")
        Me.AddModuleType("AO_SP_EXT", "82840805", "AO (SP) (Ext.)")
        Me.AddModuleType("AO_SP_IDF", "82848282", "AO (SP) (Id.F.)")
        Me.AddModuleType("AO_SP_READBACK_POS_D", "96A4", "AO (SP+READBACK+POS_D)")
        Me.AddModuleType("AO_SP_READBACK_POS_D_EXT", "C68486080508050505", "AO (SP+READBACK+POS_D) (Ext.)")
        Me.AddModuleType("AO_SP_READBACK_POS_D_IDF", "C2848682A3", "AO (SP+READBACK+POS_D) (Id.F.)")
        Me.AddModuleType("AO_SP_CHECKBACK", "92A4", "AO (SP+CHECKBACK)")
        Me.AddModuleType("AO_SP_CHECKBACK_EXT", "C3848208050A", "AO (SP+CHECKBACK) (Ext.)")
        Me.AddModuleType("AO_SP_CHECKBACK_IDF", "C284828292", "AO (SP+CHECKBACK) (Id.F.)")
        Me.AddModuleType("AO_SP_READBACK_POS_D_CHECKBACK", "99A4", "AO (SP+READBACK+POS_D+CHECKBACK)")
        Me.AddModuleType("AO_SP_READBACK_POS_D_CHECKBACK_EXT", "C784890805080505050A", "AO (SP+READBACK+POS_D+CHECKBACK) (Ext.)")
        Me.AddModuleType("AO_SP_READBACK_POS_D_CHECKBACK_IDF", "C2848982B3", "AO (SP+READBACK+POS_D+CHECKBACK) (Id.F.)")
        Me.AddModuleType("AO_RCAS_IN_RCAS_OUT", "B4", "AO (RCAS_IN+RCAS_OUT)")
        Me.AddModuleType("AO_RCAS_IN_RCAS_OUT_EXT", "C4848408050805", "AO (RCAS_IN+RCAS_OUT) (Ext.)")
        Me.AddModuleType("AO_RCAS_IN_RCAS_OUT_IDF", "C28484828C", "AO (RCAS_IN+RCAS_OUT) (Id.F.)")
        Me.AddModuleType("AO_RCAS_IN_RCAS_OUT_CHECKBACK", "97A4", "AO (RCAS_IN+RCAS_OUT+CHECKBACK)")
        Me.AddModuleType("AO_RCAS_IN_RCAS_OUT_CHECKBACK_EXT", "C58487080508050A", "AO (RCAS_IN+RCAS_OUT+CHECKBACK) (Ext.)")
        Me.AddModuleType("AO_RCAS_IN_RCAS_OUT_CHECKBACK_IDF", "C28487829C", "AO (RCAS_IN+RCAS_OUT+CHECKBACK) (Id.F.)")
        Me.AddModuleType("AO_SP_READB_RCIN_RCOUT_POS_D_CHECKB", "9EA9", "AO (SP+READB+RCIN+RCOUT+POS_D+CHECKB)")
        Me.AddModuleType("AO_SP_READB_RCIN_RCOUT_POS_D_CHECKB_EXT", "CB898E080508050805080505050A", "AO (SP+READB+RCIN+RCOUT+POS_D+CHECKB) (Ext.)")
        Me.AddModuleType("AO_SP_READB_RCIN_RCOUT_POS_D_CHECKB_IDF", "C2898E82BF", "AO (SP+READB+RCIN+RCOUT+POS_D+CHECKB) (Id.F.)")

        Me.AddModuleType("DI_OUT_D", "91", "DI (OUT_D)")
        Me.AddModuleType("DI_OUT_D_IDF", "42818381", "DI (OUT_D) (Id.F.)")

        Me.AddModuleType("DO_SP_D", "A1", "DO (SP_D)")
        Me.AddModuleType("DO_SP_D_IDF", "82818482", "DO (SP_D) (Id.F.)")
        Me.AddModuleType("DO_SP_D_READBACK_D_EXT", "C1818183", "DO (SP_D+READBACK_D) (Ext.)")
        Me.AddModuleType("DO_SP_D_READBACK_D_IDF", "C281818483", "DO (SP_D+READBACK_D) (Id.F.)")
        Me.AddModuleType("DO_SP_D_CHECKBACK_D_EXT", "C1818292", "DO (SP_D+READBACK_D+CHECKBACK_D) (Ext.)")
        Me.AddModuleType("DO_SP_D_CHECKBACK_D_IDF", "C281828492", "DO (SP_D+READBACK_D+CHECKBACK_D) (Id.F.)")
        Me.AddModuleType("DO_SP_D_READBACK_D_CHECKBACK_D_EXT", "C1818493", "DO (SP_D+READBACK_D+CHECKBACK_D) (Ext.)")
        Me.AddModuleType("DO_SP_D_READBACK_D_CHECKBACK_D_IDF", "C281848493", "DO (SP_D+READBACK_D+CHECKBACK_D) (Id.F.)")

        Me.AddModuleType("DO_RCAS_IN_D_RCAS_OUT_D_EXT", "C181818C", "DO (RCAS_IN_D+RCAS_OUT_D) (Ext.)")
        Me.AddModuleType("DO_RCAS_IN_D_RCAS_OUT_D_IDF", "C28181848C", "DO (RCAS_IN_D+RCAS_OUT_D) (Id.F.)")
        Me.AddModuleType("DO_RCAS_IN_D_RCAS_OUT_D_CHECKBACK_D_EXT", "C181849C", "DO (RCAS_IN_D+RCAS_OUT_D+CHECKBACK_D) (Ext.)")
        Me.AddModuleType("DO_RCAS_IN_D_RCAS_OUT_D_CHECKBACK_D_IDF", "C28184849C", "DO (RCAS_IN_D+RCAS_OUT_D+CHECKBACK_D) (Id.F.)")

        Me.AddModuleType("DO_SP_D_READBACK_D_RCAS_IN_D_RCAS_OUT_D_CHECKBACK_D_EXT", "C183869F", "DO (SP_D+READBACK_D+RCAS_IN_D+RCAS_OUT_D+CHECKBACK_D) (Ext.)")
        Me.AddModuleType("DO_SP_D_READBACK_D_RCAS_IN_D_RCAS_OUT_D_CHECKBACK_D_IDF", "C28386849F", "DO (SP_D+READBACK_D+RCAS_IN_D+RCAS_OUT_D+CHECKBACK_D) (Id.F.)")

        Me.AddModuleType("TOT_TOTAL_EXT", "418485", "TOT (TOTAL) (Ext.)")
        Me.AddModuleType("TOT_TOTAL_IDF", "42848581", "TOT (TOTAL) (Id.F.)")
        Me.AddModuleType("TOT_TOTAL_SETTOT_EXT", "C1808485", "TOT (TOTAL+SETTOT) (Ext.)")
        Me.AddModuleType("TOT_TOTAL_SETTOT_IDF", "C280848583", "TOT (TOTAL+SETTOT) (Id.F.)")
        Me.AddModuleType("TOT_TOTAL_MODETOT_IDF", "C280848585", "TOT (TOTAL+MODETOT) (Id.F.)")
        Me.AddModuleType("TOT_TOTAL_SETTOT_MODETOT_EXT", "C1818485", "TOT (TOTAL+SETTOT+MODETOT) (Ext.)")
        Me.AddModuleType("TOT_TOTAL_SETTOT_MODETOT_IDF", "C281848587", "TOT (TOTAL+SETTOT+MODETOT) (Id.F.)")
        Me.AddModuleType("TOT_SETTOT_IDF", "82808582", "TOT (SETTOT) (Id.F.)")
        Me.AddModuleType("TOT_MODETOT_IDF", "82808584", "TOT (MODETOT) (Id.F.)")
        Me.AddModuleType("TOT_SETTOT_MODETOT_IDF", "82818586", "TOT (SETTOT+MODETOT) (Id.F.)")

    End Sub

    ''' <summary>
    ''' Registers a type and returns True. It returns False for a taken ID, an invalid hex code, or
    ''' a code that clashes by prefix with a registered one. The prefix rule is what lets the
    ''' Cfg_Data setter split concatenated codes without look-ahead.
    ''' </summary>
    Public Function AddModuleType(aModuleTypeID As String, aHexCode As String, aDescription As String) As Boolean

        Dim aHexStr As CHexString
        Dim aEntry As DictionaryEntry

        If Me.ModuleTypeExists(aModuleTypeID) = True Then
            Return (False)
        End If

        ' The 0 is the width argument that the fixed-size setters fill with 1, 2 or 4; here a code
        ' of any byte length passes.
        If CHexString.IsValidHexString(aHexCode, 0) = False Then
            Return (False)
        End If

        aHexStr = New CHexString(aHexCode)

        ' Every leading part of the new code, from the full code down to its first byte, is looked
        ' up, and the new type is refused if any part already names a type. For "42840805" that is
        ' "42840805", "428408", "4284" and "42". This keeps the shortest-first scan in the
        ' Cfg_Data setter from stopping early on a registered prefix. The full-length check also
        ' refuses a duplicate code, with case ignored. A new code that is itself the leading part of a
        ' registered code is refused as well.
        For i As Integer = aHexStr.Length To 1 Step -1

            If Me.GetModuleTypeIDFromHexCode(aHexStr.GetSubHex(i).Value) <> "" Then
                Return (False)
            End If
        Next i
        For Each aEntry In m_ModuleTypes

            If DirectCast(aEntry.Value, CModuleType).HexCode.Value.StartsWith(aHexCode, StringComparison.OrdinalIgnoreCase) Then
                Return (False)
            End If
        Next
        ' Add cannot throw for a duplicate ID here, because ModuleTypeExists was checked first.
        m_ModuleTypes.Add(aModuleTypeID, New CModuleType(aModuleTypeID, aHexStr, aDescription))

        ' With the default table the longest code, AO_SP_READB_RCIN_RCOUT_POS_D_CHECKB_EXT's, is
        ' 14 bytes, so up to 14 prefixes are tried per module.
        If m_nMaxHexCodeLength < aHexStr.Length Then
            m_nMaxHexCodeLength = aHexStr.Length
        End If
        Return (True)

    End Function

    ''' <summary>
    ''' An exact, case-sensitive match on the ID key, since the Hashtable is built with its default
    ''' comparer.
    ''' </summary>
    Public Function ModuleTypeExists(aModuleTypeID As String) As Boolean

        Return (m_ModuleTypes.ContainsKey(aModuleTypeID))

    End Function

    ''' <summary>
    ''' Removes only the registry entry. Modules already set to this ID keep it, so GetModuleHexCode
    ''' and GetModuleDescription return "" for them and they add no bytes to Cfg_Data.
    ''' m_nMaxHexCodeLength is left as it is.
    ''' </summary>
    Public Function RemoveModuleType(aModuleTypeID As String) As Boolean

        If m_ModuleTypes.ContainsKey(aModuleTypeID) = False Then
            Return (False)
        End If
        m_ModuleTypes.Remove(aModuleTypeID)
        Return (True)
    End Function

    ''' <summary>
    ''' Returns one "ID,code,description" string per registered type, joined with commas with
    ''' nothing escaped, in the Hashtable's enumeration order, which follows no sort.
    ''' </summary>
    Public Function GetModuleTypes() As String()

        Dim aEntry As DictionaryEntry
        Dim aModuleType As CModuleType
        ' Sized from Count, so an empty registry yields a zero-length array rather than Nothing.
        Dim aModuleTypes(m_ModuleTypes.Count - 1) As String
        Dim n As Integer = 0

        For Each aEntry In m_ModuleTypes

            aModuleType = DirectCast(aEntry.Value, CModuleType)
            aModuleTypes(n) = aModuleType.ModuleTypeID & "," & aModuleType.HexCode.Value & "," & aModuleType.Description
            n += 1
        Next
        Return (aModuleTypes)

    End Function

    Public Function GetModuleTypesCount() As Integer

        Return (m_ModuleTypes.Count)

    End Function

    ''' <summary>
    ''' Loads a whole block, or returns False and changes nothing if IsValidBMCP rejects it.
    ''' Validation has already checked every length prefix, so the extractions below do not test
    ''' their results.
    ''' </summary>
    Public Function SetBMCP(aBMCPString As String) As Boolean

        Dim h As CHexString
        Dim aSectionLength As Long

        If IsValidBMCP(aBMCPString) = False Then
            Return (False)
        End If
        h = New CHexString(aBMCPString)

        ' Drops the total length prefix, which IsValidBMCP has already checked against the string
        ' length.
        h.ExtractHex(LEN_LENGTH, Nothing)

        ' Each ExtractGetSubHex call takes the given number of bytes from the front of h, so the
        ' order of these lines is the field order of the block.
        m_Std_Sl_Flag = h.ExtractGetSubHex(1)
        m_Std_Slave_Type = h.ExtractGetSubHex(1)
        m_Std_Max_Diag_Data_Len = h.ExtractGetSubHex(1)
        m_Std_Max_Alarm_Len = h.ExtractGetSubHex(1)
        m_Std_Max_Channel_Data_Len = h.ExtractGetSubHex(1)
        m_Std_Diag_Update_Delay = h.ExtractGetSubHex(1)
        m_Std_Alarm_Mode = h.ExtractGetSubHex(1)
        m_Std_Add_Sl_Flag = h.ExtractGetSubHex(1)
        ' The two wider standard fields; with the eight single bytes above they make up the 14
        ' bytes of STD_DATA_LENGTH.
        m_Std_C1_Timeout = h.ExtractGetSubHex(2)
        m_Std_Reserved = h.ExtractGetSubHex(4)

        ' Parameter section length, prefix included. aSectionLength is reused for each section
        ' below.
        h.ExtractGetSubHex(LEN_LENGTH).ConvertToNumber(aSectionLength)
        m_Prm_Station_Status = h.ExtractGetSubHex(1)
        m_Prm_WD_Fact_1 = h.ExtractGetSubHex(1)
        m_Prm_WD_Fact_2 = h.ExtractGetSubHex(1)
        m_Prm_Min_Tsdr = h.ExtractGetSubHex(1)
        m_Prm_Ident_Number = h.ExtractGetSubHex(2)
        m_Prm_Group_Ident = h.ExtractGetSubHex(1)
        m_Prm_DPV1_Status_1 = h.ExtractGetSubHex(1)
        m_Prm_DPV1_Status_2 = h.ExtractGetSubHex(1)
        m_Prm_DPV1_Status_3 = h.ExtractGetSubHex(1)
        ' What remains after the prefix and the ten fixed bytes is user parameter data: a prefix
        ' reading 16 gives 16 - 2 - 10 = 4 bytes. IsValidBMCP guarantees at least 12, so the count
        ' is never negative.
        m_Prm_User_Prm_Data = h.ExtractGetSubHex(CInt(aSectionLength - LEN_LENGTH - PRM_DATA_LENGTH))

        h.ExtractGetSubHex(LEN_LENGTH).ConvertToNumber(aSectionLength)
        ' Goes through the Cfg_Data setter, so the bytes become a module list when they split into
        ' registered codes and are kept raw otherwise.
        Me.Cfg_Data = h.ExtractGetSubHex(CInt(aSectionLength - LEN_LENGTH)).Value

        h.ExtractGetSubHex(LEN_LENGTH).ConvertToNumber(aSectionLength)
        ' Add_Tab and Slave_User_Data are both required by IsValidBMCP; a prefix of 2 gives an
        ' empty section.
        m_Add_Tab = h.ExtractGetSubHex(CInt(aSectionLength - LEN_LENGTH))

        h.ExtractGetSubHex(LEN_LENGTH).ConvertToNumber(aSectionLength)
        m_Slave_User_Data = h.ExtractGetSubHex(CInt(aSectionLength - LEN_LENGTH))

        ' The extended parameter section is optional and is read only if bytes remain. Otherwise
        ' m_Ext_Prm_Data becomes empty.
        m_Ext_Prm_Data = New CHexString()
        If h.Length > 0 Then
            ' If the optional section is present with prefix 2, m_Ext_Prm_Data stays empty, and
            ' GetBMCP then writes no section at all for it.
            h.ExtractGetSubHex(LEN_LENGTH).ConvertToNumber(aSectionLength)
            m_Ext_Prm_Data = h.ExtractGetSubHex(CInt(aSectionLength - LEN_LENGTH))
        End If
        Return (True)

    End Function

    ''' <summary>
    ''' Rebuilds the block in the layout SetBMCP reads, computing every length prefix afresh from
    ''' the current data. Returns "" when the standard or fixed parameter fields do not add up to
    ''' their set widths.
    ''' </summary>
    Public Function GetBMCP() As String

        Dim h As New CHexString()
        Dim aTmpHexString As New CHexString()
        Dim aLength As New CHexString()

        ' Joins the ten standard fields in block order; a field that was never set makes the total
        ' miss 14 and ends the build.
        aTmpHexString.Value = m_Std_Sl_Flag.Value & m_Std_Slave_Type.Value & m_Std_Max_Diag_Data_Len.Value & m_Std_Max_Alarm_Len.Value & m_Std_Max_Channel_Data_Len.Value & m_Std_Diag_Update_Delay.Value & m_Std_Alarm_Mode.Value & m_Std_Add_Sl_Flag.Value & m_Std_C1_Timeout.Value & m_Std_Reserved.Value
        If aTmpHexString.Length <> STD_DATA_LENGTH Then
            Return ("")
        End If
        ' The False flag appends. The True flag used for the length prefixes below puts them in
        ' front of their section.
        h.Attach(aTmpHexString, False)

        aTmpHexString.Value = Me.m_Prm_Station_Status.Value & Me.m_Prm_WD_Fact_1.Value & Me.m_Prm_WD_Fact_2.Value & Me.m_Prm_Min_Tsdr.Value & Me.m_Prm_Ident_Number.Value & Me.m_Prm_Group_Ident.Value & Me.m_Prm_DPV1_Status_1.Value & Me.m_Prm_DPV1_Status_2.Value & Me.m_Prm_DPV1_Status_3.Value
        If aTmpHexString.Length <> PRM_DATA_LENGTH Then
            Return ("")
        End If
        ' User parameter data follows the ten fixed bytes inside the same section.
        aTmpHexString.Attach(Me.m_Prm_User_Prm_Data, False)
        ' The prefix counts itself: with 4 user bytes the section is 10 + 4 = 14 bytes, so the
        ' prefix is 16. The next line puts it at the front.
        aLength.ConvertFromNumber(aTmpHexString.Length + LEN_LENGTH, LEN_LENGTH)
        aTmpHexString.Attach(aLength, True)
        h.Attach(aTmpHexString, False)

        ' Reads through the Cfg_Data getter, which concatenates the module codes when a module
        ' list exists and returns the raw bytes otherwise.
        aTmpHexString.Value = Me.Cfg_Data
        aLength.ConvertFromNumber(aTmpHexString.Length + LEN_LENGTH, LEN_LENGTH)
        aTmpHexString.Attach(aLength, True)
        h.Attach(aTmpHexString, False)

        ' aTmpHexString now holds only the two-byte prefix, which is appended to h before the
        ' section bytes rather than prepended to them.
        aTmpHexString.ConvertFromNumber(Me.m_Add_Tab.Length + LEN_LENGTH, LEN_LENGTH)
        h.Attach(aTmpHexString, False)
        h.Attach(Me.m_Add_Tab, False)

        aTmpHexString.ConvertFromNumber(Me.m_Slave_User_Data.Length + LEN_LENGTH, LEN_LENGTH)
        h.Attach(aTmpHexString, False)
        h.Attach(Me.m_Slave_User_Data, False)

        ' The optional section is written only when it holds data, matching SetBMCP, which reads
        ' it only when bytes remain.
        If Me.m_Ext_Prm_Data.Length > 0 Then
            aTmpHexString.ConvertFromNumber(Me.m_Ext_Prm_Data.Length + LEN_LENGTH, LEN_LENGTH)
            h.Attach(aTmpHexString, False)
            h.Attach(Me.m_Ext_Prm_Data, False)
        End If
        ' The total prefix is computed last, over everything built so far plus its own two bytes,
        ' which is the rule IsValidBMCP checks first.
        aTmpHexString.ConvertFromNumber(h.Length + LEN_LENGTH, LEN_LENGTH)
        h.Attach(aTmpHexString, True)

        Return (h.Value)

    End Function

    ''' <summary>
    ''' Sums the same parts GetBMCP writes without building the string. It leaves out the leading
    ''' total length prefix, so the result is two bytes less than the byte length of GetBMCP's
    ''' output. It does not check the fixed fields and still counts 14 and 10 for them when GetBMCP
    ''' would return "".
    ''' </summary>
    Public Function GetBMCPLength() As Integer

        Return (STD_DATA_LENGTH + LEN_LENGTH + PRM_DATA_LENGTH + LEN_LENGTH + Me.m_Prm_User_Prm_Data.Length _
                + LEN_LENGTH + New CHexString(Me.Cfg_Data).Length _
                + LEN_LENGTH + Me.m_Add_Tab.Length _
                + LEN_LENGTH + Me.m_Slave_User_Data.Length _
                + CInt(IIf(Me.m_Ext_Prm_Data.Length > 0, LEN_LENGTH + m_Ext_Prm_Data.Length, 0)))

    End Function

    ''' <summary>
    ''' Checks a block without changing any state: hex validity, the total length, then each
    ''' length-prefixed section in order, ending with no bytes left over. The smallest block it
    ''' accepts is 34 bytes: 2 for the total, 14 standard, 12 for a parameter section with no user
    ''' data, and three empty sections of 2 bytes each.
    ''' </summary>
    Public Shared Function IsValidBMCP(aBMCPString As String) As Boolean

        Dim aHexLength As CHexString = Nothing
        Dim aLength As Long = 0
        Dim i As Integer

        '------------------------------------------------------- 
        'Check if string is a valid hex string 
        'and that the length is correct 
        '------------------------------------------------------- 
        If CHexString.IsValidHexString(aBMCPString, 0) = False Then
            Return (False)
        End If
        ' h is consumed from the front as each part is checked, and whatever is left at the end
        ' must be nothing.
        Dim h As New CHexString(aBMCPString)

        'Total length 
        If h.ExtractHex(LEN_LENGTH, aHexLength) = False Then
            Return (False)
        End If

        If aHexLength.ConvertToNumber(aLength) = False Then
            Return (False)
        End If

        ' The total counts its own prefix, so after removing it the rest must be 2 bytes shorter
        ' than the value read: a 34-byte block carries 34.
        If h.Length <> aLength - LEN_LENGTH Then
            Return (False)
        End If
        '------------------------------------------------------- 
        'BMCP always begins with 14 bytes of fixed data (Standard)
        '------------------------------------------------------- 
        If h.ExtractHex(STD_DATA_LENGTH, Nothing) = False Then
            Return (False)
        End If
        '------------------------------------------------------- 
        'Length of station data extended bytes can vary (Prm_Data)
        '------------------------------------------------------- 
        If h.ExtractHex(LEN_LENGTH, aHexLength) = False Then
            Return (False)
        End If

        If aHexLength.ConvertToNumber(aLength) = False Then
            Return (False)
        End If

        ' The parameter prefix must cover itself and the ten fixed bytes, so a value below 12 is
        ' refused; user parameter data may be empty.
        If aLength - LEN_LENGTH < PRM_DATA_LENGTH Then
            Return (False)
        End If
        If h.ExtractHex(CInt(aLength - LEN_LENGTH), Nothing) = False Then
            Return (False)
        End If
        '------------------------------------------------------- 
        'BMCP can contain up to 4 strings
        '(1) CFG_DATA	(2) ADD_TAB       YES 
        '(3) SLAVE_USER_DATA              YES 
        '(4) EXT_PRM_DATA (optional)
        '------------------------------------------------------- 
        For i = 1 To 4

            ' The first three sections must be present even if empty. The fourth may be missing
            ' only when no bytes remain; if bytes do remain, they must form a complete fourth
            ' section.
            If i = 4 And h.Length = 0 Then
                'This is the last variable which is optional 
                Exit For
            End If

            If h.ExtractHex(LEN_LENGTH, aHexLength) = False Then
                Return (False)
            End If

            If aHexLength.ConvertToNumber(aLength) = False Then
                Return (False)
            End If

            ' A length below two cannot count its own prefix.
            If aLength < LEN_LENGTH OrElse h.ExtractHex(CInt(aLength - LEN_LENGTH), Nothing) = False Then
                Return (False)
            End If
        Next i
        '------------------------------------------------------- 
        'At this point, the length of the string should be 0 
        '------------------------------------------------------- 
        If h.Length <> 0 Then
            Return (False)
        End If
        ' Reached only when each section consumed exactly the bytes its prefix announced.
        Return (True)
    End Function

#Region "General parameters"

    ''' <summary>
    ''' Each property maps one field. Getters return the stored hex text, and setters silently
    ''' ignore a value that is not valid hex of the given byte width, so a caller cannot tell from
    ''' the property whether a write took effect.
    ''' </summary>
    Public Property Std_Sl_Flag As String
        Get
            Return (m_Std_Sl_Flag.Value)
        End Get
        Set(value As String)
            ' The 1 is this field's byte width in the block layout; the wider fields pass 2 or 4,
            ' and the free-length sections pass 0.
            If CHexString.IsValidHexString(value, 1) = False Then
                Exit Property
            End If
            m_Std_Sl_Flag.Value = value
        End Set
    End Property

    Public Property Std_Slave_Type As String
        Get
            Return (m_Std_Slave_Type.Value)
        End Get
        Set(value As String)
            If CHexString.IsValidHexString(value, 1) = False Then
                Exit Property
            End If
            m_Std_Slave_Type.Value = value
        End Set
    End Property

    Public Property Std_Max_Diag_Data_Len As String
        Get
            Return (m_Std_Max_Diag_Data_Len.Value)
        End Get
        Set(value As String)
            If CHexString.IsValidHexString(value, 1) = False Then
                Exit Property
            End If
            m_Std_Max_Diag_Data_Len.Value = value
        End Set
    End Property

    Public Property Std_Max_Alarm_Len As String
        Get
            Return (m_Std_Max_Alarm_Len.Value)
        End Get
        Set(value As String)
            If CHexString.IsValidHexString(value, 1) = False Then
                Exit Property
            End If
            m_Std_Max_Alarm_Len.Value = value
        End Set
    End Property

    Public Property Std_Max_Channel_Data_Len As String
        Get
            Return (m_Std_Max_Channel_Data_Len.Value)
        End Get
        Set(value As String)
            If CHexString.IsValidHexString(value, 1) = False Then
                Exit Property
            End If
            m_Std_Max_Channel_Data_Len.Value = value
        End Set
    End Property

    Public Property Std_Diag_Update_Delay As String
        Get
            Return (m_Std_Diag_Update_Delay.Value)
        End Get
        Set(value As String)
            If CHexString.IsValidHexString(value, 1) = False Then
                Exit Property
            End If
            m_Std_Diag_Update_Delay.Value = value
        End Set
    End Property

    Public Property Std_Alarm_Mode As String
        Get
            Return (m_Std_Alarm_Mode.Value)
        End Get
        Set(value As String)
            If CHexString.IsValidHexString(value, 1) = False Then
                Exit Property
            End If
            m_Std_Alarm_Mode.Value = value
        End Set
    End Property

    Public Property Std_Add_Sl_Flag As String
        Get
            Return (m_Std_Add_Sl_Flag.Value)
        End Get
        Set(value As String)
            If CHexString.IsValidHexString(value, 1) = False Then
                Exit Property
            End If
            m_Std_Add_Sl_Flag.Value = value
        End Set
    End Property

    Public Property Std_C1_Timeout As String
        Get
            Return (m_Std_C1_Timeout.Value)
        End Get
        Set(value As String)
            If CHexString.IsValidHexString(value, 2) = False Then
                Exit Property
            End If
            m_Std_C1_Timeout.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as four zero bytes and keeps them unless set here or loaded by SetBMCP.
    ''' </summary>
    Public Property Std_Reserved As String
        Get
            Return (m_Std_Reserved.Value)
        End Get
        Set(value As String)
            If CHexString.IsValidHexString(value, 4) = False Then
                Exit Property
            End If
            m_Std_Reserved.Value = value
        End Set
    End Property

    Public Property Prm_Station_Status As String
        Get
            Return (m_Prm_Station_Status.Value)
        End Get
        Set(value As String)
            If CHexString.IsValidHexString(value, 1) = False Then
                Exit Property
            End If
            m_Prm_Station_Status.Value = value
        End Set
    End Property

    Public Property Prm_WD_Fact_1 As String
        Get
            Return (m_Prm_WD_Fact_1.Value)
        End Get
        Set(value As String)
            If CHexString.IsValidHexString(value, 1) = False Then
                Exit Property
            End If
            m_Prm_WD_Fact_1.Value = value
        End Set
    End Property

    Public Property Prm_WD_Fact_2 As String
        Get
            Return (m_Prm_WD_Fact_2.Value)
        End Get
        Set(value As String)
            If CHexString.IsValidHexString(value, 1) = False Then
                Exit Property
            End If
            m_Prm_WD_Fact_2.Value = value
        End Set
    End Property

    Public Property Prm_Min_Tsdr As String
        Get
            Return (m_Prm_Min_Tsdr.Value)
        End Get
        Set(value As String)
            If CHexString.IsValidHexString(value, 1) = False Then
                Exit Property
            End If
            m_Prm_Min_Tsdr.Value = value
        End Set
    End Property

    ''' <summary>
    ''' The ident number is the only two-byte field of the parameter section; the width 2 here keeps
    ''' that section's fixed part at PRM_DATA_LENGTH.
    ''' </summary>
    Public Property Prm_Ident_Number As String
        Get
            Return (m_Prm_Ident_Number.Value)
        End Get
        Set(value As String)
            If CHexString.IsValidHexString(value, 2) = False Then
                Exit Property
            End If
            m_Prm_Ident_Number.Value = value
        End Set
    End Property

    Public Property Prm_Group_Ident As String
        Get
            Return (m_Prm_Group_Ident.Value)
        End Get
        Set(value As String)
            If CHexString.IsValidHexString(value, 1) = False Then
                Exit Property
            End If
            m_Prm_Group_Ident.Value = value
        End Set
    End Property

    Public Property Prm_DPV1_Status_1 As String
        Get
            Return (m_Prm_DPV1_Status_1.Value)
        End Get
        Set(value As String)
            If CHexString.IsValidHexString(value, 1) = False Then
                Exit Property
            End If
            m_Prm_DPV1_Status_1.Value = value
        End Set
    End Property

    Public Property Prm_DPV1_Status_2 As String
        Get
            Return (m_Prm_DPV1_Status_2.Value)
        End Get
        Set(value As String)
            If CHexString.IsValidHexString(value, 1) = False Then
                Exit Property
            End If
            m_Prm_DPV1_Status_2.Value = value
        End Set
    End Property

    Public Property Prm_DPV1_Status_3 As String
        Get
            Return (m_Prm_DPV1_Status_3.Value)
        End Get
        Set(value As String)
            If CHexString.IsValidHexString(value, 1) = False Then
                Exit Property
            End If
            m_Prm_DPV1_Status_3.Value = value
        End Set
    End Property

    ''' <summary>
    ''' User parameter data has no fixed width; GetBMCP sizes the parameter section prefix from
    ''' whatever is stored.
    ''' </summary>
    Public Property Prm_User_Prm_Data As String
        Get
            Return (m_Prm_User_Prm_Data.Value)
        End Get
        Set(value As String)
            If CHexString.IsValidHexString(value, 0) = False Then
                Exit Property
            End If
            m_Prm_User_Prm_Data.Value = value
        End Set
    End Property

#End Region
#Region "Module types"

    ''' <summary>
    ''' A linear, case-insensitive scan over all types that returns "" when no code matches.
    ''' AddModuleType refuses duplicate codes, so at most one entry can match.
    ''' </summary>
    Public Function GetDescriptionFromHexCode(aHexCode As String) As String

        Dim aEntry As DictionaryEntry
        Dim aModuleHexCode As String

        'Tests each entry in the hashtable if hex code matches aHexCode
        For Each aEntry In m_ModuleTypes

            aModuleHexCode = DirectCast(aEntry.Value, CModuleType).HexCode.Value

            ' String.Compare with ignoreCase True, so "a4" finds the code stored as "A4".
            If String.Compare(aModuleHexCode, aHexCode, True) = 0 Then
                Return (DirectCast(aEntry.Value, CModuleType).Description)
            End If
        Next
        Return ("")
    End Function

    ''' <summary>
    ''' Returns "" for an unknown ID, including one removed after being given to a module.
    ''' </summary>
    Public Function GetDescriptionFromModuleTypeID(aModuleTypeID As String) As String

        If ModuleTypeExists(aModuleTypeID) Then
            Return (DirectCast(m_ModuleTypes(aModuleTypeID), CModuleType).Description)
        Else
            Return ("")
        End If
    End Function

    ''' <summary>
    ''' Same scan as GetDescriptionFromHexCode but returns the ID. The Cfg_Data setter and
    ''' AddModuleType call it once per prefix tried, so each call costs one pass over the registry.
    ''' </summary>
    Public Function GetModuleTypeIDFromHexCode(aHexCode As String) As String

        Dim aEntry As DictionaryEntry
        Dim aModuleHexCode As String

        'Tests each entry in the hashtable if hex code matches aHexCode
        For Each aEntry In m_ModuleTypes

            aModuleHexCode = DirectCast(aEntry.Value, CModuleType).HexCode.Value

            If String.Compare(aModuleHexCode, aHexCode, True) = 0 Then
                Return (DirectCast(aEntry.Value, CModuleType).ModuleTypeID)
            End If
        Next
        Return ("")
    End Function

    ''' <summary>
    ''' The route back from a module to its bytes; returns "" for an unknown ID.
    ''' </summary>
    Public Function GetHexCodeFromModuleTypeID(aModuleTypeID As String) As String

        If Me.ModuleTypeExists(aModuleTypeID) Then
            Return (DirectCast(m_ModuleTypes(aModuleTypeID), CModuleType).HexCode.Value)
        End If
        Return ("")
    End Function

#End Region
#Region "Modules"

    ''' <summary>
    ''' Returns -1 while the configuration is held raw, with m_Modules Nothing, and 0 for an empty
    ''' module list. The Cfg_Data getter uses this to pick its source.
    ''' </summary>
    Public Function GetModulesCount() As Integer

        If Not IsNothing(m_Modules) Then
            Return (m_Modules.Count)
        End If
        Return (-1)
    End Function

    ''' <summary>
    ''' Modules are numbered from 1; out-of-range numbers and raw mode both give "". The number is
    ''' turned into its string key.
    ''' </summary>
    Public Function GetModuleTypeID(aModuleNr As Integer) As String

        If (Not IsNothing(m_Modules)) AndAlso (aModuleNr > 0 And aModuleNr <= m_Modules.Count) Then
            Return (CType(m_Modules(aModuleNr.ToString), String))
        Else
            Return ("")
        End If
    End Function

    ''' <summary>
    ''' Replaces the type of an existing module or appends the next number, so the keys stay "1" to
    ''' "n" with no gaps; any other number returns False. The type ID must already be registered.
    ''' </summary>
    Public Function SetModuleTypeID(aModuleNr As Integer, aModuleTypeID As String) As Boolean

        If ModuleTypeExists(aModuleTypeID) = False Then
            Return (False)
        End If

        ' In raw mode only module 1 can be set. It starts a new list and discards the raw bytes,
        ' so the configuration becomes that single module.
        If IsNothing(m_Modules) Then

            If aModuleNr = 1 Then

                m_Modules = New Hashtable()
                m_Modules.Add(aModuleNr.ToString, aModuleTypeID)
                m_Cfg_Data = Nothing
                Return (True)
            End If
        Else
            ' Overwriting keeps the count unchanged; the next branch handles appending at Count +
            ' 1.
            If aModuleNr > 0 And aModuleNr <= m_Modules.Count Then
                m_Modules(aModuleNr.ToString) = aModuleTypeID
                Return (True)
            End If

            If aModuleNr = m_Modules.Count + 1 Then
                m_Modules.Add(aModuleNr.ToString, aModuleTypeID)
                Return (True)
            End If
        End If
        Return (False)

    End Function

    Public Function RemoveLastModule() As Boolean

        If (Not IsNothing(m_Modules)) AndAlso m_Modules.Count > 0 Then
            ' Because the keys run from "1" to Count, the key equal to Count is the last module.
            ' Removing it from a one-module list leaves an empty table, not Nothing, so Cfg_Data
            ' then reads as "".
            m_Modules.Remove(m_Modules.Count.ToString)
            Return (True)
        End If
        Return (False)

    End Function

    ''' <summary>
    ''' Empties the list but keeps the table, so GetModulesCount returns 0 and Cfg_Data reads ""
    ''' rather than going back to raw bytes. In raw mode it returns False and leaves the raw bytes.
    ''' </summary>
    Public Function RemoveAllModules() As Boolean

        If Not IsNothing(m_Modules) Then
            m_Modules.Clear()
            Return (True)
        Else
            Return (False)
        End If

    End Function

    ''' <summary>
    ''' Looks up the module's type ID, then that type's description; returns "" when either step
    ''' misses.
    ''' </summary>
    Public Function GetModuleDescription(aModuleNr As Integer) As String

        If (Not IsNothing(m_Modules)) AndAlso (aModuleNr > 0 And aModuleNr <= m_Modules.Count) Then
            Return (Me.GetDescriptionFromModuleTypeID(CType(m_Modules(aModuleNr.ToString), String)))
        Else
            Return ("")
        End If
    End Function

    ''' <summary>
    ''' Same path as GetModuleDescription but ending at the code bytes; the Cfg_Data getter
    ''' concatenates these results.
    ''' </summary>
    Public Function GetModuleHexCode(aModuleNr As Integer) As String

        If (Not IsNothing(m_Modules)) AndAlso (aModuleNr > 0 And aModuleNr <= m_Modules.Count) Then
            Return (Me.GetHexCodeFromModuleTypeID(CType(m_Modules(aModuleNr.ToString), String)))
        Else
            Return ("")
        End If
    End Function

#End Region
#Region "Cfg_Data"

    ''' <summary>
    ''' Reads as the concatenated codes of the modules in number order, or as the stored raw bytes
    ''' in raw mode. Writing decodes the value into a new module list if it splits fully into
    ''' registered codes; otherwise it stores the value raw and drops the list.
    ''' </summary>
    Public Property Cfg_Data As String
        Get
            Dim aCfg_Data As String
            Dim n As Integer

            If Me.GetModulesCount >= 0 Then

                aCfg_Data = ""

                ' With module 1 = AI_OUT and module 2 = AO_SP this yields "94" & "A4" = "94A4".
                For n = 1 To Me.GetModulesCount
                    aCfg_Data += Me.GetModuleHexCode(n)
                Next
                Return (aCfg_Data)

            Else
                ' Reached only when m_Modules is Nothing. The only place that sets it to Nothing
                ' stores raw bytes in m_Cfg_Data in the same step, and the field starts as a new
                ' CHexString.
                Return (m_Cfg_Data.Value)
            End If
        End Get
        Set(value As String)
            Dim HexCodeWasFound As Boolean
            Dim aHexStr As CHexString
            Dim aModuleTypeID As String = Nothing

            ' An invalid value is ignored, and both modes are left as they were.
            If CHexString.IsValidHexString(value, 0) = False Then
                Exit Property
            End If
            aHexStr = New CHexString(value)
            HexCodeWasFound = True

            Dim aHexCode As CHexString
            ' Results collect in a new table and replace m_Modules only if the whole value
            ' decodes, so a failed decode never leaves a partial list.
            Dim aModules As Hashtable = New Hashtable()

            ' The loop stops when every byte is used or when a pass finds no code at the front. An
            ' empty value skips the loop with HexCodeWasFound still True, which gives an empty
            ' module list.
            While aHexStr.Length > 0 And HexCodeWasFound = True

                HexCodeWasFound = False

                ' Codes are tried shortest first, up to the longest registered code. For "96A4"
                ' the one-byte "96" is not registered, so the two-byte match gives
                ' AO_SP_READBACK_POS_D, while "94A4" gives AI_OUT and then AO_SP. This only works
                ' because AddModuleType refuses a code that starts with, or is the start of, a
                ' registered code.
                For i As Integer = 1 To m_nMaxHexCodeLength

                    ' Stops before asking for more bytes than remain, so a short tail such as a
                    ' lone byte is matched only against one-byte codes.
                    If aHexStr.Length < i Then
                        Exit For
                    End If
                    aHexCode = aHexStr.GetSubHex(i)
                    aModuleTypeID = Me.GetModuleTypeIDFromHexCode(aHexCode.Value)

                    If aModuleTypeID <> "" Then

                        ' Takes the matched bytes off the front, so the next pass starts at the
                        ' following module's code.
                        aHexStr.ExtractHex(i, aHexCode)
                        ' Modules are numbered from 1 in the order their codes appear.
                        aModules.Add((aModules.Count + 1).ToString, aModuleTypeID)
                        HexCodeWasFound = True
                        Exit For
                    End If
                Next i
            End While
            ' With the default table, "94FF" decodes "94" as AI_OUT and then finds no code at
            ' "FF". The whole value is then stored raw and the module list is discarded, not just
            ' the unmatched tail.
            If HexCodeWasFound = True Then
                m_Modules = aModules
                m_Cfg_Data = Nothing
            Else
                m_Cfg_Data = New CHexString(value)
                m_Modules = Nothing
            End If
        End Set
    End Property

#End Region
#Region "Add_Tab"

    ''' <summary>
    ''' Any length, including none; GetBMCP writes it behind its own length prefix.
    ''' </summary>
    Public Property Add_Tab As String
        Get
            Return (m_Add_Tab.Value)
        End Get
        Set(value As String)
            If CHexString.IsValidHexString(value, 0) = False Then
                Exit Property
            End If
            m_Add_Tab.Value = value
        End Set
    End Property
#End Region
#Region "Slave_User_Data"

    ''' <summary>
    ''' Like Add_Tab, a required section that may be empty.
    ''' </summary>
    Public Property Slave_User_Data As String
        Get
            Return (m_Slave_User_Data.Value)
        End Get
        Set(value As String)
            If CHexString.IsValidHexString(value, 0) = False Then
                Exit Property
            End If
            m_Slave_User_Data.Value = value
        End Set
    End Property
#End Region
#Region "Ext_Prm_Data"

    ''' <summary>
    ''' Optional section: while it is empty, GetBMCP leaves it out of the block and GetBMCPLength
    ''' does not count it.
    ''' </summary>
    Public Property Ext_Prm_Data As String
        Get
            Return (m_Ext_Prm_Data.Value)
        End Get
        Set(value As String)
            If CHexString.IsValidHexString(value, 0) = False Then
                Exit Property
            End If
            m_Ext_Prm_Data.Value = value
        End Set
    End Property
#End Region
End Class
