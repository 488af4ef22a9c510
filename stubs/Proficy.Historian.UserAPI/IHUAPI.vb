' Stand-in for the Proficy Historian User API (Proficy.Historian.UserAPI) and its server: the members clsPROFICY_HISTORIAN_API calls, over a local archive file.
Imports System.Configuration
Imports System.Globalization
Imports System.IO

Namespace Proficy.Historian.UserAPI
    Public Enum ihuErrorCode
        ihuOK = 0
        ihuSTATUS_FAILED = -1
        ihuSTATUS_NOT_CONNECTED = -3
        ihuSTATUS_NOT_VALID_USER = -12
        ihuSTATUS_NO_DATA = -13
    End Enum

    Public Enum ihuTagProperties
        ihuTagPropertyName = 1
    End Enum

    Public Enum ihuSamplingMode
        ihuFixedIntervalInterpolated = 4
    End Enum

    Public Enum ihuDataType
        ihuDoubleFloat = 4
    End Enum

    Public Structure IHU_TIMESTAMP
        Private ReadOnly dtUtc As DateTime
        Public Sub New(ByVal dtTime As DateTime)
            dtUtc = If(dtTime.Kind = DateTimeKind.Local, dtTime.ToUniversalTime, DateTime.SpecifyKind(dtTime, DateTimeKind.Utc))
        End Sub
        Public Function ToDateTime() As DateTime
            Return dtUtc
        End Function
    End Structure

    Public Class IHU_COMMENT
        Public Comment As String
    End Class

    ''' <summary>
    ''' One value of a sampled read; Nothing when the archive has no value to give.
    ''' </summary>
    Public Structure ihuValue
        Public Value As Double?
        Public Function AsObject(ByVal enmDataType As ihuDataType) As Object
            If Value.HasValue Then Return Value.Value
            Return Nothing
        End Function
    End Structure

    Public Class IHU_DATA_SAMPLE
        Implements IDisposable
        Public TimeStamp As IHU_TIMESTAMP
        Public ValueObject As Object
        Public Quality As Integer
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class IHU_RETRIEVED_DATA_VALUES
        Implements IDisposable
        Public Tagname As String
        Public ValueDataType As ihuDataType = ihuDataType.ihuDoubleFloat
        Public TimeStamps As IHU_TIMESTAMP()
        Public DataValues As ihuValue()
        Public Comments As IHU_COMMENT()()
        Public PercentGoods As Single()
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' The server named in ihuConnect is the archive file "server.csv" in ArchiveFolder (the
    ''' appSettings key HistorianArchiveFolder, else the program's folder). Each line is
    ''' "tag,yyyy-MM-dd HH:mm:ss (UTC),value[,quality]", quality 192 (good) when left out.
    ''' </summary>
    Public Class IHUAPI
        Public Const GoodQuality As Integer = 192
        Public Shared ArchiveFolder As String = If(ConfigurationManager.AppSettings("HistorianArchiveFolder"), AppDomain.CurrentDomain.BaseDirectory)

        Private Class ArchiveSample
            Public Tag As String
            Public Time As DateTime
            Public Value As Double?
            Public Quality As Integer
        End Class

        Private Shared ReadOnly objConnections As New Dictionary(Of Integer, List(Of ArchiveSample))
        Private Shared intNextHandle As Integer = 1
        Private Shared strTagCache As New List(Of String)

        ''' <summary>
        ''' strUserName and strPassword are ignored and no user is ever rejected with
        ''' ihuSTATUS_NOT_VALID_USER; the real User API checks these credentials against the
        ''' historian server before it hands out a handle.
        ''' </summary>
        Public Shared Function ihuConnect(ByVal strServer As String, ByVal strUserName As String, ByVal strPassword As String, ByRef intHandle As Integer) As ihuErrorCode
            Dim strFile As String = Path.Combine(ArchiveFolder, strServer & ".csv")
            If Not File.Exists(strFile) Then Return ihuErrorCode.ihuSTATUS_NOT_CONNECTED
            Dim objSamples As New List(Of ArchiveSample)
            For Each strLine As String In File.ReadAllLines(strFile)
                Dim strParts() As String = strLine.Split(","c)
                If strParts.Length < 3 Then Continue For
                Dim dblValue As Double
                objSamples.Add(New ArchiveSample With {
                    .Tag = strParts(0).Trim,
                    .Time = DateTime.SpecifyKind(DateTime.ParseExact(strParts(1).Trim, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture), DateTimeKind.Utc),
                    .Value = If(Double.TryParse(strParts(2), NumberStyles.Float, CultureInfo.InvariantCulture, dblValue), dblValue, CType(Nothing, Double?)),
                    .Quality = If(strParts.Length > 3, CInt(strParts(3)), GoodQuality)})
            Next
            SyncLock objConnections
                intHandle = intNextHandle
                intNextHandle += 1
                objConnections(intHandle) = objSamples.OrderBy(Function(s) s.Time).ToList
            End SyncLock
            Return ihuErrorCode.ihuOK
        End Function

        Public Shared Function ihuIsServerConnected(ByVal intHandle As Integer) As Boolean
            SyncLock objConnections
                Return objConnections.ContainsKey(intHandle)
            End SyncLock
        End Function

        Public Shared Function ihuDisconnect(ByVal intHandle As Integer) As ihuErrorCode
            SyncLock objConnections
                Return If(objConnections.Remove(intHandle), ihuErrorCode.ihuOK, ihuErrorCode.ihuSTATUS_NOT_CONNECTED)
            End SyncLock
        End Function

        Private Shared Function Archive(ByVal intHandle As Integer) As List(Of ArchiveSample)
            SyncLock objConnections
                Dim objSamples As List(Of ArchiveSample) = Nothing
                objConnections.TryGetValue(intHandle, objSamples)
                Return objSamples
            End SyncLock
        End Function

        ''' <summary>
        ''' Loads the names of every tag of the archive into the tag cache.
        ''' </summary>
        Public Shared Function ihuFetchTagCacheEx(ByVal intHandle As Integer, ByRef intCount As Integer) As ihuErrorCode
            Dim objSamples As List(Of ArchiveSample) = Archive(intHandle)
            If objSamples Is Nothing Then Return ihuErrorCode.ihuSTATUS_NOT_CONNECTED
            strTagCache = objSamples.Select(Function(s) s.Tag).Distinct.ToList
            intCount = strTagCache.Count
            Return ihuErrorCode.ihuOK
        End Function

        ''' <summary>
        ''' enmProperty is ignored, so this always gives the tag name; the real User API returns
        ''' whichever tag property is asked for.
        ''' </summary>
        Public Shared Function ihuGetStringTagPropertyByIndex(ByVal intIndex As Integer, ByVal enmProperty As ihuTagProperties, ByRef strValue As String) As ihuErrorCode
            If intIndex < 0 OrElse intIndex >= strTagCache.Count Then Return ihuErrorCode.ihuSTATUS_FAILED
            strValue = strTagCache(intIndex)
            Return ihuErrorCode.ihuOK
        End Function

        ''' <summary>
        ''' The raw samples of the tag from objStart to objEnd, both included.
        ''' </summary>
        Public Shared Function ihuReadRawDataByTime(ByVal intHandle As Integer, ByVal strTagName As String, ByVal objStart As IHU_TIMESTAMP, ByVal objEnd As IHU_TIMESTAMP, ByRef objValues As IHU_DATA_SAMPLE()) As ihuErrorCode
            Dim objSamples As List(Of ArchiveSample) = Archive(intHandle)
            objValues = Nothing
            If objSamples Is Nothing Then Return ihuErrorCode.ihuSTATUS_NOT_CONNECTED
            objValues = (From s In objSamples Where s.Tag = strTagName AndAlso s.Time >= objStart.ToDateTime AndAlso s.Time <= objEnd.ToDateTime
                         Select New IHU_DATA_SAMPLE With {.TimeStamp = New IHU_TIMESTAMP(s.Time), .ValueObject = If(s.Value.HasValue, CObj(s.Value.Value), Nothing), .Quality = s.Quality}).ToArray
            Return If(objValues.Length = 0, ihuErrorCode.ihuSTATUS_NO_DATA, ihuErrorCode.ihuOK)
        End Function

        ''' <summary>
        ''' For each tag, one value every intIntervalMs after objStart up to objEnd, interpolated
        ''' linearly between the raw samples around it (none before the first or after the last
        ''' sample). The percent good of each interval is the share of good samples in it, or of
        ''' the two samples interpolated between when it holds none.
        ''' </summary>
        Public Shared Function ihuRetrieveSampledData(ByVal intHandle As Integer, ByVal strTags As String(), ByVal objStart As IHU_TIMESTAMP, ByVal objEnd As IHU_TIMESTAMP, ByVal enmMode As ihuSamplingMode, ByVal intNumberOfSamples As Integer, ByVal intIntervalMs As UInt32, ByRef objTagValues As IHU_RETRIEVED_DATA_VALUES(), ByRef enmErrors As ihuErrorCode()) As ihuErrorCode
            ' enmMode and intNumberOfSamples are ignored: every call interpolates linearly at
            ' intIntervalMs. The real User API computes the values according to the sampling mode
            ' it is given.
            Dim objSamples As List(Of ArchiveSample) = Archive(intHandle)
            objTagValues = Nothing
            If objSamples Is Nothing Then Return ihuErrorCode.ihuSTATUS_NOT_CONNECTED
            If intIntervalMs = 0 Then Return ihuErrorCode.ihuSTATUS_FAILED
            Dim objResults As New List(Of IHU_RETRIEVED_DATA_VALUES)
            Dim enmTagErrors As New List(Of ihuErrorCode)
            For Each strTag As String In strTags
                Dim objTagSamples As List(Of ArchiveSample) = objSamples.Where(Function(s) s.Tag = strTag AndAlso s.Value.HasValue).ToList
                Dim objTimes As New List(Of IHU_TIMESTAMP), objValues As New List(Of ihuValue), sngPercents As New List(Of Single)
                Dim dtTime As DateTime = objStart.ToDateTime.AddMilliseconds(intIntervalMs)
                While dtTime <= objEnd.ToDateTime
                    Dim dtFrom As DateTime = dtTime.AddMilliseconds(-intIntervalMs), dtTo As DateTime = dtTime
                    Dim objBefore As ArchiveSample = objTagSamples.LastOrDefault(Function(s) s.Time <= dtTo)
                    Dim objAfter As ArchiveSample = objTagSamples.FirstOrDefault(Function(s) s.Time >= dtTo)
                    Dim objValue As New ihuValue
                    Dim objUsed As New List(Of ArchiveSample)
                    If objBefore IsNot Nothing AndAlso objAfter IsNot Nothing Then
                        Dim dblSpan As Double = (objAfter.Time - objBefore.Time).TotalMilliseconds
                        objValue.Value = If(dblSpan = 0, objBefore.Value.Value, objBefore.Value.Value + (objAfter.Value.Value - objBefore.Value.Value) * (dtTo - objBefore.Time).TotalMilliseconds / dblSpan)
                        objUsed.AddRange({objBefore, objAfter})
                    End If
                    Dim objInInterval As List(Of ArchiveSample) = objTagSamples.Where(Function(s) s.Time > dtFrom AndAlso s.Time <= dtTo).ToList
                    If objInInterval.Count > 0 Then objUsed = objInInterval
                    objTimes.Add(New IHU_TIMESTAMP(dtTime))
                    objValues.Add(objValue)
                    sngPercents.Add(If(objUsed.Count = 0, 0, CSng(100 * objUsed.Where(Function(s) s.Quality = GoodQuality).Count / objUsed.Count)))
                    dtTime = dtTime.AddMilliseconds(intIntervalMs)
                End While
                ' Comments holds one Nothing entry per timestamp, because this stub keeps no
                ' comments; the real archive returns the comments stored against the data.
                objResults.Add(New IHU_RETRIEVED_DATA_VALUES With {.Tagname = strTag, .TimeStamps = objTimes.ToArray, .DataValues = objValues.ToArray,
                               .Comments = New IHU_COMMENT(objTimes.Count - 1)() {}, .PercentGoods = sngPercents.ToArray})
                enmTagErrors.Add(If(objTagSamples.Count = 0, ihuErrorCode.ihuSTATUS_NO_DATA, ihuErrorCode.ihuOK))
            Next
            objTagValues = objResults.ToArray
            enmErrors = enmTagErrors.ToArray
            Return ihuErrorCode.ihuOK
        End Function
    End Class
End Namespace
