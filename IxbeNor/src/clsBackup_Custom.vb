Imports System.Data.SqlClient

Namespace Global.DranoLor_BTR
    ''' <summary>
    ''' Runs a backup schedule's custom function: the stored procedure named strCustomFunction, on
    ''' strConnectionString, with strMessage as its @Message parameter.
    ''' </summary>
    Public Class clsBackup_Custom
        Public Sub New(ByVal strCustomFunction As String, ByVal strMessage As String, ByVal strConnectionString As String)
            Try
                Using objConnection As New SqlConnection(strConnectionString), objCommand As New SqlCommand(strCustomFunction, objConnection)
                    objCommand.CommandType = CommandType.StoredProcedure
                    objCommand.Parameters.AddWithValue("@Message", strMessage)
                    objConnection.Open()
                    objCommand.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                GarviVio.UpdateScheduleLog("CUSTOM FUNCTION " & strCustomFunction & ": - " & GarviVio.ReplaceStr1(ex.Message), "Schedule")
            End Try
        End Sub
    End Class
End Namespace
