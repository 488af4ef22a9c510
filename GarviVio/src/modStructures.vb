''' <summary>
''' Defines a shared report parameter table built on demand, together with groups of string
''' constants and enums. These cover report types, table types, data sources, source kinds,
''' alignment, borders, page and flow breaks, and control types. The constant groups are structures
''' that hold only Const strings, so their members are reached by name, such as ReportType.Batch.
''' Several enums also carry a short code in a Description attribute, separate from the member's
''' numeric value, and the two can differ.
''' </summary>
Public Module modStructures
    ''' <summary>
    ''' Stays Nothing until CreateReportFormDataTable runs; each later call replaces it with a new
    ''' empty table.
    ''' </summary>
    Public ReportFormDataTable As DataTable
    ''' <summary>
    ''' Defines 50 columns, all typed String except TotalEventDuration, so dates, ids, sizes and
    ''' intervals are held as text and must be parsed when read.
    ''' </summary>
    Public Sub CreateReportFormDataTable()
        ReportFormDataTable = New DataTable
        ReportFormDataTable.Columns.Add("FromDateTime", GetType(String))
        ReportFormDataTable.Columns.Add("ToDateTime", GetType(String))
        ReportFormDataTable.Columns.Add("ReportType", GetType(String))
        ReportFormDataTable.Columns.Add("ReportTypeTitle", GetType(String))
        ReportFormDataTable.Columns.Add("ReportId", GetType(String))
        ReportFormDataTable.Columns.Add("ReportName", GetType(String))
        ReportFormDataTable.Columns.Add("ReportCode", GetType(String))
        ReportFormDataTable.Columns.Add("GraphFilterOption", GetType(String))
        ReportFormDataTable.Columns.Add("UnitId", GetType(String))
        ReportFormDataTable.Columns.Add("Unit_Name", GetType(String))
        ReportFormDataTable.Columns.Add("Unit_Code", GetType(String))
        ReportFormDataTable.Columns.Add("Unit_Desc", GetType(String))
        ReportFormDataTable.Columns.Add("Sub_UnitId", GetType(String))
        ReportFormDataTable.Columns.Add("Sub_Unit_Name", GetType(String))
        ReportFormDataTable.Columns.Add("Sub_Unit_Code", GetType(String))
        ReportFormDataTable.Columns.Add("Sub_Unit_Desc", GetType(String))
        ReportFormDataTable.Columns.Add("ProductId", GetType(String))
        ReportFormDataTable.Columns.Add("ProductName", GetType(String))
        ReportFormDataTable.Columns.Add("ProductCode", GetType(String))
        ReportFormDataTable.Columns.Add("LogSection", GetType(String))
        ReportFormDataTable.Columns.Add("TagConfigIds", GetType(String))
        ReportFormDataTable.Columns.Add("Tag_Name", GetType(String))
        ReportFormDataTable.Columns.Add("BatchNo", GetType(String))
        ReportFormDataTable.Columns.Add("BatchId", GetType(String))
        ReportFormDataTable.Columns.Add("BatchStartTime", GetType(String))
        ReportFormDataTable.Columns.Add("BatchEndTime", GetType(String))
        ReportFormDataTable.Columns.Add("BatchEvents", GetType(String))
        ReportFormDataTable.Columns.Add("BatchEvents_Text", GetType(String))
        ReportFormDataTable.Columns.Add("BatchSize", GetType(String))
        ReportFormDataTable.Columns.Add("ShiftId", GetType(String))
        ReportFormDataTable.Columns.Add("ShiftName", GetType(String))
        ReportFormDataTable.Columns.Add("ShiftStartTime", GetType(String))
        ReportFormDataTable.Columns.Add("ShiftEndTime", GetType(String))
        ReportFormDataTable.Columns.Add("LogInterval", GetType(String))
        ReportFormDataTable.Columns.Add("CurrentUser", GetType(String))
        ReportFormDataTable.Columns.Add("ESignatureLevel", GetType(String))
        ReportFormDataTable.Columns.Add("ESignatureLogId", GetType(String))
        ReportFormDataTable.Columns.Add("LogIntervalType", GetType(String))
        ReportFormDataTable.Columns.Add("BatchDuration", GetType(String))
        ReportFormDataTable.Columns.Add("LogDateDuration", GetType(String))
        ' The only non-text column; values stored here must be TimeSpan, not strings.
        ReportFormDataTable.Columns.Add("TotalEventDuration", GetType(TimeSpan))
        ReportFormDataTable.Columns.Add("LotNo", GetType(String))
        ReportFormDataTable.Columns.Add("LotId", GetType(String))
        ReportFormDataTable.Columns.Add("AddOn1", GetType(String))
        ReportFormDataTable.Columns.Add("AddOn2", GetType(String))
        ReportFormDataTable.Columns.Add("AddOn3", GetType(String))
        ReportFormDataTable.Columns.Add("AddOn4", GetType(String))
        ReportFormDataTable.Columns.Add("AddOn5", GetType(String))
        ReportFormDataTable.Columns.Add("AddOn6", GetType(String))
        ReportFormDataTable.Columns.Add("AddOn7", GetType(String))

        ' The table has no rows yet, so this only leaves it with no pending changes.
        ReportFormDataTable.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Report type codes; MKT also appears in TableType with the same text.
    ''' </summary>
    Public Structure ReportType
        Public Const DataLog As String = "DL"
        Public Const Batch As String = "BH"
        Public Const Shift As String = "SH"
        Public Const Alarm As String = "AL"
        Public Const Audit As String = "AU"
        Public Const MKT As String = "MKT"
    End Structure
    ''' <summary>
    ''' The Description code is separate from the numeric value; here both are 0 and 1, so either
    ''' reading gives the same digit.
    ''' </summary>
    Public Enum Page_Break
        <ComponentModel.Description("0")> No_Page_Break
        <ComponentModel.Description("1")> New_Page_After
    End Enum
    Public Enum Table_Border
        <ComponentModel.Description("0")> NO_BORDER
        <ComponentModel.Description("1")> BORDER
    End Enum
    ''' <summary>
    ''' No Description attribute, so only the numeric values No = 0 and Yes = 1 exist.
    ''' </summary>
    Public Enum Table_Flow_Break
        No
        Yes
    End Enum
    ''' <summary>
    ''' The codes are letters, D for User_Defined and A for Auto, while the numeric values are 0 and
    ''' 1.
    ''' </summary>
    Public Enum Table_Width_Type
        <ComponentModel.Description("D")> User_Defined
        <ComponentModel.Description("A")> Auto
    End Enum
    ''' <summary>
    ''' Codes B, T, BS and TS differ from the numeric values 0 to 3.
    ''' </summary>
    Public Enum Summary_Display
        <ComponentModel.Description("B")> Bottom
        <ComponentModel.Description("T")> Top
        <ComponentModel.Description("BS")> Bottom_Summary
        <ComponentModel.Description("TS")> Top_Summary
    End Enum
    ''' <summary>
    ''' Codes 0 to 2 match the numeric values here.
    ''' </summary>
    Public Enum Table_Aligment
        <ComponentModel.Description("0")> ALIGN_LEFT
        <ComponentModel.Description("1")> ALIGN_CENTRE
        <ComponentModel.Description("2")> ALIGN_RIGHT
    End Enum
    ''' <summary>
    ''' The codes 1, 2, 4 and 8 are bit values and BOX is 15 = 1 + 2 + 4 + 8. The enum's own numeric
    ''' values, however, run 0 to 5, with BOX = 5, so combining borders with Or has to work on the
    ''' Description codes.
    ''' </summary>
    Public Enum Cell_Border
        <ComponentModel.Description("0")> NO_BORDER
        <ComponentModel.Description("1")> TOP_BORDER
        <ComponentModel.Description("2")> BOTTOM_BORDER
        <ComponentModel.Description("4")> LEFT_BORDER
        <ComponentModel.Description("8")> RIGHT_BORDER
        <ComponentModel.Description("15")> BOX
    End Enum
    Public Enum Control_Aligment
        <ComponentModel.Description("0")> Vertical
        <ComponentModel.Description("1")> Horizontal
    End Enum
    ''' <summary>
    ''' Table type codes; AL and AU equal ReportType.Alarm and ReportType.Audit.
    ''' </summary>
    Public Structure TableType
        Public Const STD As String = "STD"
        Public Const DAT As String = "DAT"
        Public Const SUT As String = "SUT"
        Public Const SPT As String = "SPT"
        Public Const DPT As String = "DPT"
        Public Const MKT As String = "MKT"
        Public Const AL As String = "AL"
        Public Const AU As String = "AU"
        Public Const EVT As String = "EVT"
    End Structure

    ''' <summary>
    ''' No explicit values, so the 24 members number 0 to 23 in declaration order, and inserting one
    ''' renumbers every later member.
    ''' </summary>
    Public Enum ControlDataPosition
        Current_Value
        Current_Value_Date
        Current_Value_Conditional
        Current_Value_Date_Conditional
        First_Value
        First_Value_Date
        First_Value_Conditional
        First_Value_Date_Conditional
        Last_Value
        Last_Value_Date
        Last_Value_Conditional
        Last_Value_Conditional_Date
        Difference_Value_First_Last
        Difference_Value__First_Last_Conditional
        Difference_Value_Last_First
        Difference_Value_Last_First_Conditional
        Difference_Date
        Difference_Date_Conditional
        Sum_Value
        Min_Value
        Max_Value
        Avg_Value
        Count_Value
        CurrentRow_Value
    End Enum
    ''' <summary>
    ''' Members after an explicit value count up from it: BatchNo = 20 gives BatchStartTime 21
    ''' through BatchDuration 27, while ApplicationName to AddOn5 run 0 to 7. Each block must stay
    ''' shorter than the gap to the next explicit value, or two members share a number.
    ''' </summary>
    Public Enum Control_Type
        ApplicationName
        AlarmTag
        AuditTag
        AddOn1
        AddOn2
        AddOn3
        AddOn4
        AddOn5
        BatchNo = 20
        BatchStartTime
        BatchEndTime
        BlankCell
        BatchEvents_Text
        BatchSize
        BatchId
        BatchDuration
        CompanyName = 40
        CurrentUser
        ''' <summary>
        ''' The nine signature members take 80 to 88, and EventName to EventDuration continue at 89
        ''' to 92, just under FromDateTime = 100.
        ''' </summary>
        ESignature_LogDateTime_L1 = 80
        ESignature_LoginName_L1
        ESignature_UserComments_L1
        ESignature_LogDateTime_L2
        ESignature_LoginName_L2
        ESignature_UserComments_L2
        ESignature_LogDateTime_L3
        ESignature_LoginName_L3
        ESignature_UserComments_L3
        EventName
        EventStartTime
        EventEndTime
        EventDuration
        FromDateTime = 100
        FormulaField
        Graph = 120
        LeftLogo = 220
        LogDateTime
        LogInterval
        LogDateDuration
        LotNo
        LotId
        PageNumber = 300
        ProductName
        ProductCode
        PrintDateTime
        ReportName = 340
        ReportCode
        ReportTag
        RightLogo
        ReportTag_Multiple
        ''' <summary>
        ''' This block runs from ShiftName 360 to Summary_MKT 371, leaving room for eight more
        ''' members before TextLabel at 380.
        ''' </summary>
        ShiftName = 360
        ShiftStartTime
        ShiftEndTime
        SrNo
        Summary_Min
        Summary_Max
        Summary_Avg
        Summary_Sum
        Sub_Unit_Name
        Sub_Unit_Code
        Sub_Unit_Desc
        Summary_MKT
        TextLabel = 380
        ToDateTime
        Tag_Name
        Total_EventDuration
        ''' <summary>
        ''' Unit_Name to Unit_Desc take 400 to 402.
        ''' </summary>
        Unit_Name = 400
        Unit_Code
        Unit_Desc

    End Enum
    ''' <summary>
    ''' Source names held as text; DVHisDB here and DvHisDb in BatchSource differ only in letter
    ''' case, so they match only under a case-insensitive comparison.
    ''' </summary>
    Public Structure ReportDataSource
        Public Const Historian As String = "Historian"
        Public Const DVHisDB As String = "DVHisDB"
        Public Const EJournal As String = "EJournal"
        Public Const AllEvent As String = "AllEvent"
        Public Const ConditionEvent As String = "ConditionEvent"
        Public Const DATA As String = "DATA"
        Public Const TagTable As String = "TagTable"
        Public Const FloatTable As String = "FloatTable"
        Public Const StringTable As String = "StringTable"

    End Structure
    Public Structure BatchSource
        Public Const Historian As String = "Historian"
        Public Const DvHisDb As String = "DvHisDb"
        Public Const SQLDb As String = "SQL"
    End Structure
    Public Structure PropertyTypeValue
        Public Const Table As String = "Table"
        Public Const TableCell As String = "TableCell"
        Public Const AddControl As String = "AddControl"
        Public Const ControlProperties As String = "ControlProperties"
        Public Const TagProperties As String = "TagProperties"
    End Structure
    ''' <summary>
    ''' Brand codes are digit strings, not numbers.
    ''' </summary>
    Public Structure Brand
        Public Const WinCC As String = "1"
        Public Const Emerson As String = "2"
        Public Const Rockwell As String = "3"
    End Structure
    ''' <summary>
    ''' The four OPC values are identical to those in OPCSource, so a value taken from either
    ''' structure matches the other.
    ''' </summary>
    Public Structure SourceType
        Public Const OPCDA As String = "OPC DA"
        Public Const OPCHDA As String = "OPC HDA"
        Public Const OPCUA As String = "OPC UA"
        Public Const OPCAE As String = "OPC AE"
        Public Const SQL As String = "SQL"
        Public Const SQL_CSV As String = "SQL_CSV"
        Public Const PROFICY_HISTORIAN As String = "PROFICY HISTORIAN"
        Public Const MS_ACCESS As String = "MS ACCESS"
        Public Const SQLite As String = "SQLite"
    End Structure
    Public Structure OPCSource
        Public Const OPCDA As String = "OPC DA"
        Public Const OPCHDA As String = "OPC HDA"
        Public Const OPCUA As String = "OPC UA"
        Public Const OPCAE As String = "OPC AE"
    End Structure
    ''' <summary>
    ''' Holds a single version string constant.
    ''' </summary>
    Public Structure Report_Application_Version
        Public Const V_1_1_0_0 As String = "1.1.0.0"
    End Structure
End Module
