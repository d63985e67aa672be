Imports SchedulerGlobals

''' <summary>GeneratePatientClaims turns unclaimed billable payment lines into Pending claims through CreateClaim.</summary>
Public Class ClaimGenerationTests
    ''' <summary>
    ''' This is the last detail id handed out by Payment. xUnit makes a new instance for each test,
    ''' so numbering starts at 1 in each test.
    ''' </summary>
    Private _detailId As Integer

    Public Sub New()
        Database.Connect("patient_claims_status", "patient_claims_payments", "patient_claims", "insurance_payment_distribution",
                         "patient_payment_detail", "patient_payment", "phys_exam_daily_treatments", "phys_exam_diagnosis", "visits",
                         "cpt_codes", "cases", "insurance", "scheduler_settings")
        ' Code 1 is billing filed to insurance, code 2 billing not filed, and code 3 a copay;
        ' Payment writes only code 1 lines. Insurance 3 limits a claim to one date.
        Database.Execute("insert into cpt_codes (cpt_code_id, type, file_to_insurance) values (1, 'Billing', 'Y'), (2, 'Billing', 'N'), (3, 'Copay', 'N')")
        ' The generating_claims flag starts at N. A batch run must leave it N, and a Y makes a
        ' batch run refuse.
        Database.Execute("insert into scheduler_settings (generating_claims) values ('N')")
        Database.Execute("insert into insurance (insurance_id, limit_claims_to_1_date) values (1, 'N'), (2, 'N'), (3, 'Y')")
        ' gClaimsCreated is a shared global that collects the ids of the claims made, so it is
        ' emptied before each test.
        globals.gClaimsCreated.Clear()
    End Sub

    Private Shared Sub CaseOf(caseId As Integer, patientId As Integer, insuranceId As Integer)
        Database.Execute("insert into cases (case_id, patient_id, provider_id, insurance_id) values (@p0, @p1, 1, @p2)", caseId, patientId, insuranceId)
    End Sub

    ''' <summary>A payment of the case's patient on a date, with one detail line per amount (cpt 1 = billable).</summary>
    Private Sub Payment(paymentId As Integer, caseId As Integer, dt As String, ParamArray lines As Decimal())
        ' The patient is taken from the case, and create_employee_id 4 is the value that reappears
        ' in the copay distribution rows. A call with no amounts writes the payment alone.
        Database.Execute("insert into patient_payment (payment_id, patient_id, case_id, payment_dt, create_employee_id) select @p0, patient_id, case_id, @p2, 4 from cases where case_id = @p1", paymentId, caseId, dt)
        For Each amt In lines
            _detailId += 1
            Database.Execute("insert into patient_payment_detail (detail_id, payment_id, cpt_code_id, total_amt) values (@p0, @p1, 1, @p2)", _detailId, paymentId, amt)
        Next
    End Sub

    ''' <summary>The visit of a case on a date, its diagnoses in order and, when given, its treating provider.</summary>
    Private Shared Sub Visit(visitId As Integer, caseId As Integer, dt As String, diags As Integer(), Optional treatingProvider As Integer = 0)
        ' Diagnoses get sequence_no 1, 2 and so on in array order, so {1, 2} and {2, 1} are
        ' different lists to the claim grouping.
        Database.Execute("insert into visits (visit_id, patient_id, case_id, visit_date) select @p0, patient_id, case_id, @p2 from cases where case_id = @p1", visitId, caseId, dt)
        For i = 0 To diags.Length - 1
            Database.Execute("insert into phys_exam_diagnosis (visit_id, diagnostic_id, sequence_no) values (@p0, @p1, @p2)", visitId, diags(i), i + 1)
        Next
        If treatingProvider > 0 Then Database.Execute("insert into phys_exam_daily_treatments (visit_id, treating_provider_id) values (@p0, @p1)", visitId, treatingProvider)
    End Sub

    ''' <summary>
    ''' paymentId 0 asks for a batch run, which answers the number of claims made, or -1 when
    ''' refused; a payment id answers the new claim's id, as the tests assert. Without a boxes list
    ''' no message box may appear; with one, the shown boxes are handed back.
    ''' </summary>
    Private Shared Function Generate(Optional paymentId As Integer = 0, Optional boxes As List(Of String) = Nothing) As Integer
        Using shown As New MessageBoxes
            Generate = globals.GeneratePatientClaims(Nothing, Nothing, 0, 0, 0, 0, 0, False, paymentId, Nothing)
            If boxes Is Nothing Then Assert.Empty(shown.Shown) Else boxes.AddRange(shown.Shown)
        End Using
    End Function

    ''' <summary>Each claim as "claim patient#no from..to total [payments] status".</summary>
    Private Shared Function Claims() As String()
        ' Rows with a null status are left out, so claim 50 of the first test never shows. For
        ' example, "51 p1#5 03-02..03-02 65.00 i1 [10] Pending s1" is claim 51 of patient 1,
        ' number 5, dated 2 March, total 65, insurer 1 and payment 10, with status Pending and one
        ' Pending status row.
        Return Database.Rows("select claim_id, patient_id, patient_claim_no, from_dt, to_dt, total_amt, status, insurance_id from patient_claims where status is not null order by claim_id").Select(
            Function(r) $"{r(0)} p{r(1)}#{r(2)} {CDate(r(3)):MM-dd}..{CDate(r(4)):MM-dd} {CDec(r(5)):0.00} i{r(7)} [" &
                String.Join(",", Database.Rows("select payment_id from patient_claims_payments where claim_id = @p0 order by payment_id", r(0)).Select(Function(p) p(0))) &
                $"] {r(6)} s" & CStr(Database.Scalar("select count(*) from patient_claims_status where status = 'Pending' and claim_id = @p0", r(0)))).ToArray()
    End Function

    Private Shared Function Setting() As String
        Return CStr(Database.Scalar("select generating_claims from scheduler_settings"))
    End Function

    <Fact>
    Public Sub UnclaimedBillableLinesOfTwoPatientsBecomeTwoPendingClaims()
        CaseOf(1, 1, 1) : CaseOf(2, 2, 1)
        ' This older claim of patient 1, id 50 and numbered 4, makes the new claims continue at id
        ' 51 and patient 1's next number, 5.
        Database.Execute("insert into patient_claims (claim_id, patient_id, patient_claim_no, insurance_id) values (50, 1, 4, 9)")
        ' Payment 10 sums to 40 + 25 + 0 = 65, while detail 90 (code 2, 99) stays off the claim.
        ' Payment 21 is reversed and 22 already claimed, so only payment 20's 60 is claimed for
        ' patient 2.
        Payment(10, 1, "2026-03-02", 40, 25, 0)
        Database.Execute("insert into patient_payment_detail (detail_id, payment_id, cpt_code_id, total_amt) values (90, 10, 2, 99)")
        Payment(20, 2, "2026-03-03", 60)
        Payment(21, 2, "2026-03-03", 70) : Database.Execute("update patient_payment set reversed = 'Y' where payment_id = 21")
        Payment(22, 2, "2026-03-03", 80) : Database.Execute("update patient_payment set claim_generated = 'Y' where payment_id = 22")
        Visit(1, 1, "2026-03-02", {1}) : Visit(2, 2, "2026-03-03", {1})

        Assert.Equal(2, Generate())
        Assert.Equal({"51 p1#5 03-02..03-02 65.00 i1 [10] Pending s1", "52 p2#1 03-03..03-03 60.00 i1 [20] Pending s1"}, Claims())
        ' balance and ins_balance start at the claim total, and pat_balance starts at 0.
        Assert.Equal({"65.00 65.00 0.00", "60.00 60.00 0.00"}, Database.Rows("select balance, ins_balance, pat_balance from patient_claims where claim_id > 50 order by claim_id").Select(Function(r) $"{CDec(r(0)):0.00} {CDec(r(1)):0.00} {CDec(r(2)):0.00}"))
        ' Payment 22 keeps its earlier Y, while reversed payment 21 stays unmarked.
        Assert.Equal({"10", "20", "22"}, Database.Rows("select payment_id from patient_payment where claim_generated = 'Y' order by 1").Select(Function(r) CStr(r(0))))
        Assert.Equal({51, 52}, globals.gClaimsCreated.Cast(Of Integer)())
        Assert.Equal("N", Setting())

        ' A second run finds nothing left to claim.
        Assert.Equal(0, Generate())
        Assert.Equal(2, Claims().Length)

        ' While a run is flagged, a batch run refuses and leaves the flag; a single payment still gets its claim.
        Payment(30, 2, "2026-03-09", 15)
        Database.Execute("update scheduler_settings set generating_claims = 'Y'")
        Dim boxes As New List(Of String)
        Assert.Equal(-1, Generate(0, boxes))
        Assert.Equal({"Claims processing is already running.  If this is not correct, click the Reset Generate flag button."}, boxes)
        Assert.Equal("Y", Setting())
        Assert.Equal(2, Claims().Length)
        ' The single payment's claim takes id 53 after 51 and 52, and patient 2's second claim
        ' number.
        Assert.Equal(53, Generate(30))
        Assert.Equal("53 p2#2 03-09..03-09 15.00 i1 [30] Pending s1", Claims().Last())
    End Sub

    <Fact>
    Public Sub ClaimsBreakOnInsurerDiagnosesOneDateLimitAndTreatingProvider()
        ' Patient 1: same date and diagnoses, two insurers.
        CaseOf(1, 1, 1) : CaseOf(2, 1, 2)
        Payment(10, 1, "2026-03-02", 10) : Payment(11, 2, "2026-03-02", 11)
        Visit(1, 1, "2026-03-02", {1}) : Visit(2, 2, "2026-03-02", {1})
        ' Patient 2: three dates; the first two share their diagnoses, the third does not.
        CaseOf(3, 2, 1)
        Payment(20, 3, "2026-03-02", 20, 5) : Payment(21, 3, "2026-03-03", 21) : Payment(22, 3, "2026-03-04", 22)
        Visit(3, 3, "2026-03-02", {1, 2}) : Visit(4, 3, "2026-03-03", {1, 2}) : Visit(5, 3, "2026-03-04", {2, 1})
        ' Patient 3: an insurer limiting claims to one date.
        CaseOf(4, 3, 3)
        Payment(30, 4, "2026-03-02", 30) : Payment(31, 4, "2026-03-03", 31)
        Visit(6, 4, "2026-03-02", {1}) : Visit(7, 4, "2026-03-03", {1})
        ' Patient 4: the second visit's treating provider is not the case's provider.
        CaseOf(5, 4, 1)
        Payment(40, 5, "2026-03-02", 40) : Payment(41, 5, "2026-03-03", 41)
        Visit(8, 5, "2026-03-02", {1}) : Visit(9, 5, "2026-03-03", {1}, 9)

        ' Eight claims result. Patient 1 splits by insurer. Patient 2's 2 and 3 March share
        ' diagnoses {1, 2} and merge into 20 + 5 + 21 = 46, while 4 March's {2, 1} differs in
        ' order and stands alone. Insurer 3 gives one claim per date. Patient 4's second visit,
        ' treated by provider 9 rather than the case's provider 1, splits off.
        Assert.Equal(8, Generate())
        Assert.Equal({"1 p1#1 03-02..03-02 10.00 i1 [10] Pending s1", "2 p1#2 03-02..03-02 11.00 i2 [11] Pending s1",
                      "3 p2#1 03-02..03-03 46.00 i1 [20,21] Pending s1", "4 p2#2 03-04..03-04 22.00 i1 [22] Pending s1",
                      "5 p3#1 03-02..03-02 30.00 i3 [30] Pending s1", "6 p3#2 03-03..03-03 31.00 i3 [31] Pending s1",
                      "7 p4#1 03-02..03-02 40.00 i1 [40] Pending s1", "8 p4#2 03-03..03-03 41.00 i1 [41] Pending s1"}, Claims())
    End Sub

    <Fact>
    Public Sub CopaysOfTheClaimDateAreMovedOntoTheClaim()
        CaseOf(1, 1, 1)
        ' Payment 10: a 100 charge, 30 paid by the patient (its own copay line), 15 still open.
        Payment(10, 1, "2026-03-02", 100)
        Database.Execute("update patient_payment set pat_payments = 30, pat_balance = 15 where payment_id = 10")
        Database.Execute("insert into patient_payment_detail (detail_id, payment_id, cpt_code_id, amt, ins_resp_type) values (91, 10, 3, 30, 'Copay')")
        ' Payment 11, same date, nothing billable: a 10 and a 5 copay not yet on any claim.
        Payment(11, 1, "2026-03-02")
        Database.Execute("insert into patient_payment_detail (detail_id, payment_id, cpt_code_id, amt, ins_resp_type) values (92, 11, 3, 10, 'Copay'), (93, 11, 3, 5, 'Copay')")
        Visit(1, 1, "2026-03-02", {1})

        Assert.Equal(1, Generate())
        ' Payments on the claim are 30 + 10 + 5 = 45, so balance and ins_balance are 100 - 45 =
        ' 55, pat_balance ends at 0 and pat_payments at 45.
        Assert.Equal({"100.00 55.00 55.00 0.00 45.00 45.00"}, Database.Rows("select total_amt, balance, ins_balance, pat_balance, pat_payments, payments from patient_claims").Select(
                     Function(r) String.Join(" ", r.Select(Function(v) CDec(v).ToString("0.00")))))
        ' Payment 10's own 30 copay is posted with null original ids, shown as 0. Payment 11's
        ' copays are posted under payment 10, with orig_payment_id 11 and their own detail ids.
        ' claim_id is selected but not compared.
        Assert.Equal({"10 0 0 0 30.00 PatCoPayment 4", "10 92 11 92 10.00 PatCoPayment 4", "10 93 11 93 5.00 PatCoPayment 4"}, Database.Rows(
                     "select payment_id, detail_id, orig_payment_id, orig_detail_id, trans_amt, trans_code, create_employee_id, claim_id from insurance_payment_distribution order by trans_amt desc").Select(
                     Function(r) $"{r(0)} {r(1)} {If(IsDBNull(r(2)), 0, r(2))} {If(IsDBNull(r(3)), 0, r(3))} {CDec(r(4)):0.00} {r(5)} {r(6)}"))
        ' All three copay lines, of both payments, are marked as allocated to claim 1.
        Assert.Equal({"91 1", "92 1", "93 1"}, Database.Rows("select detail_id, allocated_to_claim_id from patient_payment_detail where allocated_to_claim = 'Y' order by 1").Select(Function(r) $"{r(0)} {r(1)}"))
    End Sub

    <Fact>
    Public Sub NoClaimTakesMoreThan47Lines()
        CaseOf(1, 1, 1) : CaseOf(2, 2, 1) : CaseOf(3, 3, 1)
        ' 40 lines, then a payment of 8 more: it goes onto a new claim.
        Payment(10, 1, "2026-03-02", Enumerable.Repeat(1D, 40).ToArray()) : Payment(11, 1, "2026-03-03", Enumerable.Repeat(1D, 8).ToArray())
        ' One payment of 48 lines: the 48th opens a new claim, which the payment is not linked to again.
        Payment(20, 2, "2026-03-02", Enumerable.Repeat(1D, 48).ToArray())
        Payment(30, 3, "2026-03-02", 3)
        Visit(1, 1, "2026-03-02", {1}) : Visit(2, 1, "2026-03-03", {1}) : Visit(3, 2, "2026-03-02", {1}) : Visit(4, 3, "2026-03-02", {1})

        ' Patient 1's 40 lines plus 8 would make 48, over 47, so payment 11 opens claim 2. Patient
        ' 2's one payment fills claim 3 with 47 lines of 1.00, and its 48th line opens claim 4,
        ' shown with an empty payment list. Patient 3 gets claim 5.
        Assert.Equal(5, Generate())
        Assert.Equal({"1 p1#1 03-02..03-02 40.00 i1 [10] Pending s1", "2 p1#2 03-03..03-03 8.00 i1 [11] Pending s1",
                      "3 p2#1 03-02..03-02 47.00 i1 [20] Pending s1", "4 p2#2 03-02..03-02 1.00 i1 [] Pending s1",
                      "5 p3#1 03-02..03-02 3.00 i1 [30] Pending s1"}, Claims())
        ' Even a run that split claims leaves the flag at N.
        Assert.Equal("N", Setting())
    End Sub
End Class
