Imports System.Globalization

''' <summary>
''' Posting an insurer (or patient) payment to a claim line. Calc level 0 keeps the running
''' amounts on the claim row (InsurancePaymentTrans); above 0 they live on the line and the claim
''' totals are summed from the lines (InsurancePaymentTransVer1 through UpdateClaimBalances).
''' Payment 1 (patient 5, case 3, paid 2026-02-20) is on claim 1 and paid by insurance payment 1
''' of insurer 1; lines are 11, 12, 13; the next insurance is "BlueCross", id 42.
''' </summary>
Public Class PaymentPostingTests
    Private Shared ReadOnly Day As New Date(2026, 3, 2)

    Public Sub New()
        Database.Connect("insurance", "insurance_payments", "insurance_payment_distribution", "patient_payment", "patient_payment_detail",
                         "patient_claims", "patient_claims_payments", "patient_claims_ins_splits", "patient_deductibles", "patient_payment_adjustments")
        Database.Execute("insert into insurance (insurance_id, name, auto_set_secondary_to_filed) values (1, 'Acme', 'Y')")
        Database.Execute("insert into patient_claims_payments (claim_id, payment_id) values (1, 1)")
    End Sub

    Private Shared Sub Setup(calcLevel As Integer, amount As Decimal, Optional claimBalance As Decimal = 0, Optional interest As Decimal = 0)
        Database.Execute("insert into insurance_payments (insurance_payment_id, insurance_id, amount, interest_amt, status) values (1, 1, @p0, @p1, 'Open')", amount, interest)
        Database.Execute("insert into patient_payment (payment_id, patient_id, case_id, payment_dt, calc_level) values (1, 5, 3, '2026-02-20', @p0)", calcLevel)
        Database.Execute("insert into patient_claims (claim_id, patient_id, insurance_id, insurance_level, status, balance, ins_balance) values (1, 5, 1, 'P', 'Filed', @p0, @p0)", claimBalance)
    End Sub

    Private Shared Sub Line(detail As Integer, Optional insDue As Decimal = 0, Optional insBal As Decimal = 0, Optional insPaid As Decimal = 0,
                            Optional patDue As Decimal = 0, Optional patBal As Decimal = 0, Optional patPaid As Decimal = 0)
        Database.Execute("insert into patient_payment_detail (detail_id, payment_id, cpt_code_id, ins_due_amt, ins_balance, ins_payments, pat_due_amt, pat_balance, pat_payments) " &
                         "values (@p0, 1, 9, @p1, @p2, @p3, @p4, @p5, @p6)", detail, insDue, insBal, insPaid, patDue, patBal, patPaid)
    End Sub

    ''' <summary>Posts as the payment screen does; -1 is "not entered". Detail 0 posts to the payment header.</summary>
    Private Shared Sub Post(level As String, calc As Integer, detail As Integer, pay As Decimal, Optional adjust As Decimal = -1, Optional coins As Decimal = -1,
                            Optional resp As Decimal = -1, Optional deduct As Decimal = -1, Optional transfer As Decimal = 0, Optional party As String = "",
                            Optional copay As Decimal = -1, Optional type As String = "Insurance", Optional codes As globals.StructPaymentDetails = Nothing)
        Using boxes As New MessageBoxes
            globals.InsurancePaymentTrans(level, If(detail = 0, -1, 1), 1, 1, 1, detail, Day, adjust, pay, coins, resp, deduct, transfer, party, codes,
                                          "BlueCross", "42", "Acme's EOB", type, "97110", copay, calc, 9, 100)
            Assert.Empty(boxes.Shown)
        End Using
    End Sub

    Private Shared Function Text(v As Object) As String
        If IsDBNull(v) Then Return "null"
        If TypeOf v Is Decimal Then Return CDec(v).ToString("0.##", CultureInfo.InvariantCulture)
        If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-dd")
        Return Convert.ToString(v, CultureInfo.InvariantCulture).Trim()
    End Function

    ''' <summary>The first row of a query, its values joined by commas.</summary>
    Private Shared Function Row(sql As String, ParamArray values As Object()) As String
        Return String.Join(",", Database.Rows(sql, values)(0).Select(AddressOf Text))
    End Function

    ''' <summary>The distribution rows in order, as code=amount.</summary>
    Private Shared Function Dist() As String
        Return String.Join(" ", Database.Rows("select trans_code, trans_amt from insurance_payment_distribution order by insurance_payment_distrib_id").Select(Function(r) Text(r(0)) & "=" & Text(r(1))))
    End Function

    Private Const ClaimTotals As String = "select payments, ins_payments, pat_payments, ins_balance, pat_balance, balance, adjust_writeoff, writeoff from patient_claims where claim_id = 1"
    Private Const LineAmounts As String = "select ins_due_amt, ins_balance, ins_payments, pat_due_amt, pat_balance, pat_payments, adjust_writeoff, writeoff from patient_payment_detail where detail_id = @p0"

    <Fact>
    Public Sub CalcLevel0_PaymentAdjustmentAndShares_PostToClaimRowLineAndInsurancePayment()
        Setup(0, 100, claimBalance:=150)
        Line(11)
        Dim codes As New globals.StructPaymentDetails With {.AdjudicationDate = Day, .GroupCode1 = "CO", .ReasonCode1 = "45", .Amount1 = 20,
            .GroupCode2 = "PR", .ReasonCode2 = "2", .Amount2 = 20, .GroupCode3 = "OA", .ReasonCode3 = ""}
        Post("P", 0, 11, 60, adjust:=20, resp:=20, codes:=codes)
        Assert.Equal("PrimInsPayment=60 PrimInsAdjust=20 PatientResp=20", Dist())
        Assert.Equal("1,1,1,11,2026-03-02,P,7,Acme's EOB,97110", Row("select insurance_payment_id, claim_id, payment_id, detail_id, distrib_dt, left(trans_code,1), create_employee_id, description, cpt_code from insurance_payment_distribution where trans_code = 'PrimInsPayment'"))
        ' Claim row (kept by UpdateClaimBalances at calc level 0): payments, ins_payments, pat_payments, ins_balance, pat_balance, balance, adjust_writeoff, writeoff.
        Assert.Equal("60,60,0,50,20,70,20,0", Row(ClaimTotals))
        Assert.Equal("0,0,60,0,20,0,20,0", Row(LineAmounts, 11))
        Assert.Equal("2026-03-02,CO,45,20,PR,2,20,null,null", Row("select ins1_adjudication_dt, ins1_adj_group_code_1, ins1_adj_reason_code_1, ins1_adj_amt_1, ins1_adj_group_code_2, ins1_adj_reason_code_2, ins1_adj_amt_2, ins1_adj_group_code_3, ins2_adj_group_code_1 from patient_payment_detail"))
        Assert.Equal("60,Partial", Row("select allocated_amt, status from insurance_payments"))

        ' The secondary's payment completes the insurance payment; co-insurance moves the claim's share only; its codes go to ins2_.
        Post("S", 0, 11, 40, coins:=10, codes:=New globals.StructPaymentDetails With {.AdjudicationDate = Day, .GroupCode1 = "CO", .ReasonCode1 = "97", .Amount1 = 5})
        Assert.Equal("PrimInsPayment=60 PrimInsAdjust=20 PatientResp=20 SecInsPayment=40 PatientCoIns=10", Dist())
        Assert.Equal("100,100,0,0,30,30,20,0", Row(ClaimTotals))
        Assert.Equal("100,20,CO,97", Row("select ins_payments, pat_balance, ins2_adj_group_code_1, ins2_adj_reason_code_1 from patient_payment_detail"))
        Assert.Equal("100,Allocated", Row("select allocated_amt, status from insurance_payments"))
    End Sub

    <Fact>
    Public Sub CalcLevel0_TransfersAndPatientMoney()
        Setup(0, 100, claimBalance:=100)
        Line(11)
        Database.Execute("insert into patient_payment (payment_id, patient_id, payment_dt, calc_level) values (2, 5, '2026-01-15', 0)")
        Database.Execute("insert into patient_payment_detail (detail_id, payment_id) values (21, 2)")
        Post("P", 0, 11, -1, transfer:=30, party:="Patient")
        Post("P", 0, 11, -1, transfer:=10, party:="Writeoff")
        Assert.Equal("0,0,0,60,30,90,0,10", Row(ClaimTotals))
        Assert.Equal("30,10", Row("select pat_balance, writeoff from patient_payment_detail where detail_id = 11"))
        Post("P", 0, 11, -1, transfer:=50, party:="BlueCross")
        Assert.Equal("TransferPatient=30 TransferInsWriteoff=10 TransferNextIns=50", Dist())
        Assert.Equal("42,BlueCross", Row("select next_insurance_id, transfer_to from insurance_payment_distribution where trans_code = 'TransferNextIns'"))
        Assert.Equal("S,42,Pending,60", Row("select insurance_level, insurance_id2, status, ins_balance from patient_claims"))

        ' Patient money on the payment header (detail_id null): a payment, a copay, a write-off of the patient's share, and an earlier patient payment line.
        Dim earlier As New globals.StructPaymentDetails With {.PatientPayment_PaymentId = 2, .PatientPayment_DetailId = 21, .PatientPayment_Amount = 25}
        Post("P", 0, 0, 15, copay:=5, transfer:=5, party:="Writeoff", type:="Patient", codes:=earlier)
        Assert.Equal("TransferPatient=30 TransferInsWriteoff=10 TransferNextIns=50 PatientPayment=15 PatCoPayment=5 TransferPatWriteoff=5 PatCoPayment=25", Dist())
        Assert.Equal("1,null", Row("select payment_id, detail_id from insurance_payment_distribution where trans_code = 'PatientPayment'"))
        Assert.Equal("0,2,21,2026-01-15", Row("select insurance_payment_id, payment_id, detail_id, distrib_dt from insurance_payment_distribution where trans_amt = 25"))
        Assert.Equal("Y,1", Row("select allocated_to_claim, allocated_to_claim_id from patient_payment_detail where detail_id = 21"))
        Assert.Equal("15,5", Row("select pat_payments, writeoff from patient_payment where payment_id = 1"))
        Assert.Equal("45,0,45,60,-20,40,0,15", Row(ClaimTotals))
        ' Nothing was allocated to the insurance payment, so its status is left alone.
        Assert.Equal("0,Open", Row("select allocated_amt, status from insurance_payments"))
    End Sub

    <Fact>
    Public Sub CalcLevel1_FirstPrimaryPayment_SetsLineSplitAndClaimTotals()
        Setup(1, 80)
        Line(11, insDue:=100, insBal:=100)
        Post("P", 1, 11, 80, adjust:=20, coins:=20)
        Assert.Equal("PrimInsPayment=80 PrimInsAdjust=20 PatientCoIns=20 IncreasePatBalance=20", Dist())
        Assert.Equal("4,P,Acme's EOB", Row("select count(*), min(insurance_level), min(description) from insurance_payment_distribution"))
        ' The paid amount replaces ins_due_amt and clears the insurer balance; the patient's new share is added.
        Assert.Equal("80,0,80,20,20,0,20,0", Row(LineAmounts, 11))
        Assert.Equal("80,80,0,0,20,20,20,0", Row(ClaimTotals))
        Assert.Equal("80,Allocated", Row("select allocated_amt, status from insurance_payments"))
        Assert.Equal("5,1,9,100,80,-1,20,-1,", Row("select patient_id, insurance_id, cpt_code_id, allowed_amt, paid_amt, copay_amt, coins_amt, deductible_amt, responsible_party from patient_claims_ins_splits"))
    End Sub

    <Fact>
    Public Sub CalcLevel1_LaterPaymentsAreClamped_TheLastBalanceWins_SplitIsOverwritten()
        Setup(1, 125, interest:=5)
        Line(11, insDue:=50, insBal:=30, insPaid:=50)
        Line(12, insDue:=100, insBal:=100)
        ' Not the first payment: balance 30, pays 50, adjusts 10 gives a balance of 0, never below.
        Post("P", 1, 11, 50, adjust:=10)
        Assert.Equal("100,0,100,0,0,0,10,0", Row(LineAmounts, 11))
        ' Secondary: balance 100, payment 70 leaves 30, but the stored balance ends as the 25 moved to the current payor.
        Post("S", 1, 12, 70, transfer:=25, party:="Current Payor")
        Assert.Equal("PrimInsPayment=50 PrimInsAdjust=10 SecInsPayment=70 TransferCurrIns=25", Dist())
        Assert.Equal("170,25,70", Row("select ins_due_amt, ins_balance, ins_payments from patient_payment_detail where detail_id = 12"))
        Assert.Equal("170,170,0,25,0,25,10,0", Row(ClaimTotals))
        ' 50 + 70 allocated plus 5 interest equals the amount of 125.
        Assert.Equal("120,Allocated", Row("select allocated_amt, status from insurance_payments"))
        Assert.Equal("1,70,Current Payor", Row("select count(*), max(paid_amt), max(responsible_party) from patient_claims_ins_splits"))
    End Sub

    <Fact>
    Public Sub CalcLevel1_PatientShareIncreaseAndDecrease()
        Setup(1, 0)
        Line(11, insDue:=100, insPaid:=100, patDue:=100, patBal:=20, patPaid:=80)
        Line(12, insBal:=30, patDue:=20, patBal:=20)
        Line(13, patDue:=50, patBal:=50)
        ' Primary decrease: due 100, new total 60, balance 20, payments 80 gives due 60, balance 0, payments 60; the excess 20 is recorded.
        Post("P", 1, 11, -1, coins:=60)
        Assert.Equal("100,0,100,60,0,60,0,0", Row(LineAmounts, 11))
        Assert.Equal("40,40,20,20", Row("select trans_amt, pat_due_amt_offset, pat_payments_offset, pat_balance_offset from insurance_payment_distribution where trans_code = 'DecreasePatBalance'"))
        Assert.Equal("1,11,Decrease,2026-03-02,20,7", Row("select payment_id, detail_id, direction, adjust_dt, amount, employee_id from patient_payment_adjustments"))
        ' Secondary increase: pat_due_amt 20, new total 50 moves 30 off the insurer balance.
        Post("S", 1, 12, -1, coins:=50)
        Assert.Equal("0,0,0,50,50,0,0,0", Row(LineAmounts, 12))
        ' Secondary decrease: co-insurance 20, copay 10, deductible 0 gives 30 against 50: a decrease of 20 with no offsets and no deductible row.
        Post("S", 1, 13, -1, coins:=20, copay:=10, deduct:=0)
        Assert.Equal("0,0,0,30,30,0,0,0", Row(LineAmounts, 13))
        Assert.Equal("PatientCoIns=60 DecreasePatBalance=40 PatientCoIns=50 IncreasePatBalance=30 PatientCoIns=20 PatCoPayment=10 DecreasePatBalance=20", Dist())
        Assert.Equal("0,0,0", Row("select pat_due_amt_offset, pat_payments_offset, pat_balance_offset from insurance_payment_distribution where trans_amt = 20 and trans_code = 'DecreasePatBalance'"))
        Assert.Equal(1, CInt(Database.Scalar("select count(*) from patient_payment_adjustments")))
        Assert.Equal("160,100,60,0,80,80,0,0", Row(ClaimTotals))
    End Sub

    <Fact>
    Public Sub CalcLevel1_DeductibleTransfersAndNextInsurance()
        Setup(1, 100)
        Line(11, insDue:=100, insBal:=100)
        Line(12, insDue:=100, insBal:=100)
        Line(13, insDue:=10, insBal:=10, insPaid:=90)
        ' Deductible 40 plus a transfer of 25 to "Patient + deductible" gives a deductible row of 65; the transfer then goes to the patient.
        Post("P", 1, 11, 35, deduct:=40, transfer:=25, party:="Patient + deductible")
        Assert.Equal("PrimInsPayment=35 PatientDeductible=65 IncreasePatBalance=40 TransferPatient=25", Dist())
        Assert.Equal("-2,Patient", Row("select (select writeoff from insurance_payment_distribution where trans_code = 'PatientDeductible'), (select transfer_to from insurance_payment_distribution where trans_code = 'TransferPatient')"))
        Assert.Equal("5,3,1,1,11,null,2026-02-20,65,65", Row("select patient_id, case_id, insurance_id, payment_id, detail_id, claim_id, transaction_date, deductible_amt, orig_deductible_amt from patient_deductibles"))
        ' The line keeps the whole charge: 35 paid by the insurer, 65 due from the patient.
        Assert.Equal("35,0,35,65,65,0,0,0", Row(LineAmounts, 11))
        Assert.Equal("0,Patient", Row("select deductible_amt, responsible_party from patient_claims_ins_splits"))
        ' A repeat overwrites the amount, keeps the first, and sets the claim.
        Post("P", 1, 11, -1, deduct:=50)
        Assert.Equal("1,50,65", Row("select claim_id, deductible_amt, orig_deductible_amt from patient_deductibles"))

        ' First payment 60 and 40 to the next insurance: the 40 stays with the insurer; the claim moves on, Filed as the insurer asks.
        Post("P", 1, 12, 60, transfer:=40, party:="BlueCross")
        Assert.Equal("100,40,60", Row("select ins_due_amt, ins_balance, ins_payments from patient_payment_detail where detail_id = 12"))
        Assert.Equal("42", Row("select next_insurance_id from insurance_payment_distribution where trans_code = 'TransferNextIns'"))
        Assert.Equal("S,42,Filed", Row("select insurance_level, insurance_id2, status from patient_claims"))

        ' "Writeoff+deductible": a deductible row marked -1 and an insurer write-off.
        Post("S", 1, 13, -1, transfer:=10, party:="Writeoff+deductible")
        Assert.Equal("10,-1", Row("select trans_amt, writeoff from insurance_payment_distribution where trans_code = 'PatientDeductible' and detail_id = 13"))
        Assert.Equal("10,Writeoff+deductible", Row("select trans_amt, transfer_to from insurance_payment_distribution where trans_code = 'TransferInsWriteoff'"))
        Assert.Equal("10", Row("select writeoff from patient_payment_detail where detail_id = 13"))
        Assert.Equal("Partial", Row("select status from insurance_payments"))

        ' A plain "Patient" transfer is already in the patient's new total, so it reaches the line once: 30 + 35 + 25 is the charge of 90.
        Line(14, insDue:=90, insBal:=90)
        Post("P", 1, 14, 30, adjust:=35, transfer:=25, party:="Patient")
        Assert.Equal("30,0,30,25,25,0,35,0", Row(LineAmounts, 14))
        ' Reversing its rows and repairing the line, as the host does, leaves 90 again with nothing negative.
        Database.Execute("update patient_payment_detail set total_amt = 90 where detail_id = 14")
        For Each r In Database.Rows("select insurance_payment_distrib_id, trans_code from insurance_payment_distribution where detail_id = 14 order by 1")
            Using New MessageBoxes
                globals.ReverseInsurancePaymentTrans(CInt(r(0)), CStr(r(1)).Trim())
            End Using
        Next
        globals.ValidateReversedLineItem(1, 14)
        Assert.Equal("60,90,0,0,0,0,0,0", Row(LineAmounts, 14))
    End Sub
End Class
