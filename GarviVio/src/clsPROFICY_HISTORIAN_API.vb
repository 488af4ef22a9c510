' Wraps the Proficy Historian user API to connect, list the server's tag names and read tag
' history into a DataTable. ReadTagValue sets the time range, the tag list and a fresh result
' table in class fields, then hands off to GetRawData or GetSampleData, which append rows to that
' shared table. Each row's TagConfigId is found by looking up the tag path in the caller's table.
' The readers use the handle held in the ihuHandle field, so ConnectPROFICY_HISTORIANServer must
' first run on the same instance. Each public method catches its own exceptions, then either shows
' a message box or logs them, and passes the exception back through FuncEx.
Imports System.ComponentModel
Imports NPOI
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.HSSF.Util
Imports PharmNXTbiotech.Data
Imports PharmNXTbiotech.ExtensionMethods
Imports GarviVio
Imports Proficy.Historian.UserAPI

Public Class clsPROFICY_HISTORIAN_API

#Region "DECLARATION"
    ''' <summary>
    ''' The TagConfigId from the last matched tag row, shared by both readers and carried over
    ''' between tags and between calls.
    ''' </summary>
    Private lngTagConfigId As Long = 0

    ''' <summary>
    ''' The tag paths set by ReadTagValue and read by GetRawData and GetSampleData.
    ''' </summary>
    Dim tags() As String

    Private strErrorMessage As String

    ''' <summary>
    ''' Starts at 0 and is filled through the last argument of ihuConnect; the reader and disconnect
    ''' methods use this field.
    ''' </summary>
    Private ihuHandle As Integer = 0

    ''' <summary>
    ''' A new table is made on each ReadTagValue call, and that table is also its return value.
    ''' </summary>
    Dim Historian_DT As DataTable
    Dim dr As DataRow

    Dim FromDate As IHU_TIMESTAMP
    Dim ToDate As IHU_TIMESTAMP
    Dim values() As IHU_DATA_SAMPLE = Nothing
    Dim sample As IHU_DATA_SAMPLE
    Dim result As ihuErrorCode
    Dim tagvalues() As IHU_RETRIEVED_DATA_VALUES = Nothing
    Dim retrievevalue As IHU_RETRIEVED_DATA_VALUES
    Dim timestamps() As IHU_TIMESTAMP
    Dim samplevalues() As ihuValue
    Dim comment()() As IHU_COMMENT
    Dim percents() As Single
    Dim errors() As ihuErrorCode = Nothing
#End Region

