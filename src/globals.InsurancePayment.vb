' Posts one line of an insurance or patient payment to the claim ledger. Each component whose
' amount passes its check becomes a row in insurance_payment_distribution, along with matching
' running-total updates on patient_claims and on the payment header or detail table; the
' components are payer payment, adjustment, patient responsibility, coinsurance, deductible,
' copay, transfer and linked patient payment. All SQL is built as text and run through dbHelper on
' the shared global connections, with gnEmployeeId and gTimeOffset supplying the author and
' creation time. The blocks run in a fixed order and finish with UpdateClaimBalances and a refresh
' of the insurance payment's status, so those two steps see every posting made before them.
#Region " Imports "
Imports System.Data.SqlClient
Imports melralin.solutions.globals.swglobals
Imports melralin.solutions.swdbhelper
#End Region

Partial Public Class globals

    ''' <summary>
    ''' Entry point for posting one payment line. When CalcLevel is positive, the work goes to
    ''' InsurancePaymentTransVer1 with the same arguments. Otherwise the method writes one
    ''' distribution row per component, with that component's trans_code, and adjusts the claim and
    ''' payment totals. InsuranceLevel is compared with "S" and "T", and any other value is treated
    ''' as primary. PaymentType "Insurance" or "Patient" decides whether insurance or patient
    ''' columns move.
    ''' </summary>
    Public Shared Sub InsurancePaymentTrans(ByVal InsuranceLevel As String, ByVal PaymentLevel As Integer, ByVal ClaimId As Integer, ByVal InsurancePaymentId As Integer, ByVal PaymentId As Integer, ByVal DetailId As Integer, ByVal DistribDt As Date, ByVal AdjustAmt As Decimal, ByVal PayorPayAmt As Decimal, ByVal PatientCoInsurance As Decimal, ByVal PatientRespAmt As Decimal, ByVal PatientDeduct As Decimal, ByVal TranferAmt As Decimal, ByVal TransferParty As String, ByVal PaymentDetails As StructPaymentDetails, ByVal NextInsuranceName As String, ByVal NextInsuranceId As String, ByVal Description As String, ByVal PaymentType As String, ByVal CptCode As String, ByVal PatientCopay As Decimal, ByVal CalcLevel As Integer, ByVal CptCodeId As Integer, ByVal AllowedAmt As Decimal)
        ' The early Return means none of the SQL below runs for a positive CalcLevel, so changes
        ' to the posting rules here do not affect that path.
        If (CalcLevel > 0) Then
            InsurancePaymentTransVer1(InsuranceLevel, PaymentLevel, ClaimId, InsurancePaymentId, PaymentId, DetailId, DistribDt, AdjustAmt, PayorPayAmt, PatientCoInsurance, PatientRespAmt, PatientDeduct, TranferAmt, TransferParty, PaymentDetails, NextInsuranceName, NextInsuranceId, Description, PaymentType, CptCode, PatientCopay, CalcLevel, CptCodeId, AllowedAmt)
            Return
        End If

        ' Primary defaults: InsNo is the column prefix used for the adjudication codes near the
        ' end. NextLevel and NextInsNo name the level and the insurance_id column set when a
        ' transfer goes to the next insurance.
        Dim InsNo As String = "ins1_"
        Dim NextLevel As String = "S"
        Dim NextInsNo As String = "2"
        Dim cmdString As String

        Dim PaymentTablename As String
        Dim DetRow As String
        Dim DetPhrase As String
        ' A PaymentLevel of -1 posts against the payment header. detail_id is written as SQL null,
        ' and the updates filter on payment_id alone. Any other level targets one row of
        ' patient_payment_detail through DetPhrase. For example, DetailId 3 gives " and detail_id
        ' = 3".
        If (PaymentLevel = -1) Then
            DetRow = "null"
            PaymentTablename = "patient_payment"
            DetPhrase = ""
        Else
            DetRow = DetailId.ToString
            PaymentTablename = "patient_payment_detail"
            DetPhrase = " and detail_id = " + DetRow
        End If

        ' The transaction codes written to trans_code for the payer-payment and adjustment rows.
        ' They start as primary and are replaced below by level.
        Dim PaymentCode As String = "PrimInsPayment"
        Dim AdjustCode As String = "PrimInsAdjust"

        ' Secondary postings use the Sec codes and the ins2_ prefix. A transfer to the next
        ' insurance then sets the claim to level T and fills insurance_id3.
        If (InsuranceLevel = "S") Then
            PaymentCode = "SecInsPayment"
            AdjustCode = "SecInsAdjust"

            InsNo = "ins2_"
            NextLevel = "T"
            NextInsNo = "3"
        End If
        ' Tertiary postings get their own Ter transaction codes. The prefix and next-level values
        ' are set to the same values as in the secondary branch.
        If (InsuranceLevel = "T") Then
            PaymentCode = "TerInsPayment"
            AdjustCode = "TerInsAdjust"

            InsNo = "ins2_"
            NextLevel = "T"
            NextInsNo = "3"
        End If

        ' Only the payment code is overridden for patient payments. AdjustCode keeps its
        ' insurance-level value.
        If (PaymentType = "Patient") Then PaymentCode = "PatientPayment"

        ' The check is >= 0, so a zero payer amount still inserts a distribution row with
        ' trans_amt 0 and runs the updates adding 0.
        If (PayorPayAmt >= 0) Then
            ' New ids are the current maximum plus one. A null maximum (an empty table) becomes 0,
            ' so the first row gets id 1, and a table whose highest id is 41 gets 42. The same
            ' batch is repeated before every insert in this method.
            cmdString = "declare @nInsurancePaymentDistribId int"
            cmdString = cmdString & " select @nInsurancePaymentDistribId = max(insurance_payment_distrib_id) from insurance_payment_distribution"
            cmdString = cmdString & " if @nInsurancePaymentDistribId is null select @nInsurancePaymentDistribId = 0 "
            cmdString = cmdString & " select @nInsurancePaymentDistribId = @nInsurancePaymentDistribId + 1 "
            cmdString = cmdString & " insert into insurance_payment_distribution(insurance_payment_distrib_id,insurance_payment_id,claim_id, payment_id, detail_id, distrib_dt,trans_amt,trans_code, create_employee_id,description, create_dt, cpt_code) values ("
            ' The "u" format starts with yyyy-MM-dd, so Substring(0, 10) keeps only the date part
            ' for distrib_dt. Doubling single quotes keeps Description inside one SQL string
            ' literal.
            cmdString = cmdString & " @nInsurancePaymentDistribId, " + InsurancePaymentId.ToString + "," + ClaimId.ToString + "," + PaymentId.ToString + "," + DetRow + ",'" + DistribDt.ToString("u").Substring(0, 10) + "'," + PayorPayAmt.ToString + ",'" + PaymentCode + "'," + gnEmployeeId.ToString + ",'" + Replace(Description, "'", "''") + "'"
            ' create_dt comes from the database function dbo.offsetdate, given the global
            ' gTimeOffset, not from the client clock.
            cmdString = cmdString & ",dbo.offsetdate(" & gTimeOffset.ToString & "),'" & Replace(CptCode, "'", "''") & "')"
            dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, cmdString)

            ' Insurance payments move the insurance-side totals. For example, 100 applied to a
            ' claim with balance 500 and ins_balance 300 leaves ins_balance 200 and balance 400,
            ' and raises payments and ins_payments by 100.
            If (PaymentType = "Insurance") Then
                cmdString = "update patient_claims set payments = payments + " + PayorPayAmt.ToString + ", ins_payments = ins_payments  + " + PayorPayAmt.ToString + ", ins_balance = ins_balance - " + PayorPayAmt.ToString + ", balance = balance - " + PayorPayAmt.ToString
                cmdString = cmdString + " where claim_id = " + ClaimId.ToString
                dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, cmdString)

                cmdString = "update " + PaymentTablename + " set ins_payments = isnull(ins_payments,0) + " + PayorPayAmt.ToString
                cmdString = cmdString + " where payment_id = " + PaymentId.ToString + DetPhrase
                dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, cmdString)

                ' allocated_amt grows only on insurance payments. It is what the status update at
                ' the end compares against amount.
                cmdString = "update insurance_payments set allocated_amt = isnull(allocated_amt,0) + " + PayorPayAmt.ToString
                cmdString = cmdString + " where insurance_payment_id = " + InsurancePaymentId.ToString
                dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, cmdString)
            Else
                cmdString = "update patient_claims set payments = payments + " + PayorPayAmt.ToString + ", pat_payments = pat_payments  + " + PayorPayAmt.ToString + ", pat_balance = pat_balance - " + PayorPayAmt.ToString + ", balance = balance - " + PayorPayAmt.ToString
                cmdString = cmdString + " where claim_id = " + ClaimId.ToString
                dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, cmdString)

                cmdString = "update " + PaymentTablename + " set pat_payments = isnull(pat_payments,0) + " + PayorPayAmt.ToString
                cmdString = cmdString + " where payment_id = " + PaymentId.ToString + DetPhrase
                dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, cmdString)
            End If
        End If

        ' Unlike the payer payment, an adjustment posts only when strictly positive. It always
        ' reduces both balance and ins_balance, whatever PaymentType is.
        If (AdjustAmt > 0) Then
            cmdString = "declare @nInsurancePaymentDistribId int"
            cmdString = cmdString & " select @nInsurancePaymentDistribId = max(insurance_payment_distrib_id) from insurance_payment_distribution"
            cmdString = cmdString & " if @nInsurancePaymentDistribId is null select @nInsurancePaymentDistribId = 0 "
            cmdString = cmdString & " select @nInsurancePaymentDistribId = @nInsurancePaymentDistribId + 1 "
            cmdString = cmdString & " insert into insurance_payment_distribution(insurance_payment_distrib_id,insurance_payment_id,claim_id, payment_id, detail_id, distrib_dt,trans_amt,trans_code, create_employee_id,description, create_dt, cpt_code) values ("
            cmdString = cmdString & " @nInsurancePaymentDistribId, " + InsurancePaymentId.ToString + "," + ClaimId.ToString + "," + PaymentId.ToString + "," + DetRow + ",'" + DistribDt.ToString("u").Substring(0, 10) + "'," + AdjustAmt.ToString + ",'" + AdjustCode + "'," + gnEmployeeId.ToString + ",'" + Replace(Description, "'", "''") + "'"
            cmdString = cmdString & ",dbo.offsetdate(" & gTimeOffset.ToString & "),'" & Replace(CptCode, "'", "''") & "')"
            dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, cmdString)

            cmdString = "update patient_claims set adjust_writeoff = adjust_writeoff + " + AdjustAmt.ToString + ", balance = balance  - " + AdjustAmt.ToString + ", ins_balance = ins_balance - " + AdjustAmt.ToString
            cmdString = cmdString + " where claim_id = " + ClaimId.ToString
            dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, cmdString)

            ' The header or detail row tracks the same adjust_writeoff total as the claim, and
            ' isnull keeps a null column from nulling the sum.
            cmdString = "update " + PaymentTablename + " set adjust_writeoff = isnull(adjust_writeoff,0) + " + AdjustAmt.ToString
            cmdString = cmdString + " where payment_id = " + PaymentId.ToString + DetPhrase
            dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, cmdString)
        End If

        ' Patient responsibility shifts money between buckets without changing the total. For
        ' example, 30 raises pat_balance by 30 and lowers ins_balance by 30, and balance is
        ' untouched.
        If (PatientRespAmt > 0) Then
            cmdString = "declare @nInsurancePaymentDistribId int"
            cmdString = cmdString & " select @nInsurancePaymentDistribId = max(insurance_payment_distrib_id) from insurance_payment_distribution"
            cmdString = cmdString & " if @nInsurancePaymentDistribId is null select @nInsurancePaymentDistribId = 0 "
            cmdString = cmdString & " select @nInsurancePaymentDistribId = @nInsurancePaymentDistribId + 1 "
            ' trans_code is listed after description in this column list, and the values follow
            ' that order: the literal 'PatientResp' comes after Description.
            cmdString = cmdString & " insert into insurance_payment_distribution(insurance_payment_distrib_id,insurance_payment_id,claim_id, payment_id, detail_id, distrib_dt,trans_amt, create_employee_id,description,trans_code, create_dt, cpt_code) values ("
            cmdString = cmdString & " @nInsurancePaymentDistribId, " + InsurancePaymentId.ToString + "," + ClaimId.ToString + "," + PaymentId.ToString + "," + DetRow + ",'" + DistribDt.ToString("u").Substring(0, 10) + "'," + PatientRespAmt.ToString + "," + gnEmployeeId.ToString + ",'" + Replace(Description, "'", "''") + "'"
            cmdString = cmdString & ",'PatientResp',dbo.offsetdate(" & gTimeOffset.ToString & "),'" & Replace(CptCode, "'", "''") & "')"
            dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, cmdString)

            cmdString = "update patient_claims set pat_balance = pat_balance + " + PatientRespAmt.ToString + ", ins_balance = ins_balance  - " + PatientRespAmt.ToString
            cmdString = cmdString + " where claim_id = " + ClaimId.ToString
            dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, cmdString)

            cmdString = "update " + PaymentTablename + " set pat_balance = isnull(pat_balance,0) + " + PatientRespAmt.ToString
            cmdString = cmdString + " where payment_id = " + PaymentId.ToString + DetPhrase
            dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, cmdString)
        End If

        ' Coinsurance shifts the amount from ins_balance to pat_balance, like patient
        ' responsibility, but leaves the payment header or detail row unchanged.
        If (PatientCoInsurance > 0) Then
            cmdString = "declare @nInsurancePaymentDistribId int"
            cmdString = cmdString & " select @nInsurancePaymentDistribId = max(insurance_payment_distrib_id) from insurance_payment_distribution"
            cmdString = cmdString & " if @nInsurancePaymentDistribId is null select @nInsurancePaymentDistribId = 0 "
            cmdString = cmdString & " select @nInsurancePaymentDistribId = @nInsurancePaymentDistribId + 1 "
            cmdString = cmdString & " insert into insurance_payment_distribution(insurance_payment_distrib_id,insurance_payment_id,claim_id, payment_id, detail_id, distrib_dt,trans_amt, create_employee_id,description,trans_code, create_dt, cpt_code) values ("
            cmdString = cmdString & " @nInsurancePaymentDistribId, " + InsurancePaymentId.ToString + "," + ClaimId.ToString + "," + PaymentId.ToString + "," + DetRow + ",'" + DistribDt.ToString("u").Substring(0, 10) + "'," + PatientCoInsurance.ToString + "," + gnEmployeeId.ToString + ",'" + Replace(Description, "'", "''") + "'"
            cmdString = cmdString & ",'PatientCoIns',dbo.offsetdate(" & gTimeOffset.ToString & "),'" & Replace(CptCode, "'", "''") & "')"
            dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, cmdString)

            cmdString = "update patient_claims set pat_balance = pat_balance + " + PatientCoInsurance.ToString + ", ins_balance = ins_balance  - " + PatientCoInsurance.ToString
            cmdString = cmdString + " where claim_id = " + ClaimId.ToString
            dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, cmdString)
        End If

        ' The deductible follows the same shift as coinsurance: pat_balance up, ins_balance down,
        ' and no payment-table update.
        If (PatientDeduct > 0) Then
            cmdString = "declare @nInsurancePaymentDistribId int"
            cmdString = cmdString & " select @nInsurancePaymentDistribId = max(insurance_payment_distrib_id) from insurance_payment_distribution"
            cmdString = cmdString & " if @nInsurancePaymentDistribId is null select @nInsurancePaymentDistribId = 0 "
            cmdString = cmdString & " select @nInsurancePaymentDistribId = @nInsurancePaymentDistribId + 1 "
            cmdString = cmdString & " insert into insurance_payment_distribution(insurance_payment_distrib_id,insurance_payment_id,claim_id, payment_id, detail_id, distrib_dt,trans_amt, create_employee_id,description,trans_code, create_dt, cpt_code) values ("
            cmdString = cmdString & " @nInsurancePaymentDistribId, " + InsurancePaymentId.ToString + "," + ClaimId.ToString + "," + PaymentId.ToString + "," + DetRow + ",'" + DistribDt.ToString("u").Substring(0, 10) + "'," + PatientDeduct.ToString + "," + gnEmployeeId.ToString + ",'" + Replace(Description, "'", "''") + "'"
            cmdString = cmdString & ",'PatientDeductible',dbo.offsetdate(" & gTimeOffset.ToString & "),'" & Replace(CptCode, "'", "''") & "')"
            dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, cmdString)

            cmdString = "update patient_claims set pat_balance = pat_balance + " + PatientDeduct.ToString + ", ins_balance = ins_balance  - " + PatientDeduct.ToString
            cmdString = cmdString + " where claim_id = " + ClaimId.ToString
            dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, cmdString)
        End If

        ' A copay is treated as money already received from the patient. payments and pat_payments
        ' rise, pat_balance and balance fall, and ins_balance is not touched.
        If (PatientCopay > 0) Then
            cmdString = "declare @nInsurancePaymentDistribId int"
            cmdString = cmdString & " select @nInsurancePaymentDistribId = max(insurance_payment_distrib_id) from insurance_payment_distribution"
            cmdString = cmdString & " if @nInsurancePaymentDistribId is null select @nInsurancePaymentDistribId = 0 "
            cmdString = cmdString & " select @nInsurancePaymentDistribId = @nInsurancePaymentDistribId + 1 "
            cmdString = cmdString & " insert into insurance_payment_distribution(insurance_payment_distrib_id,insurance_payment_id,claim_id, payment_id, detail_id, distrib_dt,trans_amt, create_employee_id,description,trans_code, create_dt, cpt_code) values ("
            cmdString = cmdString & " @nInsurancePaymentDistribId, " + InsurancePaymentId.ToString + "," + ClaimId.ToString + "," + PaymentId.ToString + "," + DetRow + ",'" + DistribDt.ToString("u").Substring(0, 10) + "'," + PatientCopay.ToString + "," + gnEmployeeId.ToString + ",'" + Replace(Description, "'", "''") + "'"
            cmdString = cmdString & ",'PatCoPayment',dbo.offsetdate(" & gTimeOffset.ToString & "),'" & Replace(CptCode, "'", "''") & "')"

            dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, cmdString)

            cmdString = "update patient_claims set payments = payments + " + PatientCopay.ToString + ", pat_payments = pat_payments  + " + PatientCopay.ToString + ", pat_balance = pat_balance - " + PatientCopay.ToString + ", balance = balance - " + PatientCopay.ToString
            cmdString = cmdString + " where claim_id = " + ClaimId.ToString
            dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, cmdString)
        End If

        ' A transfer needs both a positive amount and a named party. The trans code is chosen by
        ' later checks overriding earlier ones.
        If (TranferAmt > 0) And (TransferParty <> "") Then
            Dim TransLiteral As String = "Transfer"

            ' For example, TransferParty "Writeoff" with PaymentType "Patient" yields
            ' TransferPatWriteoff. A party equal to NextInsuranceName after trimming yields
            ' TransferNextIns whatever the earlier checks chose.
            If (TransferParty = "Patient") And (PaymentType = "Insurance") Then TransLiteral = "TransferPatient"
            If (TransferParty = "Writeoff") Then
                If (PaymentType = "Insurance") Then
                    TransLiteral = "TransferInsWriteoff"
                Else
                    TransLiteral = "TransferPatWriteoff"
                End If
            End If

            If (TransferParty.Trim = NextInsuranceName.Trim) And (TransferParty.Trim <> "") Then TransLiteral = "TransferNextIns"

            Dim nNextInsuranceId As Long
            ' NextInsuranceId is spliced into the SQL unquoted, so it is reduced to its parsed
            ' digits or to the literal null. For example, " 17 " becomes 17, and an empty or
            ' non-numeric value becomes null.
            If (Long.TryParse(NextInsuranceId.Trim, nNextInsuranceId)) Then
                NextInsuranceId = nNextInsuranceId.ToString
            Else
                NextInsuranceId = "null"
            End If

            cmdString = "declare @nInsurancePaymentDistribId int"
            cmdString = cmdString & " select @nInsurancePaymentDistribId = max(insurance_payment_distrib_id) from insurance_payment_distribution"
            cmdString = cmdString & " if @nInsurancePaymentDistribId is null select @nInsurancePaymentDistribId = 0 "
            cmdString = cmdString & " select @nInsurancePaymentDistribId = @nInsurancePaymentDistribId + 1 "
            cmdString = cmdString & " insert into insurance_payment_distribution(insurance_payment_distrib_id,insurance_payment_id,claim_id, payment_id, detail_id, distrib_dt,trans_amt,transfer_to, create_employee_id,description, trans_code, next_insurance_id, create_dt, cpt_code) values ("
            cmdString = cmdString & " @nInsurancePaymentDistribId, " + InsurancePaymentId.ToString + "," + ClaimId.ToString + "," + PaymentId.ToString + "," + DetRow + ",'" + DistribDt.ToString("u").Substring(0, 10) + "'," + TranferAmt.ToString + ",'" + Replace(TransferParty, "'", "''") + "'," + gnEmployeeId.ToString + ",'" + Replace(Description, "'", "''") + "'"
            cmdString = cmdString & ",'" & TransLiteral & "'," + NextInsuranceId + ",dbo.offsetdate(" & gTimeOffset.ToString & "),'" & Replace(CptCode, "'", "''") & "')"

            dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, cmdString)

            ' Only an insurance payment moves a patient transfer into pat_balance. A patient-type
            ' payment with a "Patient" party writes just the distribution row above.
            If (TransferParty = "Patient") And (PaymentType = "Insurance") Then
                cmdString = "update patient_claims set pat_balance = pat_balance + " + TranferAmt.ToString + ", ins_balance = ins_balance  - " + TranferAmt.ToString
                cmdString = cmdString + " where claim_id = " + ClaimId.ToString
                dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, cmdString)

                cmdString = "update " + PaymentTablename + " set pat_balance = isnull(pat_balance,0) + " + TranferAmt.ToString
                cmdString = cmdString + " where payment_id = " + PaymentId.ToString + DetPhrase
                dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, cmdString)
            End If

            ' A write-off lowers balance and whichever side matches PaymentType, and records the
            ' amount in writeoff on both the claim and the payment row.
            If (TransferParty = "Writeoff") Then
                If (PaymentType = "Insurance") Then
                    cmdString = "update patient_claims set writeoff = isnull(writeoff,0) + " + TranferAmt.ToString + ", ins_balance = ins_balance  - " + TranferAmt.ToString + ", balance = balance  - " + TranferAmt.ToString
                    cmdString = cmdString + " where claim_id = " + ClaimId.ToString
                    dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, cmdString)

                    cmdString = "update " + PaymentTablename + " set writeoff = isnull(writeoff,0) + " + TranferAmt.ToString
                    cmdString = cmdString + " where payment_id = " + PaymentId.ToString + DetPhrase
                    dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, cmdString)
                Else
                    cmdString = "update patient_claims set writeoff = isnull(writeoff,0) + " + TranferAmt.ToString + ", pat_balance = pat_balance  - " + TranferAmt.ToString + ", balance = balance  - " + TranferAmt.ToString
                    cmdString = cmdString + " where claim_id = " + ClaimId.ToString
                    dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, cmdString)

                    cmdString = "update " + PaymentTablename + " set writeoff = isnull(writeoff,0) + " + TranferAmt.ToString
                    cmdString = cmdString + " where payment_id = " + PaymentId.ToString + DetPhrase
                    dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, cmdString)
                End If
            End If

            ' A transfer to the next insurance changes no amounts. The claim moves to NextLevel,
            ' its insurance_id column for that level takes the parsed id (possibly null), and its
            ' status becomes Pending.
            If (TransferParty.Trim = NextInsuranceName.Trim) And (TransferParty.Trim <> "") Then
                cmdString = "update patient_claims set insurance_level = '" + NextLevel + "', insurance_id" + NextInsNo + " = " + NextInsuranceId.ToString + ", status = 'Pending' "
                cmdString = cmdString + " where claim_id = " + ClaimId.ToString
                dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, cmdString)
            End If
        End If

        ' Applies a separate patient payment detail, described by PaymentDetails, to this claim.
        ' Any nonzero amount posts, including a negative one.
        If (PaymentDetails.PatientPayment_Amount <> 0) Then
            Dim PayDate As Date
            cmdString = "select payment_dt from patient_payment a, patient_payment_detail b where a.payment_id = b.payment_id "
            cmdString = cmdString & " and a.payment_id = " + PaymentDetails.PatientPayment_PaymentId.ToString + " and b.detail_id = " + PaymentDetails.PatientPayment_DetailId.ToString
            ' The payment date is read on gDBConnection2 so the distribution row carries the
            ' patient payment's own date. When no header and detail pair matches, DistribDt is
            ' used.
            Dim dr As SqlDataReader = dbHelper.ExecuteReader(gDBConnection2, CommandType.Text, cmdString)
            If (dr.Read()) Then
                PayDate = dtNullToEmpty(dr.Item("payment_dt"))
            Else
                PayDate = DistribDt
            End If
            ' The reader is closed once the date is read, before the inserts and updates on other
            ' connections run.
            dr.Close()

            cmdString = "declare @nInsurancePaymentDistribId int"
            cmdString = cmdString & " select @nInsurancePaymentDistribId = max(insurance_payment_distrib_id) from insurance_payment_distribution"
            cmdString = cmdString & " if @nInsurancePaymentDistribId is null select @nInsurancePaymentDistribId = 0 "
            cmdString = cmdString & " select @nInsurancePaymentDistribId = @nInsurancePaymentDistribId + 1 "
            cmdString = cmdString & " insert into insurance_payment_distribution(insurance_payment_distrib_id,insurance_payment_id,claim_id, payment_id, detail_id, distrib_dt,trans_amt, create_employee_id,trans_code, create_dt, cpt_code, description) values ("
            ' The linked patient payment row uses 0 for insurance_payment_id and the PatCoPayment
            ' code, and points at the patient payment and detail rather than at PaymentId and
            ' DetailId.
            cmdString = cmdString & " @nInsurancePaymentDistribId, 0, " & ClaimId.ToString & "," & PaymentDetails.PatientPayment_PaymentId.ToString & "," & PaymentDetails.PatientPayment_DetailId.ToString & ",'" & PayDate.ToString("u").Substring(0, 10) & "'," & PaymentDetails.PatientPayment_Amount.ToString & "," & gnEmployeeId.ToString & ",'PatCoPayment',dbo.offsetdate(" & gTimeOffset.ToString & "),'" & Replace(CptCode, "'", "''") & "','" & Replace(Description, "'", "''") & "')"
            dbHelper.ExecuteNonQuery(gDBConnection3, CommandType.Text, cmdString)

            ' Marks the patient payment detail as consumed by this claim, so it is tied to ClaimId
            ' through allocated_to_claim_id.
            cmdString = "update patient_payment_detail set allocated_to_claim = 'Y', allocated_to_claim_id = " + ClaimId.ToString
            cmdString = cmdString + " where payment_id = " + PaymentDetails.PatientPayment_PaymentId.ToString
            cmdString = cmdString + " and detail_id = " + PaymentDetails.PatientPayment_DetailId.ToString
            dbHelper.ExecuteNonQuery(gDBConnection3, CommandType.Text, cmdString)

            ' The claim totals move as for a copay: pat_balance and balance fall by the amount,
            ' and payments and pat_payments rise by it.
            cmdString = "update patient_claims set pat_balance = pat_balance - " + PaymentDetails.PatientPayment_Amount.ToString
            cmdString = cmdString & ", pat_payments = pat_payments + " & PaymentDetails.PatientPayment_Amount.ToString
            cmdString = cmdString & ", payments = payments + " & PaymentDetails.PatientPayment_Amount.ToString
            cmdString = cmdString & ", balance = balance - " & PaymentDetails.PatientPayment_Amount.ToString
            cmdString = cmdString & " where claim_id = " & ClaimId.ToString
            dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, cmdString)
        End If

        ' Writes up to four adjustment slots into the prefixed columns of patient_payment_detail.
        ' A slot is written only when both its group and reason codes are non-empty, and slots 2
        ' to 4 are written only when slot 1 is. For example, InsuranceLevel "S" fills
        ' ins2_adj_amt_1 and the related columns.
        If (PaymentDetails.GroupCode1 <> "") And (PaymentDetails.ReasonCode1 <> "") Then
            cmdString = "update patient_payment_detail set " + InsNo + "adjudication_dt = '" + PaymentDetails.AdjudicationDate.ToString("u").Substring(0, 10) + "'"
            cmdString = cmdString + "," + InsNo + "adj_amt_1 = " + PaymentDetails.Amount1.ToString + "," + InsNo + "adj_group_code_1 = '" + Replace(PaymentDetails.GroupCode1, "'", "''") + "'," + InsNo + "adj_reason_code_1 = '" + Replace(PaymentDetails.ReasonCode1, "'", "''") + "'"
            If (PaymentDetails.GroupCode2 <> "") And (PaymentDetails.ReasonCode2 <> "") Then
                cmdString = cmdString + "," + InsNo + "adj_amt_2 = " + PaymentDetails.Amount2.ToString + "," + InsNo + "adj_group_code_2 = '" + Replace(PaymentDetails.GroupCode2, "'", "''") + "'," + InsNo + "adj_reason_code_2 = '" + Replace(PaymentDetails.ReasonCode2, "'", "''") + "'"
            End If
            If (PaymentDetails.GroupCode3 <> "") And (PaymentDetails.ReasonCode3 <> "") Then
                cmdString = cmdString + "," + InsNo + "adj_amt_3 = " + PaymentDetails.Amount3.ToString + "," + InsNo + "adj_group_code_3 = '" + Replace(PaymentDetails.GroupCode3, "'", "''") + "'," + InsNo + "adj_reason_code_3 = '" + Replace(PaymentDetails.ReasonCode3, "'", "''") + "'"
            End If
            If (PaymentDetails.GroupCode4 <> "") And (PaymentDetails.ReasonCode4 <> "") Then
                cmdString = cmdString + "," + InsNo + "adj_amt_4 = " + PaymentDetails.Amount4.ToString + "," + InsNo + "adj_group_code_4 = '" + Replace(PaymentDetails.GroupCode4, "'", "''") + "'," + InsNo + "adj_reason_code_4 = '" + Replace(PaymentDetails.ReasonCode4, "'", "''") + "'"
            End If

            ' With PaymentLevel -1, DetPhrase is empty, so every detail row of the payment
            ' receives these codes.
            cmdString = cmdString + " where payment_id = " + PaymentId.ToString + DetPhrase
            dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, cmdString)
        End If

        ' Called after every posting above has been executed, so it runs against the updated claim
        ' and distribution rows.
        UpdateClaimBalances(ClaimId)

        ' Runs last so it sees allocated_amt as raised above. For example, with amount 500,
        ' allocated_amt 500 gives Allocated and 320 gives Partial. When allocated_amt is 0 or null
        ' the row is skipped and its status stays as it was.
        cmdString = "update insurance_payments set status = (case when isnull(allocated_amt,0) = amount then 'Allocated' else 'Partial' end ) "
        cmdString = cmdString & " where isnull(allocated_amt,0) > 0 and insurance_payment_id = " & InsurancePaymentId.ToString
        dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, cmdString)
    End Sub
End Class
