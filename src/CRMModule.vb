Imports MySql.Data.MySqlClient

Public Class CRMModule
    ''' <summary>
    ''' Database helper for the whole class. Every query here goes through its List or sqlExecute
    ''' calls, except one GetDBList call and the parameterised member search. Each call uses the
    ''' connection the caller passes in. List results are read as DataTables.
    ''' </summary>
    Private objDB As New MySQL5DBClass.POSControl.CDBUtil
    ''' <summary>
    ''' Date helper used for CurrentDate, FormatDate and FormatDateTime. Some of its results are
    ''' pasted straight into SQL text and others into display cells, so its output format must suit
    ''' both places.
    ''' </summary>
    Private DateTimeUtil As New MySQL5DBClass.GlobalFunctions.MyDateTime

    ''' <summary>
    ''' Builds a DataSet with three tables. Config holds one row. Property holds one row per contact
    ''' column. Contact holds one row per member. The control arguments are typed Object and read
    ''' late bound. EventType, CouponType, BeforeAfter and DateColumn need SelectedItem.Value. The
    ''' radios need Checked. SelColListSMS needs Items with Value and Text. Property rows and
    ''' Contact columns are created before the member loop, because that loop assigns cells by
    ''' column name.
    ''' </summary>
    Public Function SMSXMLData(ByVal EventName As String, ByVal EventType As Object, ByVal RadioSendDate1 As Object, ByVal RadioSendDate2 As Object, ByVal RadioSendDate3 As Object, ByVal DateColumn As Object, ByVal SendDate_Year As String, ByVal SendDate_Month As String, ByVal SendDate_Day As String, ByVal BeforeAfter As Object, ByVal ScheduleDateValue As String, ByVal SelColListSMS As Object, ByVal CouponType As Object, ByVal CouponReuse As Integer, ByVal CouponList As String(), ByVal MemberMobileIDList As String, ByVal objCnn As MySqlConnection) As DataSet
        ' The invariant culture makes every date string come out as yyyy-MM-dd with ASCII digits,
        ' whatever the server's regional settings are.
        Dim c_cultureInformation As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Dim ds As New DataSet
        Dim dtConfig As New DataTable
        Dim dtProperty As New DataTable
        ' Contact columns grow in step with Property rows. Each Property Name is meant to match a
        ' Contact column name.
        Dim dtContact As New DataTable

        'Coupon Part
        Dim dtCouponInfo As DataTable = GetCouponInfo(CouponType.SelectedItem.Value, objCnn)
        'End Coupon Part

        dtConfig.Columns.Add("EventName", Type.GetType("System.String"))
        ' EventType comes from the selected item's Value, converted to text.
        dtConfig.Columns.Add("EventType", Type.GetType("System.String"))
        ' MultiSchedule is an Int32 flag, 0 or 1, set from the send-date radios below.
        dtConfig.Columns.Add("MultiSchedule", Type.GetType("System.Int32"))
        Dim drC As DataRow
        drC = dtConfig.NewRow
        drC("EventName") = EventName
        drC("EventType") = EventType.SelectedItem.Value.ToString
        ' Only RadioSendDate1 decides the flag. It gives 0, and the fixed-date and per-member-date
        ' choices both give 1.
        If RadioSendDate1.Checked = True Then
            drC("MultiSchedule") = 0
        Else
            drC("MultiSchedule") = 1
        End If
        dtConfig.Rows.Add(drC)

        dtProperty.Columns.Add("Name", Type.GetType("System.String"))
        dtProperty.Columns.Add("Label", Type.GetType("System.String"))
        dtProperty.Columns.Add("List", Type.GetType("System.Int32"))
        dtProperty.Columns.Add("Param", Type.GetType("System.Int32"))
        ' MobileNo is always the first Property row and the first Contact column. Both its List
        ' and Param flags are 1.
        drC = dtProperty.NewRow
        drC("Name") = "MobileNo"
        drC("Label") = "Mobile Number"
        drC("List") = 1
        drC("Param") = 1
        dtProperty.Rows.Add(drC)

        dtContact.Columns.Add("MobileNo", Type.GetType("System.String"))
        Dim strSelUDD As String = ""
        ' The two branches differ only in SendDate's List flag: 0 under RadioSendDate1, 1
        ' otherwise. The SendDate Contact column is added in both cases.
        If RadioSendDate1.Checked = True Then
            drC = dtProperty.NewRow
            drC("Name") = "SendDate"
            drC("Label") = "Send Date"
            drC("List") = 0
            drC("Param") = 0
            dtProperty.Rows.Add(drC)
            dtContact.Columns.Add("SendDate", Type.GetType("System.String"))
        Else
            drC = dtProperty.NewRow
            drC("Name") = "SendDate"
            drC("Label") = "Send Date"
            drC("List") = 1
            drC("Param") = 0
            dtProperty.Rows.Add(drC)
            dtContact.Columns.Add("SendDate", Type.GetType("System.String"))
        End If

        'Coupon Property (Additional)
        Dim dCouponExpDateImportString As String = ""
        ' Coupon columns exist only when GetCouponInfo returned at least one row for the selected
        ' voucher type. The per-member coupon block below tests the same count, so it never writes
        ' to a missing CouponNo column.
        If dtCouponInfo.Rows.Count > 0 Then
            drC = dtProperty.NewRow
            drC("Name") = "CouponNo"
            drC("Label") = "Coupon Number"
            drC("List") = 1
            drC("Param") = 1
            dtProperty.Rows.Add(drC)
            dtContact.Columns.Add("CouponNo", Type.GetType("System.String"))

            ' Only the first coupon row's ExpireDate is examined. When it is a date, one formatted
            ' string is built here and later copied to every Contact row.
            If IsDate(dtCouponInfo.Rows(0)("ExpireDate")) = True Then
                Dim dCouponExpDate As Date = New Date(1, 1, 1)
                drC = dtProperty.NewRow
                drC("Name") = "CouponExpireDate"
                drC("Label") = "Coupon Expire Date"
                drC("List") = 1
                drC("Param") = 1
                dtProperty.Rows.Add(drC)
                dtContact.Columns.Add("CouponExpireDate", Type.GetType("System.String"))

                dCouponExpDate = CDate(dtCouponInfo.Rows(0)("ExpireDate"))
                ' The expiry string is formatted once, outside the member loop. An empty string
                ' later means no CouponExpireDate column was added.
                dCouponExpDateImportString = dCouponExpDate.ToString("yyyy-MM-dd", c_cultureInformation)
            End If
        End If
        'End Coupon Property (Additional)

        For i As Integer = 0 To SelColListSMS.Items.Count - 1
            ' One Property row per selected column. A positive Value is a UDDID of a user-defined
            ' field. A non-positive Value is a fixed member-field code handled in the Else branch.
            drC = dtProperty.NewRow
            If SelColListSMS.Items(i).Value > 0 Then
                ' Reads the field definition to get its name and type. The name has spaces
                ' replaced by underscores, so the Property Name and the Contact column agree. For
                ' example, "Shoe Size" becomes "Shoe_Size".
                Dim dtUDD As DataTable = objDB.List("select * from UserDefineData where UDDID=" & SelColListSMS.Items(i).Value.ToString, objCnn)
                drC("Name") = Replace(dtUDD.Rows(0)("UDDName"), " ", "_")
                strSelUDD = strSelUDD & "," & dtUDD.Rows(0)("UDDID").ToString

                ' Types 1, 2 and 5 all become String columns, because values are converted to text
                ' in the member loop. Any other type adds no Contact column, although its Property
                ' row is still added below.
                Select Case dtUDD.Rows(0)("UDDTypeID")
                    Case 1  'String
                        dtContact.Columns.Add(Replace(dtUDD.Rows(0)("UDDName"), " ", "_"), Type.GetType("System.String"))
                    Case 2  'Numeric
                        dtContact.Columns.Add(Replace(dtUDD.Rows(0)("UDDName"), " ", "_"), Type.GetType("System.String"))
                    Case 5  'Date
                        dtContact.Columns.Add(Replace(dtUDD.Rows(0)("UDDName"), " ", "_"), Type.GetType("System.String"))
                End Select
            Else
                ' The fixed codes -100 to -96 map to FirstName, LastName, Birthday, Expiration and
                ' Note. The member loop uses the same codes to fill these columns.
                Select Case SelColListSMS.Items(i).Value
                    Case -100
                        drC("Name") = "FirstName"
                        dtContact.Columns.Add("FirstName", Type.GetType("System.String"))
                    Case -99
                        drC("Name") = "LastName"
                        dtContact.Columns.Add("LastName", Type.GetType("System.String"))
                    Case -98
                        drC("Name") = "Birthday"
                        dtContact.Columns.Add("Birthday", Type.GetType("System.String"))
                    Case -97
                        drC("Name") = "Expiration"
                        dtContact.Columns.Add("Expiration", Type.GetType("System.String"))
                    Case -96
                        drC("Name") = "Note"
                        dtContact.Columns.Add("Note", Type.GetType("System.String"))
                End Select
            End If
            ' Label comes from the list item's Text for both kinds of column. List and Param are 1
            ' for every selected column.
            drC("Label") = SelColListSMS.Items(i).Text
            drC("List") = 1
            drC("Param") = 1
            dtProperty.Rows.Add(drC)
        Next

        ' MemberMobileIDList is spliced into an IN list, so it must be comma-separated member ids.
        ' Deleted members are dropped here, even if their ids are listed.
        Dim dtMemberReader As DataTable = objDB.List("select m.* from Members m where m.Deleted=0 AND m.MemberID IN (" & MemberMobileIDList & ")", objCnn)
        ' Scratch date reused across members and branches for schedule dates, birthdays and
        ' user-defined date values.
        Dim dMemberExpDate As Date = New Date(1, 1, 1)
        ' Stays an empty string. Any member whose send date cannot be worked out gets an empty
        ' SendDate cell.
        Dim dateComp As String = ""
        Dim SendDateRuleOp As Integer
        For i As Integer = 0 To dtMemberReader.Rows.Count - 1
            ' Reset for every member, because the date branches multiply SendDateRuleOp in place.
            ' With BeforeAfter -1 and ScheduleDateValue 7, each member gets -7 days. Without the
            ' reset, the second member would get -49.
            SendDateRuleOp = BeforeAfter.SelectedItem.Value
            drC = dtContact.NewRow
            ' The mobile number is copied for every member, whatever columns were selected.
            drC("MobileNo") = dtMemberReader.Rows(i)("MemberMobile")

            'Coupon Additional
            If dtCouponInfo.Rows.Count > 0 Then
                ' With CouponReuse 0, coupons go out in member order, one per member. Members
                ' beyond CouponList's length get no CouponNo, so the cell stays DBNull. Any other
                ' CouponReuse value gives every member CouponList(0).
                If CouponReuse = 0 Then
                    If i < CouponList.Length Then
                        drC("CouponNo") = CouponList(i)
                    End If
                Else
                    drC("CouponNo") = CouponList(0)
                End If
                ' Only set when the first coupon row carried a valid expiry date, which is also
                ' when the column was created.
                If dCouponExpDateImportString <> "" Then
                    drC("CouponExpireDate") = dCouponExpDateImportString
                End If
            End If
            'End Coupon Additional

            If RadioSendDate2.Checked = True Then
                ' RadioSendDate2 uses one fixed date for all members. It is built from the year,
                ' month and day strings, which VB converts to Integer for the Date constructor.
                Dim dtSendDate As New Date(SendDate_Year, SendDate_Month, SendDate_Day)
                drC("SendDate") = dtSendDate.ToString("yyyy-MM-dd", c_cultureInformation)
            ElseIf RadioSendDate3.Checked = True Then
                ' RadioSendDate3 works out a date per member from the column chosen in DateColumn:
                ' -100 means birthday, -99 means expiration, and any other value is a UDDID.
                If DateColumn.SelectedItem.Value = -100 Then    'Birthday'
                    If IsDate(dtMemberReader.Rows(i)("MemberBirthDay")) = True Then
                        ' The offset is applied only when ScheduleDateValue is numeric and not
                        ' zero. A non-numeric value or 0 uses the stored date unchanged.
                        If IsNumeric(ScheduleDateValue) Then
                            If CInt(ScheduleDateValue) = 0 Then
                                dMemberExpDate = CDate(dtMemberReader.Rows(i)("MemberBirthDay"))
                            Else
                                ' BeforeAfter supplies the sign, or a multiplier. For example, -1
                                ' times a ScheduleDateValue of 3 gives -3, so the send date falls
                                ' three days before the birthday.
                                SendDateRuleOp = SendDateRuleOp * CInt(ScheduleDateValue)
                                dMemberExpDate = DateAdd("d", SendDateRuleOp, dtMemberReader.Rows(i)("MemberBirthDay"))
                            End If
                        Else
                            dMemberExpDate = CDate(dtMemberReader.Rows(i)("MemberBirthDay"))
                        End If

                        ' Only the month and day are kept, placed in the current year, so a
                        ' birthday recurs every year. Day 29 of month 2 is mapped to day 28, which
                        ' keeps the Date constructor valid in non-leap years.
                        If Month(dMemberExpDate) = 2 And Day(dMemberExpDate) = 29 Then
                            Dim dSendDate As Date = New Date(Year(Date.Now), 2, 28)
                            drC("SendDate") = dSendDate.ToString("yyyy-MM-dd", c_cultureInformation)
                        Else
                            Dim dSendDate As Date = New Date(Year(Date.Now), Month(dMemberExpDate), Day(dMemberExpDate))
                            drC("SendDate") = dSendDate.ToString("yyyy-MM-dd", c_cultureInformation)
                        End If
                    Else
                        ' A member with no valid birthday gets an empty SendDate.
                        drC("SendDate") = dateComp
                    End If
                ElseIf DateColumn.SelectedItem.Value = -99 Then    'Expiration
                    ' Same rule as the birthday path, including the offset and the current-year
                    ' projection, but read from MemberExpiration.
                    If IsDate(dtMemberReader.Rows(i)("MemberExpiration")) = True Then
                        If IsNumeric(ScheduleDateValue) Then
                            If CInt(ScheduleDateValue) = 0 Then
                                dMemberExpDate = CDate(dtMemberReader.Rows(i)("MemberExpiration"))
                            Else
                                SendDateRuleOp = SendDateRuleOp * CInt(ScheduleDateValue)
                                dMemberExpDate = DateAdd("d", SendDateRuleOp, dtMemberReader.Rows(i)("MemberExpiration"))
                            End If
                        Else
                            dMemberExpDate = CDate(dtMemberReader.Rows(i)("MemberExpiration"))
                        End If

                        If Month(dMemberExpDate) = 2 And Day(dMemberExpDate) = 29 Then
                            Dim dSendDate As Date = New Date(Year(Date.Now), 2, 28)
                            drC("SendDate") = dSendDate.ToString("yyyy-MM-dd", c_cultureInformation)
                        Else
                            Dim dSendDate As Date = New Date(Year(Date.Now), Month(dMemberExpDate), Day(dMemberExpDate))
                            drC("SendDate") = dSendDate.ToString("yyyy-MM-dd", c_cultureInformation)
                        End If
                    Else
                        drC("SendDate") = dateComp
                    End If
                Else    'Customize Dynamic Column
                    ' Reads this member's stored value for the user-defined field chosen in
                    ' DateColumn. The join with the definition table restricts it to member values
                    ' (MemberOrStaff 1).
                    Dim dtUDDValue As DataTable = objDB.List("select * from UserDefineValue a, UserDefineData b where a.UDDID=b.UDDID AND a.UDDID=" & DateColumn.SelectedItem.Value & " AND MemberStaffID=" & dtMemberReader.Rows(i)("MemberID").ToString & " AND a.MemberOrStaff=b.MemberOrStaff AND a.MemberOrStaff=1", objCnn)
                    If dtUDDValue.Rows.Count > 0 Then
                        If IsDate(dtUDDValue.Rows(0)("UDVDate")) = True Then
                            If IsNumeric(ScheduleDateValue) Then
                                If CInt(ScheduleDateValue) = 0 Then
                                    dMemberExpDate = CDate(dtUDDValue.Rows(0)("UDVDate"))
                                Else
                                    SendDateRuleOp = SendDateRuleOp * CInt(ScheduleDateValue)
                                    dMemberExpDate = DateAdd("d", SendDateRuleOp, dtUDDValue.Rows(0)("UDVDate"))
                                End If
                            Else
                                dMemberExpDate = CDate(dtUDDValue.Rows(0)("UDVDate"))
                            End If

                            ' Unlike the birthday and expiration paths, the user-defined date
                            ' keeps its own year. The offset-adjusted date is formatted as it is,
                            ' with no projection into the current year.
                            drC("SendDate") = dMemberExpDate.ToString("yyyy-MM-dd", c_cultureInformation)
                        Else
                            drC("SendDate") = dateComp
                        End If
                    Else
                        ' A member with no stored value for the chosen field gets an empty
                        ' SendDate.
                        Dim dtUDD_Validate As DataTable = objDB.List("select * from UserDefineData where UDDID=" & DateColumn.SelectedItem.Value, objCnn)
                        drC("SendDate") = dateComp  'Ie.Invalid Date
                    End If
                End If
            Else
                ' Covers RadioSendDate1, or no send-date radio checked at all. Config's
                ' MultiSchedule 0 marks the first of these cases.
                drC("SendDate") = dateComp
            End If

            ' A second pass over the selected columns fills the cells created earlier. It runs one
            ' query per user-defined column per member, so the query count is members times
            ' selected user-defined columns.
            For x As Integer = 0 To SelColListSMS.Items.Count - 1
                If SelColListSMS.Items(x).Value > 0 Then
                    ' Joining the value to its definition gives both UDDName and UDDTypeID. The
                    ' column name is rebuilt with the same space-to-underscore rule, so it matches
                    ' the column added before the loop.
                    Dim dtUDD As DataTable = objDB.List("select * from UserDefineValue a, UserDefineData b where a.UDDID=b.UDDID AND a.UDDID=" & SelColListSMS.Items(x).Value.ToString & " AND MemberStaffID=" & dtMemberReader.Rows(i)("MemberID").ToString & " AND a.MemberOrStaff=b.MemberOrStaff AND a.MemberOrStaff=1", objCnn)
                    If dtUDD.Rows.Count > 0 Then
                        Select Case dtUDD.Rows(0)("UDDTypeID")
                            Case 1  'String
                                ' String fields take UDVText, Numeric fields take UDVValue as
                                ' text, and Date fields are reformatted as yyyy-MM-dd.
                                drC(Replace(dtUDD.Rows(0)("UDDName"), " ", "_")) = dtUDD.Rows(0)("UDVText")
                            Case 2  'Numeric
                                drC(Replace(dtUDD.Rows(0)("UDDName"), " ", "_")) = dtUDD.Rows(0)("UDVValue").ToString
                            Case 5  'Date
                                dMemberExpDate = CDate(dtUDD.Rows(0)("UDVDate"))
                                drC(Replace(dtUDD.Rows(0)("UDDName"), " ", "_")) = dMemberExpDate.ToString("yyyy-MM-dd", c_cultureInformation)
                        End Select
                    Else
                        ' With no stored value, the definition is read only for its name, so the
                        ' matching cell can be set to an empty string.
                        Dim dtUDD_Validate As DataTable = objDB.List("select * from UserDefineData where UDDID=" & SelColListSMS.Items(x).Value, objCnn)
                        drC(Replace(dtUDD_Validate.Rows(0)("UDDName"), " ", "_")) = ""
                    End If
                Else
                    Select Case SelColListSMS.Items(x).Value
                        Case -100
                            ' DBNull member fields become empty strings, so every selected fixed
                            ' column holds text.
                            If IsDBNull(dtMemberReader.Rows(i)("MemberFirstName")) = False Then
                                drC("FirstName") = dtMemberReader.Rows(i)("MemberFirstName")
                            Else
                                drC("FirstName") = ""
                            End If
                        Case -99
                            If IsDBNull(dtMemberReader.Rows(i)("MemberLastName")) = False Then
                                drC("LastName") = dtMemberReader.Rows(i)("MemberLastName")
                            Else
                                drC("LastName") = ""
                            End If
                        Case -98
                            If IsDBNull(dtMemberReader.Rows(i)("MemberBirthDay")) = False Then
                                ' The birthday is reformatted as yyyy-MM-dd. Expiration, below, is
                                ' copied without that formatting.
                                dMemberExpDate = CDate(dtMemberReader.Rows(i)("MemberBirthDay"))
                                drC("Birthday") = dMemberExpDate.ToString("yyyy-MM-dd", c_cultureInformation)
                            Else
                                drC("Birthday") = ""
                            End If
                        Case -97
                            If IsDBNull(dtMemberReader.Rows(i)("MemberExpiration")) = False Then
                                drC("Expiration") = dtMemberReader.Rows(i)("MemberExpiration")
                            Else
                                drC("Expiration") = ""
                            End If
                        Case -96
                            If IsDBNull(dtMemberReader.Rows(i)("MemberAdditional")) = False Then
                                drC("Note") = dtMemberReader.Rows(i)("MemberAdditional")
                            Else
                                drC("Note") = ""
                            End If
                    End Select
                End If
            Next
            ' The row is added only after every selected column has been filled for this member.
            dtContact.Rows.Add(drC)
        Next

        ' The DataSet name SmartComm and the table names Config, Property and Contact are what a
        ' consumer sees. DataSet.WriteXml would use them as element names.
        ds.DataSetName = "SmartComm"
        dtConfig.TableName = "Config"
        ds.Tables.Add(dtConfig)
        dtProperty.TableName = "Property"
        ds.Tables.Add(dtProperty)
        dtContact.TableName = "Contact"
        ds.Tables.Add(dtContact)
        Return ds
    End Function

    ''' <summary>
    ''' Lists non-deleted user-defined fields of type 1 to 5 with UDDPropID 1 or 3, sorted by name,
    ''' minus the types excluded for the requested Type. Type 1 excludes 1 to 4, leaving only type
    ''' 5. Type 0 excludes 3, 4 and 6, leaving 1, 2 and 5. Any other Type keeps the exclusion "0",
    ''' so all types 1 to 5 remain.
    ''' </summary>
    Public Function UDDForDynamicAll(ByVal Type As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim tmpUDDValue As String = "0"
        If Type = 1 Then    'All
            tmpUDDValue = "1,2,3,4"
        ElseIf Type = 0 Then    'Member Info
            tmpUDDValue = "3,4,6"
        End If
        Return objDB.List("SELECT * FROM UserDefineData WHERE Deleted=0 AND UDDTypeID IN (1,2,3,4,5) AND UDDPropID IN (1,3) AND UDDTypeID NOT IN (" & tmpUDDValue & ") ORDER BY UDDName", objCnn)
    End Function

    ''' <summary>
    ''' Turns a member table, as returned by SearchMember or SearchMemberFromID with MemberGroupName
    ''' and ProvinceName joined in, into a display table with HTML already in its cells. The four
    ''' ByRef values are only appended to, never reset. MEmailList gains ",email" per valid address
    ''' and ValidEmail counts them. MobileList gains ",MemberID" per member with a mobile, and
    ''' MobileCount is incremented.
    ''' </summary>
    Public Function GenMemberData(ByRef MEmailList As String, ByRef ValidEmail As Integer, ByRef MobileList As String, ByRef MobileCount As String, ByVal dtTable As DataTable, ByVal objCnn As MySqlConnection) As DataTable
        Dim strNameField As String = "Name"
        Dim strCodeField As String = "Code"
        Dim strGroupField As String = "Group"
        Dim strAddressField As String = "Address"
        Dim strTelField As String = "Tel"
        Dim strGenderField As String = "Gender"
        Dim strBirthField As String = "Birthday"
        Dim strAgeField As String = "Age"

        Dim dccCounter As DataColumn
        Dim drCounter As DataRow
        Dim dtLoop As DataTable
        dtLoop = New DataTable("MemberDataTable")

        ' The "#" column is a read-only, unique Int32. It gets its value only at NewRow time, as
        ' the 1-based position in dtTable.
        dccCounter = New DataColumn
        dccCounter.DataType = System.Type.GetType("System.Int32")
        dccCounter.ColumnName = "#"
        dccCounter.ReadOnly = True
        dccCounter.Unique = True
        dtLoop.Columns.Add(dccCounter)

        dccCounter = New DataColumn
        dccCounter.DataType = System.Type.GetType("System.String")
        dccCounter.ColumnName = strCodeField
        dtLoop.Columns.Add(dccCounter)

        dccCounter = New DataColumn
        dccCounter.DataType = System.Type.GetType("System.String")
        dccCounter.ColumnName = strNameField
        dtLoop.Columns.Add(dccCounter)

        dccCounter = New DataColumn
        dccCounter.DataType = System.Type.GetType("System.String")
        dccCounter.ColumnName = strAddressField
        dtLoop.Columns.Add(dccCounter)

        dccCounter = New DataColumn
        dccCounter.DataType = System.Type.GetType("System.String")
        dccCounter.ColumnName = strGenderField
        dtLoop.Columns.Add(dccCounter)

        dccCounter = New DataColumn
        dccCounter.DataType = System.Type.GetType("System.String")
        dccCounter.ColumnName = strGroupField
        dtLoop.Columns.Add(dccCounter)

        dccCounter = New DataColumn
        dccCounter.DataType = System.Type.GetType("System.String")
        dccCounter.ColumnName = strBirthField
        dtLoop.Columns.Add(dccCounter)

        dccCounter = New DataColumn
        dccCounter.DataType = System.Type.GetType("System.String")
        dccCounter.ColumnName = strAgeField
        dtLoop.Columns.Add(dccCounter)

        dccCounter = New DataColumn
        dccCounter.DataType = System.Type.GetType("System.String")
        dccCounter.ColumnName = strTelField
        dtLoop.Columns.Add(dccCounter)

        dccCounter = New DataColumn
        dccCounter.DataType = System.Type.GetType("System.String")
        dccCounter.ColumnName = "RegExpire"
        dtLoop.Columns.Add(dccCounter)

        Dim sName As String = ""
        Dim strTelephone As String
        Dim strRegExp As String = "^[\w-]+(?:\.[\w-]+)*@(?:[\w-]+\.)+[a-zA-Z]{2,7}$"
        Dim m_Age As Integer = 0

        For X As Integer = 0 To dtTable.Rows.Count - 1
            ' First and last name are joined with a space and HTML-encoded before any markup is
            ' added.
            sName = System.Net.WebUtility.HtmlEncode(dtTable.Rows(X)("MemberFirstName") & " " & dtTable.Rows(X)("MemberLastName"))
            If IsDBNull(dtTable.Rows(X)("MemberEmail")) = False Then
                ' The email is appended as a mailto link, with both the href and the visible text
                ' encoded. This happens whether or not the address passes the pattern check below.
                sName = sName + ("<br><a href=""mailto:" + System.Net.WebUtility.HtmlEncode(dtTable.Rows(X)("MemberEmail")) + """>" + System.Net.WebUtility.HtmlEncode(dtTable.Rows(X)("MemberEmail")) + "</a>")
            End If

            drCounter = dtLoop.NewRow
            ' Row counter for the "#" column: X plus 1.
            drCounter("#") = X + 1

            Dim dToday As Date = Now.Date

            drCounter(strCodeField) = System.Net.WebUtility.HtmlEncode(dtTable.Rows(X)("MemberCode").ToString)
            ' A member whose expiration is before today's date has their code wrapped in red font
            ' markup. The comparison is late bound between the database value and a Date.
            If IsDBNull(dtTable.Rows(X)("MemberExpiration")) = False Then
                If dtTable.Rows(X)("MemberExpiration") < dToday Then
                    drCounter(strCodeField) = "<font color=""red"">" + System.Net.WebUtility.HtmlEncode(dtTable.Rows(X)("MemberCode")) + "</font>"
                End If
            End If

            ' The Name cell is a JavaScript link that opens member_stat.aspx for this MemberID in
            ' a sized popup window. The visible text is the already-encoded sName.
            drCounter(strNameField) = "<a href=""JavaScript: newWindow = window.open( '../members/member_stat.aspx?MemberID=" & dtTable.Rows(X)("MemberID").ToString & "', '', 'width=950,height=700,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & sName & "</a>"

            ' The address is built as up to three lines: Address1; Address2 plus City; Province
            ' plus ZipCode. A line is added only if it is not blank after trimming. For example,
            ' Address1 "A", City "C" and Zip "Z" with the rest null give "A<br> C<br> Z".
            Dim sAddress1 As String = ""
            Dim sAddress2 As String = ""
            If IsDBNull(dtTable.Rows(X)("MemberAddress1")) = False Then
                sAddress1 = sAddress1 + System.Net.WebUtility.HtmlEncode(dtTable.Rows(X)("MemberAddress1"))
            End If
            If IsDBNull(dtTable.Rows(X)("MemberAddress2")) = False Then
                sAddress2 = sAddress2 + System.Net.WebUtility.HtmlEncode(dtTable.Rows(X)("MemberAddress2"))
            End If
            If IsDBNull(dtTable.Rows(X)("MemberCity")) = False Then
                sAddress2 = sAddress2 + (" " + System.Net.WebUtility.HtmlEncode(dtTable.Rows(X)("MemberCity")))
            End If
            If Trim(sAddress2) <> "" Then
                sAddress1 = sAddress1 & "<br>" & sAddress2
            End If
            sAddress2 = ""
            If IsDBNull(dtTable.Rows(X)("ProvinceName")) = False Then
                sAddress2 = sAddress2 + dtTable.Rows(X)("ProvinceName")
            End If
            If IsDBNull(dtTable.Rows(X)("MemberZipCode")) = False Then
                sAddress2 = sAddress2 + (" " + System.Net.WebUtility.HtmlEncode(dtTable.Rows(X)("MemberZipCode")))
            End If
            If Trim(sAddress2) <> "" Then
                sAddress1 = sAddress1 & "<br>" & sAddress2
            End If

            drCounter(strAddressField) = sAddress1
            ' The group name is copied into the cell unchanged.
            drCounter(strGroupField) = dtTable.Rows(X)("MemberGroupName")
            If IsDBNull(dtTable.Rows(X)("MemberBirthDay")) = False Then
                ' Age is the current year minus the birth year, ignoring month and day. A member
                ' born in December of last year shows 1 in January. SearchMember's AgeSel 1 filter
                ' uses the same year arithmetic.
                m_Age = Year(Now) - Year(dtTable.Rows(X)("MemberBirthDay"))

                ' The helper's "DateOnly" mode formats the birthday. A missing birthday shows "-"
                ' in both the Birthday and Age cells.
                drCounter(strBirthField) = DateTimeUtil.FormatDateTime(dtTable.Rows(X)("MemberBirthDay"), "DateOnly")
                drCounter(strAgeField) = m_Age.ToString
            Else
                drCounter(strBirthField) = "-"
                drCounter(strAgeField) = "-"
            End If
            ' Emails are trimmed before matching and before being appended. Addresses that fail
            ' the pattern are left out of MEmailList and ValidEmail without notice.
            If IsDBNull(dtTable.Rows(X)("MemberEmail")) = False Then
                If System.Text.RegularExpressions.Regex.IsMatch(Trim(dtTable.Rows(X)("MemberEmail")), strRegExp) Then
                    MEmailList = MEmailList & "," & Trim(dtTable.Rows(X)("MemberEmail"))
                    ValidEmail += 1
                End If
            End If
            ' The Tel cell has two lines, telephone then mobile, each showing "N/A" when null.
            If IsDBNull(dtTable.Rows(X)("MemberTelephone")) = False Then
                strTelephone = System.Net.WebUtility.HtmlEncode(dtTable.Rows(X)("MemberTelephone"))
            Else
                strTelephone = "N/A"
            End If
            If IsDBNull(dtTable.Rows(X)("MemberMobile")) = False Then
                strTelephone = strTelephone + ("<br>" + System.Net.WebUtility.HtmlEncode(dtTable.Rows(X)("MemberMobile")))
                ' MobileList collects MemberIDs, not phone numbers. It is in the form SMSXMLData's
                ' MemberMobileIDList splices into its IN list.
                MobileList = MobileList & "," & dtTable.Rows(X)("MemberID").ToString
                ' MobileCount is a String, so the + does late-bound numeric addition and stores
                ' the result back as text. It must hold numeric text, such as "0", on entry.
                MobileCount = MobileCount + 1
            Else
                strTelephone = strTelephone & "<br>N/A"
            End If

            drCounter(strTelField) = strTelephone

            Dim RegDate As String
            ' The RegExpire cell shows the registration (input) date on the first line and the
            ' expiration on the second, each "N/A" when null.
            If IsDBNull(dtTable.Rows(X)("InputDate")) = False Then
                RegDate = DateTimeUtil.FormatDateTime(dtTable.Rows(X)("InputDate"), "DateOnly")
            Else
                RegDate = "N/A"
            End If
            If IsDBNull(dtTable.Rows(X)("MemberExpiration")) = False Then
                RegDate = RegDate & "<br>" & DateTimeUtil.FormatDateTime(dtTable.Rows(X)("MemberExpiration"), "DateOnly")
            Else
                RegDate = RegDate & "<br>N/A"
            End If

            drCounter("RegExpire") = RegDate

            ' Gender 1 shows M, 2 shows F, and any other value shows N.
            If dtTable.Rows(X)("MemberGender") = 1 Then
                drCounter(strGenderField) = "M"
            ElseIf dtTable.Rows(X)("MemberGender") = 2 Then
                drCounter(strGenderField) = "F"
            Else
                drCounter(strGenderField) = "N"
            End If

            dtLoop.Rows.Add(drCounter)
        Next

        Return dtLoop
    End Function

    ''' <summary>
    ''' Runs the same member SELECT as SearchMember, filtered only by an id list and a language,
    ''' with the fixed name ordering.
    ''' </summary>
    Public Function SearchMemberFromID(ByVal MemberIDList As String, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim m_WhereClause As String
        Dim m_OrderClause As String
        Dim strSQLstatement As String
        Dim m_CodeOrderString As String

        ' CodeOrder casts MemberCode to an unsigned integer, so callers can sort codes numerically
        ' instead of as text.
        m_CodeOrderString = "CAST(MemberCode AS UNSIGNED INTEGER) AS CodeOrder"

        ' m_OrderClause starts as Nothing, which Trim returns as "", so the first-name, last-name
        ' ordering always applies.
        If Trim(m_OrderClause) = "" Then
            m_OrderClause = " ORDER BY MemberFirstName,MemberLastName"
        End If
        ' An empty id list adds no id filter. Every non-deleted member in a qualifying group is
        ' then returned.
        If MemberIDList <> "" Then
            m_WhereClause = m_WhereClause & " AND a.MemberID IN (" & MemberIDList & ")"
        End If
        ' With LangID above 0, the result keeps province rows in that language, plus members whose
        ' province join found nothing (p.LangID NULL).
        If LangID > 0 Then
            m_WhereClause = m_WhereClause & " AND (p.LangID=" & LangID.ToString() & " OR p.LangID is NULL)"
        End If

        ' The b.Deleted=0 and b.MemberGroupID>1 tests apply to the left-joined group. Members
        ' whose group row is missing fail them through NULL and are excluded.
        strSQLstatement = "SELECT " & m_CodeOrderString & _
                                        ",a.*,b.*,p.ProvinceName" & _
                                        " FROM Members a LEFT OUTER JOIN MemberGroup b ON a.MemberGroupID=b.MemberGroupID" & _
                                        " LEFT OUTER JOIN Provinces p ON a.MemberProvince=p.ProvinceID" & _
                                        " WHERE a.Deleted=0 AND b.Deleted=0 AND b.MemberGroupID>1 " & _
                                        m_WhereClause & " " & m_OrderClause
        Return objDB.List(strSQLstatement, objCnn)
    End Function

    ''' <summary>
    ''' Returns voucher details that are not deleted, activated, of TypeID 4 or 5, unsold, and
    ''' either without an expiry date or expiring on or after CurrentDate. Results are ordered by
    ''' VoucherTypeName.
    ''' </summary>
    Public Function GetCouponInfo(ByVal VoucherTypeID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strWhereClauseCoupon As String = ""
        Dim strSQLstatement As String
        ' This value is pasted into the SQL unquoted, so CurrentDate must return text MySQL
        ' accepts as a date literal.
        Dim strToday = DateTimeUtil.CurrentDate

        ' IsNumeric is always True for an Integer, so only the sign matters. A negative
        ' VoucherTypeID lists every voucher type.
        If IsNumeric(VoucherTypeID) = True And VoucherTypeID >= 0 Then
            strWhereClauseCoupon = strWhereClauseCoupon & " AND a.VoucherTypeID=" & VoucherTypeID.ToString
        End If

        strSQLstatement = "select * " & _
                          " from VoucherDetail a" & _
                          " where a.Deleted=0 AND a.Activated=1 AND a.TypeID IN (4,5) AND a.SoldVoucher=0 AND (a.ExpireDate is NULL OR ExpireDate >= " & strToday & " ) " & _
                          strWhereClauseCoupon & _
                          " Order By a.VoucherTypeName"

        Return objDB.List(strSQLstatement, objCnn)
    End Function

    ''' <summary>
    ''' Returns GetDBList's result for the VoucherIDs of used vouchers of this type. A zero or
    ''' negative type id returns an empty string without a query.
    ''' </summary>
    Public Function GetUsedCoupon(ByVal VoucherTypeID As Integer, ByVal objCnn As MySqlConnection) As String
        If VoucherTypeID > 0 Then
            Return objDB.GetDBList("select VoucherID from Vouchers where Used=1 AND VoucherTypeID=" & VoucherTypeID.ToString, "VoucherID", objCnn)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' For a positive type id, returns its VoucherRange rows. Otherwise the function ends without a
    ''' Return and yields Nothing, so callers must check for Nothing.
    ''' </summary>
    Public Function GetCouponRange(ByVal VoucherTypeID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        If VoucherTypeID > 0 Then
            Return objDB.List("select * from VoucherRange where VoucherTypeID=" & VoucherTypeID.ToString, objCnn)
        End If
    End Function

    ''' <summary>
    ''' Builds one WHERE clause from many optional criteria. Dynamic-field criteria are first
    ''' resolved into member-id lists by separate queries. The main SELECT then binds the free-text
    ''' fields as parameters. MemberIDList is rebuilt as "-1" followed by ",id" for each row, so it
    ''' is never empty in an IN list; no matches gives "-1".
    ''' </summary>
    Public Function SearchMember(ByRef MemberIDList As String, ByVal MemberGroup As Object, ByVal MemberCode As String, ByVal MemberFirstName As String, ByVal MemberLastName As String, ByVal MemberTelephone As String, ByVal MemberMobile As String, ByVal GenderValue As Integer, ByVal OrderByParam As String, ByVal AgeSel As Integer, ByVal FromAge As String, ByVal ToAge As String, ByVal SelMonth As String, ByVal SelYear As String, ByVal SelMonth1 As String, ByVal SelYear1 As String, ByVal SelMonth2 As String, ByVal SelYear2 As String, ByVal DynamicString As String(), ByVal DynamicNumericString As String(), ByVal DynamicDateString As String(), ByVal StaffID As Integer, ByVal ProvinceGroup As Object, ByVal MemberCity As String, ByVal ExpireRange As Integer, ByVal OnlyNotExpire As Boolean, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim m_WhereClause As String = ""
        Dim strSQLstatement As String
        Dim m_CodeOrderString As String

        m_CodeOrderString = "CAST(MemberCode AS UNSIGNED INTEGER) AS CodeOrder"

        ' OrderByParam is appended verbatim after the WHERE clause, so a non-blank value must
        ' include the ORDER BY keyword itself.
        If Trim(OrderByParam) = "" Then
            OrderByParam = " ORDER BY MemberFirstName,MemberLastName"
        End If

        Dim strSelGroup As String = ""
        ' MemberGroup is read late bound, and each item needs Selected and Value. Selected values
        ' are collected with a leading comma.
        For i As Integer = 0 To MemberGroup.Items.Count - 1
            If MemberGroup.Items(i).Selected = True Then
                strSelGroup = strSelGroup & "," & MemberGroup.Items(i).Value.ToString
            End If
        Next

        ' The list is wrapped as "0,a,b,0", so that ",-1," can be found wherever -1 sits. For
        ' example, selecting 3 and -1 gives "0,3,-1,0", which turns off the group filter further
        ' down.
        If Trim(strSelGroup) <> "" Then
            strSelGroup = "0" & strSelGroup & ",0"
        End If

        Dim strSelProvince As String = ""
        ' Province values of 0 or below are ignored. A "-1" prefix absorbs the leading comma, so
        ' selecting 5 and 7 gives "-1,5,7".
        For i As Integer = 0 To ProvinceGroup.Items.Count - 1
            If ProvinceGroup.Items(i).Selected = True Then
                If ProvinceGroup.Items(i).Value > 0 Then
                    strSelProvince = strSelProvince & "," & ProvinceGroup.Items(i).Value.ToString
                End If
            End If
        Next

        If Trim(strSelProvince) <> "" Then
            strSelProvince = "-1" & strSelProvince
            m_WhereClause = m_WhereClause & " AND a.MemberProvince IN (" & strSelProvince & ")"
        End If

        Dim dDataCnt As Integer = 0   'Dynamic Column Count

        'String
        Dim strWhereClauseString As String = ""
        Dim dtUddString As DataTable
        ' Reads this staff member's string-type search columns in Ordering order. DynamicString is
        ' indexed by the same position, so the caller's array must be in that order and at least
        ' as long.
        dtUddString = objDB.List("SELECT a.* FROM UserDefineData a, MemberSearchColumn b WHERE a.UDDID=b.UDDID AND b.StaffID=" & StaffID.ToString & " AND b.DataType=1 " & " ORDER BY Ordering", objCnn)

        For i As Integer = 0 To dtUddString.Rows.Count - 1
            ' Each non-blank entry is a comma-separated list of OptionIDs, matched against that
            ' field's stored OptionID.
            If Trim(DynamicString(i)) <> "" Then
                ' The first criterion opens an outer parenthesis and later ones are joined with
                ' OR. The closing parenthesis is added after the loop.
                If dDataCnt = 0 Then
                    strWhereClauseString = strWhereClauseString & " AND ( (UDDID=" & dtUddString.Rows(i)("UDDID").ToString & " AND OptionID IN (" & DynamicString(i) & ") )"
                Else
                    strWhereClauseString = strWhereClauseString & " OR (UDDID=" & dtUddString.Rows(i)("UDDID").ToString & " AND OptionID IN (" & DynamicString(i) & ") )"
                End If

                dDataCnt = dDataCnt + 1
            End If
        Next

        If Trim(strWhereClauseString) <> "" Then
            strWhereClauseString = strWhereClauseString & " ) "
            ' Counts, per member, the value rows matching any of the ORed criteria. A member is
            ' kept only when that count reaches the number of filled criteria. For example, with
            ' two fields filled, a member matching only one row is excluded.
            Dim dtMember As DataTable = objDB.List("SELECT MemberStaffID AS MemberID, count(*) AS TotalRecord FROM UserDefineValue WHERE MemberOrStaff=1 " & strWhereClauseString & " group by MemberStaffID", objCnn)
            Dim strMemberID As String = ""
            For i As Integer = 0 To dtMember.Rows.Count - 1
                If dtMember.Rows(i)("TotalRecord") >= dDataCnt Then
                    strMemberID = strMemberID & "," & dtMember.Rows(i)("MemberID").ToString
                End If
            Next

            If Trim(strMemberID) <> "" Then
                m_WhereClause = m_WhereClause & " AND a.MemberID IN (0" & strMemberID & ")"
            Else
                ' No member qualifies, so "0=1" forces the final query to return nothing.
                m_WhereClause = m_WhereClause & " AND 0=1"
            End If
        End If

        'Numeric
        Dim strWhereClauseNumeric As String = ""
        Dim strAndMID As String = ""
        Dim strSelMID As String = ""
        Dim dNumericCnt As Integer = 0

        Dim dtUddNumeric As DataTable
        ' Numeric criteria narrow the set step by step. Each DynamicNumericString entry is an
        ' operator and value appended after UDVValue, such as ">= 10". Each query is limited to
        ' the ids the previous one returned.
        dtUddNumeric = objDB.List("SELECT * FROM MemberSearchColumn b WHERE b.StaffID=" & StaffID.ToString & " AND b.DataType=2 " & " ORDER BY Ordering", objCnn)
        For j As Integer = 0 To dtUddNumeric.Rows.Count - 1
            If DynamicNumericString(j) <> "" Then
                strWhereClauseNumeric = " AND (UDDID=" & dtUddNumeric.Rows(j)("UDDID").ToString & " AND UDVValue " & DynamicNumericString(j) & ")"
                ' Once a criterion has left no members, the loop stops. The empty strSelMID then
                ' turns into "0=1" below.
                If dNumericCnt > 0 And strSelMID = "" Then Exit For

                If strSelMID <> "" Then
                    strAndMID = " AND MemberStaffID IN (" & strSelMID & ")"
                End If

                strSelMID = "select MemberStaffID As MemberID FROM UserDefineValue WHERE MemberOrStaff=1 AND HistoryGroupID=0 " & strWhereClauseNumeric & strAndMID
                Dim dtMemberDynamic As DataTable
                dtMemberDynamic = objDB.List(strSelMID, objCnn)

                ' The result is rebuilt as "0,id,id", which is ready both for the next step's IN
                ' list and for the final filter.
                strSelMID = ""
                For m As Integer = 0 To dtMemberDynamic.Rows.Count - 1
                    strSelMID = strSelMID & "," & dtMemberDynamic.Rows(m)("MemberID").ToString
                Next

                If strSelMID <> "" Then
                    strSelMID = "0" & strSelMID
                End If

                dNumericCnt = dNumericCnt + 1
            End If
        Next

        If dNumericCnt > 0 Then
            If strSelMID <> "" Then
                m_WhereClause = m_WhereClause & " AND a.MemberID IN (" & strSelMID & ")"
            Else
                m_WhereClause = m_WhereClause & " AND 0=1"
            End If
        End If

        'Date
        Dim strDateMID As String = ""
        Dim strWhereClauseDate As String = ""
        Dim dDateCnt As Integer = 0   'Dynamic Date Count
        Dim strWhereClauseDate2 As String = ""

        Dim dtUddDate As DataTable
        ' Date criteria use the same chaining as the numeric ones. Each DynamicDateString entry is
        ' a comparison fragment applied to UDVDate.
        dtUddDate = objDB.List("SELECT * FROM MemberSearchColumn b WHERE b.StaffID=" & StaffID.ToString & " AND b.DataType=3 " & " ORDER BY Ordering", objCnn)
        For k As Integer = 0 To dtUddDate.Rows.Count - 1
            If DynamicDateString(k) <> "" Then
                strWhereClauseDate2 = " AND (UDDID=" & dtUddDate.Rows(k)("UDDID").ToString & " AND UDVDate " & DynamicDateString(k) & ")"
                ' Stops as soon as an earlier date criterion matched nobody. The empty id list
                ' then becomes "0=1".
                If dDateCnt > 0 And strDateMID = "" Then Exit For

                If strDateMID <> "" Then
                    strWhereClauseDate = " AND MemberStaffID IN (" & strDateMID & ")"
                End If

                strDateMID = "select MemberStaffID As MemberID FROM UserDefineValue WHERE MemberOrStaff=1 AND HistoryGroupID=0 " & strWhereClauseDate2 & strWhereClauseDate
                strSQLstatement = strSQLstatement & "<br>" & strDateMID
                Dim dtMemberDynamic2 As DataTable
                dtMemberDynamic2 = objDB.List(strDateMID, objCnn)

                strDateMID = ""
                For n As Integer = 0 To dtMemberDynamic2.Rows.Count - 1
                    strDateMID = strDateMID & "," & dtMemberDynamic2.Rows(n)("MemberID").ToString
                Next

                If strDateMID <> "" Then
                    strDateMID = "0" & strDateMID
                End If

                dDateCnt = dDateCnt + 1
            End If
        Next

        If dDateCnt > 0 Then
            If strDateMID <> "" Then
                m_WhereClause = m_WhereClause & " AND a.MemberID IN (" & strDateMID & ")"
            Else
                m_WhereClause = m_WhereClause & " AND 0=1"
            End If
        End If

        Dim objPref As New MySQL5DBClass.POSControl.CPreferences
        Dim pInfo As DataTable = objPref.PropertyInfo(1, objCnn)
        ' When the first property's HeadOrBranch preference is 1, only members whose UpdateDate is
        ' set are returned.
        If pInfo.Rows(0).Item("HeadOrBranch") = 1 Then
            m_WhereClause = m_WhereClause & " AND a.UpdateDate is not NULL "
        End If

        If Trim(MemberCode) <> "" Then
            ' These LIKE filters refer to the parameters bound just before execution. All six
            ' parameters are added whether or not their filter is present.
            m_WhereClause = m_WhereClause & " AND a.MemberCode LIKE CONCAT('%', @MemberCode, '%')"
        End If
        If Trim(MemberFirstName) <> "" Then
            m_WhereClause = m_WhereClause & " AND a.MemberFirstName LIKE CONCAT('%', @MemberFirstName, '%')"
        End If
        If Trim(MemberLastName) <> "" Then
            m_WhereClause = m_WhereClause & " AND a.MemberLastName LIKE CONCAT('%', @MemberLastName, '%')"
        End If
        If Trim(MemberTelephone) <> "" Then
            m_WhereClause = m_WhereClause & " AND a.MemberTelephone LIKE CONCAT('%', @MemberTelephone, '%')"
        End If
        If Trim(MemberMobile) <> "" Then
            m_WhereClause = m_WhereClause & " AND a.MemberMobile LIKE CONCAT('%', @MemberMobile, '%')"
        End If
        If Trim(MemberCity) <> "" Then
            m_WhereClause = m_WhereClause & " AND a.MemberCity LIKE CONCAT('%', @MemberCity, '%')"
        End If
        ' The language filter matches SearchMemberFromID: province rows in LangID, or members with
        ' no province match.
        If LangID > 0 Then
            m_WhereClause = m_WhereClause & " AND (p.LangID=" & LangID.ToString() & " OR p.LangID is NULL)"
        End If

        ' A GenderValue of 0 means any gender. Other values are compared directly with
        ' MemberGender.
        If GenderValue <> 0 Then
            m_WhereClause = m_WhereClause & " AND a.MemberGender=" & GenderValue.ToString
        End If
        If Trim(strSelGroup) <> "" Then
            ' A selected -1 anywhere in the group list turns off group filtering.
            If strSelGroup.IndexOf(",-1,") = -1 Then
                m_WhereClause = m_WhereClause & " AND a.MemberGroupID IN (" & strSelGroup & ")"
            End If
        End If

        Dim c_cultureInformation As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        ' Today's date as an ODBC escape literal, { d 'yyyy-MM-dd' }, used by the OnlyNotExpire
        ' test.
        Dim strExpireDate = "{ d '" & Date.Now.ToString("yyyy-MM-dd", c_cultureInformation) & "' }"
        If ExpireRange > 0 Then
            ' Keeps members whose expiration falls before today plus ExpireRange plus 1 days,
            ' which includes members already expired. With ExpireRange 30, any expiration up to
            ' the 30th day from today qualifies. Only day, month and year reach FormatDate, so the
            ' time of day is dropped.
            Dim dMemberExpDate As Date = DateAdd("d", ExpireRange + 1, Date.Now)
            Dim strExpireDateTmp As String
            strExpireDateTmp = DateTimeUtil.FormatDate(Day(dMemberExpDate), Month(dMemberExpDate), dMemberExpDate.ToString("yyyy", c_cultureInformation))
            m_WhereClause = m_WhereClause & " AND ( (a.MemberExpiration is not NULL AND a.MemberExpiration < " & strExpireDateTmp & "))"
        End If
        ' Keeps members expiring today or later, or with no expiration at all. It can be combined
        ' with ExpireRange to get only upcoming expirations.
        If OnlyNotExpire = True Then
            m_WhereClause = m_WhereClause & " AND ( (a.MemberExpiration is not NULL AND a.MemberExpiration >= " & strExpireDate & ") Or a.MemberExpiration is NULL)"
        End If

        ' Age range works on birth years. d1 is 1 January of the current year minus (FromAge minus
        ' 1) years. d2 is 1 January minus ToAge years. With current year Y, FromAge 20 and ToAge
        ' 30, births from Y-30 up to, but not including, Y-19 are kept. That is ages 20 to 30 by
        ' GenMemberData's year arithmetic.
        If AgeSel = 1 Then
            If IsNumeric(FromAge) And IsNumeric(ToAge) Then
                Dim d1 As Date = New Date(Year(Date.Now), 1, 1, 0, 0, 0)
                Dim d2 As Date = New Date(Year(Date.Now), 1, 1, 0, 0, 0)
                Dim dTmpAgeFrom As Integer = 1 - CInt(FromAge)
                Dim dTmpAgeTo As Integer = 0 - CInt(ToAge)
                d1 = DateAdd("yyyy", dTmpAgeFrom, d1)
                d2 = DateAdd("yyyy", dTmpAgeTo, d2)
                Dim strDay1 As String = DateTimeUtil.FormatDate(Day(d1), Month(d1), d1.ToString("yyyy", c_cultureInformation))
                Dim strDay2 As String = DateTimeUtil.FormatDate(Day(d2), Month(d2), d2.ToString("yyyy", c_cultureInformation))
                ' FormatDate returns the text "InvalidDate" when it cannot build a date. The age
                ' clause is then left out rather than added with a bad literal.
                If Trim(strDay1) <> "InvalidDate" And Trim(strDay2) <> "InvalidDate" Then
                    m_WhereClause = m_WhereClause & " AND (a.MemberBirthDay >= " & strDay2 & " AND a.MemberBirthDay < " & strDay1 & ")"
                End If
            End If
        ElseIf AgeSel = 2 Then
            ' AgeSel 2 filters birth month and birth year independently. Each applies only when
            ' numeric.
            If IsNumeric(SelMonth) Then
                m_WhereClause = m_WhereClause & " AND MONTH(a.MemberBirthDay)=" & SelMonth
            End If
            If IsNumeric(SelYear) Then
                m_WhereClause = m_WhereClause & " AND YEAR(a.MemberBirthDay)=" & SelYear
            End If
        ElseIf AgeSel = 3 Then
            ' With all four values numeric, births run from the first day of month1 in year1 up
            ' to, but not including, the first day of the month after month2 in year2. Month1 3
            ' and month2 5 give the first of month 3 up to before the first of month 6.
            If IsNumeric(SelMonth1) And IsNumeric(SelMonth2) And IsNumeric(SelYear1) And IsNumeric(SelYear2) Then
                Dim d3 As Date = New Date(SelYear1, SelMonth1, 1, 0, 0, 0)
                Dim d4 As Date = New Date(SelYear2, SelMonth2, 1, 0, 0, 0)
                d3 = DateAdd("m", 0, d3)
                d4 = DateAdd("m", 1, d4)
                Dim strDay3 As String = DateTimeUtil.FormatDate(Day(d3), Month(d3), Year(d3))
                Dim strDay4 As String = DateTimeUtil.FormatDate(Day(d4), Month(d4), Year(d4))
                If Trim(strDay3) <> "InvalidDate" And Trim(strDay4) <> "InvalidDate" Then
                    m_WhereClause = m_WhereClause & " AND (a.MemberBirthDay >= " & strDay3 & " AND a.MemberBirthDay < " & strDay4 & ")"
                End If
            Else
                ' With only partial input, a month range applies across all years. If the months
                ' are not both numeric, a year range applies instead.
                If IsNumeric(SelMonth1) And IsNumeric(SelMonth2) Then
                    m_WhereClause = m_WhereClause & " AND ( MONTH(a.MemberBirthDay)>=" & SelMonth1 & " AND MONTH(a.MemberBirthDay)<=" & SelMonth2 & ")"
                ElseIf IsNumeric(SelYear1) And IsNumeric(SelYear2) Then
                    m_WhereClause = m_WhereClause & " AND ( YEAR(a.MemberBirthDay)>=" & SelYear1 & " AND YEAR(a.MemberBirthDay)<=" & SelYear2 & ")"
                End If
            End If
        End If

        ' If no criterion narrowed the search and "all groups" (-1) was not selected, "0=1" makes
        ' an empty search return nothing.
        If Trim(m_WhereClause) = "" And strSelGroup.IndexOf(",-1,") = -1 Then
            m_WhereClause = " And 0=1"
        End If

        strSQLstatement = "SELECT " & m_CodeOrderString & _
                                        ",a.*,b.*,p.ProvinceName" & _
                                        " FROM Members a LEFT OUTER JOIN MemberGroup b ON a.MemberGroupID=b.MemberGroupID" & _
                                        " LEFT OUTER JOIN Provinces p ON a.MemberProvince=p.ProvinceID" & _
                                        " WHERE a.Deleted=0 AND b.Deleted=0 AND b.MemberGroupID>1 " & _
                                        m_WhereClause & " " & OrderByParam

        ' The final query runs through its own command and adapter, so the @ parameters named in
        ' the WHERE clause can be bound to the trimmed text inputs.
        Dim cmdMembers As New MySqlCommand(strSQLstatement, objCnn)
        cmdMembers.Parameters.AddWithValue("@MemberCode", Trim(MemberCode))
        cmdMembers.Parameters.AddWithValue("@MemberFirstName", Trim(MemberFirstName))
        cmdMembers.Parameters.AddWithValue("@MemberLastName", Trim(MemberLastName))
        cmdMembers.Parameters.AddWithValue("@MemberTelephone", Trim(MemberTelephone))
        cmdMembers.Parameters.AddWithValue("@MemberMobile", Trim(MemberMobile))
        cmdMembers.Parameters.AddWithValue("@MemberCity", Trim(MemberCity))
        Dim dtMembers As New DataTable
        Dim daMembers As New MySqlDataAdapter(cmdMembers)
        daMembers.Fill(dtMembers)
        ' MemberIDList is cleared before rebuilding, so any value passed in is discarded.
        MemberIDList = ""
        For i As Integer = 0 To dtMembers.Rows.Count - 1
            MemberIDList = MemberIDList & "," & dtMembers.Rows(i)("MemberID").ToString
        Next

        MemberIDList = "-1" & MemberIDList
        Return dtMembers
    End Function

    ''' <summary>
    ''' Lists user-defined fields that this staff member has not yet added as a search column of any
    ''' data type, filtered by the type set for DataType. DataType 2 gives type 2. DataType 3 gives
    ''' type 5. Any other DataType gives types 3 and 4. Results are sorted by name.
    ''' </summary>
    Public Function UDDForDynamic(ByVal StaffID As Integer, ByVal DataType As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim dtUdd As DataTable = objDB.List("SELECT a.* FROM UserDefineData a, MemberSearchColumn b WHERE a.Deleted=0 AND a.UDDID=b.UDDID AND b.StaffID=" & StaffID.ToString & " ORDER BY Ordering", objCnn)
        ' strSelUDD starts as Nothing, which VB concatenation treats as an empty string.
        Dim strSelUDD As String
        For i As Integer = 0 To dtUdd.Rows.Count - 1
            strSelUDD = strSelUDD & "," & dtUdd.Rows(i)("UDDID").ToString
        Next
        ' With no columns, the list becomes "0" so NOT IN stays valid. Otherwise the leading comma
        ' is stripped, turning ",4,9" into "4,9".
        If Trim(strSelUDD) = "," Or Trim(strSelUDD) = "" Then
            strSelUDD = "0"
        Else
            strSelUDD = Right(strSelUDD, Len(strSelUDD) - 1)
        End If

        Dim strUDDValue As String = "3,4"
        If DataType = 2 Then
            strUDDValue = "2"
        ElseIf DataType = 3 Then
            strUDDValue = "5"
        End If

        Return objDB.List("SELECT * FROM UserDefineData WHERE Deleted=0 AND UDDTypeID IN (" & strUDDValue & ") AND UDDPropID IN (1,3) AND UDDID NOT IN (" & strSelUDD & ") ORDER BY UDDName", objCnn)
    End Function

    Public Function UDDOption(ByVal UDDID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        ' Returns every option row for one user-defined field, sorted by OptionName.
        Return objDB.List("SELECT * FROM UserDefineOption WHERE UDDID=" & UDDID.ToString & " ORDER BY OptionName", objCnn)
    End Function

    Public Function SelUDDForDynamic(ByVal StaffID As Integer, ByVal DataType As Integer, ByVal objCnn As MySqlConnection) As DataTable
        ' Returns the staff member's chosen search columns of one data type in Ordering order, for
        ' fields that are not deleted.
        Return objDB.List("SELECT a.* FROM UserDefineData a, MemberSearchColumn b WHERE a.Deleted=0 AND a.UDDID=b.UDDID AND b.StaffID=" & StaffID.ToString & " AND DataType=" & DataType.ToString & " ORDER BY Ordering", objCnn)
    End Function

    Public Function AddUDDForDynamic(ByVal StaffID As Integer, ByVal DataType As Integer, ByVal UDDID As Integer, ByVal objCnn As MySqlConnection) As Boolean
        ' Checks for the UDDID across all data types for this staff member. If it already exists,
        ' nothing is inserted or renumbered.
        Dim dtCheckDynamicID As DataTable = objDB.List("SELECT * FROM MemberSearchColumn WHERE StaffID=" & StaffID.ToString & " AND UDDID=" & UDDID.ToString, objCnn)
        If dtCheckDynamicID.Rows.Count = 0 Then
            'Add New UDD
            objDB.sqlExecute("insert into MemberSearchColumn (StaffID,DataType,UDDID,Ordering) values (" & StaffID.ToString & "," & DataType.ToString & "," & UDDID.ToString & ",9999)", objCnn)

            ' The new row is inserted with Ordering 9999 so it sorts last. All columns of that
            ' data type are then renumbered from 1, so 1, 2 and the new 9999 become 1, 2, 3. Rows
            ' are updated by StaffID and UDDID.
            Dim dtSearchColumn As DataTable = objDB.List("select * from MemberSearchColumn WHERE StaffID=" & StaffID.ToString & " AND DataType=" & DataType.ToString & " order by ordering", objCnn)
            Dim dNewOrdering As Integer
            For i As Integer = 0 To dtSearchColumn.Rows.Count - 1
                dNewOrdering = i + 1
                objDB.sqlExecute("update MemberSearchColumn set Ordering=" & dNewOrdering.ToString & " where StaffID=" & dtSearchColumn.Rows(i)("StaffID").ToString & " AND UDDID=" & dtSearchColumn.Rows(i)("UDDID").ToString, objCnn)
            Next
        End If

        ' Returns True whether or not a row was added.
        Return True
    End Function

    ''' <summary>
    ''' Deletes the staff member's column for this UDDID, then renumbers the remaining columns of
    ''' DataType to close the gap. For example, 1, 2, 3 with 2 removed become 1, 2. Always returns
    ''' True.
    ''' </summary>
    Public Function DelUDDForDynamic(ByVal StaffID As Integer, ByVal DataType As Integer, ByVal UDDID As Integer, ByVal objCnn As MySqlConnection) As Boolean
        objDB.sqlExecute("DELETE FROM MemberSearchColumn WHERE StaffID=" & StaffID.ToString & " AND UDDID=" & UDDID.ToString, objCnn)

        Dim dtSearchColumn As DataTable = objDB.List("select * from MemberSearchColumn WHERE StaffID=" & StaffID.ToString & " AND DataType=" & DataType.ToString & " order by ordering", objCnn)
        Dim dNewOrdering As Integer
        For i As Integer = 0 To dtSearchColumn.Rows.Count - 1
            dNewOrdering = i + 1
            objDB.sqlExecute("update MemberSearchColumn set Ordering=" & dNewOrdering.ToString & " where StaffID=" & dtSearchColumn.Rows(i)("StaffID").ToString & " AND UDDID=" & dtSearchColumn.Rows(i)("UDDID").ToString, objCnn)
        Next
        Return True
    End Function
End Class
