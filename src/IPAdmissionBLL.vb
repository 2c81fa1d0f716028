Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' In-patient admission data for the in-patient pages, read from the database that Web.config's
    ''' connection string "IP" names.
    ''' </summary>
    Public Class IPAdmissionBLL

        ''' <summary>
        ''' Returns the discharge requests of one hospital raised on the given day, one row each,
        ''' with each status step's time (null while that step is pending) and the discharge bill's
        ''' number, mode and serial.
        ''' </summary>
        Public Function GetDischargeStatus(ByVal hoCode As String, ByVal day As Date) As DataTable
            Dim dtStatus As New DataTable
            Using cn As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("IP").ConnectionString)
                Dim cmd As New NpgsqlCommand("SELECT * FROM discharge_request WHERE ho_code = @ho AND req_date::date = @day", cn)
                cmd.Parameters.AddWithValue("ho", hoCode)
                cmd.Parameters.AddWithValue("day", day.Date)
                Dim da As New NpgsqlDataAdapter(cmd)
                da.Fill(dtStatus)
            End Using
            Return dtStatus
        End Function
    End Class
End Namespace
