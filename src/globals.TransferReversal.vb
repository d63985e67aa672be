' Reverses one insurance payment distribution row. ReverseTransfer reads that row joined to its
' payment and claim, then backs the amount out of either the patient_payment or the
' patient_payment_detail row. When calc_level is zero it also changes the claim's own totals
' directly. It then writes an audit entry and deletes the distribution row. Reads go through
' gDBConnection2 and writes through gDBConnection1. GetTreatingProvider looks up the treating
' provider on a patient's visit for a given date and falls back to the provider id passed in.
Imports System.Data.SqlClient
Imports melralin.solutions.swdbhelper
Imports melralin.solutions.globals.swglobals

Partial Public Class globals

#Region "Public Routines"

    '-------------------------------------------------------------------------------------
    Public Shared Sub ReverseTransfer(ByVal InsurancePaymentDistribId As Integer, ByVal TransCode As String)

        Dim strSql As String
        Dim TransDesc As String = ""
        Dim tran_dt As Date
        Dim TranReader As SqlDataReader
        Dim patient_id As Integer
        Dim case_id As Integer
        Dim payment_id As Integer
        Dim detail_id As Integer
        Dim claim_id As Integer
        Dim PrevLevel As String = ""
        Dim tran_amt As Decimal
        Dim AuditString As String
        Dim PatientClaimNo As Integer
        Dim tblName As String
        Dim sqlWhere As String
        Dim secondary_insurance_id As Integer
        Dim tertiary_insurance_id As Integer
        Dim next_insurance_id As Integer
        Dim calc_level As Integer
        Dim insurance_payment_id As Integer
        Dim writtenoff As Decimal
        Dim TransferTo As String = ""
        Dim CurrentLevel As String = ""

        ' The three tables are joined on payment_id and claim_id and filtered to the one
        ' distribution id. The distribution's own insurance level is aliased tran_insurance_level
        ' so it stays apart from the claim's insurance_level.
        strSql = "select insurance_payment_id,a.claim_id, a.payment_id, a.detail_id, a.distrib_dt,a.trans_amt,a.trans_code, a.description, b.patient_id, b.case_id, c.patient_claim_no, c.insurance_level,a.transfer_to,c.insurance_id2, c.insurance_id3, a.next_insurance_id, b.calc_level,a.insurance_level tran_insurance_level,a.writeoff  "
        strSql = strSql & " from insurance_payment_distribution a, patient_payment b, patient_claims c "
        strSql = strSql & " where insurance_payment_distrib_id = " & InsurancePaymentDistribId.ToString
        strSql = strSql & " and a.payment_id = b.payment_id and a.claim_id = c.claim_id "

        TranReader = dbHelper.ExecuteReader(gDBConnection2, CommandType.Text, strSql)
        With TranReader
            ' Every field is overwritten on each Read, so if several rows came back the last one's
            ' values are used. If no row matches, every value keeps its default of zero or an
            ' empty string.
            Do While .Read
                insurance_payment_id = intNullToEmpty(.Item("insurance_payment_id"))
                claim_id = intNullToEmpty(.Item("claim_id"))
                payment_id = intNullToEmpty(.Item("payment_id"))
                detail_id = intNullToEmpty(.Item("detail_id"))
                tran_amt = decNullToZero(.Item("trans_amt"))
                tran_dt = dtNullToEmpty(.Item("distrib_dt"))
                TransDesc = sNullToEmpty(.Item("description"))
                patient_id = intNullToEmpty(.Item("patient_id"))
                case_id = intNullToEmpty(.Item("case_id"))
                PatientClaimNo = intNullToEmpty(.Item("patient_claim_no"))
                PrevLevel = sNullToEmpty(.Item("insurance_level"))
                TransferTo = sNullToEmpty(.Item("transfer_to"))
                secondary_insurance_id = intNullToEmpty(.Item("insurance_id2"))
                tertiary_insurance_id = intNullToEmpty(.Item("insurance_id3"))
                next_insurance_id = intNullToEmpty(.Item("next_insurance_id"))
                calc_level = smallintNullToEmpty(.Item("calc_level"))
                CurrentLevel = sNullToEmpty(.Item("tran_insurance_level"))
                writtenoff = decNullToZero(.Item("writeoff"))
            Loop
            ' The reader is closed before any update statement is built or run.
            .Close()
        End With

        ' A detail_id of zero means the distribution applies to the whole payment, so updates
        ' target patient_payment by payment_id alone. Otherwise they target
        ' patient_payment_detail, narrowed further by detail_id. For example, 42 adds " and
        ' detail_id = 42".
        If detail_id = 0 Then
            tblName = "patient_payment"
            sqlWhere = ""
        Else
            tblName = "patient_payment_detail"
            sqlWhere = " and detail_id = " & detail_id.ToString
        End If
        'make sure we aren't trying to delete a transfer level
        If next_insurance_id > 0 Then
            'now don't let them delete the transfer of the secondary policy if we are currently at the tertiary level
            If next_insurance_id = secondary_insurance_id And tertiary_insurance_id > 0 Then
                MessageBox.Show("This claim is currently at a tertiery level and you are trying to remove the transfer to the secondary level.  Please remove the transfer to the tertiery level first.", "Remove Transaction", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
        End If
        'first make sure this is not a weir plan renewal
        'when deleting get rid of the weir balance not the insurance balance.
        'when finding the peices to reverse when undoing a weir plan renewal depaid will equal pat_balance and the ins_balance will be zero
        If calc_level > 0 Then
            ' In this branch only the payment or detail row's balances are changed. The claim's
            ' balance columns are left to UpdateClaimBalances at the end of the branch.
            ' TransferNextIns is the one case that also writes patient_claims.
            If TransCode = "TransferPatient" Then
                If CurrentLevel = "P" Then
                    'the payment/adjustment will have been distributed to pat_balance so back it out
                    strSql = "update " & tblName & " set pat_balance = isnull(pat_balance,0) - " & tran_amt.ToString
                    strSql = strSql & ", pat_due_amt = isnull(pat_due_amt,0) - " & tran_amt.ToString
                    strSql = strSql & " where payment_id = " & payment_id.ToString & sqlWhere
                Else
                    ' When the distribution was made at an insurance level, the amount moves from
                    ' the patient side back to ins_balance. For example, with tran_amt 25:
                    ' pat_balance 100 becomes 75, pat_due_amt drops by 25, and ins_balance 0
                    ' becomes 25.
                    strSql = "update " & tblName & " set pat_balance = isnull(pat_balance,0) - " & tran_amt.ToString
                    strSql = strSql & ", pat_due_amt = isnull(pat_due_amt,0) - " & tran_amt.ToString
                    strSql = strSql & ", ins_balance = isnull(ins_balance,0) + " & tran_amt.ToString
                    strSql = strSql & " where payment_id = " & payment_id.ToString & sqlWhere
                End If
                dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, strSql)
            End If
            If TransCode = "TransferCurrIns" Then
            End If
            ' Both write-off codes return the amount from writeoff to ins_balance, and the SQL is
            ' the same whichever level the distribution was at.
            If TransCode = "TransferInsWriteoff" Or TransCode = "TransferPatWriteoff" Then
                If CurrentLevel = "P" Then
                    strSql = "update " & tblName & " set writeoff = isnull(writeoff,0) - " & tran_amt.ToString
                    strSql = strSql & ", ins_balance = isnull(ins_balance,0) + " & tran_amt.ToString
                    strSql = strSql & " where payment_id = " & payment_id.ToString & sqlWhere
                    dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, strSql)
                Else
                    strSql = "update " & tblName & " set writeoff = isnull(writeoff,0) - " & tran_amt.ToString
                    strSql = strSql & ", ins_balance = isnull(ins_balance,0) + " & tran_amt.ToString
                    strSql = strSql & " where payment_id = " & payment_id.ToString & sqlWhere
                    dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, strSql)
                End If
            End If

            ' If the transfer went to the tertiary insurer, the claim drops back to the secondary
            ' level and insurance_id3 is cleared. Otherwise it drops back to the primary level and
            ' insurance_id2 is cleared. Either way the status returns to Filed.
            If TransCode = "TransferNextIns" Then
                If next_insurance_id = tertiary_insurance_id Then
                    strSql = "update patient_claims set status = 'Filed', insurance_level = 'S', insurance_id3 = null "
                    strSql = strSql & " where claim_id = " & claim_id.ToString
                Else
                    strSql = "update patient_claims set status = 'Filed', insurance_level = 'P', insurance_id2 = null "
                    strSql = strSql & " where claim_id = " & claim_id.ToString
                End If
                dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, strSql)
            End If
            ' UpdateClaimBalances runs only in this branch, after all of its updates, so it sees
            ' the changed payment rows.
            UpdateClaimBalances(claim_id)
        Else
            ' Without a calc_level, the claim row is adjusted directly by the same amount as the
            ' payment row, and nothing recalculates it afterwards. For example, reversing a 25
            ' patient transfer takes 25 off the claim's pat_balance, adds 25 to its ins_balance,
            ' and takes 25 off the payment row's pat_balance.
            If TransCode = "TransferPatient" Then
                strSql = "update patient_claims set status = 'Filed', pat_balance = pat_balance - " & tran_amt.ToString & ", ins_balance = ins_balance  + " & tran_amt.ToString
                strSql = strSql & " where claim_id = " & claim_id.ToString
                dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, strSql)
                strSql = "update " & tblName & " set pat_balance = isnull(pat_balance,0) - " & tran_amt.ToString
                strSql = strSql & " where payment_id = " & payment_id.ToString & sqlWhere
                dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, strSql)
            End If

            ' An insurance write-off reversal restores the amount to both ins_balance and the
            ' overall balance on the claim. The payment row only has its writeoff reduced.
            If TransCode = "TransferInsWriteoff" Then
                strSql = "update patient_claims set status = 'Filed', writeoff = isnull(writeoff,0) - " & tran_amt.ToString & ", ins_balance = ins_balance  + " & tran_amt.ToString & ", balance = balance  + " & tran_amt.ToString
                strSql = strSql & " where claim_id = " & claim_id.ToString
                dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, strSql)
                strSql = "update " & tblName & " set writeoff = isnull(writeoff,0) - " & tran_amt.ToString
                strSql = strSql & " where payment_id = " & payment_id.ToString & sqlWhere
                dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, strSql)
            End If

            ' The same as the insurance write-off case, except the restored amount goes to
            ' pat_balance instead of ins_balance.
            If TransCode = "TransferPatWriteoff" Then
                strSql = "update patient_claims set status = 'Filed', writeoff = isnull(writeoff,0) - " & tran_amt.ToString & ", pat_balance = pat_balance  + " & tran_amt.ToString & ", balance = balance  + " & tran_amt.ToString
                strSql = strSql & " where claim_id = " & claim_id.ToString
                dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, strSql)
                strSql = "update " & tblName & " set writeoff = isnull(writeoff,0) - " & tran_amt.ToString
                strSql = strSql & " where payment_id = " & payment_id.ToString & sqlWhere
                dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, strSql)
            End If

            ' This undoes a move to the next insurer the same way as in the calc_level branch. It
            ' resets the level, clears the later insurance id, and sets the status to Filed.
            If TransCode = "TransferNextIns" Then
                If next_insurance_id = tertiary_insurance_id Then
                    strSql = "update patient_claims set status = 'Filed', insurance_level = 'S', insurance_id3 = null "
                    strSql = strSql & " where claim_id = " & claim_id.ToString
                Else
                    strSql = "update patient_claims set status = 'Filed', insurance_level = 'P', insurance_id2 = null "
                    strSql = strSql & " where claim_id = " & claim_id.ToString
                End If
                dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, strSql)
            End If

        End If

        ' The audit text is built from the values read before any change. The claim number is
        ' formatted with the claim's insurance level.
        AuditString = "Claim: " & FormatClaimNumberByLevel(patient_id, PatientClaimNo, 1, PrevLevel)
        AuditString = AuditString & vbNewLine & "Description: " & TransDesc
        AuditString = AuditString & vbNewLine & "Transfer To: " & TransferTo
        AuditString = AuditString & vbNewLine & "Tran Code: " & TransCode
        AuditString = AuditString & vbNewLine & "Tran Amt: " & tran_amt.ToString
        ' The audit entry is written before the delete, so the reversed amount, code and
        ' description are kept in the audit text after the row is gone.
        AuditInsert(0, patient_id, case_id, 0, "Reverse Claim Trans", AuditString, "insurance_payment_distribution", "", "D")
        ' The distribution row is deleted last, only after the balance updates and the audit
        ' insert have run.
        strSql = "delete from insurance_payment_distribution where insurance_payment_distrib_id = " + InsurancePaymentDistribId.ToString
        dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, strSql)

    End Sub

    '-------------------------------------------------------------------------------------
    'This routine will determine the treating provider number based upon the visit to office staffing relationship
    Public Shared Function GetTreatingProvider(ByVal PatientId As Integer, ByVal CaseId As Integer, ByVal PaymentDt As Date, _
    ByVal ProviderId As Integer) As Integer

        ' The passed ProviderId is the result unless a visit on the same day has a positive
        ' treating provider.
        Dim treat_prov_id As Integer = ProviderId
        Dim ReadVisitTx As SqlDataReader
        Dim SqlStr As String

        SqlStr = "select treating_provider_id from visits a, phys_exam_daily_treatments b "
        SqlStr = SqlStr & " where patient_id = " & PatientId.ToString & " and case_id = " & CaseId.ToString
        ' The "u" format starts with the year, month and day, so its first ten characters match on
        ' the date alone and the time of day is ignored.
        SqlStr = SqlStr & " and visit_date = '" & PaymentDt.ToString("u").Substring(0, 10) & "' "
        SqlStr = SqlStr & " and a.visit_id = b.visit_id "
        ReadVisitTx = dbHelper.ExecuteReader(gDBConnection2, CommandType.Text, SqlStr)
        ' Only the first row is read. If several treatments exist for that visit date, whichever
        ' the database returns first decides the result, since the query has no ordering.
        If ReadVisitTx.Read Then
            ' A null or zero treating_provider_id leaves the passed ProviderId in place.
            If intNullToEmpty(ReadVisitTx.Item("treating_provider_id")) > 0 Then treat_prov_id = intNullToEmpty(ReadVisitTx.Item("treating_provider_id"))
        End If
        ReadVisitTx.Close()

        Return treat_prov_id

    End Function

#End Region

End Class
