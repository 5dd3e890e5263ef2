' Each test calls CRMModule as the back office pages do, on a new MariaDB database holding
' src/schema.sql and the members, fields and coupons of Seed.
Public Class CRMModuleTests
    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, so this field and the CDBUtil below
    ''' are never shared between tests. Each test's data state comes only from Fresh.
    ''' </summary>
    Private crm As New CRMModule
    Private db As New MySQL5DBClass.POSControl.CDBUtil
    ''' <summary>
    ''' This is read once per instance. SMSXMLDataSendDates uses it for send dates that fall in the
    ''' current year.
    ''' </summary>
    Private ThisYear As String = Date.Today.Year.ToString

    ''' <summary>
    ''' CRM_TEST_CONNECTION overrides the local default. Fresh drops and recreates whatever database
    ''' this names, so it must point at a database that can be thrown away.
    ''' </summary>
    Private Shared ReadOnly ConnectionString As String = If(Environment.GetEnvironmentVariable("CRM_TEST_CONNECTION"), "Server=127.0.0.1;Port=3306;Database=crmtest;Uid=crm;Pwd=crm;SslMode=None")

    ''' <summary>
    ''' The MemberStaffID values 1–3 in UserDefineValue assume that the Members rows get IDs 1–4 in
    ''' insert order: Ann, Bob, Carl, then Dan. Dan is marked deleted. Bob expires five days from
    ''' today and Ann expired in 2000. Staff 7 has two search columns per type, and Search passes
    ''' that staff ID.
    ''' </summary>
    Private Const Seed As String = "