#Region "CONNECT HISTORIAN SERVER"
    ''' <summary>
    ''' Returns the handle field whatever the outcome, so a failed connect gives back the earlier
    ''' value, or 0. Only a successful connect is logged.
    ''' </summary>
    Function ConnectPROFICY_HISTORIANServer(strOPCServerName As String, strOPCUserName As String, strOPCPassword As String, Optional blnMsgBoxAlert As Boolean = True, Optional ByRef FuncEx As Exception = Nothing) As Integer
        Try
            If IHUAPI.ihuConnect(strOPCServerName, strOPCUserName, strOPCPassword, ihuHandle) = ihuErrorCode.ihuOK Then
                WriteErrorLogFile("PROFICY_HISTORIANServer GET CONNECTED.")
            End If
        Catch ex As Exception
            If blnMsgBoxAlert = True Then
                MsgBox(ex.Message, MsgBoxStyle.Information)
            Else
                WriteErrorLogFile(ex.Message)
            End If
            FuncEx = ex
        End Try
        Return ihuHandle
    End Function

    ''' <summary>
    ''' Disconnects only while the field handle reports a live connection, then returns the field.
    ''' </summary>
    Function DisConnectPROFICY_HISTORIANServer(strOPCServerName As String, Optional blnMsgBoxAlert As Boolean = True, Optional ByRef FuncEx As Exception = Nothing) As Integer
        Try
            If IHUAPI.ihuIsServerConnected(ihuHandle) = True Then
                IHUAPI.ihuDisconnect(ihuHandle)
            End If
        Catch ex As Exception
            If blnMsgBoxAlert = True Then
                MsgBox(ex.Message, MsgBoxStyle.Information)
            Else
                WriteErrorLogFile(ex.Message)
            End If
            FuncEx = ex
        End Try
        Return ihuHandle
    End Function
#End Region

#Region "READ AND WRITE TAG VALUE FORM PROFICY HISTORIAN SERVER"

    ''' <summary>
    ''' Returns Nothing when the handle is not connected or when an exception is caught here. The
    ''' helpers catch their own errors, so a partly filled table can come back with FuncEx set.
    ''' </summary>
    Function ReadTagValue(MyTagDataTable As DataTable, dtpFromDate As String, dtpToDate As String, lngInterval As Long, ihuHandle As Integer, strDataPattern As String, objBackGroundWorker As BackgroundWorker, Optional blnMsgBoxAlert As Boolean = True, Optional ByRef FuncEx As Exception = Nothing) As DataTable
        Try

            If IHUAPI.ihuIsServerConnected(ihuHandle) = False Then
                Exit Function
            End If

            strProgress = "READING TAGS FROM PROFICY HISTORIAN SERVER"
            UpdateProgressBar(-1, 100, objBackGroundWorker)
            Historian_DT = New DataTable
            Historian_DT.Columns.Add("TagConfigId", GetType(Long))
            Historian_DT.Columns.Add("LogDateTime", GetType(DateTime))
            Historian_DT.Columns.Add("Value", GetType(String))
            Historian_DT.Columns.Add("Quality", GetType(String))

            ' Moves the start earlier: for sampled reads with an interval of 60 and a start of
            ' 10:00:00, the query begins at 09:59:00. In every other case it begins one second
            ' earlier, at 09:59:59. The time is then converted to UTC.
            If strDataPattern = "S" And lngInterval > 0 Then
                FromDate = New IHU_TIMESTAMP(DateAdd(DateInterval.Second, -lngInterval, Convert.ToDateTime(dtpFromDate)).ToUniversalTime)
            Else
                FromDate = New IHU_TIMESTAMP(DateAdd(DateInterval.Second, -1, Convert.ToDateTime(dtpFromDate)).ToUniversalTime)
            End If
            ' Both strings are parsed as local time and sent as UTC. The readers convert returned
            ' timestamps back to local time.
            ToDate = New IHU_TIMESTAMP(Convert.ToDateTime(dtpToDate).ToUniversalTime)

            ' One name per TagPath; an empty table yields no names.
            tags = (From row In MyTagDataTable.Rows Select CStr(row("TagPath"))).ToArray
            ''''FROM DATE TO DATE''''
            If strDataPattern = "R" Then
                ' Any pattern other than "R" goes to the sampled path, not only "S".
                GetRawData(MyTagDataTable, blnMsgBoxAlert, FuncEx)
            Else 'strDataPattern="S"
                GetSampleData(MyTagDataTable, lngInterval, blnMsgBoxAlert, FuncEx)
            End If
            ReadTagValue = Historian_DT
        Catch ex As Exception
            strErrorMessage = ex.Message & vbNewLine & vbNewLine & " SYSTEM BUSY PLEASE TRY AFTER 5 MINS."
            WriteErrorLogFile("ReadTagValue: " & strErrorMessage)
            If blnMsgBoxAlert = True Then MsgBox(strErrorMessage, MsgBoxStyle.Critical)
            FuncEx = ex
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection, reads the tag names from the server's tag cache by index, and
    ''' closes the connection in Finally, even after an error. Both columns hold the tag name.
    ''' </summary>
    Public Function PopulateTags(strServerName As String, strOPCUserName As String, strOPCPassword As String, Optional blnMsgBoxAlert As Boolean = True, Optional ByRef FuncEx As Exception = Nothing) As DataTable
        Dim dtTags As New DataTable
        Dim iTagCount = 0
        Dim tagName As String = String.Empty

        Try
            dtTags.Columns.Add("TagIndex", GetType(String))
            dtTags.Columns.Add("TagName", GetType(String))

            ihuHandle = ConnectPROFICY_HISTORIANServer(strServerName, strOPCUserName, strOPCPassword, blnMsgBoxAlert, FuncEx)
            If IHUAPI.ihuIsServerConnected(ihuHandle) = True Then

                ' On success iTagCount holds the cache size, so indices run from 0 to count - 1. A
                ' count of 0 gives an empty table.
                result = IHUAPI.ihuFetchTagCacheEx(ihuHandle, iTagCount)
                If result = ihuErrorCode.ihuOK Then
                    For iRow As Integer = 0 To iTagCount - 1
                        Try
                            tagName = String.Empty
                            ' Names that come back empty are skipped. An exception for one index
                            ' is swallowed, so the loop moves on to the next tag.
                            IHUAPI.ihuGetStringTagPropertyByIndex(iRow, ihuTagProperties.ihuTagPropertyName, tagName)
                            If tagName <> String.Empty Then
                                dtTags.Rows.Add()
                                dtTags.Rows(dtTags.Rows.Count - 1)("TagIndex") = tagName
                                dtTags.Rows(dtTags.Rows.Count - 1)("TagName") = tagName
                            End If
                        Catch ex As Exception

                        End Try

                    Next iRow
                End If
            End If

        Catch ex As Exception
            If blnMsgBoxAlert = True Then
                MsgBox(ex.Message, MsgBoxStyle.Information)
            Else
                WriteErrorLogFile(ex.Message)
            End If

            FuncEx = ex
        Finally
            If IHUAPI.ihuIsServerConnected(ihuHandle) = True Then
                DisConnectPROFICY_HISTORIANServer(CStr(ihuHandle))
            End If
        End Try

        Return dtTags
    End Function
    ''' <summary>
    ''' Reads every raw sample between FromDate and ToDate for each tag in turn, adding one row per
    ''' sample to Historian_DT.
    ''' </summary>
    Private Sub GetRawData(MyTagDataTable As DataTable, Optional blnMsgBoxAlert As Boolean = True, Optional ByRef FuncEx As Exception = Nothing)
        Try

            For Each strTagName As String In tags
                ' If no row matches this tag, lngTagConfigId keeps the value from the previous
                ' tag or the previous call. A quote in the tag name is doubled for the filter.
                dr = MyTagDataTable.Select("TagPath='" & strTagName.Replace("'", "''") & "'").FirstOrDefault()
                If Not dr Is Nothing Then
                    lngTagConfigId = dr("TagConfigId")
                End If
                ' The values array field is reused for every tag, and the result code is stored
                ' but not checked.
                result = IHUAPI.ihuReadRawDataByTime(ihuHandle, strTagName, FromDate, ToDate, values)

                If values IsNot Nothing Then
                    For i As Integer = 0 To values.Length - 1
                        dr = Historian_DT.NewRow
                        sample = values(i)
                        ' Each sample is disposed once its fields are copied into the row. Quality
                        ' is stored in the string column.
                        Using sample
                            dr("TagConfigId") = lngTagConfigId
                            If sample.ValueObject IsNot Nothing Then
                                dr("Value") = sample.ValueObject.ToString
                            Else
                                dr("Value") = "null"
                            End If
                            dr("LogDateTime") = modGeneralFunctions.TranslateDateTime(sample.TimeStamp.ToDateTime().ToLocalTime)
                            dr("Quality") = sample.Quality
                            Historian_DT.Rows.Add(dr)
                        End Using
                    Next i
                End If
            Next

        Catch ex As Exception
            If blnMsgBoxAlert = True Then
                MsgBox(ex.Message, MsgBoxStyle.Information)
            Else
                WriteErrorLogFile("GetRawData: " & ex.Message)
            End If
            FuncEx = ex
        End Try
    End Sub

    Dim intLogInterval As UInt32
    ''' <summary>
    ''' Asks for interpolated values at a fixed interval for all tags in one call. The samples for
    ''' each returned tag are then unpacked into rows.
    ''' </summary>
    Private Sub GetSampleData(MyTagDataTable As DataTable, lngInterval As Long, Optional blnMsgBoxAlert As Boolean = True, Optional ByRef FuncEx As Exception = Nothing)
        Try
            ' Converts seconds to milliseconds, so 60 becomes 60000. An interval over about
            ' 2,147,483 seconds, or a negative one, throws an overflow error, which the Catch
            ' below handles.
            intLogInterval = CUInt(CInt(lngInterval * 1000))

            result = IHUAPI.ihuRetrieveSampledData(ihuHandle, tags, FromDate, ToDate, ihuSamplingMode.ihuFixedIntervalInterpolated, 0, intLogInterval, tagvalues, errors)

            If tagvalues IsNot Nothing Then
                For j As Integer = 0 To tagvalues.Length - 1
                    retrievevalue = tagvalues(j)
                    ' Matches on the tag name the server returned rather than on the position in
                    ' tags, with quotes doubled for the filter.
                    dr = MyTagDataTable.Select("TagPath='" & retrievevalue.Tagname.Replace("'", "''") & "'").FirstOrDefault()
                    If Not dr Is Nothing Then
                        lngTagConfigId = dr("TagConfigId")
                    End If

                    Using retrievevalue
                        timestamps = retrievevalue.TimeStamps
                        samplevalues = retrievevalue.DataValues
                        comment = retrievevalue.Comments
                        percents = retrievevalue.PercentGoods

                        ' The timestamps and percents are read at the same index as the values, so
                        ' all three arrays are taken to have the same length.
                        For i As Integer = 0 To samplevalues.Length - 1
                            dr = Historian_DT.NewRow
                            dr("TagConfigId") = lngTagConfigId
                            If samplevalues(i).AsObject(retrievevalue.ValueDataType) IsNot Nothing Then
                                dr("Value") = samplevalues(i).AsObject(retrievevalue.ValueDataType)
                            Else
                                dr("Value") = "null"
                            End If
                            dr("LogDateTime") = modGeneralFunctions.TranslateDateTime(timestamps(i).ToDateTime().ToLocalTime)
                            ' For sampled data, Quality holds the percent-good figure rather than
                            ' the quality field that raw reads store.
                            dr("Quality") = percents(i)
                            Historian_DT.Rows.Add(dr)
                        Next i
                    End Using
                Next j
            End If

        Catch ex As Exception
            If blnMsgBoxAlert = True Then
                MsgBox(ex.Message, MsgBoxStyle.Information)
            Else
                WriteErrorLogFile(ex.Message)
            End If
            FuncEx = ex
        End Try
    End Sub
#End Region

End Class
