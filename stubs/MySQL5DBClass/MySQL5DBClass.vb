' Replaces the shop system's MySQL5DBClass library, which is not available:
' only the members that CRMModule calls, working through MySql.Data on the connection handed in.
Namespace POSControl
    Public Class CDBUtil
        Public Function List(ByVal strSQL As String, ByVal objCnn As MySqlConnection) As DataTable
            Return Fill(New MySqlCommand(strSQL, objCnn))
        End Function

        Public Sub sqlExecute(ByVal strSQL As String, ByVal objCnn As MySqlConnection)
            Dim cmd As New MySqlCommand(strSQL, objCnn)
            cmd.ExecuteNonQuery()
        End Sub

        Public Function GetDBList(ByVal strSQL As String, ByVal FieldName As String, ByVal objCnn As MySqlConnection) As String
            Dim values As New List(Of String)
            For Each dr As DataRow In List(strSQL, objCnn).Rows
                values.Add(dr(FieldName).ToString)
            Next
            Return String.Join(",", values)
        End Function

        Friend Shared Function Fill(ByVal cmd As MySqlCommand) As DataTable
            Dim dt As New DataTable
            Dim da As New MySqlDataAdapter(cmd)
            da.Fill(dt)
            Return dt
        End Function
    End Class

    Public Class CPreferences
        Public Function PropertyInfo(ByVal PropertyID As Integer, ByVal objCnn As MySqlConnection) As DataTable
            Dim cmd As New MySqlCommand("SELECT * FROM Property WHERE PropertyID=@PropertyID", objCnn)
            cmd.Parameters.AddWithValue("@PropertyID", PropertyID)
            Return CDBUtil.Fill(cmd)
        End Function
    End Class
End Namespace

Namespace GlobalFunctions
    Public Class MyDateTime
        Private c_cultureInformation As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

        ' An SQL date literal, or "InvalidDate" for a day that does not exist.
        Public Function FormatDate(ByVal DayValue As Integer, ByVal MonthValue As Integer, ByVal YearValue As Integer) As String
            Try
                Return SQLDate(New Date(YearValue, MonthValue, DayValue))
            Catch ex As ArgumentOutOfRangeException
                Return "InvalidDate"
            End Try
        End Function

        Public Function FormatDateTime(ByVal DateValue As Object, ByVal FormatType As String) As String
            If FormatType = "DateOnly" Then
                Return CDate(DateValue).ToString("yyyy-MM-dd", c_cultureInformation)
            End If
            Return CDate(DateValue).ToString("yyyy-MM-dd HH:mm:ss", c_cultureInformation)
        End Function

        Public Function CurrentDate() As String
            Return SQLDate(Date.Today)
        End Function

        Private Function SQLDate(ByVal DateValue As Date) As String
            Return "{ d '" & DateValue.ToString("yyyy-MM-dd", c_cultureInformation) & "' }"
        End Function
    End Class
End Namespace
