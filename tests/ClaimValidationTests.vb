Imports SchedulerGlobals

''' <summary>ValidateClaims records one patient_claims_errors row per missing item and flags the claim.</summary>
Public Class ClaimValidationTests

    ''' <summary>
    ''' Empties every table the claims touch, in the listed order, then seeds the rows that all
    ''' claims share: diagnosis 1 and CPT code 1, which each claim's diagnosis and charge rows point
    ''' to, and office 100. Office 100 is the only office with main_practice 'Y'.
    ''' </summary>
    Public Sub New()
        Database.Connect("patient_claims_errors", "patient_claims_payments", "patient_claims", "patient_payment_detail", "patient_payment",
                         "phys_exam_diagnosis", "visits", "diagnostic_codes", "cpt_codes", "patient_condition", "cases", "insurance",
                         "guarantor", "patient", "providers", "offices")
        Database.Execute("insert into diagnostic_codes (diagnostic_id, code, description) values (1, 'M54.5', 'Low back pain')")
        Database.Execute("insert into cpt_codes (cpt_code_id, cpt_code, description) values (1, '98940', 'Adjustment')")
        ' Office 100 is the main practice that the last test blanks. The offices CompleteClaim
        ' inserts leave main_practice unset, so they never count as the main practice.
        Database.Execute("insert into offices (office_id, name, address1, city, state, zip, main_practice) values (100, 'Main', '1 Main St', 'Reno', 'NV', '89501', 'Y')")
    End Sub

    ''' <summary>Inserts claim n with everything a claim needs: patient, case, plan, payment, visit diagnosis, charge, office and provider n.</summary>
    Private Shared Sub CompleteClaim(n As Integer, Optional payerType As String = "CI")
        ' Every row uses n as its key, so claim n is tied to patient n, plan n, provider n, office
        ' n, case n, payment n and visit n. The single @p0 fills every id column.
        Database.Execute("insert into patient (patient_id, first_name, last_name, date_of_birth, sex, address_1, city, state, zip, phone_1) values (@p0, 'Ann', 'Lee', '1980-02-03', 'Female', '2 Elm St', 'Reno', 'NV', '89502', '(775) 555-0100')", n)
        ' payerType fills @p1. The Box-15 test shows that only "MB" plans require the case's other
        ' date and type, and CompleteClaim never sets those.
        Database.Execute("insert into insurance (insurance_id, name, address1, city, state, zip, payer_type) values (@p0, 'Acme Health', '9 Plan Rd', 'Reno', 'NV', '89503', @p1)", n, payerType)
        Database.Execute("insert into providers (provider_id, first_name, last_name, npi) values (@p0, 'Bo', 'Doc', '1234567893')", n)
        Database.Execute("insert into offices (office_id, name, address1, city, state, zip) values (@p0, 'Clinic', '3 Oak St', 'Reno', 'NV', '89504')", n)
        Database.Execute("insert into cases (case_id, patient_id, provider_id, insurance_id, insur_policy_no, insur_rel_to_patient) values (@p0, @p0, @p0, @p0, 'POL1', 'Self')", n)
        Database.Execute("insert into patient_condition (patient_id, case_id, start_dt, onset_initial_dt, onset_initial_dt_type) values (@p0, @p0, '2026-01-01', '2025-12-20', '431')", n)
        ' Payment n and visit n share case n and appointment n. The payment's office_id is what
        ' the "Service Facility is missing" check reads.
        Database.Execute("insert into patient_payment (payment_id, patient_id, case_id, office_id, appointment_id, payment_dt) values (@p0, @p0, @p0, @p0, @p0, '2026-03-02')", n)
        ' A single charge line with a positive amount. Deleting it raises both "Charges are
        ' missing" and the total-charges error.
        Database.Execute("insert into patient_payment_detail (detail_id, payment_id, cpt_code_id, amt, units) values (@p0, @p0, 1, 40, 2)", n)
        Database.Execute("insert into visits (visit_id, patient_id, case_id, appointment_id, visit_date) values (@p0, @p0, @p0, @p0, '2026-03-02')", n)
        Database.Execute("insert into phys_exam_diagnosis (visit_id, diagnostic_id, sequence_no) values (@p0, 1, 1)", n)
        ' The claim starts flagged 'Y', so a clean validation must actively reset the flag to 'N'.
        Database.Execute("insert into patient_claims (claim_id, patient_id, errors) values (@p0, @p0, 'Y')", n)
        Database.Execute("insert into patient_claims_payments (claim_id, payment_id) values (@p0, @p0)", n)
    End Sub

    ''' <summary>
    ''' Runs ValidateClaims on an ArrayList of claim ids under MessageBoxes, so any box is closed,
    ''' and asserts that no box appeared. The tests show the result is True when any claim in the
    ''' batch has an error.
    ''' </summary>
    Private Shared Function Validate(ParamArray claims As Integer()) As Boolean
        Using boxes As New MessageBoxes
            Validate = globals.ValidateClaims(New ArrayList(claims))
            Assert.Empty(boxes.Shown)
        End Using
    End Function

    ''' <summary>
    ''' Ordered by error_id so the tests can compare the exact sequence in which ValidateClaims
    ''' writes its messages.
    ''' </summary>
    Private Shared Function Errors(claim As Integer) As String()
        Return Database.Rows("select description from patient_claims_errors where claim_id = @p0 order by error_id", claim).Select(Function(r) CStr(r(0))).ToArray()
    End Function

    Private Shared Function Flag(claim As Integer) As String
        Return CStr(Database.Scalar("select errors from patient_claims where claim_id = @p0", claim))
    End Function

    <Fact>
    Public Sub CompleteClaimHasNoErrorsAndIncompleteOneGetsOneRowPerMissingItem()
        CompleteClaim(1)
        ' A stale error row for claim 1. After validation claim 1 has no rows, so validation
        ' removes a claim's earlier errors before checking it again.
        Database.Execute("insert into patient_claims_errors (error_id, claim_id, description) values (1, 1, 'old error')")
        Assert.False(Validate(1))
        Assert.Empty(Errors(1))
        Assert.Equal("N", Flag(1))

        CompleteClaim(2)
        ' Six edits give seven errors, because removing the charge line raises two. A null address
        ' and an empty policy number both count as missing.
        Database.Execute("update patient set address_1 = null where patient_id = 2")
        Database.Execute("update cases set insur_policy_no = '' where case_id = 2")
        Database.Execute("delete from phys_exam_diagnosis where visit_id = 2")
        Database.Execute("delete from patient_payment_detail where payment_id = 2")
        Database.Execute("update patient_payment set office_id = null where payment_id = 2")
        Database.Execute("update providers set npi = null where provider_id = 2")
        Assert.True(Validate(2))
        ' The expected list follows the order in which ValidateClaims runs its checks, since
        ' Errors sorts by error_id.
        Assert.Equal({"Street address missing", "Insurance policy number is missing", "Diagnoses are missing", "Charges are missing",
                      "Total Charges should not be less than or equal to zero", "Service Facility is missing", "Provider NPI is missing"}, Errors(2))
        Assert.Equal("Y", Flag(2))
        ' One batch: the result covers every claim, each claim keeps its own errors.
        Assert.True(Validate(1, 2))
        Assert.Empty(Errors(1))
        ' Rerunning claim 2 leaves 7 rows, not 14, so its old errors were replaced. Claim 1's
        ' clean result does not change the batch result, which is True because of claim 2.
        Assert.Equal(7, Errors(2).Length)
        Assert.Equal("N", Flag(1))
    End Sub

    <Fact>
    Public Sub NonPatientInsuredIsReadFromGuarantor()
        CompleteClaim(3)
        ' Patient 5 is complete; guarantor 5 lacks a city and a phone. A NonPatient insured must be read from guarantor.
        CompleteClaim(5)
        ' Guarantor 5 has every insured field except city and phone, so exactly those two errors
        ' are expected.
        Database.Execute("insert into guarantor (guarantor_id, first_name, last_name, address_1, state, zip, sex, date_of_birth) values (5, 'Cy', 'Lee', '2 Elm St', 'NV', '89502', 'Male', '1979-01-01')")
        ' insured_id 5 points to both patient 5 and guarantor 5, so only insured_type decides
        ' which table the insured data come from.
        Database.Execute("update cases set insur_rel_to_patient = 'Spouse', insured_id = 5, insured_type = 'NonPatient' where case_id = 3")
        Assert.True(Validate(3))
        Assert.Equal({"Insured City is missing", "Insured Phone Number is missing"}, Errors(3))
        ' Any other insured type is read from patient.
        Database.Execute("update cases set insured_type = 'Patient' where case_id = 3")
        ' False means no error at all, so the 'Spouse' relation raises nothing by itself once the
        ' insured data are complete.
        Assert.False(Validate(3))
    End Sub

    <Fact>
    Public Sub Box15IsRequiredOnlyForPayerTypeMB()
        CompleteClaim(1, "MB")
        CompleteClaim(2, "CI")
        CompleteClaim(3, "MB")
        ' box_15 'Blank' on plan 3 exempts that MB claim from the Box-15 check.
        Database.Execute("update insurance set box_15 = 'Blank' where insurance_id = 3")
        Assert.True(Validate(1, 2, 3))
        ' Claim 1 is MB and CompleteClaim sets no other date or type, so it gets the one Box-15
        ' error. Claim 2 is CI and is not checked for it.
        Assert.Equal({"Case Other date or type is missing for Box-15"}, Errors(1))
        Assert.Empty(Errors(2))
        Assert.Empty(Errors(3))
        ' Filling both the other date and the other date type clears the Box-15 error.
        Database.Execute("update patient_condition set other_dt = '2026-01-05', other_dt_type = '454' where case_id = 1")
        Assert.False(Validate(1))
    End Sub

    <Fact>
    Public Sub EveryMainPracticeOfficeIsCheckedAndOneMustExist()
        CompleteClaim(1)
        ' The claim's own office is complete, yet the missing zip on main-practice office 100 is
        ' still reported against the claim.
        Database.Execute("update offices set zip = null where office_id = 100")
        Assert.True(Validate(1))
        Assert.Equal({"Main Practice Facility Address Zip missing"}, Errors(1))
        ' With no main-practice office left, the single "not configured" message replaces the zip
        ' error, because no office is checked any more.
        Database.Execute("update offices set main_practice = null")
        Assert.True(Validate(1))
        Assert.Equal({"Main Practice was not configured"}, Errors(1))
    End Sub
End Class
