' Checks each claim id in a list against the database and records a message for every required
' billing field that is empty or invalid. Each claim starts by clearing its errors flag and
' deleting its old error rows. The code then reads the claim's payments, the patient, and the
' insurance and insured party of each payment's case. Next come the patient's active condition
' dates, the diagnoses, the charge lines, the service office, the main practice office and the
' case provider. Every problem is passed to InsertClaimError with the claim id, a message and the
' shared blnResult, which the function returns. The insured and condition queries run on
' gDBConnection2 while the insurance reader is still open on gDBConnection1.
Option Strict Off
Imports System.Drawing.Printing
Imports melralin.solutions.swdbhelper
Imports melralin.solutions.swfrmBase
Imports SocketTools.MailMessage
Imports SocketTools.SmtpClient
Imports System.IO.IOException
Imports System.Data.SqlClient
Imports melralin.solutions.globals
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
#Region " Globals "
Partial Public Class globals
    ''' <summary>
    ''' Validate claims
    ''' </summary>
    ''' <param name="ListOfClaims"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ValidateClaims(ByVal ListOfClaims As ArrayList) As Boolean
        ' i indexes ListOfClaims and is advanced at the end of every pass, including passes that
        ' skip an entry.
        Dim i As Integer = 0
        Dim blnResult As Boolean, strSQL As String, caseId As Integer, officeId As Integer
        Dim patientId As Integer
        ' blnResult is not assigned again after this line. Its only other use is as the third
        ' argument of every InsertClaimError call, and its final value is what the function
        ' returns.
        blnResult = False
        ' reader holds the main queries on gDBConnection1. reader_Insu holds the insured and
        ' condition queries on gDBConnection2, which run while reader is still open.
        Dim reader As SqlDataReader
        Dim reader_Insu As SqlDataReader
        Dim blnNoPatientDOB As Boolean
        Dim blnProviderFound As Boolean
        Dim strPhoneNo As String
        Dim blnDiagnosesFound As Boolean
        Dim strPayorType As String
        Dim blnMainPractice As Boolean
        Dim strOnsetOrInitialIllness As String
        ' OnsetIllness and OtherIllness have no initializer and are never reset, so they can carry
        ' values over from earlier rows and claims; see the checks that pair them with their type
        ' strings.
        Dim OnsetIllness As Date
        Dim strOtherIllness As String
        Dim OtherIllness As Date
        Dim blnFound As Boolean
        Dim OnsetIllnessIsOk As Boolean
        ' Collects the payment ids of the current claim for ValidateClaimDiagnosis and is cleared
        ' at the start of each claim.
        Dim ClaimPaymentList As New ArrayList
        Dim caseDate As Date = Date.MinValue
        Dim blnPayerTypeMedicaid As Boolean

        ' Count is read on every pass. An empty list runs no queries and returns False.
        Do While i < ListOfClaims.Count
            If Not ListOfClaims(i) = Nothing Then
                ' Per-claim state is reset so that, when this claim's queries return no rows,
                ' values from the previous claim don't feed its checks.
                caseId = 0
                officeId = 0
                patientId = 0
                caseDate = Date.MinValue
                blnPayerTypeMedicaid = False
                ClaimPaymentList.Clear()
                ' Clearing the flag and deleting the old error rows first means that only the
                ' errors found in this pass are stored for the claim afterwards. CInt throws
                ' InvalidCastException for an entry that can't be converted, and that ends the
                ' whole run.
                strSQL = "update patient_claims set errors = 'N' where claim_id = " & CInt(ListOfClaims(i)).ToString
                dbHelper.ExecuteNonQuery(swglobals.gDBConnection1, CommandType.Text, strSQL)
                strSQL = "delete from patient_claims_errors where claim_id = " & CInt(ListOfClaims(i)).ToString
                dbHelper.ExecuteNonQuery(swglobals.gDBConnection1, CommandType.Text, strSQL)
                ' With several payments, each row overwrites caseId, officeId, patientId and
                ' caseDate, so the last row read wins. The query has no ORDER BY, so the database
                ' decides which payment that is. With no payments, all four keep zero or
                ' Date.MinValue.
                strSQL = "SELECT c.case_id, c.office_id, c.payment_dt, c.patient_id, c.payment_id FROM patient_claims_payments a, patient_claims b, patient_payment c WHERE b.claim_id = " & CInt(ListOfClaims(i)).ToString & "  and b.claim_id = a.claim_id and a.payment_id = c.payment_id "
                reader = dbHelper.ExecuteReader(swglobals.gDBConnection1, CommandType.Text, strSQL)
                Do While reader.Read
                    caseId = swglobals.intNullToEmpty(reader.Item("case_id"))
                    officeId = swglobals.intNullToEmpty(reader.Item("office_id"))
                    patientId = swglobals.intNullToEmpty(reader.Item("patient_id"))
                    caseDate = swglobals.dtNullToEmpty(reader.Item("payment_dt"))
                    ClaimPaymentList.Add(swglobals.intNullToEmpty(reader.Item("payment_id")))
                Loop
                reader.Close()
                ' If the claim has no matching patient row, the loop body never runs and no
                ' patient errors are raised.
                strSQL = "select first_name, last_name, date_of_birth, address_1, city, state, zip, phone_1, sex, phone_2, mobile_phone_1 "
                strSQL &= " from patient_claims a, patient b"
                strSQL &= " where a.claim_id = " & CInt(ListOfClaims(i)).ToString & " and a.patient_id = b.patient_id "
                reader = dbHelper.ExecuteReader(swglobals.gDBConnection1, CommandType.Text, strSQL)
                Do While reader.Read
                    If swglobals.sNullToEmpty(reader.Item("first_name")) = "" Then
                        InsertClaimError(ListOfClaims(i), "First Name missing", blnResult)
                    End If
                    If swglobals.sNullToEmpty(reader.Item("last_name")) = "" Then
                        InsertClaimError(ListOfClaims(i), "Last Name missing", blnResult)
                    End If
                    If swglobals.sNullToEmpty(reader.Item("address_1")) = "" Then
                        InsertClaimError(ListOfClaims(i), "Street address missing", blnResult)
                    End If
                    If swglobals.sNullToEmpty(reader.Item("city")) = "" Then
                        InsertClaimError(ListOfClaims(i), "Address City missing", blnResult)
                    End If
                    If swglobals.sNullToEmpty(reader.Item("state")) = "" Then
                        InsertClaimError(ListOfClaims(i), "Address State missing", blnResult)
                    End If
                    If swglobals.sNullToEmpty(reader.Item("zip")) = "" Then
                        InsertClaimError(ListOfClaims(i), "Address Zip missing", blnResult)
                    End If
                    ' The error is raised only when all three numbers are empty or equal to the
                    ' blank mask "(___) ___-____". Any one filled number is enough to pass.
                    If (swglobals.sNullToEmpty(reader.Item("phone_1")) = "" Or swglobals.sNullToEmpty(reader.Item("phone_1")) = "(___) ___-____") And (swglobals.sNullToEmpty(reader.Item("phone_2")) = "" Or swglobals.sNullToEmpty(reader.Item("phone_2")) = "(___) ___-____") And (swglobals.sNullToEmpty(reader.Item("mobile_phone_1")) = "" Or swglobals.sNullToEmpty(reader.Item("mobile_phone_1")) = "(___) ___-____") Then
                        InsertClaimError(ListOfClaims(i), "Phone number of patient missing", blnResult)
                    End If
                    If swglobals.sNullToEmpty(reader.Item("sex")) = "" Then
                        InsertClaimError(ListOfClaims(i), "Sex of patient missing", blnResult)
                    End If
                    ' Index 2 is date_of_birth in the select list above, so reordering those
                    ' columns changes what is tested. A Year of 1 is treated as missing as well,
                    ' the same as Date.MinValue.
                    blnNoPatientDOB = reader.IsDBNull(2)
                    If blnNoPatientDOB = True Or swglobals.dtNullToEmpty(reader.Item("date_of_birth")).Year = 1 Then
                        InsertClaimError(ListOfClaims(i), "Patient date of birth is missing", blnResult)
                    End If
                Loop
                reader.Close()
                blnFound = False
                ' The query yields one row per payment of the claim, so with two payments every
                ' check below runs twice and can record the same message twice. The LEFT JOINs
                ' keep a payment whose case or insurance is absent, so those gaps surface as
                ' individual missing-field errors, not as "Insurance Info is missing".
                strSQL = " SELECT c.insur_policy_no, c.insur_group_no, c.insur_claim_no, c.insur_rel_to_patient, c.accident_type, c.auto_place, c.accident_dt, "
                strSQL &= " c.insur_accept_assignment, c.insur_prior_auth, c.provider_id, c.insured_id, c.insur_name InsuredName, c.insured_type, "
                strSQL &= " i.name insurance_name, i.phone1, i.address1, i.address2, i.city, i.state, i.zip, i.payer_type, i.box_15, i.box_17_a, i.box_17_b, "
                strSQL &= " i.box_24_e, i.box_24_i, i.box_24_j, i.box_25, i.box_32, i.box_32_a, i.box_32_b, i.box_33, i.box_33_a, i.box_33_b "
                strSQL &= " FROM patient_claims_payments cp "
                strSQL &= " LEFT JOIN patient_payment pp ON cp.payment_id = pp.payment_id "
                strSQL &= " LEFT JOIN cases c ON pp.case_id = c.case_id "
                strSQL &= " LEFT JOIN insurance i ON c.insurance_id = i.insurance_id "
                strSQL &= " WHERE cp.claim_id = " & CInt(ListOfClaims(i)).ToString
                reader = dbHelper.ExecuteReader(swglobals.gDBConnection1, CommandType.Text, strSQL)
                Do While reader.Read
                    ' blnFound becomes True as soon as any payment row exists. It stays False only
                    ' when the claim has no payments.
                    blnFound = True
                    ' The emptiness test uses the trimmed value, while the "MB" test below
                    ' compares the column as stored, with no trimming.
                    strPayorType = swglobals.sNullToEmpty(reader.Item("payer_type")).Trim
                    If strPayorType = "" Then
                        InsertClaimError(ListOfClaims(i), "Insurance Payor Type missing from administration insurance information", blnResult)
                    Else
                        If swglobals.sNullToEmpty(reader.Item("payer_type")) = "MB" Then
                            ' blnPayerTypeMedicaid is reset only per claim, so one "MB" payment
                            ' row keeps it True for the later rows of the same claim.
                            blnPayerTypeMedicaid = True
                        End If
                    End If

                    If swglobals.sNullToEmpty(reader.Item("insurance_name")) = "" Then
                        InsertClaimError(ListOfClaims(i), "Insurance Plan Name is missing", blnResult)
                    End If
                    If swglobals.sNullToEmpty(reader.Item("address1")) = "" Then
                        InsertClaimError(ListOfClaims(i), "Insurance Plan Address is missing", blnResult)
                    End If
                    If swglobals.sNullToEmpty(reader.Item("city")) = "" Or swglobals.sNullToEmpty(reader.Item("state")) = "" Or swglobals.sNullToEmpty(reader.Item("zip")) = "" Then
                        InsertClaimError(ListOfClaims(i), "Insurance plan City/State/Zip is missing", blnResult)
                    End If
                    If swglobals.sNullToEmpty(reader.Item("insur_policy_no")) = "" Then
                        InsertClaimError(ListOfClaims(i), "Insurance policy number is missing", blnResult)
                    End If

                    ' When the relationship is "Self", the insured-party query and its checks are
                    ' skipped entirely.
                    If swglobals.sNullToEmpty(reader.Item("insur_rel_to_patient")) = "Self" Then
                    Else

                        strPhoneNo = ""
                        ' insured_id is looked up in patient, or in guarantor when insured_type is
                        ' "NonPatient". If no row matches, the inner loop doesn't run and no
                        ' insured errors are raised.
                        strSQL = "select p.last_name + ' ' + p.first_name insured_name, p.address_1, p.city, p.state, p.zip, p.date_of_birth, p.phone_1, p.sex from patient p where p.patient_id = " & swglobals.intNullToEmpty(reader.Item("insured_id")).ToString
                        If swglobals.sNullToEmpty(reader.Item("insured_type")) = "NonPatient" Then
                            strSQL = "select p.last_name + ' ' + p.first_name insured_name, p.address_1, p.address_2, p.city, p.state, p.zip, p.date_of_birth, p.phone_1, p.sex, p.first_name, p.last_name, p.middle_initial from guarantor p where p.guarantor_id = " & swglobals.intNullToEmpty(reader.Item("insured_id")).ToString
                        End If
                        ' gDBConnection2 is used because reader is still open on gDBConnection1.
                        ' SqlClient allows only one open data reader per connection unless
                        ' multiple active result sets are enabled.
                        reader_Insu = dbHelper.ExecuteReader(swglobals.gDBConnection2, CommandType.Text, strSQL)
                        Do While reader_Insu.Read
                            strPhoneNo = swglobals.sNullToEmpty(reader_Insu.Item("phone_1"))
                            ' Parentheses become spaces, which never turns a non-empty number into
                            ' an empty one. The test below therefore checks phone_1 itself for the
                            ' blank mask "(___) ___-____".
                            strPhoneNo = strPhoneNo.Replace("(", " ")
                            strPhoneNo = strPhoneNo.Replace(")", " ")
                            ' insured_name is last_name + ' ' + first_name, which is a single
                            ' space when both names are empty; hence the two tests.
                            If swglobals.sNullToEmpty(reader_Insu.Item("insured_name")) = "" Or swglobals.sNullToEmpty(reader_Insu.Item("insured_name")) = " " Then
                                InsertClaimError(ListOfClaims(i), "Insured Name is missing", blnResult)
                            End If
                            If swglobals.sNullToEmpty(reader_Insu.Item("address_1")) = "" Then
                                InsertClaimError(ListOfClaims(i), "Insured Address is missing", blnResult)
                            End If
                            If swglobals.sNullToEmpty(reader_Insu.Item("city")) = "" Then
                                InsertClaimError(ListOfClaims(i), "Insured City is missing", blnResult)
                            End If
                            If swglobals.sNullToEmpty(reader_Insu.Item("state")) = "" Then
                                InsertClaimError(ListOfClaims(i), "Insured State is missing", blnResult)
                            End If
                            If swglobals.sNullToEmpty(reader_Insu.Item("zip")) = "" Then
                                InsertClaimError(ListOfClaims(i), "Insured Zip is missing", blnResult)
                            End If
                            If strPhoneNo = "" Or swglobals.sNullToEmpty(reader_Insu.Item("phone_1")) = "(___) ___-____" Then
                                InsertClaimError(ListOfClaims(i), "Insured Phone Number is missing", blnResult)
                            End If
                            If swglobals.dtNullToEmpty(reader_Insu.Item("date_of_birth")).Year = 1 Then
                                InsertClaimError(ListOfClaims(i), "Insured Date of Birth is missing", blnResult)
                            End If
                            ' Only the exact values "Female" and "Male" pass. Any other value,
                            ' such as an abbreviation, is reported as missing.
                            If swglobals.sNullToEmpty(reader_Insu.Item("sex")) <> "Female" And swglobals.sNullToEmpty(reader_Insu.Item("sex")) <> "Male" Then
                                InsertClaimError(ListOfClaims(i), "Insured Sex is missing", blnResult)
                            End If
                        Loop
                        reader_Insu.Close()
                    End If
                    ' Any value outside these four exact strings, including an empty one, is
                    ' reported. "Self" passes here even though it skipped the insured checks
                    ' above.
                    If swglobals.sNullToEmpty(reader.Item("insur_rel_to_patient")) <> "Self" And swglobals.sNullToEmpty(reader.Item("insur_rel_to_patient")) <> "Spouse" And swglobals.sNullToEmpty(reader.Item("insur_rel_to_patient")) <> "Child" And swglobals.sNullToEmpty(reader.Item("insur_rel_to_patient")) <> "Other" Then
                        InsertClaimError(ListOfClaims(i), "Patient Relationship to Insured is missing", blnResult)
                    End If
                    ' The place and the date are required only when the accident type is exactly
                    ' "Auto Accident".
                    If swglobals.sNullToEmpty(reader.Item("accident_type")) = "Auto Accident" Then
                        If swglobals.sNullToEmpty(reader.Item("auto_place")) = "" Then
                            InsertClaimError(ListOfClaims(i), "Auto Accident Place is missing", blnResult)
                        End If
                        ' ToString("yyyy") of Date.MinValue gives "0001", so this is the same
                        ' missing-date test as Year = 1 elsewhere.
                        If swglobals.dtNullToEmpty(reader.Item("accident_dt")).ToString("yyyy") = "0001" Then
                            InsertClaimError(ListOfClaims(i), "Accident Date is missing", blnResult)
                        End If
                    End If
                    If swglobals.sNullToEmpty(reader.Item("insurance_name")) = "" Then
                        InsertClaimError(ListOfClaims(i), "Insurance Plan Name is missing", blnResult)
                    End If

                    ' The type strings are reset for every insurance row, but the dates are not.
                    ' Each later check also needs its type string to be non-empty, so a date left
                    ' over from an earlier row cannot satisfy a check on its own.
                    strOnsetOrInitialIllness = ""
                    strOtherIllness = ""
                    OnsetIllnessIsOk = False
                    ' The query uses patientId, caseId and caseDate from the payment query, not
                    ' from this insurance row. The "u" pattern begins with yyyy-MM-dd, so the
                    ' first ten characters give the date alone. A condition matches if caseDate
                    ' lies between start_dt and end_dt, or if it started on or before caseDate and
                    ' has no end_dt. Column 8 of the select list is start_dt.
                    strSQL = "select a.onset_initial_dt, a.other_dt, a.unable_work_from_dt, a.unable_work_to_dt, a.hospital_from_dt, a.hospital_to_dt, a.box_19, a.start_dt, a.end_dt, a.onset_initial_dt_type, a.other_dt_type, a.condition_code from patient_condition a where a.patient_id = " & patientId.ToString _
                             & " and a.case_id=" & caseId.ToString _
                             & " and (('" & caseDate.ToString("u").Substring(0, 10) & "' BETWEEN a.start_dt and a.end_dt)" _
                             & " or (a.start_dt <= '" & caseDate.ToString("u").Substring(0, 10) & "' and a.end_dt is null))  order by 8 ASC"
                    reader_Insu = dbHelper.ExecuteReader(swglobals.gDBConnection2, CommandType.Text, strSQL)
                    ' Rows arrive in ascending start_dt order and each one overwrites all four
                    ' values, so the matching condition with the latest start_dt decides.
                    Do While reader_Insu.Read
                        strOnsetOrInitialIllness = swglobals.sNullToEmpty(reader_Insu.Item("onset_initial_dt_type"))
                        OnsetIllness = swglobals.dtNullToEmpty(reader_Insu.Item("onset_initial_dt"))
                        strOtherIllness = swglobals.sNullToEmpty(reader_Insu.Item("other_dt_type"))
                        OtherIllness = swglobals.dtNullToEmpty(reader_Insu.Item("other_dt"))

                    Loop
                    reader_Insu.Close()
                    ' Box 14 is satisfied either by an accident date with an accident type, or by
                    ' an onset date with its type. For example, an "Auto Accident" case with an
                    ' accident date passes even when no condition row was found.
                    If swglobals.dtNullToEmpty(reader.Item("accident_dt")).Year > 1 And swglobals.sNullToEmpty(reader.Item("accident_type")) <> "" Then
                        OnsetIllnessIsOk = True
                    End If
                    If OnsetIllness.Year > 1 And strOnsetOrInitialIllness <> "" Then
                        OnsetIllnessIsOk = True
                    End If
                    If OnsetIllnessIsOk = False Then
                        InsertClaimError(ListOfClaims(i), "Case Onset/Initial date or type is missing for Box-14", blnResult)
                    End If
                    ' The Box 15 other date and type are required only for an "MB" payer whose
                    ' box_15 setting is not "Blank".
                    If blnPayerTypeMedicaid Then
                        If swglobals.sNullToEmpty(reader.Item("box_15")) <> "Blank" Then
                            If OtherIllness.Year = 1 Or strOtherIllness = "" Then
                                InsertClaimError(ListOfClaims(i), "Case Other date or type is missing for Box-15", blnResult)
                            End If
                        End If
                    End If
                Loop
                reader.Close()
                ' This is reached only when the insurance query returned no rows at all, that is,
                ' when the claim has no payments.
                If Not blnFound Then
                    InsertClaimError(ListOfClaims(i), "Insurance Info is missing", blnResult)
                End If
                ' Every payment id gathered from the first query is passed along with the claim
                ' id; a False result records one error.
                blnDiagnosesFound = ValidateClaimDiagnosis(ListOfClaims(i), ClaimPaymentList)
                If Not blnDiagnosesFound Then
                    InsertClaimError(ListOfClaims(i), "Diagnoses are missing", blnResult)
                End If
                ' These Dim statements have initializers, so ServiceTotal and
                ' logChargeExists restart at zero or False for every claim.
                Dim ItemAmt As Decimal = 0.0
                Dim ItemUnits As Integer
                Dim ServiceTotal As Decimal = 0.0

                Dim logChargeExists As Boolean = False

                ''check for charges
                strSQL = "Select cpt.cpt_code, cpt.description, pd.amt, pd.units, pp.office_id" _
                        & " FROM patient_payment_detail pd, patient_payment pp, cpt_codes cpt, patient_claims_payments cp" _
                        & " where cp.claim_id=" & CInt(ListOfClaims(i)).ToString _
                        & " and cp.payment_id=pp.payment_id And pp.payment_id=pd.payment_id " _
                        & " and pd.cpt_code_id=cpt.cpt_code_id Order by cpt.description ASC"
                ' The query yields one row per charge line across all payments of the claim,
                ' joined to its CPT code. A line whose cpt_code_id has no cpt_codes row is left
                ' out.
                reader = dbHelper.ExecuteReader(swglobals.gDBConnection1, CommandType.Text, strSQL)
                Do While reader.Read
                    logChargeExists = True
                    ItemAmt = swglobals.decNullToZero(reader.Item("amt"))
                    ItemUnits = swglobals.intNullToEmpty(reader.Item("units"))
                    ' The total is the sum of amount times units; for example, 50.00 × 2 plus
                    ' 25.00 × 1 gives 125.00. With no charge rows the total stays 0, so both the
                    ' missing-charges error and the non-positive-total error are raised.
                    ServiceTotal = ServiceTotal + ItemAmt * ItemUnits
                    ' Each charge line overwrites officeId, so the office of the last line read is
                    ' the one checked below, replacing the value from the payment query.
                    officeId = swglobals.intNullToEmpty(reader.Item("office_id"))
                Loop
                reader.Close()
                If Not logChargeExists Then
                    InsertClaimError(ListOfClaims(i), "Charges are missing", blnResult)
                End If
                If ServiceTotal <= 0.0 Then
                    InsertClaimError(ListOfClaims(i), "Total Charges should not be less than or equal to zero", blnResult)
                End If

                ' officeId is 0 when neither query supplied a positive office. If the id has no
                ' offices row, the loop doesn't run and nothing is reported.
                If officeId > 0 Then
                    strSQL = "select o.name officeName, o.address1, o.address2, o.city, o.state, o.zip, o.phone1 from offices o where o.office_id=" & officeId.ToString
                    reader = dbHelper.ExecuteReader(swglobals.gDBConnection1, CommandType.Text, strSQL)
                    Do While reader.Read
                        If swglobals.sNullToEmpty(reader.Item("officeName")) = "" Then
                            InsertClaimError(ListOfClaims(i), "Service Facility Name is missing", blnResult)
                        End If
                        If swglobals.sNullToEmpty(reader.Item("address1")) = "" Then
                            InsertClaimError(ListOfClaims(i), "Service Facility Street address missing", blnResult)
                        End If
                        If swglobals.sNullToEmpty(reader.Item("city")) = "" Then
                            InsertClaimError(ListOfClaims(i), "Service Facility Address City missing", blnResult)
                        End If
                        If swglobals.sNullToEmpty(reader.Item("state")) = "" Then
                            InsertClaimError(ListOfClaims(i), "Service Facility Address State missing", blnResult)
                        End If
                        If swglobals.sNullToEmpty(reader.Item("zip")) = "" Then
                            InsertClaimError(ListOfClaims(i), "Service Facility Address Zip missing", blnResult)
                        End If
                    Loop
                    reader.Close()
                Else
                    InsertClaimError(ListOfClaims(i), "Service Facility is missing", blnResult)
                End If
                blnMainPractice = False
                ' This check does not depend on the claim, yet it runs again for each claim, so
                ' its messages are recorded against every claim. Each office marked 'Y' is checked
                ' separately.
                strSQL = "select o.name officeName, o.address1, o.address2, o.city, o.state, o.zip, o.phone1 from offices o where o.main_practice='Y'"
                reader = dbHelper.ExecuteReader(swglobals.gDBConnection1, CommandType.Text, strSQL)
                Do While reader.Read
                    blnMainPractice = True
                    If swglobals.sNullToEmpty(reader.Item("officeName")) = "" Then
                        InsertClaimError(ListOfClaims(i), "Main Practice Facility Name is missing", blnResult)
                    End If
                    If swglobals.sNullToEmpty(reader.Item("address1")) = "" Then
                        InsertClaimError(ListOfClaims(i), "Main Practice Facility Street address missing", blnResult)
                    End If
                    If swglobals.sNullToEmpty(reader.Item("city")) = "" Then
                        InsertClaimError(ListOfClaims(i), "Main Practice Facility Address City missing", blnResult)
                    End If
                    If swglobals.sNullToEmpty(reader.Item("state")) = "" Then
                        InsertClaimError(ListOfClaims(i), "Main Practice Facility Address State missing", blnResult)
                    End If
                    If swglobals.sNullToEmpty(reader.Item("zip")) = "" Then
                        InsertClaimError(ListOfClaims(i), "Main Practice Facility Address Zip missing", blnResult)
                    End If
                Loop
                reader.Close()
                If Not blnMainPractice Then
                    InsertClaimError(ListOfClaims(i), "Main Practice was not configured", blnResult)
                End If
                blnProviderFound = False
                ' The provider comes from each payment's case through inner joins, so a claim with
                ' several payments yields one row per payment, and possibly repeated messages. A
                ' payment whose case or provider has no match yields no row.
                strSQL = "select first_name + ' ' + last_name provider_name, phone1, tax_ein_no, npi from providers p, patient_payment pp, patient_claims_payments cp, cases c where cp.claim_id=" & CInt(ListOfClaims(i)).ToString _
                        & " and cp.payment_id=pp.payment_id And pp.case_id=c.case_id " _
                        & " and c.provider_id=p.provider_id"
                reader = dbHelper.ExecuteReader(swglobals.gDBConnection1, CommandType.Text, strSQL)
                Do While reader.Read
                    blnProviderFound = True
                    ' first_name + ' ' + last_name yields a single space when both names are
                    ' empty, and null when either is null, so both values are treated as a
                    ' missing name.
                    If swglobals.sNullToEmpty(reader.Item("provider_name")) = "" Or swglobals.sNullToEmpty(reader.Item("provider_name")) = " " Then
                        InsertClaimError(ListOfClaims(i), "Provider Name is missing", blnResult)
                    End If
                    If swglobals.sNullToEmpty(reader.Item("npi")) = "" Then
                        InsertClaimError(ListOfClaims(i), "Provider NPI is missing", blnResult)
                    End If
                Loop
                reader.Close()
                If Not blnProviderFound Then
                    InsertClaimError(ListOfClaims(i), "Provider is missing", blnResult)
                End If
            End If
            ' The increment sits outside the If, so entries that were skipped still advance the
            ' loop.
            i = i + 1
        Loop
        ' Returns blnResult as it stands after all claims; for an empty list it is the initial
        ' False.
        Return blnResult
    End Function

End Class
#End Region
