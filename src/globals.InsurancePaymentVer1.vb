' Posts one payor or patient remittance against a claim line, or against a whole payment when no
' detail level is given. A single method first reads a snapshot of the payment's patient and
' insurer amounts. It then writes a sequence of ledger rows to insurance_payment_distribution
' (payment, adjustment, deductible, coinsurance, copay, patient balance change, transfer) and
' adjusts the matching balance columns as it goes. Balance arithmetic runs on local copies taken
' from that snapshot, so step order matters: the payment reduces the insurer balance before the
' adjustment does, and the deductible step can rewrite the transfer party that the transfer step
' reads. It ends by moving the claim to the next payor when asked, storing adjustment codes,
' settling the insurer balance, calling the claim balance update, setting the remittance status
' and upserting the per-procedure split.
Imports System.Data.SqlClient
Imports melralin.solutions.globals.swglobals
Imports melralin.solutions.swdbhelper

Partial Public Class globals

    ''' <summary>
    ''' PatientCoInsurance, PatientCopay and PatientDeduct treat any value of -1 or lower as not
    ''' supplied. Such values add nothing to the patient total and write no ledger row, but they are
    ''' still stored as passed in the split row at the end unless the deductible step replaced them.
    ''' TransferParty drives the transfer, write-off, deductible and next-payor branches by exact,
    ''' case-sensitive string comparison. Reads go through gDBConnection2 and writes through
    ''' gDBConnection1.
    ''' </summary>
    Public Shared Sub InsurancePaymentTransVer1( _
       ByVal InsuranceLevel As String, _
       ByVal PaymentLevel As Integer, _
       ByVal ClaimId As Integer, _
       ByVal InsurancePaymentId As Integer, _
       ByVal PaymentId As Integer, _
       ByVal DetailId As Integer, _
       ByVal DistribDt As Date, _
       ByVal AdjustAmt As Decimal, _
       ByVal PayorPayAmt As Decimal, _
       ByVal PatientCoInsurance As Decimal, _
       ByVal PatientRespAmt As Decimal, _
       ByVal PatientDeduct As Decimal, _
       ByVal TranferAmt As Decimal, _
       ByVal TransferParty As String, _
       ByVal PaymentDetails As StructPaymentDetails, _
       ByVal NextInsuranceName As String, _
       ByVal NextInsuranceId As String, _
       ByVal Description As String, _
       ByVal PaymentType As String, _
       ByVal CptCode As String, _
       ByVal PatientCopay As Decimal, _
       ByVal CalcLevel As Integer, _
       ByVal CptCodeId As Integer, _
       ByVal AllowedAmt As Decimal _
       )

        Dim sSQL As String, sPaymentTable As String
        ' Prefix for the adjustment-code columns on patient_payment_detail: ins1_ for primary,
        ' ins2_ for both secondary and tertiary.
        Dim sColPrefix As String = "ins1_"
        Dim oDr As SqlDataReader
        Dim nInsurerId As Integer
        Dim bPatientPortion As Boolean
        Dim bTransferInTotal As Boolean
        Dim sAdjustCode As String
        Dim sPaymentCode As String
        ' Claim level and insurance_idN column number used when the claim moves to the next payor;
        ' the primary defaults move it to level S and insurance_id2.
        Dim sNextLevel As String = "S"
        Dim sNextInsuranceNo As String = "2"
        ' Holds the current insurer's auto_set_secondary_to_filed value; only "Y" makes the
        ' next-payor move set the claim status to Filed.
        Dim sSetToFiledClaim As String = ""
        Dim nInsBalance As Decimal, nInsPayments As Decimal, nInsDueAmt As Decimal
        Dim nFixedBalance As Decimal, nFixedDueAmt As Decimal
        Dim nPatBalance As Decimal, nPatPayments As Decimal, nPatDueAmt As Decimal
        Dim nPatTotal As Decimal
        ' Stays empty when no patient part was supplied or the parts add up to the stored patient
        ' due amount; otherwise it holds Increase or Decrease, and nDiff holds the positive gap.
        Dim sIncreaseDecrease As String = ""
        Dim nPatientId As Integer
        Dim nDiff As Decimal, nFinalInsBalance As Decimal
        Dim nPatDecrement As Decimal, nPatBalDecrement As Decimal, nPatPayDecrement As Decimal
        Dim nNewPatDueAmt As Decimal
        Dim dPaymentDt As Date
        Dim nCaseId As Integer
        Dim sTransType As String
        Dim sDetailRow As String
        Dim sDetailWhere As String

        ' Doubles apostrophes so these values can sit inside quoted SQL literals. Each is escaped
        ' once here and then concatenated as is, so escaping again later would double the quotes.
        ' P, S and T are unchanged by this, so the level comparisons below still work.
        Description = Replace(Description, "'", "''")
        CptCode = Replace(CptCode, "'", "''")
        InsuranceLevel = Replace(InsuranceLevel, "'", "''")

        ' PaymentLevel -1 posts against the payment header: balance updates target patient_payment
        ' with no detail filter, and ledger rows store a null detail_id. Any other value targets
        ' the one detail row. The snapshot read and the deductible row below still use DetailId in
        ' both cases.
        If PaymentLevel = -1 Then
            sDetailRow = "null"
            sPaymentTable = "patient_payment"
            sDetailWhere = ""
        Else
            sDetailRow = DetailId.ToString
            sPaymentTable = "patient_payment_detail"
            sDetailWhere = " and detail_id = " & sDetailRow
        End If

        ' Primary codes are the default, so any level other than S or T posts as primary. Tertiary
        ' gets its own codes but shares the ins2_ column prefix and the T next level with
        ' secondary.
        sPaymentCode = "PrimInsPayment"
        sAdjustCode = "PrimInsAdjust"
        If InsuranceLevel = "S" Then
            sPaymentCode = "SecInsPayment"
            sAdjustCode = "SecInsAdjust"
            sColPrefix = "ins2_"
            sNextLevel = "T"
            sNextInsuranceNo = "3"
        End If
        If InsuranceLevel = "T" Then
            sPaymentCode = "TerInsPayment"
            sAdjustCode = "TerInsAdjust"
            sColPrefix = "ins2_"
            sNextLevel = "T"
            sNextInsuranceNo = "3"
        End If

        ' A patient payment changes only the payment code; an adjustment on it still uses the
        ' insurer adjust code of the level.
        If PaymentType = "Patient" Then
            sPaymentCode = "PatientPayment"
        End If

        ' Snapshot of the line's amounts before any write. Every balance decision below uses these
        ' local copies rather than fresh reads, and the updates add or subtract relative amounts.
        ' If no row matches, all amounts stay zero, so a primary posting then takes the
        ' first-payment branches.
        sSQL = "select b.pat_due_amt, b.pat_balance, b.ins_due_amt, b.ins_balance, b.fixed_due_amt, b.fixed_balance, b.pat_payments, a.patient_id,a.payment_dt,a.case_id, b.ins_payments "
        sSQL = sSQL & "from patient_payment a, patient_payment_detail b "
        sSQL = sSQL & "where a.payment_id = " & PaymentId.ToString & " and a.payment_id = b.payment_id and detail_id = " & DetailId.ToString
        oDr = DBHelper.ExecuteReader(gDBConnection2, CommandType.Text, sSQL)
        If oDr.Read Then
            nInsDueAmt = decNullToZero(oDr("ins_due_amt"))
            nInsBalance = decNullToZero(oDr("ins_balance"))
            nInsPayments = decNullToZero(oDr("ins_payments"))
            nPatDueAmt = decNullToZero(oDr("pat_due_amt"))
            nPatBalance = decNullToZero(oDr("pat_balance"))
            nPatPayments = decNullToZero(oDr("pat_payments"))
            nFixedDueAmt = decNullToZero(oDr("fixed_due_amt"))
            nFixedBalance = decNullToZero(oDr("fixed_balance"))
            nPatientId = intNullToEmpty(oDr("patient_id"))
            dPaymentDt = dtNullToEmpty(oDr("payment_dt"))
            nCaseId = intNullToEmpty(oDr("case_id"))
        End If
        ' The reader is closed before oDr is reused for the next query.
        oDr.Close()

        ' Builds the patient's new responsibility from the supplied parts. Example: coinsurance
        ' 20, copay -1 and deductible 30 give nPatTotal 50. A part of exactly 0 adds nothing but
        ' still marks a patient portion, so parts that are all 0 lower the patient due amount to
        ' 0.
        If PatientCoInsurance > -1 Then
            nPatTotal = nPatTotal + PatientCoInsurance
            bPatientPortion = True
        End If
        If PatientCopay > -1 Then
            nPatTotal = nPatTotal + PatientCopay
            bPatientPortion = True
        End If
        If PatientDeduct > -1 Then
            nPatTotal = nPatTotal + PatientDeduct
            bPatientPortion = True
        End If
        ' An insurance-to-patient transfer joins the total, and bTransferInTotal later stops the
        ' transfer step from adding it a second time. The comparison is exact, so "Patient +
        ' deductible" is not counted here.
        If TransferParty = "Patient" And PaymentType = "Insurance" And TranferAmt > 0 Then
            nPatTotal = nPatTotal + TranferAmt
            bPatientPortion = True
            bTransferInTotal = True
        End If

        ' Compares against the snapshot patient due amount. Example: a total of 50 against a due
        ' of 80 gives Decrease with nDiff 30. A total of 120 against a due of 80 gives Increase
        ' with nDiff 40. Equal amounts leave sIncreaseDecrease empty and skip the patient balance
        ' step.
        If bPatientPortion Then
            If nPatTotal <> nPatDueAmt Then
                If nPatTotal > nPatDueAmt Then
                    sIncreaseDecrease = "Increase"
                    nDiff = nPatTotal - nPatDueAmt
                Else
                    sIncreaseDecrease = "Decrease"
                    nDiff = nPatDueAmt - nPatTotal
                End If
            End If
        End If

        ' nFinalInsBalance becomes the insurer balance written near the end. It is non-zero only for a
        ' transfer to the current or the next payor. A blank next insurance name never matches
        ' because of the <> "" guard.
        If TransferParty = "Current Payor" Or (TransferParty.Trim = NextInsuranceName.Trim And TransferParty.Trim <> "") Then
            nFinalInsBalance = TranferAmt
        End If

        ' The insurer behind this remittance keys the deductible row, the auto-filed lookup and
        ' the split row. If the remittance row is missing, nInsurerId stays 0.
        sSQL = "select insurance_id "
        sSQL = sSQL & "from insurance_payments "
        sSQL = sSQL & "where insurance_payment_id = " & InsurancePaymentId.ToString
        oDr = DBHelper.ExecuteReader(gDBConnection2, CommandType.Text, sSQL)
        If oDr.Read Then
            nInsurerId = intNullToEmpty(oDr("insurance_id"))
        End If
        oDr.Close()

        ' "BULKCURR" sets nInsPayments to 1 so every primary first-payment branch below is
        ' skipped. It also blanks TransferParty, so no transfer row is written and the split
        ' stores an empty responsible party. nFinalInsBalance was already computed above, so it stays zero
        ' for this case.
        If TransferParty = "BULKCURR" Then
            nInsPayments = 1
            TransferParty = ""
        End If
        ' A payment of exactly 0 still writes a ledger row and runs the balance update. Only a
        ' negative amount skips the payment posting, and that also changes which branches the
        ' adjustment, increase and transfer steps take.
        If PayorPayAmt >= 0 Then
            ' The new distribution id is the current maximum plus one, or 1 for an empty table,
            ' computed in the same batch as the insert. Every ledger insert below repeats this
            ' pattern.
            sSQL = "declare @nInsurancePaymentDistribId int"
            sSQL = sSQL & " select @nInsurancePaymentDistribId = max(insurance_payment_distrib_id) from insurance_payment_distribution"
            sSQL = sSQL & " if @nInsurancePaymentDistribId is null select @nInsurancePaymentDistribId = 0 "
            sSQL = sSQL & " select @nInsurancePaymentDistribId = @nInsurancePaymentDistribId + 1 "
            sSQL = sSQL & " insert into insurance_payment_distribution(insurance_payment_distrib_id,insurance_payment_id,claim_id, payment_id, detail_id, distrib_dt,trans_amt,trans_code, create_employee_id,description, create_dt, cpt_code,insurance_level) values ("
            sSQL = sSQL & " @nInsurancePaymentDistribId, " & InsurancePaymentId.ToString
            sSQL = sSQL & "," & ClaimId.ToString
            sSQL = sSQL & "," & PaymentId.ToString
            sSQL = sSQL & "," & sDetailRow
            ' Format "u" starts with yyyy-MM-dd, so the first ten characters are the date alone.
            sSQL = sSQL & ",'" & DistribDt.ToString("u").Substring(0, 10)
            sSQL = sSQL & "'," & PayorPayAmt.ToString
            sSQL = sSQL & ",'" & sPaymentCode
            sSQL = sSQL & "'," & gnEmployeeId.ToString
            sSQL = sSQL & ",'" & Description
            sSQL = sSQL & "',dbo.offsetdate(" & gTimeOffset.ToString
            sSQL = sSQL & "),'" & CptCode
            sSQL = sSQL & "','" & InsuranceLevel & "')"
            DBHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sSQL)
            ' First primary payment on the line (snapshot ins_payments is 0). The paid amount
            ' replaces the stored insurer due amount and the insurer balance is cleared; the local
            ' balance is cleared to match.
            If InsuranceLevel = "P" And nInsPayments = 0 Then
                sSQL = "update " & sPaymentTable & " set ins_payments = isnull(ins_payments,0) + " & PayorPayAmt.ToString
                sSQL = sSQL & ", ins_due_amt = " & PayorPayAmt.ToString
                sSQL = sSQL & ", ins_balance = 0 "
                sSQL = sSQL & " where payment_id = " & PaymentId.ToString & sDetailWhere
                DBHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sSQL)
                nInsBalance = 0
            Else
                ' Later payments lower the insurer balance by at most what remains, so this step
                ' never takes it below zero. Example: balance 100 and payment 70 lower it by 70 to
                ' 30; balance 50 and payment 70 lower it by 50 to 0. The local nInsBalance carries
                ' the remainder into the adjustment step.
                Dim PayorBalanceDecrease As Decimal
                PayorBalanceDecrease = 0
                If nInsBalance > 0 Then
                    If nInsBalance >= PayorPayAmt Then
                        PayorBalanceDecrease = PayorPayAmt
                        nInsBalance = nInsBalance - PayorPayAmt
                    Else
                        PayorBalanceDecrease = nInsBalance
                        nInsBalance = 0
                    End If
                End If
                sSQL = "update " & sPaymentTable & " set ins_payments = isnull(ins_payments,0) + " & PayorPayAmt.ToString
                sSQL = sSQL & ", ins_due_amt = isnull(ins_due_amt,0) + " & PayorPayAmt.ToString
                sSQL = sSQL & ", ins_balance = isnull(ins_balance,0) - " & PayorBalanceDecrease.ToString
                sSQL = sSQL & " where payment_id = " & PaymentId.ToString & sDetailWhere
                DBHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sSQL)
            End If
            ' Every posted payment, including 0, is added to the remittance's allocated amount,
            ' which the status update near the end reads.
            sSQL = "update insurance_payments set allocated_amt = isnull(allocated_amt,0) + " & PayorPayAmt.ToString
            sSQL = sSQL & " where insurance_payment_id = " & InsurancePaymentId.ToString
            DBHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sSQL)
        End If

        ' Only a positive adjustment is posted, and it uses the level's adjust code even on a
        ' patient payment.
        If AdjustAmt > 0 Then
            sSQL = "declare @nInsurancePaymentDistribId int"
            sSQL = sSQL & " select @nInsurancePaymentDistribId = max(insurance_payment_distrib_id) from insurance_payment_distribution"
            sSQL = sSQL & " if @nInsurancePaymentDistribId is null select @nInsurancePaymentDistribId = 0 "
            sSQL = sSQL & " select @nInsurancePaymentDistribId = @nInsurancePaymentDistribId + 1 "
            sSQL = sSQL & " insert into insurance_payment_distribution(insurance_payment_distrib_id,insurance_payment_id,claim_id, payment_id, detail_id, distrib_dt,trans_amt,trans_code, create_employee_id,description, create_dt, cpt_code,insurance_level) values ("
            sSQL = sSQL & " @nInsurancePaymentDistribId, " & InsurancePaymentId.ToString
            sSQL = sSQL & "," & ClaimId.ToString
            sSQL = sSQL & "," & PaymentId.ToString
            sSQL = sSQL & "," & sDetailRow
            sSQL = sSQL & ",'" & DistribDt.ToString("u").Substring(0, 10)
            sSQL = sSQL & "'," & AdjustAmt.ToString
            sSQL = sSQL & ",'" & sAdjustCode
            sSQL = sSQL & "'," & gnEmployeeId.ToString
            sSQL = sSQL & ",'" & Description
            sSQL = sSQL & "',dbo.offsetdate(" & gTimeOffset.ToString
            sSQL = sSQL & "),'" & CptCode
            sSQL = sSQL & "','" & InsuranceLevel & "')"
            DBHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sSQL)
            ' Same first-payment test as the payment step, plus a non-negative payment. Only the
            ' write-off total grows here, because that payment step has already cleared the
            ' insurer balance.
            If InsuranceLevel = "P" And nInsPayments = 0 And PayorPayAmt >= 0 Then
                sSQL = "update " & sPaymentTable & " set adjust_writeoff = isnull(adjust_writeoff,0) + " & AdjustAmt.ToString
                sSQL = sSQL & " where payment_id = " & PaymentId.ToString & sDetailWhere
                DBHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sSQL)
            Else
                ' The adjustment takes what the payment left. Example: balance 100 and payment 70
                ' leave 30; an adjustment of 50 then lowers the stored balance by 30, and
                ' nInsBalance reaches 0.
                Dim AdjustBalanceDecrease As Decimal
                AdjustBalanceDecrease = 0
                If nInsBalance > 0 Then
                    If nInsBalance >= AdjustAmt Then
                        AdjustBalanceDecrease = AdjustAmt
                        nInsBalance = nInsBalance - AdjustAmt
                    Else
                        AdjustBalanceDecrease = nInsBalance
                        nInsBalance = 0
                    End If
                End If
                sSQL = "update " & sPaymentTable & " set adjust_writeoff = isnull(adjust_writeoff,0) + " & AdjustAmt.ToString
                sSQL = sSQL & ", ins_balance = isnull(ins_balance,0) - " & AdjustBalanceDecrease.ToString
                sSQL = sSQL & " where payment_id = " & PaymentId.ToString & sDetailWhere
                DBHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sSQL)
            End If
        End If

        ' Runs for a supplied deductible or for a positive transfer whose party contains
        ' "deductible" (case-sensitive). Such a transfer is folded into the deductible: a
        ' deductible of 20 with a transfer of 30 posts 50. A deductible that is 0 or not supplied
        ' is replaced by the transfer amount.
        If PatientDeduct > 0 Or (TransferParty.Contains("deductible") And TranferAmt > 0) Then
            If TransferParty.Contains("deductible") Then
                If PatientDeduct > 0 Then
                    PatientDeduct = PatientDeduct + TranferAmt
                Else
                    PatientDeduct = TranferAmt
                End If
            End If
            sSQL = "declare @nInsurancePaymentDistribId int"
            sSQL = sSQL & " select @nInsurancePaymentDistribId = max(insurance_payment_distrib_id) from insurance_payment_distribution"
            sSQL = sSQL & " if @nInsurancePaymentDistribId is null select @nInsurancePaymentDistribId = 0 "
            sSQL = sSQL & " select @nInsurancePaymentDistribId = @nInsurancePaymentDistribId + 1 "
            sSQL = sSQL & " insert into insurance_payment_distribution(insurance_payment_distrib_id,insurance_payment_id,claim_id, payment_id, detail_id, distrib_dt,trans_amt, create_employee_id,description,trans_code,writeoff, create_dt, cpt_code,insurance_level) values ("
            ' The writeoff column marks the source of the deductible: -1 for
            ' "Writeoff+deductible", -2 for any other party containing "deductible", and null for
            ' a plain deductible.
            If TransferParty = "Writeoff+deductible" Then
                sSQL = sSQL & " @nInsurancePaymentDistribId, " & InsurancePaymentId.ToString
                sSQL = sSQL & "," & ClaimId.ToString
                sSQL = sSQL & "," & PaymentId.ToString
                sSQL = sSQL & "," & sDetailRow
                sSQL = sSQL & ",'" & DistribDt.ToString("u").Substring(0, 10)
                sSQL = sSQL & "'," & PatientDeduct.ToString
                sSQL = sSQL & "," & gnEmployeeId.ToString
                sSQL = sSQL & ",'" & Description
                sSQL = sSQL & "','PatientDeductible',-1,dbo.offsetdate(" & gTimeOffset.ToString
                sSQL = sSQL & "),'" & CptCode
                sSQL = sSQL & "','" & InsuranceLevel & "')"
            ElseIf TransferParty.Contains("deductible") Then
                sSQL = sSQL & " @nInsurancePaymentDistribId, " & InsurancePaymentId.ToString
                sSQL = sSQL & "," & ClaimId.ToString
                sSQL = sSQL & "," & PaymentId.ToString
                sSQL = sSQL & "," & sDetailRow
                sSQL = sSQL & ",'" & DistribDt.ToString("u").Substring(0, 10)
                sSQL = sSQL & "'," & PatientDeduct.ToString
                sSQL = sSQL & "," & gnEmployeeId.ToString
                sSQL = sSQL & ",'" & Description
                sSQL = sSQL & "','PatientDeductible',-2,dbo.offsetdate(" & gTimeOffset.ToString
                sSQL = sSQL & "),'" & CptCode
                sSQL = sSQL & "','" & InsuranceLevel & "')"
            Else
                sSQL = sSQL & " @nInsurancePaymentDistribId, " & InsurancePaymentId.ToString
                sSQL = sSQL & "," & ClaimId.ToString
                sSQL = sSQL & "," & PaymentId.ToString
                sSQL = sSQL & "," & sDetailRow
                sSQL = sSQL & ",'" & DistribDt.ToString("u").Substring(0, 10)
                sSQL = sSQL & "'," & PatientDeduct.ToString
                sSQL = sSQL & "," & gnEmployeeId.ToString
                sSQL = sSQL & ",'" & Description
                sSQL = sSQL & "','PatientDeductible',null,dbo.offsetdate(" & gTimeOffset.ToString
                sSQL = sSQL & "),'" & CptCode & "','" & InsuranceLevel & "')"
            End If
            DBHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sSQL)
            ' Upserts one deductible per patient, payment, detail and insurer. The insert takes
            ' the max id plus one and stores the amount as both current and original. An existing
            ' row gets only its current amount and claim_id replaced, so its original amount is
            ' kept. The snapshot payment date, not the distribution date, becomes the transaction
            ' date.
            sSQL = "if not exists (select * from patient_deductibles where patient_id = " & nPatientId.ToString & " and payment_id = " & PaymentId.ToString
            sSQL = sSQL & " and detail_id = " & DetailId.ToString & " and insurance_id = " & nInsurerId.ToString & ")"
            sSQL = sSQL & " begin "
            sSQL = sSQL & " declare @DeductibleId int "
            sSQL = sSQL & " select @DeductibleId = max(deductible_id) from patient_deductibles "
            sSQL = sSQL & " if @DeductibleId is null select @DeductibleId = 0 "
            sSQL = sSQL & " select @DeductibleId = @DeductibleId + 1 "
            sSQL = sSQL & "insert into patient_deductibles (deductible_id, patient_id, case_id, insurance_id, payment_id, detail_id, transaction_date, deductible_amt, create_employee_id, row_version, create_dt,orig_deductible_amt ) values (@DeductibleId, "
            sSQL = sSQL & nPatientId.ToString & "," & nCaseId.ToString & "," & nInsurerId.ToString & "," & PaymentId.ToString & ", " & DetailId.ToString & ",'" & dPaymentDt.ToString("u").Substring(0, 10) & "'," & PatientDeduct.ToString & ", "
            sSQL = sSQL & gnEmployeeId.ToString & ", 1, dbo.offsetdate(" & gTimeOffset.ToString & "), " & PatientDeduct.ToString & ")"
            sSQL = sSQL & " end else begin "
            sSQL = sSQL & "update patient_deductibles set deductible_amt = " & PatientDeduct.ToString
            sSQL = sSQL & ", claim_id = " & ClaimId.ToString
            sSQL = sSQL & " where patient_id = " & nPatientId.ToString & " and payment_id = " & PaymentId.ToString
            sSQL = sSQL & " and detail_id = " & DetailId.ToString & " and insurance_id = " & nInsurerId.ToString
            sSQL = sSQL & " end "
            DBHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sSQL)
            ' After posting, a folded transfer no longer counts as a deductible. PatientDeduct
            ' becomes 0 for the split row, and " + deductible" is cut from the party so the
            ' transfer step sees the base party; "Patient + deductible" becomes "Patient".
            ' "Writeoff+deductible" is left unchanged because the transfer step matches it
            ' directly.
            If TransferParty.Contains("deductible") Then
                PatientDeduct = 0
                If TransferParty <> "Writeoff+deductible" Then
                    TransferParty = TransferParty.Replace(" + deductible", "")
                End If
            End If
        End If

        ' Coinsurance and copay only add ledger rows here; their effect on patient balances comes
        ' through nDiff in the patient balance step below.
        If PatientCoInsurance > 0 Then
            sSQL = "declare @nInsurancePaymentDistribId int"
            sSQL = sSQL & " select @nInsurancePaymentDistribId = max(insurance_payment_distrib_id) from insurance_payment_distribution"
            sSQL = sSQL & " if @nInsurancePaymentDistribId is null select @nInsurancePaymentDistribId = 0 "
            sSQL = sSQL & " select @nInsurancePaymentDistribId = @nInsurancePaymentDistribId + 1 "
            sSQL = sSQL & " insert into insurance_payment_distribution(insurance_payment_distrib_id,insurance_payment_id,claim_id, payment_id, detail_id, distrib_dt,trans_amt, create_employee_id,description,trans_code, create_dt, cpt_code,insurance_level) values ("
            sSQL = sSQL & " @nInsurancePaymentDistribId, " & InsurancePaymentId.ToString
            sSQL = sSQL & "," & ClaimId.ToString
            sSQL = sSQL & "," & PaymentId.ToString
            sSQL = sSQL & "," & sDetailRow
            sSQL = sSQL & ",'" & DistribDt.ToString("u").Substring(0, 10)
            sSQL = sSQL & "'," & PatientCoInsurance.ToString
            sSQL = sSQL & "," & gnEmployeeId.ToString
            sSQL = sSQL & ",'" & Description
            sSQL = sSQL & "','PatientCoIns',dbo.offsetdate(" & gTimeOffset.ToString
            sSQL = sSQL & "),'" & CptCode
            sSQL = sSQL & "','" & InsuranceLevel & "')"
            DBHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sSQL)
        End If

        If PatientCopay > 0 Then
            sSQL = "declare @nInsurancePaymentDistribId int"
            sSQL = sSQL & " select @nInsurancePaymentDistribId = max(insurance_payment_distrib_id) from insurance_payment_distribution"
            sSQL = sSQL & " if @nInsurancePaymentDistribId is null select @nInsurancePaymentDistribId = 0 "
            sSQL = sSQL & " select @nInsurancePaymentDistribId = @nInsurancePaymentDistribId + 1 "
            sSQL = sSQL & " insert into insurance_payment_distribution(insurance_payment_distrib_id,insurance_payment_id,claim_id, payment_id, detail_id, distrib_dt,trans_amt, create_employee_id,description,trans_code, create_dt, cpt_code,insurance_level) values ("
            sSQL = sSQL & " @nInsurancePaymentDistribId, " & InsurancePaymentId.ToString
            sSQL = sSQL & "," & ClaimId.ToString
            sSQL = sSQL & "," & PaymentId.ToString
            sSQL = sSQL & "," & sDetailRow
            sSQL = sSQL & ",'" & DistribDt.ToString("u").Substring(0, 10)
            sSQL = sSQL & "'," & PatientCopay.ToString
            sSQL = sSQL & "," & gnEmployeeId.ToString
            sSQL = sSQL & ",'" & Description
            sSQL = sSQL & "','PatCoPayment',dbo.offsetdate(" & gTimeOffset.ToString
            sSQL = sSQL & "),'" & CptCode
            sSQL = sSQL & "','" & InsuranceLevel & "')"
            DBHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sSQL)
        End If

        If sIncreaseDecrease <> "" Then
            If sIncreaseDecrease = "Increase" Then
                ' Increase: patient due and balance both grow by nDiff. The insurer balance
                ' shrinks by the same amount, except on a primary posting with a non-negative
                ' payment, where it is left to the payment step and the final balance step.
                If InsuranceLevel = "P" Then
                    If PayorPayAmt >= 0 Then
                        sSQL = "update " & sPaymentTable & " set pat_due_amt = isnull(pat_due_amt,0) + " & nDiff.ToString
                        sSQL = sSQL & ", pat_balance = isnull(pat_balance,0) + " & nDiff.ToString
                        sSQL = sSQL & " where payment_id = " & PaymentId.ToString & sDetailWhere
                        DBHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sSQL)
                    Else
                        sSQL = "update " & sPaymentTable & " set pat_due_amt = isnull(pat_due_amt,0) + " & nDiff.ToString
                        sSQL = sSQL & ", pat_balance = isnull(pat_balance,0) + " & nDiff.ToString
                        sSQL = sSQL & ", ins_balance = isnull(ins_balance,0) - " & nDiff.ToString
                        sSQL = sSQL & " where payment_id = " & PaymentId.ToString & sDetailWhere
                        DBHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sSQL)
                    End If
                Else
                    sSQL = "update " & sPaymentTable & " set pat_due_amt = isnull(pat_due_amt,0) + " & nDiff.ToString
                    sSQL = sSQL & ", pat_balance = isnull(pat_balance,0) + " & nDiff.ToString
                    sSQL = sSQL & ", ins_balance = isnull(ins_balance,0) - " & nDiff.ToString
                    sSQL = sSQL & " where payment_id = " & PaymentId.ToString & sDetailWhere
                    DBHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sSQL)
                End If
                sSQL = "declare @nInsurancePaymentDistribId int"
                sSQL = sSQL & " select @nInsurancePaymentDistribId = max(insurance_payment_distrib_id) from insurance_payment_distribution"
                sSQL = sSQL & " if @nInsurancePaymentDistribId is null select @nInsurancePaymentDistribId = 0 "
                sSQL = sSQL & " select @nInsurancePaymentDistribId = @nInsurancePaymentDistribId + 1 "
                sSQL = sSQL & " insert into insurance_payment_distribution(insurance_payment_distrib_id,insurance_payment_id,claim_id, payment_id, detail_id, distrib_dt,trans_amt, create_employee_id,description,trans_code, create_dt, cpt_code,insurance_level) values ("
                sSQL = sSQL & " @nInsurancePaymentDistribId, " & InsurancePaymentId.ToString
                sSQL = sSQL & "," & ClaimId.ToString
                sSQL = sSQL & "," & PaymentId.ToString
                sSQL = sSQL & "," & sDetailRow
                sSQL = sSQL & ",'" & DistribDt.ToString("u").Substring(0, 10)
                sSQL = sSQL & "'," & nDiff.ToString
                sSQL = sSQL & "," & gnEmployeeId.ToString
                sSQL = sSQL & ",'" & Description
                sSQL = sSQL & "','IncreasePatBalance',dbo.offsetdate(" & gTimeOffset.ToString
                sSQL = sSQL & "),'" & CptCode
                sSQL = sSQL & "','" & InsuranceLevel & "')"
                DBHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sSQL)
            End If
            If sIncreaseDecrease = "Decrease" Then
                ' A primary decrease splits nDiff across the patient balance and the patient
                ' payments already made. Example: due 80 and nDiff 30 give a new due of 50. A
                ' patient balance of 20 drops by 20, and patient payments of 60 drop by 10, the
                ' excess over the new due.
                If InsuranceLevel = "P" Then
                    nNewPatDueAmt = nPatDueAmt - nDiff
                    If nPatBalance = 0 Then
                        nPatBalDecrement = 0
                    Else
                        If nDiff >= nPatBalance Then
                            nPatBalDecrement = nPatBalance
                        Else
                            nPatBalDecrement = nDiff
                        End If
                    End If

                    ' Patient payments are reduced only by the part above the new due amount;
                    ' payments at or below it are kept in full.
                    If nPatPayments = 0 Then
                        nPatPayDecrement = 0
                    Else
                        If nNewPatDueAmt >= nPatPayments Then
                            nPatPayDecrement = 0
                        Else
                            If nPatPayments > nNewPatDueAmt Then
                                nPatPayDecrement = nPatPayments - nNewPatDueAmt
                            Else
                                If nDiff >= nPatPayments Then
                                    nPatPayDecrement = nPatPayments
                                Else
                                    nPatPayDecrement = nPatPayments - nDiff
                                End If
                            End If
                        End If
                    End If

                    ' nDiff comes off the due amount in full, while balance and payments take only
                    ' the capped parts computed above.
                    nPatDecrement = nDiff
                    sSQL = "update " & sPaymentTable & " set pat_due_amt = isnull(pat_due_amt,0) - " & nDiff.ToString
                    sSQL = sSQL & ", pat_balance = isnull(pat_balance,0) - " & nPatBalDecrement.ToString
                    sSQL = sSQL & ", pat_payments = isnull(pat_payments,0) - " & nPatPayDecrement.ToString
                    sSQL = sSQL & " where payment_id = " & PaymentId.ToString & sDetailWhere
                    DBHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sSQL)
                    ' The amount removed from pat_payments goes to
                    ' AdjustPatientPaymentToPatientResponsibility with the payment, detail and
                    ' distribution date; the call is skipped when nothing was removed.
                    If nPatPayDecrement > 0 Then
                        AdjustPatientPaymentToPatientResponsibility(PaymentId, DetailId, "Decrease", DistribDt, nPatPayDecrement)
                    End If
                Else
                    ' A non-primary decrease takes nDiff from both due amount and balance without
                    ' capping. The three offset values stay 0, so the ledger row below records
                    ' zero offsets.
                    sSQL = "update " & sPaymentTable & " set pat_due_amt = isnull(pat_due_amt,0) - " & nDiff.ToString
                    sSQL = sSQL & ", pat_balance = isnull(pat_balance,0) - " & nDiff.ToString
                    sSQL = sSQL & " where payment_id = " & PaymentId.ToString & sDetailWhere
                    DBHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sSQL)
                End If
                sSQL = "declare @nInsurancePaymentDistribId int"
                sSQL = sSQL & " select @nInsurancePaymentDistribId = max(insurance_payment_distrib_id) from insurance_payment_distribution"
                sSQL = sSQL & " if @nInsurancePaymentDistribId is null select @nInsurancePaymentDistribId = 0 "
                sSQL = sSQL & " select @nInsurancePaymentDistribId = @nInsurancePaymentDistribId + 1 "
                ' The Decrease row also stores the amounts taken from due, payments and balance,
                ' so the change can be traced per column.
                sSQL = sSQL & " insert into insurance_payment_distribution(insurance_payment_distrib_id,insurance_payment_id,claim_id, payment_id, detail_id, distrib_dt,trans_amt, create_employee_id,description,trans_code, create_dt, cpt_code,insurance_level,pat_due_amt_offset,pat_payments_offset,pat_balance_offset) values ("
                sSQL = sSQL & " @nInsurancePaymentDistribId, " & InsurancePaymentId.ToString
                sSQL = sSQL & "," & ClaimId.ToString
                sSQL = sSQL & "," & PaymentId.ToString
                sSQL = sSQL & "," & sDetailRow
                sSQL = sSQL & ",'" & DistribDt.ToString("u").Substring(0, 10)
                sSQL = sSQL & "'," & nDiff.ToString
                sSQL = sSQL & "," & gnEmployeeId.ToString
                sSQL = sSQL & ",'" & Description
                sSQL = sSQL & "','DecreasePatBalance',dbo.offsetdate(" & gTimeOffset.ToString
                sSQL = sSQL & "),'" & CptCode
                sSQL = sSQL & "','" & InsuranceLevel
                sSQL = sSQL & "'," & nPatDecrement.ToString
                sSQL = sSQL & "," & nPatPayDecrement.ToString
                sSQL = sSQL & "," & nPatBalDecrement.ToString & " )"
                DBHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sSQL)
            End If
        End If

        ' Uses TransferParty after the BULKCURR blanking and the deductible rewrite, so a blank
        ' party writes no transfer.
        If TranferAmt > 0 And TransferParty <> "" Then
            ' Later checks override earlier ones, so a match on the next insurer's name wins over
            ' every other type. Example: "Writeoff" on an insurance payment gives
            ' TransferInsWriteoff, and on a patient payment gives TransferPatWriteoff. A party
            ' that matches no rule stays Transfer.
            sTransType = "Transfer"
            If TransferParty = "Patient" And PaymentType = "Insurance" Then
                sTransType = "TransferPatient"
            End If
            If TransferParty = "Writeoff" Or TransferParty = "Writeoff+deductible" Then
                If PaymentType = "Insurance" Then
                    sTransType = "TransferInsWriteoff"
                Else
                    sTransType = "TransferPatWriteoff"
                End If
            End If
            If TransferParty = "Current Payor" Then
                sTransType = "TransferCurrIns"
            End If
            If TransferParty.Trim = NextInsuranceName.Trim And TransferParty.Trim <> "" Then
                sTransType = "TransferNextIns"
            End If
            ' Turned into a ready SQL literal: null when blank, otherwise quoted with apostrophes
            ' doubled. The claim update further down embeds this form directly.
            If NextInsuranceId = "" Then
                NextInsuranceId = "null"
            Else
                NextInsuranceId = "'" & Replace(NextInsuranceId, "'", "''") & "'"
            End If

            sSQL = "declare @nInsurancePaymentDistribId int"
            sSQL = sSQL & " select @nInsurancePaymentDistribId = max(insurance_payment_distrib_id) from insurance_payment_distribution"
            sSQL = sSQL & " if @nInsurancePaymentDistribId is null select @nInsurancePaymentDistribId = 0 "
            sSQL = sSQL & " select @nInsurancePaymentDistribId = @nInsurancePaymentDistribId + 1 "
            sSQL = sSQL & " insert into insurance_payment_distribution(insurance_payment_distrib_id,insurance_payment_id,claim_id, payment_id, detail_id, distrib_dt,trans_amt,transfer_to, create_employee_id,description, trans_code, next_insurance_id, create_dt, cpt_code,insurance_level) values ("
            sSQL = sSQL & " @nInsurancePaymentDistribId, " & InsurancePaymentId.ToString
            sSQL = sSQL & "," & ClaimId.ToString
            sSQL = sSQL & "," & PaymentId.ToString
            sSQL = sSQL & "," & sDetailRow
            sSQL = sSQL & ",'" & DistribDt.ToString("u").Substring(0, 10)
            sSQL = sSQL & "'," & TranferAmt.ToString
            sSQL = sSQL & ",'" & Replace(TransferParty, "'", "''")
            sSQL = sSQL & "'," & gnEmployeeId.ToString
            sSQL = sSQL & ",'" & Description
            sSQL = sSQL & "','" & sTransType
            sSQL = sSQL & "'," & NextInsuranceId
            sSQL = sSQL & ",dbo.offsetdate(" & gTimeOffset.ToString
            sSQL = sSQL & "),'" & CptCode
            sSQL = sSQL & "','" & InsuranceLevel & "')"
            DBHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sSQL)
            ' Moves the transfer amount onto the patient's due and balance; non-primary levels
            ' also take it off the insurer balance.
            If TransferParty = "Patient" And PaymentType = "Insurance" Then
                If InsuranceLevel = "P" Then
                    sSQL = "update " & sPaymentTable & " set pat_balance = isnull(pat_balance,0) + " & TranferAmt.ToString
                    sSQL = sSQL & ", pat_due_amt = isnull(pat_due_amt,0) + " & TranferAmt.ToString
                    sSQL = sSQL & " where payment_id = " & PaymentId.ToString & sDetailWhere
                Else
                    sSQL = "update " & sPaymentTable & " set pat_balance = isnull(pat_balance,0) + " & TranferAmt.ToString
                    sSQL = sSQL & ", pat_due_amt = isnull(pat_due_amt,0) + " & TranferAmt.ToString
                    sSQL = sSQL & ", ins_balance = isnull(ins_balance,0) - " & TranferAmt.ToString
                    sSQL = sSQL & " where payment_id = " & PaymentId.ToString & sDetailWhere
                End If
                ' A plain "Patient" transfer on an insurance payment already set bTransferInTotal
                ' in the patient-total step under the same three conditions. So this update runs
                ' only when the party became "Patient" through the " + deductible" cut, which the
                ' patient total did not count.
                If Not bTransferInTotal Then DBHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sSQL)
            End If

            ' Only a first primary payment with a non-negative amount adds the transfer to insurer
            ' balance and due amount here; the insurer balance is then settled by the final
            ' balance step below.
            If TransferParty = "Current Payor" Or (TransferParty.Trim = NextInsuranceName.Trim And TransferParty.Trim <> "") Then
                If InsuranceLevel = "P" And PayorPayAmt >= 0 And nInsPayments = 0 Then
                    sSQL = "update " & sPaymentTable & " set ins_balance = isnull(ins_balance,0) + " & TranferAmt.ToString
                    sSQL = sSQL & ", ins_due_amt = isnull(ins_due_amt,0) + " & TranferAmt.ToString
                    sSQL = sSQL & " where payment_id = " & PaymentId.ToString & sDetailWhere
                    DBHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sSQL)
                End If
            End If

            ' Every branch adds the transfer to the write-off total alone; the insurer balance is
            ' left to the final balance step.
            If TransferParty = "Writeoff" Or TransferParty = "Writeoff+deductible" Then
                If PaymentType = "Insurance" Then
                    If InsuranceLevel = "P" Then
                        If PayorPayAmt >= 0 And nInsPayments = 0 Then
                            sSQL = "update " & sPaymentTable & " set writeoff = isnull(writeoff,0) + " & TranferAmt.ToString
                            sSQL = sSQL & " where payment_id = " & PaymentId.ToString & sDetailWhere
                            DBHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sSQL)
                        Else
                            sSQL = "update " & sPaymentTable & " set writeoff = isnull(writeoff,0) + " & TranferAmt.ToString
                            sSQL = sSQL & " where payment_id = " & PaymentId.ToString & sDetailWhere
                            DBHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sSQL)
                        End If
                    Else
                        sSQL = "update " & sPaymentTable & " set writeoff = isnull(writeoff,0) + " & TranferAmt.ToString
                        sSQL = sSQL & " where payment_id = " & PaymentId.ToString & sDetailWhere
                        DBHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sSQL)
                    End If
                Else
                    sSQL = "update " & sPaymentTable & " set writeoff = isnull(writeoff,0) + " & TranferAmt.ToString
                    sSQL = sSQL & " where payment_id = " & PaymentId.ToString & sDetailWhere
                    DBHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sSQL)
                End If
            End If

            ' Moves the claim to the next payor. The current insurer's auto_set_secondary_to_filed
            ' flag chooses Filed or Pending, and the claim's level and the next insurance_idN
            ' column are set. A primary claim goes to level S and insurance_id2; secondary and
            ' tertiary both go to T and insurance_id3.
            If TransferParty.Trim = NextInsuranceName.Trim And TransferParty.Trim <> "" Then
                sSQL = "select auto_set_secondary_to_filed "
                sSQL = sSQL & "from insurance "
                sSQL = sSQL & "where insurance_id = " & nInsurerId.ToString
                oDr = DBHelper.ExecuteReader(gDBConnection2, CommandType.Text, sSQL)
                If oDr.Read Then
                    sSetToFiledClaim = sNullToEmpty(oDr("auto_set_secondary_to_filed"))
                End If
                oDr.Close()
                sSQL = "update patient_claims set insurance_level = '" & sNextLevel & "', insurance_id" & sNextInsuranceNo & " = " & NextInsuranceId.ToString & ", status = 'Pending' "
                If sSetToFiledClaim = "Y" Then
                    sSQL = "update patient_claims set insurance_level = '" & sNextLevel & "', insurance_id" & sNextInsuranceNo & " = " & NextInsuranceId.ToString & ", status = 'Filed' "
                End If
                sSQL = sSQL & " where claim_id = " & ClaimId.ToString
                DBHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sSQL)
            End If
        End If

        ' Adjustment codes are written to patient_payment_detail even at header level. There
        ' sDetailWhere is empty, so every detail row of the payment is updated. Group 1 must be
        ' complete for any codes to be stored. Each later group is added only when both of its
        ' codes are set.
        If PaymentDetails.GroupCode1 <> "" And PaymentDetails.ReasonCode1 <> "" Then
            ' sColPrefix selects the ins1_ or ins2_ column set, and the adjudication date is
            ' written as yyyy-MM-dd.
            sSQL = "update patient_payment_detail set " & sColPrefix & "adjudication_dt = '" & PaymentDetails.AdjudicationDate.ToString("u").Substring(0, 10) & "'"
            sSQL = sSQL & "," & sColPrefix & "adj_amt_1 = " & PaymentDetails.Amount1.ToString
            sSQL = sSQL & "," & sColPrefix & "adj_group_code_1 = '" & Replace(PaymentDetails.GroupCode1, "'", "''") & "',"
            sSQL = sSQL & sColPrefix & "adj_reason_code_1 = '" & Replace(PaymentDetails.ReasonCode1, "'", "''") & "'"
            If PaymentDetails.GroupCode2 <> "" And PaymentDetails.ReasonCode2 <> "" Then
                sSQL = sSQL & "," & sColPrefix & "adj_amt_2 = " & PaymentDetails.Amount2.ToString
                sSQL = sSQL & "," & sColPrefix & "adj_group_code_2 = '" & Replace(PaymentDetails.GroupCode2, "'", "''") & "',"
                sSQL = sSQL & sColPrefix & "adj_reason_code_2 = '" & Replace(PaymentDetails.ReasonCode2, "'", "''") & "'"
            End If
            If PaymentDetails.GroupCode3 <> "" And PaymentDetails.ReasonCode3 <> "" Then
                sSQL = sSQL & "," & sColPrefix & "adj_amt_3 = " & PaymentDetails.Amount3.ToString
                sSQL = sSQL & "," & sColPrefix & "adj_group_code_3 = '" & Replace(PaymentDetails.GroupCode3, "'", "''") & "',"
                sSQL = sSQL & sColPrefix & "adj_reason_code_3 = '" & Replace(PaymentDetails.ReasonCode3, "'", "''") & "'"
            End If
            If PaymentDetails.GroupCode4 <> "" And PaymentDetails.ReasonCode4 <> "" Then
                sSQL = sSQL & "," & sColPrefix & "adj_amt_4 = " & PaymentDetails.Amount4.ToString
                sSQL = sSQL & "," & sColPrefix & "adj_group_code_4 = '" & Replace(PaymentDetails.GroupCode4, "'", "''") & "',"
                sSQL = sSQL & sColPrefix & "adj_reason_code_4 = '" & Replace(PaymentDetails.ReasonCode4, "'", "''") & "'"
            End If
            sSQL = sSQL & " where payment_id = " & PaymentId.ToString & sDetailWhere
            DBHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sSQL)
        End If

        ' The stored insurer balance ends as nFinalInsBalance: the transfer amount to the current or next
        ' payor, else 0. This overrides the balance arithmetic above whenever it differs. Example:
        ' balance 100, payment 70, no transfer gives 0, not 30.
        If nFinalInsBalance <> nInsBalance Then
            sSQL = "update " & sPaymentTable & " set  ins_balance = " & nFinalInsBalance.ToString
            sSQL = sSQL & " where payment_id = " & PaymentId.ToString & sDetailWhere
            DBHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sSQL)
        End If

        ' Runs only after every balance write above, so it sees the final values of this posting.
        UpdateClaimBalances(ClaimId)

        ' Allocated when allocated plus interest equals the remittance amount, otherwise Partial.
        ' Example: an amount of 500 with 300 allocated and no interest becomes Partial. A
        ' remittance with nothing allocated keeps its status unless its amount is 0.
        sSQL = "update insurance_payments set status = (case when isnull(allocated_amt,0) + isnull(interest_amt,0) = amount then 'Allocated' else 'Partial' end ) "
        sSQL = sSQL & " where insurance_payment_id = " & InsurancePaymentId.ToString & " and (isnull(allocated_amt,0) > 0 or amount = 0)"
        DBHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sSQL)

        ' Upserts one split per patient, insurer and procedure code id, so a later posting for the
        ' same three overwrites the amounts. Values are the parameters as they stand now. An
        ' unsupplied part is stored as its negative marker, PatientDeduct is 0 after a folded
        ' deductible transfer, and the party is blank after BULKCURR and has no " + deductible"
        ' suffix.
        sSQL = "if not exists (select * from patient_claims_ins_splits where patient_id = " & nPatientId.ToString & " and insurance_id = " & nInsurerId.ToString
        sSQL = sSQL & " and cpt_code_id = " & CptCodeId.ToString & ")"
        sSQL = sSQL & " begin "
        sSQL = sSQL & " insert into patient_claims_ins_splits (patient_id, insurance_id, cpt_code_id, allowed_amt, paid_amt, copay_amt, coins_amt, deductible_amt, create_employee_id, row_version, create_dt, responsible_party ) values ("
        sSQL = sSQL & nPatientId.ToString & "," & nInsurerId.ToString & "," & CptCodeId.ToString & "," & AllowedAmt.ToString & "," & PayorPayAmt.ToString & "," _
            & PatientCopay.ToString & "," & PatientCoInsurance.ToString & "," & PatientDeduct.ToString & "," _
            & gnEmployeeId.ToString & ",1, dbo.offsetdate(" & gTimeOffset.ToString & "),'" & Replace(TransferParty.Trim, "'", "''") & "' )"
        sSQL = sSQL & " end "
        sSQL = sSQL & " else "
        sSQL = sSQL & " begin "
        sSQL = sSQL & " update patient_claims_ins_splits set allowed_amt = " & AllowedAmt.ToString & ", paid_amt = " & PayorPayAmt.ToString
        sSQL = sSQL & ", copay_amt = " & PatientCopay.ToString & ", coins_amt = " & PatientCoInsurance.ToString
        sSQL = sSQL & ", deductible_amt = " & PatientDeduct.ToString & ",responsible_party = '" & Replace(TransferParty.Trim, "'", "''") & "'"
        sSQL = sSQL & " where patient_id = " & nPatientId.ToString & " and insurance_id = " & nInsurerId.ToString & " and cpt_code_id = " & CptCodeId.ToString
        sSQL = sSQL & " end "
        DBHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sSQL)

    End Sub

End Class
