''' <summary>
''' Application set-up read from the configuration database.
''' </summary>
Public Module modProjectFuntion
    ''' <summary>
    ''' Loads ApplicationSetup_DT and counts the configured tags. The licensed tag count comes only
    ''' from a licence, so it is not touched here.
    ''' </summary>
    Public Sub CheckApplicationSetup(Optional ByVal blnMsgBoxAlert As Boolean = True)
        ApplicationSetup_DT = GetSQLiteDataTable("SELECT * FROM ApplicationSetup", strConfigDBName, blnMsgBoxAlert)
        intConfiguredTagCount = Val(GetSQLiteDataString("SELECT COUNT(*) FROM Tag_Configuration", strConfigDBName) & "")
    End Sub

    ''' <summary>
    ''' Returns strVersion when it is the application version configured in ApplicationSetup, else
    ''' an empty string.
    ''' </summary>
    Public Function CheckApplicationVersion(ByVal strVersion As String) As String
        Dim dtSetup As DataTable = GetSQLiteDataTable("SELECT ApplicationVersion FROM ApplicationSetup", strConfigDBName, False)
        If dtSetup IsNot Nothing AndAlso dtSetup.Rows.Count > 0 AndAlso dtSetup.Rows(0)("ApplicationVersion") & "" = strVersion Then
            Return strVersion
        End If
        Return String.Empty
    End Function
End Module
