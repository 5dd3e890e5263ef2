' Searches the members whose first name holds the text given on the command line (none: all members),
' prints their list, then the SMS campaign data set for those with a mobile, as the back office pages do.
Module Program
    Sub Main(ByVal args As String())
        Dim cnn As New MySqlConnection(If(Environment.GetEnvironmentVariable("CRM_CONNECTION"), "Server=127.0.0.1;Port=3306;Database=crm;Uid=crm;Pwd=crm;SslMode=None"))
        cnn.Open()
        Dim crm As New CRMModule

        Dim groups As New ListBox
        groups.Items.Add(New ListItem("All groups", "-1") With {.Selected = True})
        Dim ids As String = ""
        Dim members As DataTable = crm.SearchMember(ids, groups, "", If(args.Length > 0, args(0), ""), "", "", "", 0, "", 0, "", "", "", "", "", "", "", "", {}, {}, {}, 0, New ListBox, "", 0, False, 0, cnn)

        Dim emails As String = ""
        Dim validEmails As Integer = 0
        Dim mobiles As String = "-1"
        Dim mobileCount As Integer = 0
        For Each row As DataRow In crm.GenMemberData(emails, validEmails, mobiles, mobileCount, members, cnn).Rows
            Console.WriteLine(String.Join(" | ", row.ItemArray))
        Next
        Console.WriteLine("E-mails: " & emails & " (" & validEmails & " valid)")
        Console.WriteLine("Mobiles: " & mobiles & " (" & mobileCount & ")")

        Dim columns As New ListBox
        columns.Items.Add(New ListItem("First name", "-100"))
        Dim sms As DataSet = crm.SMSXMLData("Example", Choice("0"), New RadioButton With {.Checked = True}, New RadioButton, New RadioButton, Choice("-100"), "", "", "", Choice("1"), "0", columns, Choice("0"), 0, {}, mobiles, cnn)
        Console.WriteLine(sms.GetXml())
    End Sub

    Private Function Choice(ByVal value As String) As DropDownList
        Dim list As New DropDownList
        list.Items.Add(New ListItem(value, value))
        Return list
    End Function
End Module
