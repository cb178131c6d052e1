Imports Npgsql

' The rows that the tests read: two active hospitals and an inactive one, a user linked to patients at City Hospital,
' and two users already at Town Hospital: dora under her own code there, eve with another password.
Public Class PortalData
    Public Const Connection = "Host=127.0.0.1;Database=radresult;Username=radresult;Password=radresult"

    Public Sub New()
        ' xUnit builds this once for the class, so later tests see earlier tests' writes. Fixture
        ' notes: patient P000000003's link is inactive, M123 is linked but has no patient row, and
        ' eve's row at H2 has a different password.
        Query("TRUNCATE hospital, portal_settings, portal_user, patient, portal_patient_link, bill, rad_result, portal_result_view;
            INSERT INTO hospital VALUES ('H1', 'City Hospital', 'Y', 'LB1'), ('H2', 'Town Hospital', 'Y', 'LB2'), ('H3', 'Old Hospital', 'N', '');
            INSERT INTO portal_settings VALUES ('H1', 'N', 'Y'), ('H2', 'Y', 'N');
            INSERT INTO portal_user (pun_code, ho_code, username, password, pt_no) VALUES (1, 'H1', 'anna', 'secret', 'P000000001'),
                (3, 'H1', 'dora', 'secret', 'P000000002'), (4, 'H2', 'dora', 'secret', 'P000000002'), (5, 'H1', 'eve', 'secret', 'P000000002'), (5, 'H2', 'eve', 'other', 'P000000002');
            INSERT INTO patient VALUES ('P000000001', 'Anna Roy'), ('P000000002', 'Ben Roy'), ('P000000003', 'Cara Roy');
            INSERT INTO portal_patient_link VALUES (1, 'P000000001', 1), (1, 'P000000002', 1), (1, 'P000000003', 0), (1, 'M123', 1), (3, 'P000000002', 1);
            INSERT INTO bill VALUES (101, 'B-101', '2026-01-05', 'P000000001', 'OP', 'H1'), (102, 'B-102', '2026-02-10', 'P000000002', 'IP', 'H1'),
                (103, 'B-103', '2026-03-01', 'P000000003', 'OP', 'H1'), (104, 'B-104', '2026-04-01', 'P000000001', 'OP', 'H2');
            INSERT INTO rad_result (bmc_slno, bmc_cnt, pd_code, pdc_desc, scan_entered, scan_checked, scan_doctorview, report) VALUES
                (101, 1, 'X1', 'Chest X-Ray', 'Y', 'Y', 'Y', 'Lungs clear.'), (101, 2, 'C1', 'CT Head', 'Y', 'Y', 'N', 'No bleed.'),
                (101, 3, 'M1', 'MRI Knee', 'Y', 'N', 'N', ''), (102, 1, 'U1', 'Ultrasound Abdomen', 'Y', 'Y', 'Y', 'Liver normal.'),
                (102, 2, 'D1', 'Doppler Legs', 'Y', 'Y', 'Y', 'Flow normal.'), (103, 1, 'X1', 'Chest X-Ray', 'Y', 'Y', 'Y', 'Lungs clear.'),
                (104, 1, 'C2', 'CT Chest', 'Y', 'Y', 'N', 'Small nodule.');")
    End Sub

    ' The first column of each row.
    Public Shared Function Query(sql As String) As List(Of String)
        ' Each call opens its own connection, apart from the site's.
        Using conn As New NpgsqlConnection(Connection), cmd As New NpgsqlCommand(sql, conn)
            conn.Open()
            Dim values As New List(Of String)
            Using reader = cmd.ExecuteReader
                ' A statement with no result set (TRUNCATE, INSERT) has FieldCount 0 and yields an
                ' empty list. Only the first result of a batch is read.
                While reader.FieldCount > 0 AndAlso reader.Read
                    ' Values come back as text, so bmc_cnt 1 becomes "1".
                    values.Add(reader(0).ToString)
                End While
            End Using
            Return values
        End Using
    End Function
End Class

''' <summary>
''' One PortalData instance is shared by every test in this class.
''' </summary>
Public Class RadResultViewTests
    Implements IClassFixture(Of PortalData)

    Private Shared Function Bills(portal As Browser) As String()
        ' Bill numbers are returned in page order, so B-102 before B-101 means newest first.
        Return Regex.Matches(portal.Html, "B-\d+").Select(Function(m) m.Value).ToArray
    End Function

    Private Shared Function PickBill(portal As Browser, slno As String) As String
        ' These hidden fields tell the page which bill was picked; the fixture numbers bills "B-"
        ' plus the serial, so 101 gives B-101.
        portal.Fields("hidbmslno") = slno
        portal.Fields("hidbmno") = "B-" & slno
        Return portal.PostBack("btnbind")
    End Function

    <Fact>
    Public Sub SignIn_RefusesWrongCredentials_AndOpensThePageOnRightOnes()
        Dim portal As New Browser
        ' Without a sign-in, the page redirects to Login.aspx.
        Assert.EndsWith("/PP/Login.aspx", portal.Open("RadResultView.aspx").AbsolutePath)
        Assert.EndsWith("/PP/Login.aspx", portal.SignIn("anna", "wrong").AbsolutePath)
        Assert.Contains("Invalid user name or password", portal.Html)
        Assert.EndsWith("/PP/RadResultView.aspx", portal.SignIn("anna", "secret").AbsolutePath)
    End Sub

    <Fact>
    Public Sub OpenedPage_ListsActiveHospitals_LinkedPatients_AndOneLineABillNewestFirst()
        Dim portal = Browser.SignedIn("anna")
        Assert.Contains(">City Hospital<", portal.Html)
        Assert.Contains(">Town Hospital<", portal.Html)
        Assert.DoesNotContain("Old Hospital", portal.Html)
        ' Options follow pt_no order, so M123 comes before P…. M123 shows its own number because
        ' it has no patient row, and Cara Roy's inactive link is left out.
        Assert.Matches("<option selected=""selected"" value=""All"">ALL</option>\s*<option value=""M123"">M123</option>\s*<option value=""P000000001"">Anna Roy</option>\s*<option value=""P000000002"">Ben Roy</option>\s*</select>", portal.Html)
        ' Bill 101 has three tests but appears once. Bill 103 belongs to the inactive link and 104
        ' is at H2.
        Assert.Equal({"B-102", "B-101"}, Bills(portal))
    End Sub

    <Fact>
    Public Sub PickingABill_ShowsItsCheckedTestsSeenByTheDoctor()
        Dim portal = Browser.SignedIn("anna")
        ' The returned scripts include highlighting of the picked row.
        Assert.Contains("SetBackground('101')", PickBill(portal, "101"))
        Assert.Matches("id=""btnview""[^>]*display:block", portal.Html)
        ' Of bill 101's tests, only Chest X-Ray is checked and seen by the doctor; CT Head lacks
        ' the doctor's view, and MRI Knee is unchecked.
        Assert.Contains("Chest X-Ray", portal.Html)
        Assert.DoesNotContain("CT Head", portal.Html)
        Assert.DoesNotContain("MRI Knee", portal.Html)
    End Sub

    <Fact>
    Public Sub Preview_RecordsTheCheckedTestsAsViewed_AndThePrintPreviewShowsTheirReports()
        Dim portal = Browser.SignedIn("anna")
        PickBill(portal, "102")
        Assert.Contains("Doppler Legs", portal.Html)
        ' Remove returns True only if the box was posted, that is, checked. Unchecking it drops
        ' the row that the assert below shows is bmc_cnt 2, Doppler Legs.
        Assert.True(portal.Fields.Remove("rptTest$ctl02$chkPrint"))
        Assert.Contains("PrintPreview('../Radiology/RadiologyResultPrintPreview.aspx?Page=ResultPreview&PrintStat=N');", portal.PostBack("btnpreview"))
        ' Only the still-checked Ultrasound Abdomen (bmc_cnt 1) is recorded as viewed.
        Assert.Equal({"1"}, PortalData.Query("SELECT bmc_cnt FROM portal_result_view WHERE bmc_slno = 102"))
        portal.Open("../Radiology/RadiologyResultPrintPreview.aspx?Page=ResultPreview&PrintStat=N")
        ' The preview shows the Ultrasound report but not the unchecked Doppler one.
        Assert.Contains("Liver normal.", portal.Html)
        Assert.DoesNotContain("Flow normal.", portal.Html)
    End Sub

    <Fact>
    Public Sub ChangingPatientOrOpIp_FillsTheListForThatChoice()
        Dim portal = Browser.SignedIn("anna")
        portal.Fields("cmbPatient") = "P000000001"
        Assert.Contains("LoadFirst();", portal.PostBack("cmbPatient"))
        ' P000000001 also has bill 104, but that bill is at H2.
        Assert.Equal({"B-101"}, Bills(portal))
        portal.Fields("cmbPttype") = "I"
        ' Bill 101 is "OP", so the "I" choice leaves no bills.
        portal.PostBack("cmbPttype")
        Assert.Empty(Bills(portal))
    End Sub

    <Fact>
    Public Sub NotLinkedPatient_ShowsPatientIdNotLinked()
        Dim portal = Browser.SignedIn("anna")
        portal.Fields("cmbPatient") = "M123"
        ' M123 is linked but matches no patient row.
        Assert.Contains("ShowMessage();", portal.PostBack("cmbPatient"))
        Assert.Contains("Patient ID Not Linked", portal.Html)
    End Sub

    <Fact>
    Public Sub ChangingToADistributedHospital_RenewsTheUserThere_WhereResultsNeedNoDoctorsView()
        Dim portal = Browser.SignedIn("anna")
        portal.Fields("cmbHospital") = "H2"
        portal.PostBack("cmbHospital")
        ' Anna had no H2 row, so her H1 row is copied there with pun_code 1.
        Assert.Equal({"1"}, PortalData.Query("SELECT pun_code FROM portal_user WHERE username = 'anna' AND ho_code = 'H2'"))
        ' Bill 104 is the only H2 bill of her linked patients.
        Assert.Equal({"B-104"}, Bills(portal))
        PickBill(portal, "104")
        ' CT Chest lacks the doctor's view, yet it shows at H2.
        Assert.Contains("CT Chest", portal.Html)
        ' No patients linked there: the list is emptied
        portal = Browser.SignedIn("dora")
        portal.Fields("cmbHospital") = "H2"
        ' Dora already exists at H2 as pun_code 4, and nothing is linked to that code.
        portal.PostBack("cmbHospital")
        Assert.DoesNotContain("Ben Roy", portal.Html)
        ' Credentials refused there: the page stays at the hospital it was at
        portal = Browser.SignedIn("eve")
        portal.Fields("cmbHospital") = "H2"
        ' Eve's H2 row has another password, so the check with "secret" fails and no copy is made,
        ' since a row already exists.
        portal.PostBack("cmbHospital")
        Assert.Contains("<option selected=""selected"" value=""H1"">", portal.Html)
    End Sub

    <Fact>
    Public Sub AFaultWhileLoadingHospitals_IsLogged_AndThePageStillOpens()
        ' The path climbs from the test output folder to the site's App_Data log.
        Dim log = Path.Combine(AppContext.BaseDirectory, "../../../../src/App_Data/ErrorLog.txt")
        ' The earlier length is kept so that only text written by this test is searched.
        Dim before = If(File.Exists(log), File.ReadAllText(log).Length, 0)
        Dim portal = Browser.SignedIn("anna")
        ' No hospitals left in the database
        PortalData.Query("TRUNCATE hospital CASCADE")
        Try
            portal.Open("RadResultView.aspx")
            Assert.Contains("Radiology Result View", portal.Html)
        Finally
            ' The constructor restores the fixture rows for the other tests, even when the asserts
            ' fail.
            Dim fixtureRowsAgain As New PortalData
        End Try
        ' The page must log the fault with its method name.
        Assert.Contains("Method : LoadHospital", File.ReadAllText(log).Substring(before))
    End Sub
End Class
