-- SchedulerGlobals: the project's database schema (SQL Server / T-SQL dialect).
-- Every table and column that src/*.vb reads or writes, plus the two tables written by the
-- helper routines of the stand-in library (audit_log, patient_payment_adjustments).
-- Keys the code computes itself (GetKey or max()+1) are plain int NOT NULL PRIMARY KEY;
-- tables the code inserts into without a key get an int IDENTITY(1,1) PRIMARY KEY.
-- Amount columns that the code adjusts in place (col = col + x, without isnull) default to 0.
-- Column names that the code uses unqualified in multi-table queries exist in only one of
-- the joined tables; keep it so when adding columns (e.g. payment_dt, detail_id, patient_id,
-- first_name, description, insurance_payment_id, treating_provider_id).

CREATE TABLE dbo.appointments (
    appointment_id int NOT NULL PRIMARY KEY,
    patient_id int NULL,
    case_id int NULL,
    provider_id int NULL,
    service_type_id int NULL,
    visit_type_id int NULL,
    status_id int NULL,
    recurring_id int NULL,
    visit_type varchar(100) NULL,
    subject varchar(255) NULL,
    body nvarchar(max) NULL,
    properties nvarchar(max) NULL,
    start_dt datetime NULL,
    end_dt datetime NULL,
    check_in_time datetime NULL,
    care_start_time datetime NULL,
    check_out_time datetime NULL,
    reminder_sent char(1) NULL,
    sms_status varchar(50) NULL,
    create_dt datetime NULL,
    update_dt datetime NULL
)
GO

-- Written by the stand-in library's AuditInsert.
CREATE TABLE dbo.audit_log (
    audit_id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    appointment_id int NULL,
    patient_id int NULL,
    case_id int NULL,
    payment_id int NULL,
    audit_event varchar(100) NULL,
    description nvarchar(max) NULL,
    table_name varchar(100) NULL,
    column_name varchar(100) NULL,
    action char(1) NULL,
    employee_id int NULL,
    audit_dt datetime NULL
)
GO

CREATE TABLE dbo.cases (
    case_id int NOT NULL PRIMARY KEY,
    patient_id int NULL,
    provider_id int NULL,
    insurance_id int NULL,
    case_type_id int NULL,
    visits_allowed smallint NULL,
    visit_count_start_dt datetime NULL,
    ins_thru_dt datetime NULL,
    insured_id int NULL,
    insured_type varchar(20) NULL,
    insur_name varchar(100) NULL,
    insur_rel_to_patient varchar(20) NULL,
    insur_policy_no varchar(50) NULL,
    insur_group_no varchar(50) NULL,
    insur_claim_no varchar(50) NULL,
    insur_accept_assignment varchar(10) NULL,
    insur_prior_auth varchar(50) NULL,
    accident_type varchar(50) NULL,
    accident_dt datetime NULL,
    auto_place varchar(50) NULL
)
GO

-- Text-message confirmation requests; msg_id is the reply that completed the request (-1 until then).
CREATE TABLE dbo.confirmation_request (
    request_id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    patient_id int NULL,
    appointment_id int NULL,
    request_sent int NULL DEFAULT 0,
    response_received int NULL DEFAULT 0,
    response nvarchar(max) NULL,
    request_msg nvarchar(max) NULL,
    request_status varchar(20) NULL,
    mobile varchar(30) NULL,
    appt_date datetime NULL,
    msg_id int NULL,
    create_dt datetime NULL,
    response_dt datetime NULL
)
GO

CREATE TABLE dbo.cpt_codes (
    cpt_code_id int NOT NULL PRIMARY KEY,
    cpt_code varchar(20) NULL,
    description varchar(255) NULL,
    type varchar(20) NULL,
    file_to_insurance char(1) NULL
)
GO

CREATE TABLE dbo.diagnostic_codes (
    diagnostic_id int NOT NULL PRIMARY KEY,
    code varchar(20) NULL,
    description varchar(255) NULL
)
GO

CREATE TABLE dbo.google_sync_queue (
    sync_id int NOT NULL PRIMARY KEY,
    command int NULL,
    arguments nvarchar(max) NULL,
    appointment_id int NULL,
    ext_event_id varchar(1024) NULL,
    create_dt datetime NULL
)
GO

CREATE TABLE dbo.guarantor (
    guarantor_id int NOT NULL PRIMARY KEY,
    first_name varchar(100) NULL,
    middle_initial varchar(5) NULL,
    last_name varchar(100) NULL,
    address_1 varchar(255) NULL,
    address_2 varchar(255) NULL,
    city varchar(100) NULL,
    state varchar(50) NULL,
    zip varchar(20) NULL,
    phone_1 varchar(30) NULL,
    sex varchar(10) NULL,
    date_of_birth datetime NULL
)
GO

-- box_* hold the plan's CMS-1500 box settings (box_15 = 'Blank' leaves Box 15 empty).
CREATE TABLE dbo.insurance (
    insurance_id int NOT NULL PRIMARY KEY,
    name varchar(100) NULL,
    short_name varchar(50) NULL,
    address1 varchar(255) NULL,
    address2 varchar(255) NULL,
    city varchar(100) NULL,
    state varchar(50) NULL,
    zip varchar(20) NULL,
    phone1 varchar(30) NULL,
    payer_type varchar(10) NULL,
    clearinghouse_id int NULL,
    claims_sent varchar(50) NULL,
    non_primary_claims_sent varchar(50) NULL,
    limit_claims_to_1_date char(1) NULL,
    auto_set_secondary_to_filed char(1) NULL,
    box_15 varchar(100) NULL,
    box_17_a varchar(100) NULL,
    box_17_b varchar(100) NULL,
    box_24_e varchar(100) NULL,
    box_24_i varchar(100) NULL,
    box_24_j varchar(100) NULL,
    box_25 varchar(100) NULL,
    box_32 varchar(100) NULL,
    box_32_a varchar(100) NULL,
    box_32_b varchar(100) NULL,
    box_33 varchar(100) NULL,
    box_33_a varchar(100) NULL,
    box_33_b varchar(100) NULL
)
GO

-- One row per money movement on a claim line; insurance_payment_id 0 = patient money.
-- writeoff also carries the markers -1 (Writeoff+deductible) and -2 (other deductible transfer).
CREATE TABLE dbo.insurance_payment_distribution (
    insurance_payment_distrib_id int NOT NULL PRIMARY KEY,
    insurance_payment_id int NULL,
    claim_id int NULL,
    payment_id int NULL,
    detail_id int NULL,
    orig_payment_id int NULL,
    orig_detail_id int NULL,
    distrib_dt datetime NULL,
    trans_amt decimal(12,2) NULL,
    trans_code varchar(50) NULL,
    insurance_level char(1) NULL,
    transfer_to varchar(100) NULL,
    next_insurance_id int NULL,
    writeoff decimal(12,2) NULL,
    pat_due_amt_offset decimal(12,2) NULL,
    pat_payments_offset decimal(12,2) NULL,
    pat_balance_offset decimal(12,2) NULL,
    cpt_code varchar(20) NULL,
    description varchar(1000) NULL,
    create_employee_id int NULL,
    create_dt datetime NULL
)
GO

CREATE TABLE dbo.insurance_payments (
    insurance_payment_id int NOT NULL PRIMARY KEY,
    insurance_id int NULL,
    amount decimal(12,2) NULL,
    allocated_amt decimal(12,2) NULL DEFAULT 0,
    interest_amt decimal(12,2) NULL DEFAULT 0,
    status varchar(20) NULL
)
GO

CREATE TABLE dbo.offices (
    office_id int NOT NULL PRIMARY KEY,
    name varchar(100) NULL,
    address1 varchar(255) NULL,
    address2 varchar(255) NULL,
    city varchar(100) NULL,
    state varchar(50) NULL,
    zip varchar(20) NULL,
    phone1 varchar(30) NULL,
    main_practice char(1) NULL
)
GO

CREATE TABLE dbo.patient (
    patient_id int NOT NULL PRIMARY KEY,
    title varchar(20) NULL,
    first_name varchar(100) NULL,
    last_name varchar(100) NULL,
    date_of_birth datetime NULL,
    sex varchar(10) NULL,
    address_1 varchar(255) NULL,
    city varchar(100) NULL,
    state varchar(50) NULL,
    zip varchar(20) NULL,
    phone_1 varchar(30) NULL,
    phone_2 varchar(30) NULL,
    mobile_phone_1 varchar(30) NULL,
    email_address varchar(255) NULL,
    reminder_pref varchar(20) NULL,
    status varchar(20) NULL,
    bday_txt_sent_dt datetime NULL,
    alert_on_checkin nvarchar(max) NULL,
    alert_on_checkout nvarchar(max) NULL,
    alert_on_appointment_booked nvarchar(max) NULL
)
GO

CREATE TABLE dbo.patient_claims (
    claim_id int NOT NULL PRIMARY KEY,
    patient_id int NULL,
    patient_claim_no int NULL,
    insurance_id int NULL,
    insurance_id2 int NULL,
    insurance_id3 int NULL,
    insurance_level char(1) NULL,
    status varchar(20) NULL,
    errors char(1) NULL,
    from_dt datetime NULL,
    to_dt datetime NULL,
    total_amt decimal(12,2) NULL DEFAULT 0,
    balance decimal(12,2) NULL DEFAULT 0,
    ins_balance decimal(12,2) NULL DEFAULT 0,
    pat_balance decimal(12,2) NULL DEFAULT 0,
    payments decimal(12,2) NULL DEFAULT 0,
    ins_payments decimal(12,2) NULL DEFAULT 0,
    pat_payments decimal(12,2) NULL DEFAULT 0,
    adjust_writeoff decimal(12,2) NULL DEFAULT 0,
    writeoff decimal(12,2) NULL DEFAULT 0,
    row_version int NULL,
    create_employee_id int NULL,
    create_dt datetime NULL
)
GO

CREATE TABLE dbo.patient_claims_errors (
    error_id int NOT NULL PRIMARY KEY,
    claim_id int NULL,
    description varchar(500) NULL,
    row_version int NULL,
    create_employee_id int NULL,
    create_dt datetime NULL
)
GO

-- One row per patient, insurer and procedure code; -1 in an amount means "not entered".
CREATE TABLE dbo.patient_claims_ins_splits (
    split_id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    patient_id int NULL,
    insurance_id int NULL,
    cpt_code_id int NULL,
    allowed_amt decimal(12,2) NULL,
    paid_amt decimal(12,2) NULL,
    copay_amt decimal(12,2) NULL,
    coins_amt decimal(12,2) NULL,
    deductible_amt decimal(12,2) NULL,
    responsible_party varchar(100) NULL,
    row_version int NULL,
    create_employee_id int NULL,
    create_dt datetime NULL
)
GO

CREATE TABLE dbo.patient_claims_payments (
    claim_payment_id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    claim_id int NULL,
    payment_id int NULL
)
GO

CREATE TABLE dbo.patient_claims_status (
    claim_status_id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    claim_id int NULL,
    status varchar(20) NULL,
    create_employee_id int NULL,
    create_dt datetime NULL
)
GO

CREATE TABLE dbo.patient_condition (
    condition_id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    patient_id int NULL,
    case_id int NULL,
    start_dt datetime NULL,
    end_dt datetime NULL,
    onset_initial_dt datetime NULL,
    onset_initial_dt_type varchar(50) NULL,
    other_dt datetime NULL,
    other_dt_type varchar(50) NULL,
    unable_work_from_dt datetime NULL,
    unable_work_to_dt datetime NULL,
    hospital_from_dt datetime NULL,
    hospital_to_dt datetime NULL,
    box_19 varchar(255) NULL,
    condition_code varchar(50) NULL
)
GO

CREATE TABLE dbo.patient_deductibles (
    deductible_id int NOT NULL PRIMARY KEY,
    patient_id int NULL,
    case_id int NULL,
    insurance_id int NULL,
    payment_id int NULL,
    detail_id int NULL,
    claim_id int NULL,
    transaction_date datetime NULL,
    deductible_amt decimal(12,2) NULL,
    orig_deductible_amt decimal(12,2) NULL,
    row_version int NULL,
    create_employee_id int NULL,
    create_dt datetime NULL
)
GO

-- Payment (visit charge) header. receipt_image is written by SaveReceiptImageToDB.
CREATE TABLE dbo.patient_payment (
    payment_id int NOT NULL PRIMARY KEY,
    patient_id int NULL,
    case_id int NULL,
    office_id int NULL,
    appointment_id int NULL,
    payment_dt datetime NULL,
    calc_level smallint NULL,
    reversed char(1) NULL,
    claim_generated char(1) NULL,
    pat_due_amt decimal(12,2) NULL DEFAULT 0,
    pat_balance decimal(12,2) NULL DEFAULT 0,
    pat_payments decimal(12,2) NULL DEFAULT 0,
    ins_due_amt decimal(12,2) NULL DEFAULT 0,
    ins_balance decimal(12,2) NULL DEFAULT 0,
    ins_payments decimal(12,2) NULL DEFAULT 0,
    adjust_writeoff decimal(12,2) NULL DEFAULT 0,
    writeoff decimal(12,2) NULL DEFAULT 0,
    receipt_image image NULL,
    create_employee_id int NULL
)
GO

-- Written by the stand-in library's AdjustPatientPaymentToPatientResponsibility.
CREATE TABLE dbo.patient_payment_adjustments (
    adjustment_id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    payment_id int NULL,
    detail_id int NULL,
    direction varchar(20) NULL,
    adjust_dt datetime NULL,
    amount decimal(12,2) NULL,
    employee_id int NULL,
    create_dt datetime NULL
)
GO

-- Charge lines of a payment; ins1_* / ins2_* hold the primary / secondary adjudication codes.
CREATE TABLE dbo.patient_payment_detail (
    detail_id int NOT NULL PRIMARY KEY,
    payment_id int NULL,
    cpt_code_id int NULL,
    amt decimal(12,2) NULL,
    units int NULL,
    total_amt decimal(12,2) NULL DEFAULT 0,
    ins_resp_type varchar(20) NULL,
    allocated_to_claim char(1) NULL,
    allocated_to_claim_id int NULL,
    pat_due_amt decimal(12,2) NULL DEFAULT 0,
    pat_balance decimal(12,2) NULL DEFAULT 0,
    pat_payments decimal(12,2) NULL DEFAULT 0,
    ins_due_amt decimal(12,2) NULL DEFAULT 0,
    ins_balance decimal(12,2) NULL DEFAULT 0,
    ins_payments decimal(12,2) NULL DEFAULT 0,
    fixed_due_amt decimal(12,2) NULL DEFAULT 0,
    fixed_balance decimal(12,2) NULL DEFAULT 0,
    adjust_writeoff decimal(12,2) NULL DEFAULT 0,
    writeoff decimal(12,2) NULL DEFAULT 0,
    ins1_adjudication_dt datetime NULL,
    ins1_adj_amt_1 decimal(12,2) NULL,
    ins1_adj_group_code_1 varchar(10) NULL,
    ins1_adj_reason_code_1 varchar(10) NULL,
    ins1_adj_amt_2 decimal(12,2) NULL,
    ins1_adj_group_code_2 varchar(10) NULL,
    ins1_adj_reason_code_2 varchar(10) NULL,
    ins1_adj_amt_3 decimal(12,2) NULL,
    ins1_adj_group_code_3 varchar(10) NULL,
    ins1_adj_reason_code_3 varchar(10) NULL,
    ins1_adj_amt_4 decimal(12,2) NULL,
    ins1_adj_group_code_4 varchar(10) NULL,
    ins1_adj_reason_code_4 varchar(10) NULL,
    ins2_adjudication_dt datetime NULL,
    ins2_adj_amt_1 decimal(12,2) NULL,
    ins2_adj_group_code_1 varchar(10) NULL,
    ins2_adj_reason_code_1 varchar(10) NULL,
    ins2_adj_amt_2 decimal(12,2) NULL,
    ins2_adj_group_code_2 varchar(10) NULL,
    ins2_adj_reason_code_2 varchar(10) NULL,
    ins2_adj_amt_3 decimal(12,2) NULL,
    ins2_adj_group_code_3 varchar(10) NULL,
    ins2_adj_reason_code_3 varchar(10) NULL,
    ins2_adj_amt_4 decimal(12,2) NULL,
    ins2_adj_group_code_4 varchar(10) NULL,
    ins2_adj_reason_code_4 varchar(10) NULL
)
GO

CREATE TABLE dbo.phys_exam_daily_treatments (
    daily_treatment_id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    visit_id int NULL,
    treating_provider_id int NULL
)
GO

CREATE TABLE dbo.phys_exam_diagnosis (
    exam_diagnosis_id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    visit_id int NULL,
    diagnostic_id int NULL,
    sequence_no int NULL
)
GO

-- status_code 'INA' marks an inactive provider.
CREATE TABLE dbo.providers (
    provider_id int NOT NULL PRIMARY KEY,
    first_name varchar(100) NULL,
    last_name varchar(100) NULL,
    phone1 varchar(30) NULL,
    tax_ein_no varchar(20) NULL,
    npi varchar(20) NULL,
    status_code varchar(10) NULL
)
GO

-- Log of e-mail / text reminders sent (success 'Y' or NULL).
CREATE TABLE dbo.scheduler_reminders (
    message_id int NOT NULL PRIMARY KEY,
    patient_id int NULL,
    appointment_id int NULL,
    recipient varchar(255) NULL,
    subject varchar(500) NULL,
    message nvarchar(max) NULL,
    message_dt datetime NULL,
    success char(1) NULL,
    error_log nvarchar(max) NULL
)
GO

-- Single-row settings table.
CREATE TABLE dbo.scheduler_settings (
    scheduler_settings_id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    walkin_visit_type_id int NULL,
    walkin_appointment_variance int NULL,
    scheduler_time_interval int NULL,
    appt_time_interval int NULL,
    generating_claims char(1) NULL
)
GO

-- Incoming SMS replies and delivery receipts.
CREATE TABLE dbo.sms_reply_receipt (
    msg_id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    patient_id int NULL,
    appointment_id int NULL,
    status varchar(50) NULL,
    msg_content nvarchar(max) NULL,
    message_sent_dt datetime NULL,
    marked_read char(1) NULL,
    read_dt datetime NULL,
    create_dt datetime NULL,
    update_employee_id int NULL,
    update_dt datetime NULL
)
GO

-- Single-row settings table.
CREATE TABLE dbo.system_settings (
    system_settings_id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    mail_server varchar(255) NULL,
    mail_port varchar(10) NULL,
    mail_username varchar(255) NULL,
    mail_password varchar(255) NULL,
    mail_authenticate char(1) NULL,
    mail_secure_ssl varchar(20) NULL
)
GO

CREATE TABLE dbo.visit_type (
    visit_type_id int NOT NULL PRIMARY KEY,
    visit_duration int NULL
)
GO

CREATE TABLE dbo.visits (
    visit_id int NOT NULL PRIMARY KEY,
    patient_id int NULL,
    case_id int NULL,
    appointment_id int NULL,
    visit_date datetime NULL
)
GO

CREATE FUNCTION dbo.offsetdate(@hours int) RETURNS datetime AS BEGIN RETURN DATEADD(hour, @hours, GETDATE()) END
GO
