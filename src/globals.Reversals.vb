' Undoes individual insurance payment distribution entries and repairs the payment amounts they
' fed. ReverseInsurancePaymentTrans is the entry point. For the listed transaction codes it first
' resets the claim to Filed, then hands off by code to a reversal routine; the payment and
' adjustment reversals are defined here. Each reversal reads the distribution row joined to its
' payment and claim, takes the amount back out of the payment header or detail row and the claim,
' writes an audit entry, and finally deletes the distribution row. ValidateReversedLineItem
' rebuilds a detail line's amount columns from the remaining distribution rows so they add back up
' to the charge, and saves them through UpdatePaymentDetail. Readers run on gDBConnection2, and
' most updates run on gDBConnection1.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports C1.C1Schedule
Imports C1.Win.C1Schedule
Imports C1.Win.C1Command
Imports SocketTools
Imports SocketTools.MailMessage
Imports SocketTools.SmtpClient
Imports SocketTools.DnsClient
Imports melralin.solutions.commondialogs
Imports melralin.solutions.swdbhelper
Partial Public Class globals
    ''' <summary>
    ''' Dispatches a reversal by transaction code. Any code not matched by one of the If blocks
    ''' falls through and nothing is changed.
    ''' </summary>
    Public Shared Sub ReverseInsurancePaymentTrans(ByVal InsurancePaymentDistribId As Integer, ByVal TransCode As String)
        Dim strSQL As String
        If TransCode = "PrimInsPayment" Or TransCode = "SecInsPayment" Or TransCode = "TerInsPayment" _
        Or TransCode = "PrimInsAdjust" Or TransCode = "SecInsAdjust" Or TransCode = "TerInsAdjust" _
        Or TransCode = "PatCoPayment" Or TransCode = "PatientCoIns" Or TransCode = "PatientDeductible" _
        Or TransCode = "IncreasePatBalance" Or TransCode = "DecreasePatBalance" Or TransCode = "TransferPatient" _
        Or TransCode = "TransferInsWriteoff" Or TransCode = "TransferPatWriteoff" Or TransCode = "TransferNextIns" _
        Or TransCode = "TransferCurrIns" Then
            ' The claim is found through the distribution row, so this update has to run before
            ' the reversal routine deletes that row.
            strSQL = "update patient_claims set status = 'Filed' where claim_id = " & _
                        "(select claim_id from insurance_payment_distribution where insurance_payment_distrib_id = " & _
                        InsurancePaymentDistribId.ToString & ")"
            ' The claim status is reset here, before any amounts change. When a reversal routine's
            ' own claim update also sets 'Filed', it only repeats this value.
            dbHelper.ExecuteNonQuery(melralin.solutions.globals.swglobals.gDBConnection1, CommandType.Text, strSQL)
        End If
        ' The code groups do not overlap, so at most one reversal routine runs for a given
        ' TransCode.
        If TransCode = "PrimInsPayment" Or TransCode = "SecInsPayment" Or TransCode = "TerInsPayment" Then
            ReverseInsPayment(InsurancePaymentDistribId, TransCode)
        End If
        If TransCode = "PrimInsAdjust" Or TransCode = "SecInsAdjust" Or TransCode = "TerInsAdjust" Then
            ReverseInsAdjustment(InsurancePaymentDistribId, TransCode)
        End If
        If TransCode = "PatCoPayment" Or TransCode = "PatientCoIns" Or TransCode = "PatientDeductible" Then
            ReversePatientResp(InsurancePaymentDistribId, TransCode)
        End If
        If TransCode = "IncreasePatBalance" Or TransCode = "DecreasePatBalance" Then
            ReversePatientBalanceChange(InsurancePaymentDistribId, TransCode)
        End If
        ' "Transfer" appears only in this group, so it reaches ReverseTransfer without the claim
        ' status reset above.
        If TransCode = "TransferPatient" Or TransCode = "TransferInsWriteoff" Or TransCode = "TransferPatWriteoff" _
        Or TransCode = "TransferNextIns" Or TransCode = "TransferCurrIns" Or TransCode = "Transfer" Then
            ReverseTransfer(InsurancePaymentDistribId, TransCode)
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds one detail line so that total_amt equals pat_balance + pat_payments + ins_balance +
    ''' ins_payments + adjust_writeoff + writeoff; pat_due_amt is kept beside this sum but is not
    ''' part of it. Example: charge 100 with 10 + 20 + 0 + 50 + 10 + 10 already balances, and the
    ''' method returns without writing.
    ''' </summary>
    Public Shared Sub ValidateReversedLineItem(ByVal PaymentId As Integer, ByVal DetailId As Integer)
        Dim chargeAmt, InsBalance, InsPayments, PatBalance, PatPayments, PatDue, AdjustWO, WriteOff, amtDifference, TotPayments, InsPaymentTotal, ReverseAmt As Decimal
        Dim dr As SqlDataReader
        Dim strSQL As String = "select total_amt,ins_balance, ins_payments, pat_balance, pat_payments, adjust_writeoff, writeoff, pat_due_amt "
        strSQL = strSQL & " from patient_payment_detail "
        strSQL = strSQL & " where payment_id = " & PaymentId.ToString
        strSQL = strSQL & " and detail_id = " & DetailId.ToString
        dr = dbHelper.ExecuteReader(melralin.solutions.globals.swglobals.gDBConnection2, CommandType.Text, strSQL)
        ' A later row would overwrite the earlier values. If no row matches, every amount keeps
        ' its Decimal default of 0.
        While dr.Read
            chargeAmt = melralin.solutions.globals.swglobals.decNullToZero(dr("total_amt"))
            InsBalance = melralin.solutions.globals.swglobals.decNullToZero(dr("ins_balance"))
            InsPayments = melralin.solutions.globals.swglobals.decNullToZero(dr("ins_payments"))
            PatBalance = melralin.solutions.globals.swglobals.decNullToZero(dr("pat_balance"))
            PatPayments = melralin.solutions.globals.swglobals.decNullToZero(dr("pat_payments"))
            PatDue = melralin.solutions.globals.swglobals.decNullToZero(dr("pat_due_amt"))
            AdjustWO = melralin.solutions.globals.swglobals.decNullToZero(dr("adjust_writeoff"))
            WriteOff = melralin.solutions.globals.swglobals.decNullToZero(dr("writeoff"))
        End While
        dr.Close()
        Dim isNegInsBalance As Boolean
        Dim isNegInsPayments As Boolean
        Dim isNegPatBalance As Boolean
        Dim isNegPatPayments As Boolean
        Dim isNegPatDue As Boolean
        Dim isNegAdjustWO As Boolean
        Dim isNegWriteOff As Boolean
        Dim amtTotal As Decimal
        ' Records a flag for each column that holds a negative value. The early exit below is
        ' taken only when no column is negative and the six columns already sum to the charge.
        If InsBalance < 0 Then isNegInsBalance = True
        If InsPayments < 0 Then isNegInsPayments = True
        If PatBalance < 0 Then isNegPatBalance = True
        If PatPayments < 0 Then isNegPatPayments = True
        If PatDue < 0 Then isNegPatDue = True
        If AdjustWO < 0 Then isNegAdjustWO = True
        If WriteOff < 0 Then isNegWriteOff = True
        If Not isNegInsBalance And Not isNegInsPayments And Not isNegPatBalance And _
        Not isNegPatPayments And Not isNegPatDue And Not isNegAdjustWO And Not isNegWriteOff Then
            amtTotal = PatBalance + PatPayments + InsBalance + InsPayments + AdjustWO + WriteOff
            If chargeAmt = amtTotal Then
                'amounts are correct
                Exit Sub
            End If
        End If
        ' Negative patient amounts are treated as zero. The patient side is consistent when
        ' PatBalance + PatPayments equals PatDue.
        If PatBalance < 0 Then PatBalance = 0
        If PatPayments < 0 Then PatPayments = 0
        If PatDue < 0 Then PatDue = 0
        If PatBalance + PatPayments <> PatDue Then
            ' at least one amount in the patient payment detail record is incorrect
            'just do our best effort
            strSQL = "select sum(trans_amt) "
            strSQL = strSQL & " from insurance_payment_distribution "
            strSQL = strSQL & " where trans_code = 'PatientPayment' and payment_id = " & PaymentId.ToString
            strSQL = strSQL & " and detail_id = " & DetailId.ToString
            ' Sums the PatientPayment distribution rows that remain for this line. SUM returns a
            ' single row, and it is NULL when no rows match.
            dr = dbHelper.ExecuteReader(melralin.solutions.globals.swglobals.gDBConnection2, CommandType.Text, strSQL)
            While dr.Read
                TotPayments = melralin.solutions.globals.swglobals.decNullToZero(dr(0))
            End While
            dr.Close()
            ' Both branches set PatPayments and PatDue to the remaining total and PatBalance to 0.
            ' Example: 30 remaining against a 100 charge gives PatPayments 30, PatDue 30,
            ' PatBalance 0. If the total exceeds the charge, the clamped stored values are kept.
            If TotPayments <= chargeAmt Then
                If TotPayments = chargeAmt Then
                    'all of original amount was paid to patient
                    PatPayments = TotPayments
                    PatDue = TotPayments
                    PatBalance = 0
                Else
                    PatPayments = TotPayments
                    PatBalance = 0
                    PatDue = TotPayments
                End If
            Else
                'credit was issued to patient for more than original charge

            End If
        End If
        'now that the patient amounts are correct, verify the insurance amounts
        strSQL = "select sum(trans_amt) "
        strSQL = strSQL & " from insurance_payment_distribution "
        ' LIKE '%InsPayment' matches PrimInsPayment, SecInsPayment, TerInsPayment, and any other
        ' code that ends with InsPayment.
        strSQL = strSQL & " where trans_code like '%InsPayment' and payment_id = " & PaymentId.ToString
        strSQL = strSQL & " and detail_id = " & DetailId.ToString
        dr = dbHelper.ExecuteReader(melralin.solutions.globals.swglobals.gDBConnection2, CommandType.Text, strSQL)
        While dr.Read
            InsPaymentTotal = melralin.solutions.globals.swglobals.decNullToZero(dr(0))
        End While
        dr.Close()
        ' The summed insurance payments replace the stored value only when they do not exceed the
        ' charge; otherwise the stored InsPayments is kept.
        If InsPaymentTotal <= chargeAmt Then
            InsPayments = InsPaymentTotal
        Else
            'credit was issued to insurance for more than original charge

        End If

        strSQL = "select sum(trans_amt) "
        strSQL = strSQL & " from insurance_payment_distribution "
        ' ReverseAmt is reused for each of the next two sums. '%InsAdjust' covers the Prim, Sec
        ' and Ter adjustment codes and feeds AdjustWO.
        strSQL = strSQL & " where trans_code like '%InsAdjust' and payment_id = " & PaymentId.ToString
        strSQL = strSQL & " and detail_id = " & DetailId.ToString
        dr = dbHelper.ExecuteReader(melralin.solutions.globals.swglobals.gDBConnection2, CommandType.Text, strSQL)
        While dr.Read
            ReverseAmt = melralin.solutions.globals.swglobals.decNullToZero(dr(0))
        End While
        dr.Close()
        If ReverseAmt <= chargeAmt Then
            AdjustWO = ReverseAmt
        Else

        End If

        strSQL = "select sum(trans_amt) "
        strSQL = strSQL & " from insurance_payment_distribution "
        ' '%Writeoff' matches codes such as TransferInsWriteoff and TransferPatWriteoff. Their sum
        ' replaces WriteOff only when it is no more than the charge.
        strSQL = strSQL & " where trans_code like '%Writeoff' and payment_id = " & PaymentId.ToString
        strSQL = strSQL & " and detail_id = " & DetailId.ToString
        dr = dbHelper.ExecuteReader(melralin.solutions.globals.swglobals.gDBConnection2, CommandType.Text, strSQL)
        While dr.Read
            ReverseAmt = melralin.solutions.globals.swglobals.decNullToZero(dr(0))
        End While
        dr.Close()
        If ReverseAmt <= chargeAmt Then
            WriteOff = ReverseAmt
        Else

        End If
        ' Once the rebuilt columns sum to the charge, they are saved and the method ends.
        ' Otherwise ins_balance alone absorbs the difference.
        amtTotal = PatBalance + PatPayments + InsBalance + InsPayments + AdjustWO + WriteOff
        If chargeAmt = amtTotal Then
            UpdatePaymentDetail(PaymentId, DetailId, PatBalance, PatPayments, InsBalance, InsPayments, AdjustWO, _
                                                                WriteOff, PatDue)
            Exit Sub
        ElseIf amtTotal < chargeAmt Then
            ' Example: charge 100 and total 90 gives a difference of 10, which is added to
            ' InsBalance. Decimal arithmetic is exact, so the recomputed total matches and the row
            ' is written.
            amtDifference = chargeAmt - amtTotal
            InsBalance = InsBalance + amtDifference
            amtTotal = PatBalance + PatPayments + InsBalance + InsPayments + AdjustWO + WriteOff
            If chargeAmt = amtTotal Then
                UpdatePaymentDetail(PaymentId, DetailId, PatBalance, PatPayments, InsBalance, InsPayments, AdjustWO, _
                                                                    WriteOff, PatDue)
                Exit Sub
            End If
        End If
        ' This point is reached only when the total exceeds the charge. Example: total 110 with
        ' InsBalance 15 gives an excess of 10, and InsBalance drops to 5. If the excess is larger
        ' than InsBalance, the method ends without writing.
        amtTotal = PatBalance + PatPayments + InsBalance + InsPayments + AdjustWO + WriteOff
        If amtTotal - chargeAmt <= InsBalance Then
            amtDifference = amtTotal - chargeAmt
            InsBalance = InsBalance - amtDifference
            amtTotal = PatBalance + PatPayments + InsBalance + InsPayments + AdjustWO + WriteOff
            If chargeAmt = amtTotal Then
                UpdatePaymentDetail(PaymentId, DetailId, PatBalance, PatPayments, InsBalance, InsPayments, AdjustWO, _
                                                                    WriteOff, PatDue)
                Exit Sub
            End If
        End If
    End Sub

    ''' <summary>
    ''' Overwrites all seven amount columns of one detail row with absolute values, not deltas, on
    ''' gDBConnection2. It is keyed by payment_id and detail_id, so if no row has that pair, nothing
    ''' changes.
    ''' </summary>
    Public Shared Sub UpdatePaymentDetail(ByVal PaymentId As Integer, ByVal DetailId As Integer, ByVal PatBalance As Decimal, _
    ByVal PatPayments As Decimal, ByVal InsBalance As Decimal, ByVal InsPayments As Decimal, ByVal AdjustWriteoff As Decimal, _
    ByVal Writeoff As Decimal, ByVal PatDueAmt As Decimal)
        Dim strSQL As String
        strSQL = "update patient_payment_detail set "
        strSQL = strSQL & "ins_balance = " & InsBalance.ToString
        strSQL = strSQL & ", ins_payments = " & InsPayments.ToString
        strSQL = strSQL & ", pat_balance = " & PatBalance.ToString
        strSQL = strSQL & ", pat_payments = " & PatPayments.ToString
        strSQL = strSQL & ", adjust_writeoff = " & AdjustWriteoff.ToString
        strSQL = strSQL & ", writeoff = " & Writeoff.ToString
        strSQL = strSQL & ", pat_due_amt = " & PatDueAmt.ToString
        strSQL = strSQL & " where payment_id = " & PaymentId.ToString
        strSQL = strSQL & " and detail_id = " & DetailId.ToString
        dbHelper.ExecuteNonQuery(melralin.solutions.globals.swglobals.gDBConnection2, CommandType.Text, strSQL)
    End Sub
    ''' <summary>
    ''' Reverses one insurance payment distribution. It takes TransAmt back off the payment row and
    ''' the claim, lowers the allocated amount of the source insurance payment, writes an audit
    ''' entry, and deletes the distribution row.
    ''' </summary>
    Public Shared Sub ReverseInsPayment(ByVal InsurancePaymentDistribId As Integer, ByVal TransCode As String)
        Dim strSQL, AuditDescription As String
        Dim Description As String = ""
        Dim strInsLevel As String = ""
        Dim ClaimId, PatientId, CaseId, DetailId, PaymentId, ClaimNo As Integer
        Dim CalcLevel As Integer
        Dim TransAmt As Decimal
        Dim DistribDt As Date
        Dim dr As SqlDataReader

        ' The distribution row a is joined to its payment header b, which supplies patient, case
        ' and calc_level, and to its claim c, which supplies claim number and insurance level.
        strSQL = "select insurance_payment_id,a.claim_id, a.payment_id, a.detail_id, a.distrib_dt,a.trans_amt,a.trans_code, a.description, b.patient_id, b.case_id, c.patient_claim_no, c.insurance_level, b.calc_level "
        strSQL = strSQL & " from insurance_payment_distribution a, patient_payment b, patient_claims c "
        strSQL = strSQL & " where insurance_payment_distrib_id = " & InsurancePaymentDistribId.ToString
        strSQL = strSQL & " and a.payment_id = b.payment_id and a.claim_id = c.claim_id "
        dr = dbHelper.ExecuteReader(melralin.solutions.globals.swglobals.gDBConnection2, CommandType.Text, strSQL)
        Dim InsPaymentId As Integer
        ' If the id matches no row, every id stays 0 and the updates below target id 0.
        While dr.Read
            InsPaymentId = melralin.solutions.globals.swglobals.intNullToEmpty(dr("insurance_payment_id"))
            ClaimId = melralin.solutions.globals.swglobals.intNullToEmpty(dr("claim_id"))
            PaymentId = melralin.solutions.globals.swglobals.intNullToEmpty(dr("payment_id"))
            DetailId = melralin.solutions.globals.swglobals.intNullToEmpty(dr("detail_id"))
            TransAmt = melralin.solutions.globals.swglobals.decNullToZero(dr("trans_amt"))
            DistribDt = melralin.solutions.globals.swglobals.dtNullToEmpty(dr("distrib_dt"))
            Description = melralin.solutions.globals.swglobals.sNullToEmpty(dr("description"))
            PatientId = melralin.solutions.globals.swglobals.intNullToEmpty(dr("patient_id"))
            CaseId = melralin.solutions.globals.swglobals.intNullToEmpty(dr("case_id"))
            ClaimNo = melralin.solutions.globals.swglobals.intNullToEmpty(dr("patient_claim_no"))
            strInsLevel = melralin.solutions.globals.swglobals.sNullToEmpty(dr("insurance_level"))
            CalcLevel = melralin.solutions.globals.swglobals.smallintNullToEmpty(dr("calc_level"))
        End While
        dr.Close()
        Dim tableName As String
        Dim whereClause As String
        ' A detail_id of 0 means the distribution was made against the payment header, so the
        ' header row in patient_payment is changed instead of a detail line.
        If DetailId = 0 Then
            tableName = "patient_payment"
            whereClause = ""
        Else
            tableName = "patient_payment_detail"
            whereClause = " and detail_id = " & DetailId.ToString
        End If
        ' When calc_level is above 0, only the payment row is edited and the claim totals are left
        ' to UpdateClaimBalances. Otherwise the claim columns are edited directly below.
        If CalcLevel > 0 Then
            'claim is distributed
            If TransCode = "PrimInsPayment" Then
                ' A primary payment also restores ins_due_amt. Example: TransAmt 40 moves
                ' ins_payments from 100 to 60 and ins_balance from 20 to 60, and raises
                ' ins_due_amt by 40.
                strSQL = "update " & tableName & " set ins_payments = ins_payments - " & TransAmt.ToString
                strSQL = strSQL & ", ins_balance = ins_balance + " & TransAmt.ToString
                strSQL = strSQL & ", ins_due_amt = ins_due_amt + " & TransAmt.ToString
                strSQL = strSQL & " where payment_id = " & PaymentId.ToString & whereClause
                dbHelper.ExecuteNonQuery(melralin.solutions.globals.swglobals.gDBConnection1, CommandType.Text, strSQL)
            Else
                strSQL = "update " & tableName & " set ins_payments = ins_payments - " & TransAmt.ToString
                strSQL = strSQL & ", ins_balance = ins_balance + " & TransAmt.ToString
                strSQL = strSQL & " where payment_id = " & PaymentId.ToString & whereClause
                dbHelper.ExecuteNonQuery(melralin.solutions.globals.swglobals.gDBConnection1, CommandType.Text, strSQL)
            End If
            ' Runs after the payment row update, so the claim is recalculated from amounts that no
            ' longer include this payment.
            melralin.solutions.globals.swglobals.UpdateClaimBalances(ClaimId)
        Else
            ' The claim's payments, ins_payments, ins_balance and balance all move by TransAmt in
            ' one statement, and the status is set to Filed.
            strSQL = "update patient_claims set status = 'Filed', payments = payments - " & TransAmt.ToString
            strSQL = strSQL & ", ins_payments = ins_payments  - " & TransAmt.ToString
            strSQL = strSQL & ", ins_balance = ins_balance + " & TransAmt.ToString
            strSQL = strSQL & ", balance = balance + " & TransAmt.ToString
            strSQL = strSQL & " where claim_id = " & ClaimId.ToString
            dbHelper.ExecuteNonQuery(melralin.solutions.globals.swglobals.gDBConnection1, CommandType.Text, strSQL)
            ' isnull treats a missing ins_payments as 0, so the column becomes the negative of
            ' TransAmt instead of staying NULL.
            strSQL = "update " & tableName & " set ins_payments = isnull(ins_payments,0) - " & TransAmt.ToString
            strSQL = strSQL & " where payment_id = " & PaymentId.ToString & whereClause
            dbHelper.ExecuteNonQuery(melralin.solutions.globals.swglobals.gDBConnection1, CommandType.Text, strSQL)
        End If
        'update the insurance_payments record
        strSQL = "update insurance_payments set status = 'Partial', allocated_amt = isnull(allocated_amt,0) - " & TransAmt.ToString
        ' The source payment is marked Partial whatever allocated amount remains, because part of
        ' it is now unallocated again.
        strSQL = strSQL & " where insurance_payment_id = " & InsPaymentId.ToString
        dbHelper.ExecuteNonQuery(melralin.solutions.globals.swglobals.gDBConnection1, CommandType.Text, strSQL)
        ' The audit text is built from values read before the delete, and the claim number is
        ' formatted with level 1 and the claim's insurance level.
        AuditDescription = "Claim: " & FormatClaimNumberByLevel(PatientId, ClaimNo, 1, strInsLevel)
        AuditDescription = AuditDescription & vbCrLf & "Description: " & Description
        AuditDescription = AuditDescription & vbCrLf & "Tran Code: " & TransCode
        AuditDescription = AuditDescription & vbCrLf & "Tran Amt: " & TransAmt.ToString
        melralin.solutions.globals.swglobals.AuditInsert(0, PatientId, CaseId, 0, "Reverse Claim Trans", AuditDescription, _
                                             "insurance_payment_distribution", "", "D")
        ' The delete comes last, after every statement that needed values from this row.
        strSQL = "delete from insurance_payment_distribution where insurance_payment_distrib_id = " & _
            InsurancePaymentDistribId.ToString
        dbHelper.ExecuteNonQuery(melralin.solutions.globals.swglobals.gDBConnection1, CommandType.Text, strSQL)

    End Sub
    ''' <summary>
    ''' Follows the same read, update, audit and delete sequence as ReverseInsPayment, but moves
    ''' TransAmt out of adjust_writeoff and back into ins_balance. Unlike ReverseInsPayment, it
    ''' leaves insurance_payments untouched.
    ''' </summary>
    Public Shared Sub ReverseInsAdjustment(ByVal InsurancePaymentDistribId As Integer, ByVal TransCode As String)
        Dim strSQL, AuditDescription As String
        Dim Description As String = ""
        Dim strInsLevel As String = ""
        Dim ClaimId, PatientId, CaseId, DetailId, PaymentId, ClaimNo As Integer
        Dim CalcLevel As Integer
        Dim TransAmt As Decimal
        Dim DistribDt As Date
        Dim dr As SqlDataReader

        strSQL = "select insurance_payment_id,a.claim_id, a.payment_id, a.detail_id, a.distrib_dt,a.trans_amt,a.trans_code, a.description, b.patient_id, b.case_id, c.patient_claim_no, c.insurance_level, b.calc_level  "
        strSQL = strSQL & " from insurance_payment_distribution a, patient_payment b, patient_claims c "
        strSQL = strSQL & " where insurance_payment_distrib_id = " & InsurancePaymentDistribId.ToString
        strSQL = strSQL & " and a.payment_id = b.payment_id and a.claim_id = c.claim_id "
        dr = dbHelper.ExecuteReader(melralin.solutions.globals.swglobals.gDBConnection2, CommandType.Text, strSQL)
        While dr.Read
            Dim InsPaymentId As Integer = melralin.solutions.globals.swglobals.intNullToEmpty(dr("insurance_payment_id"))
            ClaimId = melralin.solutions.globals.swglobals.intNullToEmpty(dr("claim_id"))
            PaymentId = melralin.solutions.globals.swglobals.intNullToEmpty(dr("payment_id"))
            DetailId = melralin.solutions.globals.swglobals.intNullToEmpty(dr("detail_id"))
            TransAmt = melralin.solutions.globals.swglobals.decNullToZero(dr("trans_amt"))
            DistribDt = melralin.solutions.globals.swglobals.dtNullToEmpty(dr("distrib_dt"))
            Description = melralin.solutions.globals.swglobals.sNullToEmpty(dr("description"))
            PatientId = melralin.solutions.globals.swglobals.intNullToEmpty(dr("patient_id"))
            CaseId = melralin.solutions.globals.swglobals.intNullToEmpty(dr("case_id"))
            ClaimNo = melralin.solutions.globals.swglobals.intNullToEmpty(dr("patient_claim_no"))
            strInsLevel = melralin.solutions.globals.swglobals.sNullToEmpty(dr("insurance_level"))
            CalcLevel = melralin.solutions.globals.swglobals.smallintNullToEmpty(dr("calc_level"))
        End While
        dr.Close()
        Dim tableName As String
        Dim whereClause As String
        If DetailId = 0 Then
            tableName = "patient_payment"
            whereClause = ""
        Else
            tableName = "patient_payment_detail"
            whereClause = " and detail_id = " & DetailId.ToString
        End If
        If CalcLevel > 0 Then
            'claim is distributed
            If TransCode = "PrimInsAdjust" Then
                ' The primary branch and the other-level branch issue the same update, including
                ' the UpdateClaimBalances call. Nothing like the ins_due_amt change made for
                ' primary payments happens here.
                strSQL = "update " & tableName & " set adjust_writeoff = isnull(adjust_writeoff,0) - " & TransAmt.ToString
                strSQL = strSQL & ", ins_balance = isnull(ins_balance,0) + " & TransAmt.ToString
                strSQL = strSQL & " where payment_id = " & PaymentId.ToString & whereClause
                dbHelper.ExecuteNonQuery(melralin.solutions.globals.swglobals.gDBConnection1, CommandType.Text, strSQL)
                melralin.solutions.globals.swglobals.UpdateClaimBalances(ClaimId)
            Else
                strSQL = "update " & tableName & " set adjust_writeoff = isnull(adjust_writeoff,0) - " & TransAmt.ToString
                strSQL = strSQL & ", ins_balance = isnull(ins_balance,0) + " & TransAmt.ToString
                strSQL = strSQL & " where payment_id = " & PaymentId.ToString & whereClause
                dbHelper.ExecuteNonQuery(melralin.solutions.globals.swglobals.gDBConnection1, CommandType.Text, strSQL)
                melralin.solutions.globals.swglobals.UpdateClaimBalances(ClaimId)
            End If
        Else
            ' Without calc_level, the claim moves TransAmt out of adjust_writeoff and into both
            ' balance and ins_balance. Example: 25 lowers adjust_writeoff by 25 and raises each
            ' balance by 25.
            strSQL = "update patient_claims set status = 'Filed', adjust_writeoff = adjust_writeoff - " & TransAmt.ToString
            strSQL = strSQL & ", balance = balance  + " & TransAmt.ToString
            strSQL = strSQL & ", ins_balance = ins_balance + " & TransAmt.ToString
            strSQL = strSQL & " where claim_id = " & ClaimId.ToString
            dbHelper.ExecuteNonQuery(melralin.solutions.globals.swglobals.gDBConnection1, CommandType.Text, strSQL)
            strSQL = "update " & tableName & " set adjust_writeoff = isnull(adjust_writeoff,0) - " & TransAmt.ToString
            strSQL = strSQL & " where payment_id = " & PaymentId.ToString & whereClause
            dbHelper.ExecuteNonQuery(melralin.solutions.globals.swglobals.gDBConnection1, CommandType.Text, strSQL)
        End If

        ' Same audit layout as a reversed payment, so both kinds appear under "Reverse Claim
        ' Trans".
        AuditDescription = "Claim: " & FormatClaimNumberByLevel(PatientId, ClaimNo, 1, strInsLevel)
        AuditDescription = AuditDescription & vbCrLf & "Description: " & Description
        AuditDescription = AuditDescription & vbCrLf & "Tran Code: " & TransCode
        AuditDescription = AuditDescription & vbCrLf & "Tran Amt: " & TransAmt.ToString
        melralin.solutions.globals.swglobals.AuditInsert(0, PatientId, CaseId, 0, "Reverse Claim Trans", AuditDescription, _
                                             "insurance_payment_distribution", "", "D")
        ' Deleting the row last means a later ValidateReversedLineItem sum for this line no longer
        ' counts this adjustment.
        strSQL = "delete from insurance_payment_distribution where insurance_payment_distrib_id = " & InsurancePaymentDistribId.ToString
        dbHelper.ExecuteNonQuery(melralin.solutions.globals.swglobals.gDBConnection1, CommandType.Text, strSQL)

    End Sub
End Class
