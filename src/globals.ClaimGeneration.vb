Imports System.Data.SqlClient
Imports melralin.solutions.globals
Imports melralin.solutions.globals.swglobals
Imports melralin.solutions.swdbhelper


Partial Public Class globals
    'Kluge to get around looping through binding arraylist

    ''' <summary>
    ''' Marks the claim as having errors and adds one error row to it. FoundErrors is set to
    ''' True before any database work, so the caller sees the flag even if the insert fails.
    ''' error_id is one more than the highest error_id in the whole table, or 1 when the table
    ''' is empty.
    ''' </summary>
    Public Shared Sub InsertClaimError(ClaimId As Integer, Description As String, ByRef FoundErrors As Boolean)
        FoundErrors = True

        Dim sSql As String = "declare @nErrorId int "
        sSql &= "select @nErrorId = max(error_id) from patient_claims_errors "
        sSql &= "if @nErrorId is null select @nErrorId = 0 "
        sSql &= "select @nErrorId = @nErrorId + 1"
        sSql &= "insert into patient_claims_errors (claim_id, error_id, description, create_employee_id, create_dt, row_version) values ( " & ClaimId.ToString & ", @nErrorId, '" & swglobals.FixQuotesForSql(Description) & "'," & gnEmployeeId.ToString & ", dbo.offsetdate(" & gTimeOffset.ToString & "),1)"
        sSql &= " update patient_claims set errors = 'Y' where claim_id = " & ClaimId.ToString
        dbHelper.ExecuteNonQuery(gDBConnection3, CommandType.Text, sSql)
    End Sub

    ''' <summary>
    ''' Builds claims from unclaimed billable payment lines that match the filters. Returns -1
    ''' if a batch run is already flagged. With PaymentId &gt; 0 it returns the id of the claim
    ''' created last; otherwise it returns the number of claims created. Zero means nothing
    ''' qualified.
    ''' </summary>
    Public Shared Function GeneratePatientClaims(PaymentFromDt As Date, PaymentToDt As Date, SinglePatientId As Integer, InsuranceId As Integer, OfficeId As Integer, ProviderId As Integer, CaseTypeId As Integer, IncludePastItems As Boolean, PaymentId As Integer, DetailIds As ArrayList) As Integer
        Dim Generating As String = ""
        Dim oClaimDiags As New ArrayList
        Dim oLastClaimDiags As New ArrayList
        Dim bFirst As Boolean = True
        Dim bDoClaim As Boolean = True
        Dim nCaseId As Integer
        Dim sql As String
        Dim oDr As SqlDataReader
        Dim oDr2 As SqlDataReader
        Dim nClaimCnt As Integer
        Dim nItemCnt As Integer
        Dim dtClaimReqFromDt As Date
        Dim dtClaimReqToDt As Date
        Dim dTotal As Decimal
        Dim nPrevPatientId As Integer
        Dim nPrevInsuranceId As Integer
        Dim nPrevProviderId As Integer
        Dim nPrevPaymentId As Integer
        Dim nClaimId As Integer
        Dim nPaymentId As Integer
        Dim nPatientId As Integer
        Dim dtPaymentDt As Date
        ' A claim is closed when it already holds MaxItemsPerClaim - 1 lines. With 48, the
        ' 48th matching line starts a new claim, so no claim carries more than 47 lines.
        Dim MaxItemsPerClaim As Integer = 48 'to help reduce the risk of truncating the prescribed_drugs field, etc   
        Dim PaymentsPosted As New ArrayList
        Dim ClaimPaymentIds As New ArrayList
        Dim sPaymentIdString As String = ""

        'If we are creating a new claim, make sure that we are not currently running
        sql = "select generating_claims from scheduler_settings"
        ' If scheduler_settings has several rows, the last one read decides. An empty table
        ' leaves Generating as "", which does not block the run.
        oDr = dbHelper.ExecuteReader(gDBConnection1, CommandType.Text, sql)
        Do While oDr.Read
            Generating = sNullToEmpty(oDr.Item("generating_claims"))
        Loop
        oDr.Close()

        'run this next test ONLY if they are not specifying a Payment Id to run for, as we assume
        'that if they ARE creating for a specific claim then it's NOT from this form (such as from Cash Pmt post form)
        If PaymentId = 0 Then
            If Generating = "Y" Then
                MessageBox.Show("Claims processing is already running.  If this is not correct, click the Reset Generate flag button.", "Claims Processing", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return -1
            End If
        End If

        ' DetailIds becomes a comma list for an IN filter. Nothing or an empty list adds no
        ' detail filter.
        If Not DetailIds Is Nothing Then
            Dim I As Integer = 0
            While I < DetailIds.Count
                If sPaymentIdString = "" Then
                    sPaymentIdString = DetailIds(I).ToString
                Else
                    sPaymentIdString &= "," & DetailIds(I).ToString
                End If
                I += 1
            End While
        End If
        ' The Finally block always emits the pending claim and resets the flag. That includes
        ' an exception part way through the reader, in which case the lines read so far still
        ' become a claim.
        Try
            HourGlass(True)
            'flag that we are processing claims
            sql = "update scheduler_settings set generating_claims = 'Y'"
            ' A failure to set the flag is only shown, and the run carries on.
            Try
                dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sql)
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
            End Try

            '08/21/2012 Join with CPT codes to get codes that are marked as filed to insurance.
            ' Required by the business process now...
            ' 09/28/2010 Change to use detail level billable indicator for total when determining whether
            '  the claim is balanced or not
            sql = "select a.payment_id, a.patient_id, c.insurance_id, c.provider_id, a.case_id, e.limit_claims_to_1_date, "
            sql &= " a.payment_dt, a.payment_id, b.total_amt "     '11/09/2012 cr 154 Need Payment ID
            sql &= " from patient_payment a, patient_payment_detail b, cases c, cpt_codes d, insurance e"
            sql &= " where a.payment_id = b.payment_id and a.patient_id = c.patient_id and a.case_id = c.case_id "
            sql &= " and b.cpt_code_id = d.cpt_code_id and d.type = 'Billing' and d.file_to_insurance = 'Y' and b.total_amt > 0 and a.reversed is null "
            sql &= " and c.insurance_id = e.insurance_id "
            sql &= " and a.claim_generated is null and c.insurance_id > 0 "
            ' The date filter applies only when both dates are set. IncludePastItems ignores
            ' the from date. ToString("u").Substring(0, 10) keeps only the yyyy-MM-dd part.
            If Not PaymentFromDt = Nothing And Not PaymentToDt = Nothing Then
                If IncludePastItems Then
                    sql &= " and payment_dt <= '" & PaymentToDt.ToString("u").Substring(0, 10) & "' "
                Else
                    sql &= " and payment_dt between '" & PaymentFromDt.ToString("u").Substring(0, 10) & "' and '" & PaymentToDt.ToString("u").Substring(0, 10) & "' "
                End If

            End If
            If InsuranceId > 0 Then
                sql &= " and c.insurance_id = " & InsuranceId.ToString
            End If
            If OfficeId > 0 Then
                sql &= " and a.office_id = " & OfficeId.ToString
            End If
            If ProviderId > 0 Then
                sql &= " and c.provider_id = " & ProviderId.ToString
            End If
            If CaseTypeId > 0 Then
                sql &= " and c.case_type_id = " & CaseTypeId.ToString
            End If
            If PaymentId > 0 Then
                sql &= " and a.payment_id = " & PaymentId.ToString
            End If
            If Not sPaymentIdString = "" Then
                sql &= " and b.detail_id in (" & sPaymentIdString & ")"
            End If
            ' Claim breaks compare each row only with the previous one. This ordering keeps a
            ' patient's lines for one date, insurer and provider next to each other, so they
            ' fall on one claim.
            sql &= " order by a.patient_id,a.payment_dt,c.insurance_id,c.provider_id"
            oDr = dbHelper.ExecuteReader(gDBConnection1, CommandType.Text, sql)
            While oDr.Read
                ' inside here execute 1 claim for every consecutive encounter for the same patient/same insurance ID,
                '  (which is not the start or end)
                'on insurance id flip spit out a claim 
                'on a patient id flip spit out a claim
                'at end spit out a claim
                '02/08/2011 base on a per payment basis now rather than a per case basis
                '09/28/2010 Call procedures to create claim history rather than just allocate detail to claim
                '09/28/2010 Run all scripts only using the global SQL connections as other procedures affect the databases
                'while running...
                bDoClaim = False
                nPaymentId = intNullToEmpty(oDr.Item("payment_id"))
                nPatientId = intNullToEmpty(oDr.Item("patient_id"))
                ' ProviderId and InsuranceId are reused per row, so after the first row they
                ' no longer hold the caller's filters. The final CreateClaim in Finally relies
                ' on InsuranceId holding the last row's insurer.
                ProviderId = intNullToEmpty(oDr.Item("provider_id"))
                InsuranceId = intNullToEmpty(oDr.Item("insurance_id"))
                nCaseId = intNullToEmpty(oDr.Item("case_id"))
                dtPaymentDt = dtNullToEmpty(oDr.Item("payment_dt"))
                oClaimDiags.Clear()
                ' Breaks are based on the treating provider returned here, not on the case
                ' provider read from the row.
                ProviderId = GetTreatingProvider(nPatientId, nCaseId, dtPaymentDt, ProviderId)
                ' The first row seeds the previous values. The bFirst check below stops it
                ' from emitting an empty claim, even when its diagnoses differ from the empty
                ' starting list.
                If bFirst Then
                    nPrevPatientId = nPatientId
                    nPrevInsuranceId = InsuranceId
                    nPrevProviderId = ProviderId
                    nPrevPaymentId = nPaymentId
                    dtClaimReqFromDt = dtPaymentDt
                    dtClaimReqToDt = dtPaymentDt
                End If

                If nPrevPatientId <> nPatientId Or nPrevInsuranceId <> InsuranceId Or nPrevProviderId <> ProviderId Then
                    bDoClaim = True
                End If
                '09/24/2012
                If sNullToEmpty(oDr.Item("limit_claims_to_1_date")) = "Y" And dtPaymentDt <> dtClaimReqFromDt Then
                    bDoClaim = True
                End If
                '11/09/2012 cr 154 spit out a claim if the payment ID for the encounter changes and this 
                'is the same patient ID, insurance ID and provider ID. This is to ensure that all the factually
                'linked encounters are on one claim rather than multiple ones.
                If nPrevPaymentId <> nPaymentId And bDoClaim = False Then
                    If ToManyItemsForCurrentClaim(nPaymentId, nItemCnt) Then
                        bDoClaim = True
                    End If
                End If

                ' Diagnoses are read in sequence_no order because the comparison below is
                ' position by position.
                sql = "select diagnostic_id, sequence_no from visits a, phys_exam_diagnosis b "
                sql &= " where a.patient_id = " & nPatientId.ToString & " and case_id = " & nCaseId.ToString    '02/15/2016 use nPatientId rather than going to payment query - it's not there
                sql &= " and visit_date = '" & dtPaymentDt.ToString("u").Substring(0, 10) & "'"
                sql &= " and a.visit_id = b.visit_id "
                sql &= " order by sequence_no "
                oDr2 = dbHelper.ExecuteReader(gDBConnection2, CommandType.Text, sql)
                While oDr2.Read
                    oClaimDiags.Add(oDr2.Item("diagnostic_id"))
                End While
                oDr2.Close()
                '09/24/2012 If we are investigating a single payment ID at a time then we don't want to filter out 
                'different diagnoses.
                If Not CompareArrayLists(oClaimDiags, oLastClaimDiags) And PaymentId = 0 Then
                    bDoClaim = True
                End If

                '09/24/2012 Too many items on the claim from different encounters? We will need to spit 
                'them out to multiple claims if the number of items exceeds the field sizes configured in the import.
                If nItemCnt = MaxItemsPerClaim - 1 Then bDoClaim = True

                ' The current row is not on the claim being emitted. It is counted after the
                ' reset, so it opens the next claim.
                If bDoClaim And Not bFirst Then
                    nClaimCnt = nClaimCnt + 1
                    ' This drops payment ids already passed to an earlier claim in this run,
                    ' so a payment whose lines span a break is linked only to the first claim.
                    RemoveArrayLists(ClaimPaymentIds, PaymentsPosted)
                    CreateClaim(nPrevPatientId, dtClaimReqFromDt, dtClaimReqToDt, dTotal, PaymentsPosted, nPrevInsuranceId)
                    nItemCnt = 0
                    dTotal = 0
                    ' The new claim's date range starts from the row that caused the break.
                    dtClaimReqFromDt = dtNullToEmpty(oDr.Item("payment_dt"))
                    dtClaimReqToDt = dtNullToEmpty(oDr.Item("payment_dt"))
                    For Each payment As Object In PaymentsPosted
                        ClaimPaymentIds.Add(payment)
                    Next
                    PaymentsPosted.Clear()
                End If
                ' Totals use the detail line's total_amt, so the claim total is the sum of its
                ' billable lines.
                nItemCnt = nItemCnt + 1
                '09/28/2010 cope with the adjustment being added to the detail outside of this function
                dTotal = dTotal + decNullToZero(oDr.Item("total_amt"))                '10/21/2010 fianlly figured out our 
                ' 'out of balance' issues - this was the problem...
                If dtNullToEmpty(oDr.Item("payment_dt")) < dtClaimReqFromDt Then
                    dtClaimReqFromDt = dtNullToEmpty(oDr.Item("payment_dt"))
                End If
                If dtNullToEmpty(oDr.Item("payment_dt")) > dtClaimReqToDt Then
                    dtClaimReqToDt = dtNullToEmpty(oDr.Item("payment_dt"))
                End If
                '11/09/2012 cr 154 Track the payment IDs going onto the claim
                If Not PaymentsPosted.Contains(intNullToEmpty(oDr.Item("payment_id"))) Then PaymentsPosted.Add(intNullToEmpty(oDr.Item("payment_id")))
                nPrevPatientId = nPatientId
                nPrevInsuranceId = InsuranceId
                nPrevProviderId = ProviderId
                nPrevPaymentId = nPaymentId
                CopyArrayList(oClaimDiags, oLastClaimDiags)
                bFirst = False
            End While
            oDr.Close()

        Catch ex As Exception
            MessageBox.Show(ex.ToString)

        Finally
            '09/28/2010 Spit out the last claim..
            If nItemCnt > 0 Then
                nClaimCnt = nClaimCnt + 1
                nClaimId = CreateClaim(nPrevPatientId, dtClaimReqFromDt, dtClaimReqToDt, dTotal, PaymentsPosted, InsuranceId)
            End If
            HourGlass(False)
            'flag that we are no longer processing claims
            sql = "update scheduler_settings set generating_claims = 'N'"
            Try
                dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sql)
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
            End Try
        End Try

        GeneratePatientClaims = If(PaymentId > 0, nClaimId, nClaimCnt)
    End Function

    ''' <summary>
    ''' Creates one Pending claim for the given payments. It moves their copayments onto it,
    ''' links the payments and marks them claim_generated. gClaimsCreated must already hold a
    ''' list before this is called. Returns the new claim_id.
    ''' </summary>
    Public Shared Function CreateClaim(PatientId As Integer, Fromdt As Date, Todt As Date, TotalAmt As Decimal, PaymentIdsInClaim As ArrayList, InsuranceId As Integer) As Integer
        Dim sql As String
        Dim oDr As SqlClient.SqlDataReader
        Dim TotPaid As Decimal
        Dim TotOpenCopayAmt As Decimal
        Dim nClaimId As Integer
        Dim nPatientClaimNo As Integer
        Dim Balance As Decimal
        Dim InsBalance As Decimal
        Dim Ids As String = ""
        Dim I As Integer

        Balance = TotalAmt
        ' claim_id is the highest existing id plus one. patient_claim_no below is a separate
        ' counter per patient.
        sql = "select max(claim_id) from patient_claims"
        oDr = dbHelper.ExecuteReader(gDBConnection2, CommandType.Text, sql)
        While oDr.Read
            nClaimId = intNullToEmpty(oDr.Item(0))
        End While
        oDr.Close()
        nClaimId = nClaimId + 1
        'get the patient claim id
        sql = "select max(patient_claim_no) from patient_claims where patient_id = " & PatientId.ToString
        oDr = dbHelper.ExecuteReader(gDBConnection2, CommandType.Text, sql)
        While oDr.Read
            nPatientClaimNo = intNullToEmpty(oDr.Item(0))
        End While
        oDr.Close()
        nPatientClaimNo = nPatientClaimNo + 1

        '09/28/2010 Permanently extract from global claims payment Ids to allocate them here
        I = 0
        While I < PaymentIdsInClaim.Count
            If Ids = "" Then
                Ids = PaymentIdsInClaim(I).ToString
            Else
                Ids &= "," & PaymentIdsInClaim(I).ToString
            End If
            I += 1
        End While
        ' With no payment ids no copay work happens. TotPaid stays 0 and the claim is still
        ' inserted with balance equal to TotalAmt.
        If Not Ids = "" Then

            '02/05/2019 cr 5346 Grab all payments, including copayment allocations, that are being allocated
            ' to the claim. If the copayment is applied to other claims, then we don't want to reduce funds.
            sql = "select pat_payments,payment_id,  payment_dt,create_employee_id, pat_balance from patient_payment where payment_id in ( " & Ids.ToString & ") and pat_payments > 0 "
            oDr = dbHelper.ExecuteReader(gDBConnection2, CommandType.Text, sql)
            While oDr.Read
                TotPaid += decNullToZero(oDr.Item(0))
                TotOpenCopayAmt += decNullToZero(oDr.Item("pat_balance"))

                '02/14/2011 Create an insurance_payment_distribution record  
                '***********************************************************************************
                'Move the funds so that they are in the right place for the claims history
                sql = "declare @nInsurancePaymentDistribId int"
                sql &= " select @nInsurancePaymentDistribId = max(insurance_payment_distrib_id) from insurance_payment_distribution"
                sql &= " if @nInsurancePaymentDistribId is null select @nInsurancePaymentDistribId = 0 "
                sql &= " select @nInsurancePaymentDistribId = @nInsurancePaymentDistribId + 1 "
                sql &= " insert into insurance_payment_distribution(insurance_payment_distrib_id,insurance_payment_id,claim_id, payment_id, detail_id, distrib_dt,trans_amt, create_employee_id,trans_code, create_dt) values ("
                sql &= " @nInsurancePaymentDistribId," & " 0, " & nClaimId.ToString & "," & intNullToEmpty(oDr.Item("payment_id")).ToString & ",0,'"
                sql &= dtNullToEmpty(oDr.Item("payment_dt")).ToString("u").Substring(0, 10) & "'," & decNullToZero(oDr.Item(0)).ToString & "," & intNullToEmpty(oDr.Item("create_employee_id")).ToString & ",'PatCoPayment',dbo.offsetdate(" & gTimeOffset.ToString & "))" '07/03/2019 cr 06032019
                dbHelper.ExecuteNonQuery(gDBConnection3, CommandType.Text, sql)
                '***********************************************************************************

                'mark the payment detail line itself as applied to a claim so it doesn't 
                'appear on any other claims
                sql = "update patient_payment_detail set allocated_to_claim = 'Y', allocated_to_claim_id = " & nClaimId.ToString & _
                    " where payment_id = " & intNullToEmpty(oDr.Item("payment_id")).ToString & " and ins_resp_type = 'Copay' "
                dbHelper.ExecuteNonQuery(gDBConnection3, CommandType.Text, sql)
            End While
            oDr.Close()

            'Now add any remaining copayments to the claim regardless of the PAT balance. The situation with 14916 showed
            'that a copayment can be added to a claim and NOT added to the PAT (dbo.UpdateInsurance should NOT alter PAT)
            'The PAT balance changes when a copayment allocation occurs irrespective of whether the copayment goes to the PAT 
            'BEFORE the insurance is allocated or after. In 14916 the copayment was allocated later and because the insurance 
            'total at that time (as it appeared in the payments screen) was not zero, the copayment got added to the claim 
            'without any adjustment to the PAT balance. Confusing? Yes...ugly ass and confusing huge ugly ball of shit...

            'So - make sure that we add outstanding copayments to the claim UNCONDITIONALLY. We don't care about the PAT
            'balance anymore as we're just seeing the cash flow through the system - this is what the claim history is. 
            'We DO adjust the PAT balance if this is a partial copayment being put through, though, as seen in case 4192.

            '09/30/2011 Now add any remaining copayment dollars to the balance and create claim check 
            'records for them if they exist
            'First add the other payment IDs on the same date 
            For I = 0 To PaymentIdsInClaim.Count - 1
                ' Payments with no patient money still add their pat_balance to the open copay
                ' amount.
                sql = "select pat_balance from patient_payment where pat_payments = 0 and payment_id = " & PaymentIdsInClaim(I).ToString
                oDr = dbHelper.ExecuteReader(gDBConnection2, CommandType.Text, sql)
                If oDr.Read Then
                    TotOpenCopayAmt += decNullToZero(oDr.Item("pat_balance"))
                    'We should still feel free to apply the copayment to the claim even if the PAT balance is
                    'not there - to be determined. This looks like a good place to update the claim total when
                    'they have physically received a copayment from them but it's not accounted for in the PAT.
                    'As an example - they didn't need to send a whole statement out this month so they just collected
                    'the copayment but did not bother with a payment receipt.
                    dbHelper.ExecuteNonQuery(gDBConnection3, CommandType.Text, sql)
                End If
                oDr.Close()

                'Find copays for this patient on the same date in the past
                sql = "select b.amt,a.payment_id,  a.payment_dt,a.create_employee_id, b.detail_id from patient_payment a, patient_payment_detail b "
                sql &= " where patient_id = " & PatientId.ToString & " and a.payment_id = b.payment_id and a.reversed is null "
                sql &= " and payment_dt = (select payment_dt from patient_payment where payment_id = " & PaymentIdsInClaim(I).ToString & ") "
                sql &= " and b.ins_resp_type = 'Copay' and allocated_to_claim is null"
                oDr = dbHelper.ExecuteReader(gDBConnection2, CommandType.Text, sql)
                While oDr.Read
                    TotPaid += decNullToZero(oDr.Item(0))
                    '        'Remove from the balance for the PAT bal section of the claim
                    TotOpenCopayAmt -= decNullToZero(oDr.Item(0))
                    '02/14/2011 Create an insurance_payment_distribution record  
                    '***********************************************************************************
                    'Move the funds so that they are in the right place for the claims history
                    sql = "declare @nInsurancePaymentDistribId int"
                    sql &= " select @nInsurancePaymentDistribId = max(insurance_payment_distrib_id) from insurance_payment_distribution"
                    sql &= " if @nInsurancePaymentDistribId is null select @nInsurancePaymentDistribId = 0 "
                    sql &= " select @nInsurancePaymentDistribId = @nInsurancePaymentDistribId + 1 "
                    sql &= " insert into insurance_payment_distribution(insurance_payment_distrib_id,insurance_payment_id,claim_id, payment_id, detail_id, distrib_dt,trans_amt, create_employee_id,trans_code, create_dt,orig_payment_id,orig_detail_id) values ("
                    sql &= " @nInsurancePaymentDistribId," & " 0, " & nClaimId.ToString & "," & PaymentIdsInClaim(I).ToString & "," & intNullToEmpty(oDr.Item("detail_id")).ToString & ",'" _
                    & dtNullToEmpty(oDr.Item("payment_dt")).ToString("u").Substring(0, 10) & "'," & decNullToZero(oDr.Item(0)).ToString _
                    & "," & intNullToEmpty(oDr.Item("create_employee_id")).ToString & ",'PatCoPayment',dbo.offsetdate(" & gTimeOffset.ToString & ")," _
                    & intNullToEmpty(oDr.Item("payment_id")).ToString & "," & intNullToEmpty(oDr.Item("detail_id")).ToString & ")"
                    dbHelper.ExecuteNonQuery(gDBConnection3, CommandType.Text, sql)
                    '***********************************************************************************

                    'mark the payment detail line itself as applied to a claim so it doesn't 
                    'appear on any other claims
                    sql = "update patient_payment_detail set allocated_to_claim = 'Y', allocated_to_claim_id = " & nClaimId.ToString & _
                        " where payment_id = " & intNullToEmpty(oDr.Item("payment_id")).ToString & " and detail_id = " & intNullToEmpty(oDr.Item("detail_id")).ToString
                    dbHelper.ExecuteNonQuery(gDBConnection3, CommandType.Text, sql)
                End While
                oDr.Close()
            Next
        End If


        ' Worked example: TotalAmt 200, TotPaid 30, open copay 15. Balance is 170 and
        ' ins_balance is 155, and pat_balance is stored as 15.
        Balance = Balance - TotPaid

        ' Copays applied beyond the open PAT balance can drive this negative. Clamping keeps
        ' pat_balance at 0 and stops ins_balance from being raised above Balance.
        If TotOpenCopayAmt < 0 Then TotOpenCopayAmt = 0
        InsBalance = Balance
        InsBalance -= TotOpenCopayAmt

        'Now update the  claim table with the total amount, ins payments and balance
        sql = "insert into patient_claims (claim_id, patient_id, patient_claim_no, from_dt, to_dt, total_amt, status, row_version, insurance_level, create_dt, create_employee_id, insurance_id, balance, ins_balance, pat_payments, payments, pat_balance) values ("
        sql &= nClaimId.ToString & "," & PatientId.ToString & "," & nPatientClaimNo.ToString & ","
        sql &= "'" & Fromdt.ToString("u").Substring(0, 10) & "','" & Todt.ToString("u").Substring(0, 10) & "'," & TotalAmt.ToString & ",'Pending',1,'P',dbo.offsetdate(" & gTimeOffset.ToString & ")," & gnEmployeeId.ToString & "," & InsuranceId.ToString & "," & Balance.ToString & "," & InsBalance.ToString & "," & TotPaid.ToString & "," & TotPaid.ToString & "," & TotOpenCopayAmt.ToString & ")"
        dbHelper.ExecuteNonQuery(gDBConnection2, CommandType.Text, sql)

        I = 0
        ' Each payment is linked to the claim and flagged claim_generated. The flag keeps it
        ' out of later runs, which select only claim_generated is null.
        While I < PaymentIdsInClaim.Count
            sql = "insert into patient_claims_payments (claim_id, payment_id) values ("
            sql &= nClaimId.ToString & "," & PaymentIdsInClaim(I).ToString & ")"
            dbHelper.ExecuteNonQuery(gDBConnection2, CommandType.Text, sql)
            '2/2/2011 Mark the payment as used in a claim
            sql = "update patient_payment set claim_generated = 'Y' where payment_id = " & PaymentIdsInClaim(I).ToString
            dbHelper.ExecuteNonQuery(gDBConnection2, CommandType.Text, sql)
            I += 1
        End While
        sql = "insert into patient_claims_status(claim_id,status, create_employee_id, create_dt) values (" & nClaimId.ToString & ",'Pending'," & gnEmployeeId.ToString & ",dbo.offsetdate(" & gTimeOffset.ToString & "))"

        dbHelper.ExecuteNonQuery(gDBConnection2, CommandType.Text, sql)
        gClaimsCreated.Add(nClaimId)
        CreateClaim = nClaimId
    End Function
    ''' <summary>
    ''' Order-sensitive comparison, element by element, using the default equality of the stored
    ''' values. Two empty lists are equal.
    ''' </summary>
    Public Shared Function CompareArrayLists(ByRef ArrayList1 As ArrayList, ByRef ArrayList2 As ArrayList) As Boolean
        Dim I As Integer

        If ArrayList1.Count <> ArrayList2.Count Then Return False
        For I = 0 To ArrayList1.Count - 1
            If ArrayList1(I) <> ArrayList2(I) Then Return False
        Next
        Return True
    End Function
    ''' <summary>
    ''' Replaces the contents of ArrayList2. If the same list is passed as both arguments, it
    ''' ends up empty.
    ''' </summary>
    Public Shared Sub CopyArrayList(ByRef ArrayList1 As ArrayList, ByRef ArrayList2 As ArrayList)
        Dim I As Integer
        ArrayList2.Clear()
        For I = 0 To ArrayList1.Count - 1
            ArrayList2.Add(ArrayList1(I))
        Next
    End Sub

    ''' <summary>
    ''' Removes from ArrayList2 every value found in ArrayList1. It walks backwards so that
    ''' RemoveAt does not shift entries not yet checked. ArrayList1 is left unchanged.
    ''' </summary>
    Public Shared Sub RemoveArrayLists(ByRef ArrayList1 As ArrayList, ByRef ArrayList2 As ArrayList)
        Dim I As Integer
        Dim a As Integer
        For I = ArrayList2.Count - 1 To 0 Step -1
            For a = 0 To ArrayList1.Count - 1
                If ArrayList2(I) = ArrayList1(a) Then
                    ArrayList2.RemoveAt(I)
                    Exit For
                End If
            Next
        Next
    End Sub

End Class
