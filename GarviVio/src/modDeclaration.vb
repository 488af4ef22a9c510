''' <summary>
''' Values shared by every part of the program: the configuration database, the licence state and
''' the report definition that is being generated.
''' </summary>
Public Module modDeclaration
    ''' <summary>
    ''' Prepended to a database file name with nothing between them, so it must end with a path
    ''' separator.
    ''' </summary>
    Public strDBPath As String = String.Empty
    Public strConfigDBName As String = String.Empty
    Public strDBPassword As String = String.Empty
    ''' <summary>
    ''' Overwritten whenever GetSqlconnectionString finds a source row, so after any later lookup it
    ''' no longer holds the log database set by GetLogSQLConnectionString.
    ''' </summary>
    Public strSQlConnectionString As String = String.Empty
    Public strSchedularFilePath As String = String.Empty
    ''' <summary>
    ''' Sent as the user state with every progress report made by UpdateProgressBar.
    ''' </summary>
    Public strProgress As String = String.Empty
    Public strApplicationLicense As String = String.Empty
    Public intApplicationType As Integer
    Public intConfiguredTagCount As Integer
    Public intLicenseTagCount As Integer
    Public intLogInterval As Integer = 60
    Public pdfPath As String = String.Empty

    Public Reports_DT As DataTable
    Public Reports_Tables_DT As DataTable
    Public Reports_Tables_Cells_DT As DataTable
    Public Reports_Tables_Cells_Controls_DT As DataTable
    Public Reports_Tables_Cells_Controls_Tags_DT As DataTable
    Public Reports_Tables_Cells_Controls_Graph_DT As DataTable
    Public Reports_Tag_DataTable As DataTable
    Public Reports_ESignature_Log As DataTable
    ''' <summary>
    ''' Filled by CheckApplicationSetup; Nothing when that query fails.
    ''' </summary>
    Public ApplicationSetup_DT As DataTable

    Public IndentationLeft As Single
    Public IndentationRight As Single
    Public imgLogoLeft As iTextSharp.text.Image
    Public imgLogoRight As iTextSharp.text.Image
    Public PageNumberFonts As iTextSharp.text.Font
End Module
