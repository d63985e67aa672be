''' <summary>
''' Reversing a posted claim transaction (insurance_payment_distribution row) puts its amount
''' back on the claim or its lines, reopens the claim, audits and deletes the row; and a reversed
''' line is repaired from the distribution sums.
''' </summary>
Public Class ReversalTests

    Public Sub New()
        Database.Connect("insurance_payment_distribution", "patient_claims", "patient_payment", "patient_payment_detail", "patient_claims_payments",
                         "insurance_payments", "patient_deductibles", "audit_log", "patient_payment_adjustments")
        ' Insurance payment 500 starts at 60, all of it allocated, so reversing insurer payments
        ' shows up as a drop in allocated_amt and a change of status.
        Insert("insurance_payments", "insurance_payment_id, insurance_id, amount, allocated_amt, status", 500, 3, 60, 60, "Allocated")
    End Sub

    Private Shared Sub Insert(table As String, columns As String, ParamArray values As Object())
        ' Parameter names come from the value positions; three values give "@p0,@p1,@p2".
        Database.Execute($"insert into {table} ({columns}) values ({String.Join(",", values.Select(Function(v, i) "@p" & i))})", values)
    End Sub

    ''' <summary>Claim id of patient 42 (claim no id + 6) with the amounts given, linked to its payment id * 10 (case 5).</summary>
    Private Shared Sub Claim(id As Integer, calcLevel As Integer, Optional sets As String = "status = 'Paid'")
        ' The status is inserted as Paid and then overwritten by sets, so the default argument
        ' only repeats it. With id 1 the claim number is 7, which the audit text shows as
        ' 000042-0007 beside patient 42.
        Insert("patient_claims", "claim_id, patient_id, patient_claim_no, insurance_id, insurance_level, status", id, 42, id + 6, 3, "P", "Paid")
        Database.Execute("update patient_claims set " & sets & " where claim_id = @p0", id)
        ' The payment's calc level decides whether a reversal moves amounts on the claim row (0)
        ' or on the lines, with the claim summed from them (1).
        Insert("patient_payment", "payment_id, patient_id, case_id, calc_level", id * 10, 42, 5, calcLevel)
        Insert("patient_claims_payments", "claim_id, payment_id", id, id * 10)
    End Sub

    ''' <summary>A charge line of 100 with the amounts given.</summary>
    Private Shared Sub Line(detail As Integer, payment As Integer, sets As String)
        ' total_amt 100 is the charge that ValidateReversedLineItem checks the line's amounts
        ' against.
        Insert("patient_payment_detail", "detail_id, payment_id, total_amt", detail, payment, 100)
        Database.Execute("update patient_payment_detail set " & sets & " where detail_id = @p0", detail)
    End Sub

    ''' <summary>A posted transaction of insurance payment 500 on claim id, payment id * 10.</summary>
    Private Shared Sub Posted(distribId As Integer, claim As Integer, detail As Object, amount As Decimal, code As String,
                              Optional level As String = "P", Optional nextIns As Object = Nothing)
        ' Every row carries the description "Check 123" and the transfer_to value "Patient". The
        ' description reappears in the audit text.
        Insert("insurance_payment_distribution", "insurance_payment_distrib_id, insurance_payment_id, claim_id, payment_id, detail_id, distrib_dt, trans_amt, trans_code, insurance_level, next_insurance_id, description, transfer_to",
               distribId, 500, claim, claim * 10, detail, #2026-03-02#, amount, code, level, nextIns, "Check 123", "Patient")
    End Sub

    Private Shared Function Reverse(distribId As Integer, code As String) As List(Of String)
        Using boxes As New MessageBoxes
            globals.ReverseInsurancePaymentTrans(distribId, code)
            ' Pending window messages are processed before the texts of the shown boxes are read.
            ' An empty list means the reversal went ahead without a message.
            Application.DoEvents()
            Return boxes.Shown
        End Using
    End Function

    ''' <summary>The single row a query returns, its values joined by spaces (amounts without trailing zeros).</summary>
    Private Shared Function Vals(sql As String, ParamArray values As Object()) As String
        ' Single fails unless the query returns exactly one row. Decimals use "0.##", so 40.00
        ' reads "40".
        Return String.Join(" ", Database.Rows(sql, values).Single().Select(
            Function(v) If(IsDBNull(v), "null", If(TypeOf v Is Decimal, CDec(v).ToString("0.##"), v.ToString()))))
    End Function

    ''' <summary>
    ''' A successful reversal deletes its distribution row, so an empty result means every row was
    ''' reversed.
    ''' </summary>
    Private Shared Function Remaining() As String
        Return String.Join(",", Database.Rows("select insurance_payment_distrib_id from insurance_payment_distribution order by 1").Select(Function(r) r(0).ToString()))
    End Function

    Private Const ClaimCols As String = "select status, payments, ins_payments, pat_payments, ins_balance, pat_balance, balance, adjust_writeoff, writeoff from patient_claims where claim_id = @p0"
    Private Const LineCols As String = "select ins_payments, ins_balance, ins_due_amt, pat_payments, pat_balance, pat_due_amt, adjust_writeoff, writeoff from patient_payment_detail where detail_id = @p0"

    <Fact>
    Public Sub ReversingAnInsurerPaymentPutsItBackOnTheClaimOrItsLines()
        ' Calc level 0: the claim row itself moves 40 from paid back to balance.
        Claim(1, 0, "payments = 100, ins_payments = 60, pat_payments = 40")
        Line(100, 10, "ins_payments = 60, pat_payments = 40")
        Posted(900, 1, 100, 40, "PrimInsPayment")
        Assert.Empty(Reverse(900, "PrimInsPayment"))
        ' The claim row moves 40: payments 100 to 60, ins_payments 60 to 20, ins_balance and
        ' balance 0 to 40. The status goes from Paid to Filed.
        Assert.Equal("Filed 60 20 40 40 0 40 0 0", Vals(ClaimCols, 1))
        ' The line's ins_payments also drops from 60 to 20, while pat_payments 40 is untouched.
        Assert.Equal("20 0 0 40 0 0 0 0", Vals(LineCols, 100))
        ' allocated_amt goes from 60 to 20 and the insurance payment becomes Partial.
        Assert.Equal("Partial 20", Vals("select status, allocated_amt from insurance_payments"))
        ' The audit row records a delete (D) on insurance_payment_distribution by employee 7. The
        ' amount in its text is written with two decimals.
        Assert.Equal("42 5 0 Reverse Claim Trans Claim: 000042-0007" & vbCrLf & "Description: Check 123" & vbCrLf & "Tran Code: PrimInsPayment" & vbCrLf &
                     "Tran Amt: 40.00 insurance_payment_distribution D 7",
                     Vals("select patient_id, case_id, payment_id, audit_event, description, table_name, action, employee_id from audit_log"))
        Assert.Equal("", Remaining())

        ' Calc level 1: the lines move (the primary payment also raises ins_due_amt), and the claim
        ' takes the sums over its lines.
        Database.Execute("update insurance_payments set allocated_amt = 60, status = 'Allocated'")
        Claim(2, 1, "insurance_level = 'S'")
        Line(200, 20, "ins_payments = 60, pat_payments = 40")
        Line(201, 20, "ins_payments = 5, ins_balance = 10")
        Posted(901, 2, 200, 40, "PrimInsPayment")
        Posted(902, 2, 201, 5, "SecInsPayment")
        ' A code no branch handles changes nothing.
        Posted(903, 2, 201, 5, "PatientPayment")
        Reverse(901, "PrimInsPayment")
        Reverse(902, "SecInsPayment")
        ' The PatientPayment row stays in the table, yet the audit count below is 3, so this
        ' reversal is still audited.
        Reverse(903, "PatientPayment")
        Assert.Equal("20 40 40 40 0 0 0 0", Vals(LineCols, 200))
        Assert.Equal("0 15 0 0 0 0 0 0", Vals(LineCols, 201))
        ' Claim sums over the lines: ins_payments 20 + 0 = 20, pat_payments 40, payments 60,
        ' ins_balance 40 + 15 = 55, balance 55.
        Assert.Equal("Filed 60 20 40 55 0 55 0 0", Vals(ClaimCols, 2))
        ' allocated_amt 60 - 40 - 5 = 15.
        Assert.Equal("Partial 15", Vals("select status, allocated_amt from insurance_payments"))
        Assert.Equal("903", Remaining())
        Assert.Equal(3, CInt(Database.Scalar("select count(*) from audit_log")))
    End Sub

    <Fact>
    Public Sub ReversingAnAdjustmentRestoresTheInsurerBalance()
        Claim(1, 0, "adjust_writeoff = 25, ins_payments = 75, payments = 75")
        Line(100, 10, "adjust_writeoff = 25, ins_payments = 75")
        Posted(900, 1, 100, 25, "PrimInsAdjust")
        Reverse(900, "PrimInsAdjust")
        ' At calc level 0 the claim's adjust_writeoff 25 becomes ins_balance and balance 25. The
        ' line only loses its adjust_writeoff; its ins_balance stays 0.
        Assert.Equal("Filed 75 75 0 25 0 25 0 0", Vals(ClaimCols, 1))
        Assert.Equal("75 0 0 0 0 0 0 0", Vals(LineCols, 100))

        Claim(2, 1)
        Line(200, 20, "adjust_writeoff = 25, ins_payments = 75")
        Posted(901, 2, 200, 25, "SecInsAdjust", "S")
        Reverse(901, "SecInsAdjust")
        ' At calc level 1 the line itself turns adjust_writeoff 25 into ins_balance 25, and the
        ' claim totals are summed from it.
        Assert.Equal("75 25 0 0 0 0 0 0", Vals(LineCols, 200))
        Assert.Equal("Filed 75 75 0 25 0 25 0 0", Vals(ClaimCols, 2))
        ' Adjustments leave the insurer's payment alone.
        Assert.Equal("Allocated 60", Vals("select status, allocated_amt from insurance_payments"))
        Assert.Equal("", Remaining())
        Assert.Equal(2, CInt(Database.Scalar("select count(*) from audit_log")))
    End Sub

    <Fact>
    Public Sub ReversingADeductibleRestoresItAndOtherPatientSharesOnlyGoAway()
        Claim(1, 1)
        Line(100, 10, "pat_due_amt = 30, pat_balance = 30, ins_payments = 70")
        Insert("patient_deductibles", "deductible_id, patient_id, insurance_id, payment_id, detail_id, claim_id, deductible_amt, orig_deductible_amt", 1, 42, 3, 10, 100, 1, 0, 30)
        Insert("patient_deductibles", "deductible_id, patient_id, insurance_id, payment_id, detail_id, claim_id, deductible_amt, orig_deductible_amt", 2, 42, 3, 10, 101, 1, 0, 50)
        Posted(900, 1, 100, 30, "PatientDeductible")
        Posted(901, 1, 100, 10, "PatCoPayment")
        Reverse(900, "PatientDeductible")
        Reverse(901, "PatCoPayment")
        Assert.Equal("30 null|0 1", String.Join("|", Database.Rows("select deductible_amt, claim_id from patient_deductibles order by deductible_id").Select(
                     Function(r) CDec(r(0)).ToString("0.##") & " " & If(IsDBNull(r(1)), "null", r(1).ToString()))))
        ' Neither reversal changes the line: pat_due_amt and pat_balance stay 30 and ins_payments
        ' stays 70. The PatCoPayment reversal only deletes its row.
        Assert.Equal("70 0 0 0 30 30 0 0", Vals(LineCols, 100))
        Assert.Equal("Filed", Vals("select status from patient_claims"))
        Assert.Equal("", Remaining())
        ' Both reversals are audited under "Reverse Claim Trans" for patient 42.
        Assert.Equal(2, CInt(Database.Scalar("select count(*) from audit_log where audit_event = 'Reverse Claim Trans' and patient_id = 42")))
    End Sub

    <Fact>
    Public Sub ReversingAPatientBalanceChangeMovesTheShareBack()
        Claim(1, 1)
        ' Primary increase (due 100, payments 90, amount 30): due 70, payments capped at 70, the
        ' balance and the insurer balance move by 30, and the excess goes to the patient payment.
        Line(100, 10, "pat_due_amt = 100, pat_payments = 90, pat_balance = 10")
        Posted(900, 1, 100, 30, "IncreasePatBalance")
        ' Primary decrease: the patient share grows back off the insurer balance.
        Line(101, 10, "pat_due_amt = 60, pat_payments = 60, ins_balance = 40")
        Posted(901, 1, 101, 20, "DecreasePatBalance")
        ' Secondary increase: no cap, no excess.
        Line(102, 10, "pat_due_amt = 50, pat_payments = 40, pat_balance = 10")
        Posted(902, 1, 102, 5, "IncreasePatBalance", "S")
        Reverse(900, "IncreasePatBalance")
        Reverse(901, "DecreasePatBalance")
        Reverse(902, "IncreasePatBalance")
        Assert.Equal("0 30 0 70 -20 70 0 0", Vals(LineCols, 100))
        ' Reversing the primary decrease of 20 gives pat_due_amt 60 to 80, pat_balance 0 to 20 and
        ' ins_balance 40 to 20. pat_payments stays 60.
        Assert.Equal("0 20 0 60 20 80 0 0", Vals(LineCols, 101))
        ' The secondary increase of 5 is simply moved back: due 50 to 45, balance 10 to 5,
        ' ins_balance 0 to 5, with payments 40 unchanged.
        Assert.Equal("0 5 0 40 5 45 0 0", Vals(LineCols, 102))
        Assert.Equal("10 100 Decrease 30 7", Vals("select payment_id, detail_id, direction, amount, employee_id from patient_payment_adjustments"))
        Assert.Equal(#2026-03-02#, Database.Scalar("select adjust_dt from patient_payment_adjustments"))
        ' Claim sums: pat_payments 70 + 60 + 40 = 170, ins_balance 30 + 20 + 5 = 55, pat_balance
        ' -20 + 20 + 5 = 5, balance 60.
        Assert.Equal("Filed 170 0 170 55 5 60 0 0", Vals(ClaimCols, 1))
        Assert.Equal("", Remaining())
    End Sub

    <Fact>
    Public Sub ReversingTransfersOnAClaimRow()
        ' A calc level 0 claim at the tertiary level, with insurer 4 as second and 6 as third, so
        ' the two next-insurance transfers must be undone from the top down.
        Claim(1, 0, "pat_balance = 100, ins_balance = 40, balance = 90, writeoff = 15, insurance_level = 'T', insurance_id2 = 4, insurance_id3 = 6")
        Line(100, 10, "pat_balance = 25, writeoff = 15")
        Posted(900, 1, 100, 25, "TransferPatient")
        Posted(901, 1, 100, 10, "TransferInsWriteoff")
        Posted(902, 1, 100, 5, "TransferPatWriteoff")
        Posted(903, 1, 100, 0, "TransferNextIns", , 4)
        Posted(904, 1, 100, 0, "TransferNextIns", , 6)
        ' The transfer to the secondary cannot go while the claim is at the tertiary level.
        Assert.Equal({"This claim is currently at a tertiery level and you are trying to remove the transfer to the secondary level.  Please remove the transfer to the tertiery level first."},
                     Reverse(903, "TransferNextIns"))
        Assert.Equal("T 4 6", Vals("select insurance_level, insurance_id2, insurance_id3 from patient_claims"))
        Assert.Equal("900,901,902,903,904", Remaining())
        ' The refused reversal changes nothing: no level change, no deletion, no audit row.
        Assert.Equal(0, CInt(Database.Scalar("select count(*) from audit_log")))

        ' The status is set to Paid so the next reversal can be seen to reopen the claim as Filed.
        Database.Execute("update patient_claims set status = 'Paid'")
        ' Reversing the transfer to insurer 6 steps the claim back to S and clears insurance_id3.
        Assert.Empty(Reverse(904, "TransferNextIns"))
        Assert.Equal("Filed S 4 null", Vals("select status, insurance_level, insurance_id2, insurance_id3 from patient_claims"))
        ' Reversing the transfer to insurer 4 returns the claim to P and clears insurance_id2.
        Assert.Empty(Reverse(903, "TransferNextIns"))
        Assert.Equal("P null null", Vals("select insurance_level, insurance_id2, insurance_id3 from patient_claims"))
        ' With 25 pat_balance 100 becomes 75 and ins_balance 40 becomes 65; undoing the write-offs
        ' returns the balance of 90 to 105.
        Reverse(900, "TransferPatient")
        Reverse(901, "TransferInsWriteoff")
        Reverse(902, "TransferPatWriteoff")
        ' Each write-off reversal also adds its amount to ins_balance, so 65 + 10 + 5 = 80, and
        ' the claim's writeoff 15 drops to 0.
        Assert.Equal("Filed 0 0 0 75 80 105 0 0", Vals(ClaimCols, 1))
        ' The line's pat_balance 25 and writeoff 15 are both cleared.
        Assert.Equal("0 0 0 0 0 0 0 0", Vals(LineCols, 100))
        Assert.Equal("", Remaining())
        ' All five reversals are audited, and the refused attempt added no row.
        Assert.Equal(5, CInt(Database.Scalar("select count(*) from audit_log")))
    End Sub

    <Fact>
    Public Sub ReversingTransfersOnDistributedLines()
        Claim(1, 1, "insurance_level = 'S', insurance_id2 = 4")
        Line(100, 10, "pat_due_amt = 25, pat_balance = 25, ins_payments = 75")
        Line(101, 10, "pat_due_amt = 25, pat_balance = 25, ins_payments = 75")
        Line(102, 10, "writeoff = 10, ins_payments = 90")
        Posted(900, 1, 100, 25, "TransferPatient", "P")
        Posted(901, 1, 101, 25, "TransferPatient", "S")
        Posted(902, 1, 102, 10, "TransferInsWriteoff")
        Posted(903, 1, 102, 0, "TransferNextIns", , 4)
        ' Even the next-insurance transfer goes through without a message, because the claim sits
        ' at the secondary level.
        For Each reversal In {(900, "TransferPatient"), (901, "TransferPatient"), (902, "TransferInsWriteoff"), (903, "TransferNextIns")}
            Assert.Empty(Reverse(reversal.Item1, reversal.Item2))
        Next
        ' At the patient level the transfer only leaves the patient; elsewhere it returns to the insurer.
        Assert.Equal("75 0 0 0 0 0 0 0", Vals(LineCols, 100))
        ' At level S the transfer moves back from the patient to the insurer: pat_due_amt and
        ' pat_balance 25 to 0, ins_balance 0 to 25.
        Assert.Equal("75 25 0 0 0 0 0 0", Vals(LineCols, 101))
        ' The insurer write-off of 10 becomes ins_balance 10.
        Assert.Equal("90 10 0 0 0 0 0 0", Vals(LineCols, 102))
        ' Claim sums: ins_payments 75 + 75 + 90 = 240, ins_balance 0 + 25 + 10 = 35.
        Assert.Equal("Filed 240 240 0 35 0 35 0 0", Vals(ClaimCols, 1))
        ' Reversing the transfer to insurer 4 returns the claim to P and clears insurance_id2.
        Assert.Equal("P null", Vals("select insurance_level, insurance_id2 from patient_claims"))
        Assert.Equal("", Remaining())
    End Sub

    <Fact>
    Public Sub ReversingAPatientPaymentOnACalcLevel0Claim()
        ' With 25, payments 100 becomes 75 and balance 40 becomes 65.
        Claim(1, 0, "payments = 100, pat_payments = 30, balance = 40, pat_balance = 10")
        Line(100, 10, "pat_payments = 30")
        Posted(900, 1, 100, 25, "PatientPayment")
        ' Against the payment header, the payment row loses it.
        Database.Execute("update patient_payment set pat_payments = 15")
        Posted(901, 1, Nothing, 15, "PatientPayment")
        Using boxes As New MessageBoxes
            globals.ReversePatientPaymentVer0(900, "PatientPayment")
            ' Besides payments and balance, pat_payments drops 30 to 5 and pat_balance rises 10 to
            ' 35. The status becomes Filed.
            Assert.Equal("Filed 75 0 5 0 35 65 0 0", Vals(ClaimCols, 1))
            ' With a null detail_id, the amount comes off patient_payment.pat_payments (15 to 0)
            ' and not off a line.
            globals.ReversePatientPaymentVer0(901, "PatientPayment")
            Assert.Empty(boxes.Shown)
        End Using
        Assert.Equal("5", Vals("select pat_payments from patient_payment_detail"))
        Assert.Equal("0", Vals("select pat_payments from patient_payment"))
        Assert.Equal("", Remaining())
        ' The audit text has the same four parts as in the other reversals, with the amount
        ' written as 25.00.
        Assert.Equal("Claim: 000042-0007" & vbCrLf & "Description: Check 123" & vbCrLf & "Tran Code: PatientPayment" & vbCrLf & "Tran Amt: 25.00",
                     Vals("select description from audit_log where audit_id = (select min(audit_id) from audit_log)"))
    End Sub

    <Fact>
    Public Sub ValidateReversedLineItemRebuildsOnlyAnInconsistentLine()
        Claim(1, 1)
        ' Consistent: 100 = pat_balance 20 + ins_balance 50 + ins_payments 30 (pat_due_amt is not in the sum).
        Line(100, 10, "pat_balance = 20, ins_balance = 50, ins_payments = 30, pat_due_amt = 99")
        ' Too much (110) and a wrong patient due: the patient side becomes the PatientPayment total
        ' 10, the insurer side the sums 55, 15 and 5, and the excess comes out of ins_balance 25 (15).
        Line(101, 10, "pat_balance = 15, pat_payments = 10, pat_due_amt = 30, ins_balance = 25, ins_payments = 60")
        ' Too little (90), with a negative amount: the shortfall goes to ins_balance.
        Line(102, 10, "pat_balance = -10, ins_balance = 30, ins_payments = 60")
        ' An excess ins_balance cannot cover: left as it was.
        Line(103, 10, "ins_balance = 5, ins_payments = 60, adjust_writeoff = 60")
        Dim id = 900
        For Each posting In {(101, 10D, "PatientPayment"), (101, 40D, "PrimInsPayment"), (101, 15D, "SecInsPayment"), (101, 15D, "PrimInsAdjust"),
                             (101, 5D, "TransferInsWriteoff"), (100, 70D, "PrimInsPayment"), (102, 60D, "PrimInsPayment"), (103, 60D, "PrimInsPayment"), (103, 50D, "PrimInsAdjust")}
            Posted(id, 1, posting.Item1, posting.Item2, posting.Item3)
            id += 1
        Next
        For Each detail In {100, 101, 102, 103}
            ' Each line is checked against its charge of 100 under payment 10, and only an
            ' inconsistent line is rebuilt.
            globals.ValidateReversedLineItem(10, detail)
        Next
        Assert.Equal("30 50 0 0 20 99 0 0", Vals(LineCols, 100))
        Assert.Equal("55 15 0 10 0 10 15 5", Vals(LineCols, 101))
        Assert.Equal("60 40 0 0 0 0 0 0", Vals(LineCols, 102))
        Assert.Equal("60 5 0 0 0 0 60 0", Vals(LineCols, 103))
    End Sub
End Class