INSERT INTO MemberGroup VALUES (1,'System',0),(2,'Gold',0),(3,'Silver',0);
INSERT INTO Provinces VALUES (10,'North',1);
INSERT INTO Members (MemberCode,MemberFirstName,MemberLastName,MemberEmail,MemberTelephone,MemberMobile,MemberAddress1,MemberCity,MemberZipCode,MemberProvince,MemberGender,MemberGroupID,MemberBirthDay,MemberExpiration,InputDate,UpdateDate,Deleted) VALUES
('001','Ann','Lee','ann@shop.com','111','0811','1 Road','Hilltown','10100',10,2,2,'1990-05-10','2000-01-01','2020-01-02',NULL,0),
('002','Bob','Stone & Sons','bob@bad',NULL,'0822',NULL,NULL,NULL,NULL,1,3,'1980-02-29',CURDATE() + INTERVAL 5 DAY,NULL,'2021-01-01',0),
('003','Carl','Ng',NULL,'333',NULL,NULL,NULL,NULL,NULL,0,2,NULL,NULL,NULL,'2021-01-01',0),
('004','Dan','Gone',NULL,NULL,'0844',NULL,NULL,NULL,NULL,1,2,NULL,NULL,NULL,NULL,1);
INSERT INTO UserDefineData (UDDID,UDDName,UDDTypeID,UDDPropID,Deleted) VALUES
(1,'Favourite Colour',3,1,0),(2,'Shoe Size',2,1,0),(3,'Wedding Day',5,1,0),(4,'Hobby',4,3,0),
(5,'Nickname',1,1,0),(6,'Staff Only',3,2,0),(7,'Old Field',3,1,1),(8,'Weight',2,1,0),(9,'Anniversary',5,1,0);
INSERT INTO UserDefineOption VALUES (1,1,'Red'),(2,1,'Blue'),(3,4,'Chess'),(4,4,'Golf');
INSERT INTO UserDefineValue (UDDID,MemberStaffID,OptionID,UDVText,UDVValue,UDVDate) VALUES
(1,1,1,NULL,NULL,NULL),(4,1,3,NULL,NULL,NULL),(2,1,NULL,NULL,42,NULL),(3,1,NULL,NULL,NULL,'2026-03-01'),(5,1,NULL,'Annie',NULL,NULL),
(1,2,1,NULL,NULL,NULL),(4,2,4,NULL,NULL,NULL),(2,2,NULL,NULL,44,NULL),(8,2,NULL,NULL,80,NULL),(9,2,NULL,NULL,NULL,'2024-06-01'),
(1,3,2,NULL,NULL,NULL),(4,3,3,NULL,NULL,NULL),(8,3,NULL,NULL,70,NULL);
INSERT INTO MemberSearchColumn VALUES (7,1,1,1),(7,1,4,2),(7,2,2,1),(7,2,8,2),(7,3,3,1),(7,3,9,2);
INSERT INTO VoucherDetail (VoucherTypeID,VoucherTypeName,TypeID,Activated,SoldVoucher,ExpireDate) VALUES
(5,'Spring',4,1,0,'2099-06-30'),(6,'Sold',4,1,1,NULL),(7,'Old',5,1,0,'2000-01-01'),(8,'Off',5,0,0,NULL),(9,'Gift',1,1,0,NULL),(10,'Autumn',5,1,0,NULL);
INSERT INTO Vouchers VALUES (100,5,1),(101,5,0),(102,5,1),(200,6,1);
INSERT INTO VoucherRange VALUES (5,1000,1999),(5,3000,3099),(6,1,10);"

    ''' <summary>
    ''' Each test calls this inside Using, so it owns and closes the returned connection. Every test
    ''' starts from the same schema and seed.
    ''' </summary>
    Private Function Fresh() As MySqlConnection
        Dim builder As New MySqlConnectionStringBuilder(ConnectionString)
        Dim database As String = builder.Database
        ' This connects without a database first, so the DROP and CREATE work even when the
        ' database does not exist yet.
        builder.Database = ""
        Dim cnn As New MySqlConnection(builder.ConnectionString)
        cnn.Open()
        db.sqlExecute("DROP DATABASE IF EXISTS `" & database & "`; CREATE DATABASE `" & database & "`", cnn)
        cnn.ChangeDatabase(database)
        ' schema.sql must be copied to the test output directory. It runs before Seed, which
        ' inserts into its tables.
        db.sqlExecute(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")), cnn)
        db.sqlExecute(Seed, cnn)
        Return cnn
    End Function

    ''' <summary>
    ''' DBNull cells give empty text. For example, Carl's missing province makes the ProvinceName
    ''' column read "North|".
    ''' </summary>
    Private Shared Function Column(ByVal dt As DataTable, ByVal name As String) As String
        Return String.Join("|", dt.Rows.Cast(Of DataRow).Select(Function(r) r(name).ToString))
    End Function

    ''' <summary>
    ''' The list holds one item, so that item is the one a DropDownList reports as selected.
    ''' </summary>
    Private Shared Function Choose(ByVal value As String) As DropDownList
        Dim list As New DropDownList
        list.Items.Add(New ListItem(value, value))
        Return list
    End Function

    ''' <summary>
    ''' Every item is marked selected. The value is what the code under test receives, and the text
    ''' is only a label.
    ''' </summary>
    Private Shared Function Items(ByVal ParamArray values As String()) As ListBox
        Dim list As New ListBox
        For Each value As String In values
            list.Items.Add(New ListItem("Label " & value, value) With {.Selected = True})
        Next
        Return list
    End Function

    Private Shared Function Radio(ByVal checked As Boolean) As RadioButton
        Return New RadioButton With {.Checked = checked}
    End Function

    ''' <summary>
    ''' This fixes staff 7, whose column layout Seed defines, and a month range of 1 to 12 around
    ''' YearFrom and YearTo. Missing Options, Numbers or Dates become two empty entries, one per
    ''' seeded column of that type. The matching IDs come back through the ByRef ids argument.
    ''' </summary>
    Private Function Search(ByVal cnn As MySqlConnection, ByVal groups As ListBox, Optional ByVal Provinces As String = "0", Optional ByVal AgeSel As Integer = 0, Optional ByVal FromAge As String = "", Optional ByVal ToAge As String = "", Optional ByVal YearFrom As String = "", Optional ByVal YearTo As String = "", Optional ByVal Options As String() = Nothing, Optional ByVal Numbers As String() = Nothing, Optional ByVal Dates As String() = Nothing, Optional ByVal ExpireRange As Integer = 0, Optional ByVal OnlyNotExpire As Boolean = False) As String
        Dim ids As String = ""
        crm.SearchMember(ids, groups, "", "", "", "", "", 0, "", AgeSel, FromAge, ToAge, "", "", "1", YearFrom, "12", YearTo, If(Options, {"", ""}), If(Numbers, {"", ""}), If(Dates, {"", ""}), 7, Items(Provinces), "", ExpireRange, OnlyNotExpire, 0, cnn)
        Return ids
    End Function

    Private Function Sms(ByVal cnn As MySqlConnection, ByVal SendBy As Integer, ByVal DateColumn As String, ByVal BeforeAfter As String, ByVal Days As String, ByVal CouponType As String, ByVal CouponReuse As Integer, ByVal Coupons As String(), ByVal ParamArray Columns As String()) As DataSet
        ' The date arguments 2027, 1 and 5 and the mobiles "-1,1,2" are fixed here. The mobiles
        ' are what GenMemberData yields for Ann and Bob, so every campaign has those two contacts.
        Return crm.SMSXMLData("Promo", Choose("2"), Radio(SendBy = 1), Radio(SendBy = 2), Radio(SendBy = 3), Choose(DateColumn), "2027", "1", "5", Choose(BeforeAfter), Days, Items(Columns), Choose(CouponType), CouponReuse, Coupons, "-1,1,2", cnn)
    End Function

    <Fact>
    Public Sub SearchMemberFindsByNameInAllGroups()
        Using cnn = Fresh()
            Dim ids As String = ""
            ' "a" matches Ann and Carl. Dan also contains an "a" but is deleted, and Bob has none.
            Dim dt As DataTable = crm.SearchMember(ids, Items("-1"), "", "a", "", "", "", 0, "", 0, "", "", "", "", "", "", "", "", {}, {}, {}, 1, New ListBox, "", 0, False, 0, cnn)
            Assert.Equal("-1,1,3", ids)
            Assert.Equal("Ann|Carl", Column(dt, "MemberFirstName"))
            Assert.Equal("North|", Column(dt, "ProvinceName"))
            ' The quote in the text must not break the query. Reusing ids and expecting only "-1"
            ' shows that each call replaces ids instead of appending to it.
            crm.SearchMember(ids, Items("-1"), "", "Ann\'", "", "", "", 0, "", 0, "", "", "", "", "", "", "", "", {}, {}, {}, 1, New ListBox, "", 0, False, 0, cnn)
            Assert.Equal("-1", ids)
        End Using
    End Sub

    <Fact>
    Public Sub SearchMemberRules()
        Using cnn = Fresh()
            ' Ann was born in 1990, so the range of age−1 to age+1 covers her whether or not her
            ' birthday has passed this year.
            Dim age As Integer = Date.Today.Year - 1990
            ' With no group selected, nothing matches and ids holds only "-1".
            Assert.Equal("-1", Search(cnn, New ListBox))
            Assert.Equal("-1,2", Search(cnn, Items("3")))
            Assert.Equal("-1,1", Search(cnn, Items("-1"), "10"))
            Assert.Equal("-1,1", Search(cnn, Items("-1"), AgeSel:=1, FromAge:=(age - 1).ToString, ToAge:=(age + 1).ToString))
            ' With AgeSel 3, birth years 1979–1985 pick Bob, who was born in 1980.
            Assert.Equal("-1,2", Search(cnn, Items("-1"), AgeSel:=3, YearFrom:="1979", YearTo:="1985"))
            ' With ExpireRange 10, the result is Ann (expired 2000) and Bob (expires in 5 days).
            ' Carl, who has no expiry, is left out.
            Assert.Equal("-1,1,2", Search(cnn, Items("-1"), ExpireRange:=10))
            ' Carl's NULL expiry counts as not expired, and Ann's past date excludes her.
            Assert.Equal("-1,2,3", Search(cnn, Items("-1"), OnlyNotExpire:=True))
            ' After this change, only Bob and Carl are found. They are the two seed rows that have
            ' an UpdateDate.
            db.sqlExecute("UPDATE Property SET HeadOrBranch=1", cnn)
            Assert.Equal("-1,2,3", Search(cnn, Items("-1")))
        End Using
    End Sub

    <Fact>
    Public Sub SearchMemberDynamicColumnsMustAllMatch()
        Using cnn = Fresh()
            ' The entries map in Ordering order to UDD 1 and UDD 4. Option 1 (Red) and option 3
            ' (Chess) match only Ann, because Bob has Red/Golf and Carl has Blue/Chess.
            Assert.Equal("-1,1", Search(cnn, Items("-1"), Options:={"1", "3"}))
            ' Shoe Size > 43 and Weight > 75 both hold only for Bob (44 and 80). Ann's 42 fails
            ' and Carl has no shoe size.
            Assert.Equal("-1,2", Search(cnn, Items("-1"), Numbers:={"> 43", "> 75"}))
            ' No member has a shoe size over 50, so the second condition is never reached.
            Assert.Equal("-1", Search(cnn, Items("-1"), Numbers:={"> 50", "< 75"}))
            ' An empty entry adds no condition. Wedding Day 2026-03-01 is Ann's.
            Assert.Equal("-1,1", Search(cnn, Items("-1"), Dates:={"= { d '2026-03-01' }", ""}))
            ' Ann's Wedding Day is after 2000, and Bob has no Wedding Day, so no member meets both
            ' conditions.
            Assert.Equal("-1", Search(cnn, Items("-1"), Dates:={"< { d '2000-01-01' }", "> { d '2000-01-01' }"}))
        End Using
    End Sub

    <Fact>
    Public Sub SearchMemberFromIDSkipsDeleted()
        Using cnn = Fresh()
            ' Rows come back in member order, not in the order of the ID list, and deleted Dan is
            ' dropped.
            Assert.Equal("Ann|Bob|Carl", Column(crm.SearchMemberFromID("4,3,2,1", 1, cnn), "MemberFirstName"))
        End Using
    End Sub

    <Fact>
    Public Sub GenMemberDataBuildsTheList()
        Using cnn = Fresh()
            Dim emails As String = ""
            Dim valid As Integer = 0
            Dim mobiles As String = "-1"
            Dim mobileCount As Integer = 0
            Dim dt As DataTable = crm.GenMemberData(emails, valid, mobiles, mobileCount, crm.SearchMemberFromID("1,2,3", 0, cnn), cnn)
            Assert.Equal("1|2|3", Column(dt, "#"))
            ' Only Ann's code is wrapped in red.
            Assert.Equal("<font color=""red"">001</font>|002|003", Column(dt, "Code"))
            Assert.Contains("Ann Lee<br><a href=""mailto:ann@shop.com"">ann@shop.com</a>", dt.Rows(0)("Name"))
            ' The ampersand in "Stone & Sons" must come out HTML-encoded.
            Assert.Contains(">Bob Stone &amp; Sons<br>", dt.Rows(1)("Name"))
            Assert.Equal("1 Road<br> Hilltown<br>North 10100||", Column(dt, "Address"))
            ' The seed genders 2, 1 and 0 show as F, M and N.
            Assert.Equal("F|M|N", Column(dt, "Gender"))
            Assert.Equal("Gold|Silver|Gold", Column(dt, "Group"))
            ' A missing birthday shows as "-".
            Assert.Equal("1990-05-10|1980-02-29|-", Column(dt, "Birthday"))
            Assert.Equal((Date.Today.Year - 1990).ToString, dt.Rows(0)("Age"))
            ' A missing telephone or mobile shows as "N/A".
            Assert.Equal("111<br>0811|N/A<br>0822|333<br>N/A", Column(dt, "Tel"))
            Assert.Equal("2020-01-02<br>2000-01-01", dt.Rows(0)("RegExpire"))
            Assert.Equal(",ann@shop.com", emails)
            Assert.Equal(1, valid)
            ' Members with a mobile are appended to the "-1" passed in: Ann (1) and Bob (2). Carl
            ' has no mobile.
            Assert.Equal("-1,1,2", mobiles)
            Assert.Equal(2, mobileCount)
        End Using
    End Sub

    <Fact>
    Public Sub SMSXMLDataBuildsTheCampaign()
        Using cnn = Fresh()
            ' The columns -100, 5, 2 and 3 become FirstName, Nickname, Shoe_Size and Wedding_Day,
            ' with spaces turned into underscores, after the fixed MobileNo and SendDate. With
            ' SendBy 1 every SendDate stays empty.
            Dim ds As DataSet = Sms(cnn, 1, "-100", "1", "", "0", 0, {}, "-100", "5", "2", "3")
            Assert.Equal("SmartComm", ds.DataSetName)
            Assert.Equal("Promo", ds.Tables("Config").Rows(0)("EventName"))
            Assert.Equal("2", ds.Tables("Config").Rows(0)("EventType"))
            Assert.Equal(0, ds.Tables("Config").Rows(0)("MultiSchedule"))
            Assert.Equal("MobileNo|SendDate|FirstName|Nickname|Shoe_Size|Wedding_Day", Column(ds.Tables("Property"), "Name"))
            Dim contact As DataTable = ds.Tables("Contact")
            Assert.Equal("0811|0822", Column(contact, "MobileNo"))
            Assert.Equal("|", Column(contact, "SendDate"))
            Assert.Equal("Ann|Bob", Column(contact, "FirstName"))
            Assert.Equal("Annie|", Column(contact, "Nickname"))
            Assert.Equal("42|44", Column(contact, "Shoe_Size"))
            Assert.Equal("2026-03-01|", Column(contact, "Wedding_Day"))
        End Using
    End Sub

    <Fact>
    Public Sub SMSXMLDataSendDates()
        Using cnn = Fresh()
            Dim ds As DataSet = Sms(cnn, 2, "-100", "1", "", "0", 0, {})
            Assert.Equal(1, ds.Tables("Config").Rows(0)("MultiSchedule"))
            ' SendBy 2 gives every contact the single date built from Sms's fixed 2027, 1 and 5.
            Assert.Equal("2027-01-05|2027-01-05", Column(ds.Tables("Contact"), "SendDate"))
            ' With SendBy 3, "-1" and 3 days, the dates are counted from the birthdays in this
            ' year. May 10 becomes May 7 and 29 February becomes the 26th.
            Assert.Equal(ThisYear & "-05-07|" & ThisYear & "-02-26", Column(Sms(cnn, 3, "-100", "-1", "3", "0", 0, {}).Tables("Contact"), "SendDate"))
            ' A day count that is not a number gives no shift for Ann (05-10), and 02-28 for Bob's
            ' 29 February birthday.
            Assert.Equal(ThisYear & "-05-10|" & ThisYear & "-02-28", Column(Sms(cnn, 3, "-100", "-1", "x", "0", 0, {}).Tables("Contact"), "SendDate"))
            ' Date column 3 is Wedding Day, and "1" with 2 days moves 2026-03-01 forward to
            ' 2026-03-03. The stored year is kept, and Bob, who has no Wedding Day, gets an empty
            ' date.
            Assert.Equal("2026-03-03|", Column(Sms(cnn, 3, "3", "1", "2", "0", 0, {}).Tables("Contact"), "SendDate"))
        End Using
    End Sub

    <Fact>
    Public Sub SMSXMLDataCoupons()
        Using cnn = Fresh()
            ' With coupon type 5 (Spring), reuse 0 and one code for two contacts, only the first
            ' contact gets C1. Both contacts still get Spring's expiry.
            Dim contact As DataTable = Sms(cnn, 1, "-100", "1", "", "5", 0, {"C1"}).Tables("Contact")
            Assert.Equal("C1|", Column(contact, "CouponNo"))
            Assert.Equal("2099-06-30|2099-06-30", Column(contact, "CouponExpireDate"))
            ' With reuse 1, the single code goes to every contact.
            Assert.Equal("C1|C1", Column(Sms(cnn, 1, "-100", "1", "", "5", 1, {"C1"}).Tables("Contact"), "CouponNo"))
        End Using
    End Sub

    <Fact>
    Public Sub CouponQueries()
        Using cnn = Fresh()
            ' Only Spring and Autumn are offered. Sold, Old, Off and Gift are left out, matching
            ' their seed values for SoldVoucher, ExpireDate, Activated and TypeID respectively.
            ' The names come sorted.
            Assert.Equal("Autumn|Spring", Column(crm.GetCouponInfo(-1, cnn), "VoucherTypeName"))
            Assert.Equal("Spring", Column(crm.GetCouponInfo(5, cnn), "VoucherTypeName"))
            ' 100 and 102 are the type-5 vouchers with 1 in the last column, and 101 is skipped.
            Assert.Equal("100,102", crm.GetUsedCoupon(5, cnn))
            Assert.Equal("", crm.GetUsedCoupon(0, cnn))
            Assert.Equal("1000|3000", Column(crm.GetCouponRange(5, cnn), "StartNumber"))
        End Using
    End Sub

    <Fact>
    Public Sub DynamicSearchColumns()
        Using cnn = Fresh()
            ' Staff 9 has no columns yet, so each type lists every field offered for it, sorted by
            ' name.
            Assert.Equal("Favourite Colour|Hobby", Column(crm.UDDForDynamic(9, 1, cnn), "UDDName"))
            Assert.Equal("Shoe Size|Weight", Column(crm.UDDForDynamic(9, 2, cnn), "UDDName"))
            Assert.Equal("Anniversary|Wedding Day", Column(crm.UDDForDynamic(9, 3, cnn), "UDDName"))
            ' A field that has been added is no longer offered for that staff member and type.
            crm.AddUDDForDynamic(9, 1, 4, cnn)
            Assert.Equal("Favourite Colour", Column(crm.UDDForDynamic(9, 1, cnn), "UDDName"))
            crm.AddUDDForDynamic(9, 1, 1, cnn)
            ' The selected fields come back in Ordering order, so Hobby, which was added first, is
            ' listed first.
            Assert.Equal("Hobby|Favourite Colour", Column(crm.SelUDDForDynamic(9, 1, cnn), "UDDName"))
            Assert.Equal("1|2", Column(db.List("SELECT Ordering FROM MemberSearchColumn WHERE StaffID=9 ORDER BY Ordering", cnn), "Ordering"))
            ' Deleting Hobby renumbers the remaining column from Ordering 2 down to 1.
            crm.DelUDDForDynamic(9, 1, 4, cnn)
            Assert.Equal("1", Column(db.List("SELECT Ordering FROM MemberSearchColumn WHERE StaffID=9", cnn), "Ordering"))
            Assert.Equal("Blue|Red", Column(crm.UDDOption(1, cnn), "OptionName"))
        End Using
    End Sub

    <Fact>
    Public Sub SMSColumnFields()
        Using cnn = Fresh()
            ' Type 0 gives the seed's Nickname, Shoe Size, Weight and the two date fields. The
            ' option fields Favourite Colour and Hobby are absent.
            Assert.Equal("Anniversary|Nickname|Shoe Size|Wedding Day|Weight", Column(crm.UDDForDynamicAll(0, cnn), "UDDName"))
            Assert.Equal("Anniversary|Wedding Day", Column(crm.UDDForDynamicAll(1, cnn), "UDDName"))
        End Using
    End Sub
End Class
