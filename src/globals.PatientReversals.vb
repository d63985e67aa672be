' Reverses one insurance_payment_distribution row, given its id. Each of the three routines reads
' that row together with its payment, claim and related figures, and reverses its effect on the
' claim or payment amounts. Each then writes an audit entry with the claim, description,
' transaction code and amount, and finally deletes the distribution row. Reads run on
' gDBConnection2, and each reader is closed before any write on gDBConnection1.
' ReversePatientPaymentVer0 and ReversePatientBalanceChange also call UpdateClaimBalances, which
' replaces a claim's totals with sums of its payment lines when those payments have calc_level
' above 0. Ids and amounts go into the SQL text through their ToString forms.
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.Win32.Registry
Imports System.Security.Cryptography
Imports SocketTools.MailMessage
Imports SocketTools.SmtpClient
Imports SocketTools.DnsClient
Imports Newtonsoft.Json

Imports melralin.solutions.swdbhelper.dbHelper
Imports System.Net.Sockets
Imports melralin.solutions.globals
Imports melralin.solutions.globals.swglobals

Imports melralin.solutions.swfrmBase
Imports melralin.solutions.patient.recordFuncs
Imports System.Data.Common

Partial Public Class globals

    ''' <summary>
    ''' Reverses a patient-responsibility distribution. Its read uses inner joins to
    ''' patient_payment, patient_claims and insurance_payments, so values load only when all four
    ''' rows match. Otherwise every local keeps its default (0, empty string, Date.MinValue), and
    ''' the audit and delete below still run with those values.
    ''' </summary>
    Public Shared Sub ReversePatientResp(ByVal InsurancePaymentDistribId As Integer, ByVal TransCode As String)
        Dim DescrStr As String
        Dim LevelInt As Integer
        Dim lngCaseID As Integer
        Dim lngInsuranceId As Integer
        Dim lngClaimID As Integer
        Dim lngPaymentID As Integer
        Dim lngDetailID As Integer
        Dim lngPatientClaimNo As Integer
        Dim lngClientID As Integer
        Dim decTransAmount As Decimal
        Dim dtTransDate As Date
        Dim strDescription As String = ""
        Dim StrQuery As String
        Dim drPD As SqlDataReader
        Dim StrClaimLevel As String = ""
        Dim lngInsurancePaymentId As Integer
        Dim PaymentTable As String
        Dim PaymentWhere As String


        StrQuery = "select a.insurance_payment_id,a.claim_id, a.payment_id, a.detail_id, a.distrib_dt,a.trans_amt,a.trans_code, a.description, " & _
            "b.patient_id, b.case_id, c.patient_claim_no, c.insurance_level, b.calc_level, d.insurance_id  "
        StrQuery = StrQuery & " from insurance_payment_distribution a, patient_payment b, patient_claims c, insurance_payments d "
        StrQuery = StrQuery & " where insurance_payment_distrib_id = " & InsurancePaymentDistribId.ToString
        StrQuery = StrQuery & " and a.payment_id = b.payment_id and a.claim_id = c.claim_id and a.insurance_payment_id = d.insurance_payment_id "
        drPD = dbHelper.ExecuteReader(gDBConnection2, CommandType.Text, StrQuery)
        ' If more than one row came back, each Read overwrites the locals, so the values of the
        ' last row are the ones used.
        While drPD.Read
            lngInsurancePaymentId = intNullToEmpty(drPD.Item("insurance_payment_id"))
            lngClaimID = intNullToEmpty(drPD.Item("claim_id"))
            lngPaymentID = intNullToEmpty(drPD.Item("payment_id"))
            lngDetailID = intNullToEmpty(drPD.Item("detail_id"))
            decTransAmount = decNullToZero(drPD.Item("trans_amt"))
            dtTransDate = dtNullToEmpty(drPD.Item("distrib_dt"))
            strDescription = sNullToEmpty(drPD.Item("description"))
            lngClientID = intNullToEmpty(drPD.Item("patient_id"))
            lngCaseID = intNullToEmpty(drPD.Item("case_id"))
            lngPatientClaimNo = intNullToEmpty(drPD.Item("patient_claim_no"))
            StrClaimLevel = sNullToEmpty(drPD.Item("insurance_level"))
            LevelInt = smallintNullToEmpty(drPD.Item("calc_level"))
            lngInsuranceId = intNullToEmpty(drPD.Item("insurance_id"))
        End While
        drPD.Close()
        If lngDetailID = 0 Then
            PaymentTable = "patient_payment"
            PaymentWhere = ""
        Else
            PaymentTable = "patient_payment_detail"
            PaymentWhere = " and detail_id = " & lngDetailID.ToString
        End If
        If TransCode = "PatientDeductible" Then
            StrQuery = StrQuery & "update patient_deductibles set deductible_amt = orig_deductible_amt , claim_id = null "
            StrQuery = StrQuery & " where patient_id = " & lngClientID.ToString & " and payment_id = " & lngPaymentID.ToString
            StrQuery = StrQuery & " and detail_id = " & lngDetailID.ToString
            StrQuery = StrQuery & " and insurance_id = " & lngInsuranceId.ToString
            dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, StrQuery)
        End If
        ' The audit text is four CRLF-separated lines: claim, description, transaction code and
        ' amount. The claim number is formatted from the patient id, the patient claim number and
        ' the claim's insurance level. The amount is written with Decimal.ToString under the
        ' current culture.
        DescrStr = "Claim: " & FormatClaimNumberByLevel(lngClientID, lngPatientClaimNo, 1, StrClaimLevel)
        DescrStr = DescrStr & vbCrLf & "Description: " & strDescription
        DescrStr = DescrStr & vbCrLf & "Tran Code: " & TransCode
        DescrStr = DescrStr & vbCrLf & "Tran Amt: " & decTransAmount.ToString
        ' AuditInsert adds the employee id and the offset-adjusted time. Action "D" and table name
        ' insurance_payment_distribution mark this entry as a removal from that table; the
        ' appointment and payment slots are passed as 0.
        AuditInsert(0, lngClientID, lngCaseID, 0, "Reverse Claim Trans", DescrStr, "insurance_payment_distribution", "", "D")
        ' The distribution row is deleted last, only after the earlier statements have executed.
        ' An exception before this point leaves the row in place.
        StrQuery = "delete from insurance_payment_distribution where insurance_payment_distrib_id = " & InsurancePaymentDistribId.ToString
        dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, StrQuery)
    End Sub
    ''' <summary>
    ''' Reverses a patient payment distribution: the amount moves back from paid to owed on the
    ''' claim and comes off the payment row or line. Left joins let the distribution row load even
    ''' without a matching payment or claim; the missing columns then read as 0 or empty.
    ''' </summary>
    Public Shared Sub ReversePatientPaymentVer0(ByVal InsurancePaymentDistribId As Integer, ByVal TransCode As String)
        Dim DescrStr As String
        Dim LevelInt As Integer
        Dim lngCaseID As Integer
        Dim ClaimCaseToUpdate As Boolean
        Dim lngClaimID As Integer
        Dim lngPaymentID As Integer
        Dim lngDetailID As Integer
        Dim lngPatientClaimNo As Integer
        Dim lngClientID As Integer
        Dim decTransAmount As Decimal
        Dim dtTransDate As Date
        Dim strDescription As String = ""
        Dim StrQuery As String
        Dim drPD As SqlDataReader
        Dim StrClaimLevel As String = ""
        Dim lngInsurancePaymentId As Integer
        Dim PaymentTable As String
        Dim PaymentWhere As String
        StrQuery = " SELECT a.insurance_payment_id, a.claim_id, a.payment_id, a.detail_id, a.distrib_dt, a.trans_amt, a.trans_code, a.description,  "
        StrQuery = StrQuery & " b.patient_id, b.case_id, c.patient_claim_no, c.insurance_level, b.calc_level "
        StrQuery = StrQuery & " FROM insurance_payment_distribution a "
        StrQuery = StrQuery & " LEFT JOIN patient_payment b ON a.payment_id = b.payment_id "
        StrQuery = StrQuery & " LEFT JOIN patient_claims c ON a.claim_id = c.claim_id "
        StrQuery = StrQuery & " WHERE (a.insurance_payment_distrib_id = " & InsurancePaymentDistribId.ToString & ") "
        drPD = dbHelper.ExecuteReader(gDBConnection2, CommandType.Text, StrQuery)
        While drPD.Read
            lngInsurancePaymentId = intNullToEmpty(drPD.Item("insurance_payment_id"))
            lngClaimID = intNullToEmpty(drPD.Item("claim_id"))
            lngPaymentID = intNullToEmpty(drPD.Item("payment_id"))
            lngDetailID = intNullToEmpty(drPD.Item("detail_id"))
            decTransAmount = decNullToZero(drPD.Item("trans_amt"))
            dtTransDate = dtNullToEmpty(drPD.Item("distrib_dt"))
            strDescription = sNullToEmpty(drPD.Item("description"))
            lngClientID = intNullToEmpty(drPD.Item("patient_id"))
            lngCaseID = intNullToEmpty(drPD.Item("case_id"))
            lngPatientClaimNo = intNullToEmpty(drPD.Item("patient_claim_no"))
            StrClaimLevel = sNullToEmpty(drPD.Item("insurance_level"))
            LevelInt = smallintNullToEmpty(drPD.Item("calc_level"))
            ClaimCaseToUpdate = True
        End While
        drPD.Close()
        ' A detail_id of 0 targets the payment row itself; any other value targets one line of
        ' patient_payment_detail. Example: detail 3 on payment 12 gives table
        ' patient_payment_detail and the filter "payment_id = 12 and detail_id = 3".
        If lngDetailID = 0 Then
            PaymentTable = "patient_payment"
            PaymentWhere = ""
        Else
            PaymentTable = "patient_payment_detail"
            PaymentWhere = " and detail_id = " & lngDetailID.ToString
        End If
        ' Claim arithmetic, worked through with an amount of 25 on a claim with payments 100,
        ' pat_payments 40, pat_balance 10 and balance 60. These become 75, 15, 35 and 85, and
        ' status is set to Filed. A negative amount moves each figure the other way.
        StrQuery = "update patient_claims set status = 'Filed', payments = payments - " & decTransAmount.ToString
        StrQuery = StrQuery & ", pat_payments = pat_payments  - " & decTransAmount.ToString
        StrQuery = StrQuery & ", pat_balance = pat_balance + " & decTransAmount.ToString
        StrQuery = StrQuery & ", balance = balance + " & decTransAmount.ToString
        StrQuery = StrQuery & " where claim_id = " & lngClaimID.ToString
        dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, StrQuery)
        ' isnull treats a null pat_payments as 0 before the subtraction, so a null becomes minus
        ' the amount rather than staying null.
        StrQuery = "update " & PaymentTable & " set pat_payments = isnull(pat_payments,0) - " & decTransAmount.ToString
        StrQuery = StrQuery & " where payment_id = " & lngPaymentID.ToString & PaymentWhere
        dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, StrQuery)
        DescrStr = "Claim: " & FormatClaimNumberByLevel(lngClientID, lngPatientClaimNo, 1, StrClaimLevel)
        DescrStr = DescrStr & vbCrLf & "Description: " & strDescription
        DescrStr = DescrStr & vbCrLf & "Tran Code: " & TransCode
        DescrStr = DescrStr & vbCrLf & "Tran Amt: " & decTransAmount.ToString
        AuditInsert(0, lngClientID, lngCaseID, 0, "Reverse Claim Trans", DescrStr, "insurance_payment_distribution", "", "D")
        StrQuery = "delete from insurance_payment_distribution where insurance_payment_distrib_id = " & InsurancePaymentDistribId.ToString
        dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, StrQuery)
        ' Runs after the payment row or line is updated, so the new figure is included. For
        ' payments with calc_level above 0, UpdateClaimBalances replaces the claim figures written
        ' above with sums of the lines. Otherwise the claim keeps the values this routine wrote.
        UpdateClaimBalances(lngClaimID)
    End Sub
    ''' <summary>
    ''' Reverses a shift of responsibility between patient and insurer. The read also joins
    ''' patient_payment_detail on payment and detail id. That brings the line's current pat_balance,
    ''' pat_payments and pat_due_amt, plus the distribution's own insurance level, aliased
    ''' tran_insurance_level and distinct from the claim's level.
    ''' </summary>
    Public Shared Sub ReversePatientBalanceChange(ByVal InsurancePaymentDistribId As Integer, ByVal TransCode As String)
        Dim DescrStr As String
        Dim LevelInt As Integer
        Dim lngCaseID As Integer
        Dim lngClaimID As Integer
        Dim lngPaymentID As Integer
        Dim lngDetailID As Integer
        Dim lngPatientClaimNo As Integer
        Dim lngClientID As Integer
        Dim decTransAmount As Decimal
        Dim dtTransDate As Date
        Dim strDescription As String = ""
        Dim StrQuery As String
        Dim drPD As SqlDataReader
        Dim StrClaimLevel As String = ""
        Dim lngInsurancePaymentId As Integer
        Dim PaymentTable As String
        Dim PaymentWhere As String
        Dim PatBalanceOffset As Decimal
        Dim PatPaymentsOffset As Decimal
        Dim PatDueAmtOffset As Decimal
        Dim StrTranInsuranceLevel As String = ""
        Dim CurPatDueAmt As Decimal
        Dim CurPatPayments As Decimal
        Dim CurPatBal As Decimal
        StrQuery = "select insurance_payment_id,a.claim_id, a.payment_id, a.detail_id, a.distrib_dt,a.trans_amt,a.trans_code, a.description, " & _
            "b.patient_id, b.case_id, c.patient_claim_no, c.insurance_level, b.calc_level,a.insurance_level tran_insurance_level, pat_due_amt_offset, pat_payments_offset,pat_balance_offset, d.pat_balance, d.pat_payments, d.pat_due_amt "
        StrQuery = StrQuery & " from insurance_payment_distribution a, patient_payment b, patient_claims c, patient_payment_detail d "
        StrQuery = StrQuery & " where insurance_payment_distrib_id = " & InsurancePaymentDistribId.ToString
        StrQuery = StrQuery & " and a.payment_id = b.payment_id and a.claim_id = c.claim_id "
        StrQuery = StrQuery & " and a.payment_id = d.payment_id and a.detail_id = d.detail_id "
        drPD = dbHelper.ExecuteReader(gDBConnection2, CommandType.Text, StrQuery)
        While drPD.Read
            lngInsurancePaymentId = intNullToEmpty(drPD.Item("insurance_payment_id"))
            lngClaimID = intNullToEmpty(drPD.Item("claim_id"))
            lngPaymentID = intNullToEmpty(drPD.Item("payment_id"))
            lngDetailID = intNullToEmpty(drPD.Item("detail_id"))
            decTransAmount = decNullToZero(drPD.Item("trans_amt"))
            dtTransDate = dtNullToEmpty(drPD.Item("distrib_dt"))
            strDescription = sNullToEmpty(drPD.Item("description"))
            lngClientID = intNullToEmpty(drPD.Item("patient_id"))
            lngCaseID = intNullToEmpty(drPD.Item("case_id"))
            lngPatientClaimNo = intNullToEmpty(drPD.Item("patient_claim_no"))
            StrClaimLevel = sNullToEmpty(drPD.Item("insurance_level"))
            StrTranInsuranceLevel = sNullToEmpty(drPD.Item("tran_insurance_level"))
            LevelInt = smallintNullToEmpty(drPD.Item("calc_level"))
            PatDueAmtOffset = decNullToZero(drPD.Item("pat_due_amt_offset"))
            PatPaymentsOffset = decNullToZero(drPD.Item("pat_payments_offset"))
            PatBalanceOffset = decNullToZero(drPD.Item("pat_balance_offset"))
            CurPatBal = decNullToZero(drPD.Item("pat_balance"))
            CurPatPayments = decNullToZero(drPD.Item("pat_payments"))
            CurPatDueAmt = decNullToZero(drPD.Item("pat_due_amt"))
        End While
        drPD.Close()
        If lngDetailID = 0 Then
            PaymentTable = "patient_payment"
            PaymentWhere = ""
        Else
            PaymentTable = "patient_payment_detail"
            PaymentWhere = " and detail_id = " & lngDetailID.ToString
        End If
        ' A transaction at level "P" gets the guarded handling below. Every other level, including
        ' an empty one, moves the amount between the patient and insurance columns without checks.
        If StrTranInsuranceLevel = "P" Then
            ' Reversing an increase lowers pat_due_amt by the amount and raises ins_balance by it.
            ' The two conditions below decide whether pat_payments and pat_balance change too.
            If TransCode = "IncreasePatBalance" Then
                StrQuery = "update " & PaymentTable & " set pat_due_amt = pat_due_amt - " & decTransAmount.ToString
                ' Caps pat_payments at the new due amount when it would exceed it. Example: due
                ' 100, paid 90, amount 30. The new due is 70, and 90 > 70, so pat_payments is set
                ' to 70. With paid 60 it is left alone. The comparison uses values read before the
                ' update.
                If CurPatPayments > (CurPatDueAmt - decTransAmount) Then
                    StrQuery = StrQuery & ", pat_payments = " & (CurPatDueAmt - decTransAmount).ToString
                End If
                ' pat_balance is lowered only when the current balance is non-zero and at least
                ' one of the two comparisons holds. A zero balance stays zero.
                If CurPatBal <> 0 And ((CurPatBal >= (CurPatDueAmt - decTransAmount)) Or (CurPatBal >= (CurPatBal - decTransAmount))) Then
                    StrQuery = StrQuery & ", pat_balance = isnull(pat_balance,0) - " & decTransAmount.ToString
                End If
                StrQuery = StrQuery & ", ins_balance = isnull(ins_balance,0) + " & decTransAmount.ToString
                StrQuery = StrQuery & " where payment_id = " & lngPaymentID.ToString & PaymentWhere
                dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, StrQuery)
                ' A positive amount is passed in full, with direction "Decrease" and the
                ' distribution date, whether or not the cap above applied. A zero or negative
                ' amount records no adjustment.
                If decTransAmount > 0 Then
                    AdjustPatientPaymentToPatientResponsibility(lngPaymentID, lngDetailID, "Decrease", dtTransDate, decTransAmount)
                End If
            Else
                ' Any transaction code other than IncreasePatBalance is treated as reversing a
                ' decrease. The amount goes back onto pat_due_amt and pat_balance and off
                ' ins_balance.
                StrQuery = "update " & PaymentTable & " set pat_due_amt = pat_due_amt + " & decTransAmount.ToString
                StrQuery = StrQuery & ", pat_balance = pat_balance + " & decTransAmount.ToString
                StrQuery = StrQuery & ", ins_balance = isnull(ins_balance,0) - " & decTransAmount.ToString
                StrQuery = StrQuery & " where payment_id = " & lngPaymentID.ToString & PaymentWhere
                dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, StrQuery)
            End If
        Else
            ' For non-"P" levels, reversing an increase moves the amount from patient to insurer.
            ' Example: 20 takes due from 50 to 30 and balance from 50 to 30, and raises
            ' ins_balance from 0 to 20.
            If TransCode = "IncreasePatBalance" Then
                StrQuery = "update " & PaymentTable & " set pat_due_amt = pat_due_amt - " & decTransAmount.ToString
                StrQuery = StrQuery & ", pat_balance = pat_balance - " & decTransAmount.ToString
                StrQuery = StrQuery & ", ins_balance = isnull(ins_balance,0) + " & decTransAmount.ToString
                StrQuery = StrQuery & " where payment_id = " & lngPaymentID.ToString & PaymentWhere
                dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, StrQuery)
            Else
                ' The opposite direction puts the amount back on the patient and takes it off
                ' ins_balance. It is the same statement as the "P" case.
                StrQuery = "update " & PaymentTable & " set pat_due_amt = pat_due_amt + " & decTransAmount.ToString
                StrQuery = StrQuery & ", pat_balance = pat_balance + " & decTransAmount.ToString
                StrQuery = StrQuery & ", ins_balance = isnull(ins_balance,0) - " & decTransAmount.ToString
                StrQuery = StrQuery & " where payment_id = " & lngPaymentID.ToString & PaymentWhere
                dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, StrQuery)
            End If
        End If

        ' Claim totals are recomputed here, before the audit and delete, from the line values just
        ' changed. This routine never writes the claim row directly, so a claim without
        ' distributed payments keeps its previous totals.
        UpdateClaimBalances(lngClaimID)
        DescrStr = "Claim: " & FormatClaimNumberByLevel(lngClientID, lngPatientClaimNo, 1, StrClaimLevel)
        DescrStr = DescrStr & vbCrLf & "Description: " & strDescription
        DescrStr = DescrStr & vbCrLf & "Tran Code: " & TransCode
        DescrStr = DescrStr & vbCrLf & "Tran Amt: " & decTransAmount.ToString
        ' The same audit entry format is used as in the other two routines, so all three reversals
        ' appear under the event "Reverse Claim Trans".
        AuditInsert(0, lngClientID, lngCaseID, 0, "Reverse Claim Trans", DescrStr, "insurance_payment_distribution", "", "D")
        StrQuery = "delete from insurance_payment_distribution where insurance_payment_distrib_id = " & InsurancePaymentDistribId.ToString
        dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, StrQuery)
    End Sub


End Class
