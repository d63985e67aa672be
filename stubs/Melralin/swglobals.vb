' Stand-in for the maker's shared globals module (melralin.solutions.globals.swglobals): the
' connections and settings the host sets, and the helpers the library calls.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace melralin.solutions.globals

    Public Module swglobals

        Public gDBConnection1 As SqlConnection
        Public gDBConnection2 As SqlConnection
        Public gDBConnection3 As SqlConnection

        Public gSystemDebugLevel As Integer
        ''' <summary>Hours between the server clock and the practice's clock.</summary>
        Public gTimeOffset As Integer
        Public gnEmployeeId As Integer
        ''' <summary>The host's folder, ending in a path separator.</summary>
        Public gApplicationExeDirectory As String = AppDomain.CurrentDomain.BaseDirectory
        Public gAccessTokenPath As String = ""
        Public gLogFile As String = Path.Combine(Path.GetTempPath(), "SchedulerGlobals.log")

        Public gTwilioAccountSID As String = ""
        Public gTwilioAuthToken As String = ""
        Public gTwilioNumber As String = ""
        Public gTouchSMS_User As String = ""
        Public gTouchSMS_Pass As String = ""

        Public gMdiMainTab As C1.Win.C1Command.C1DockingTab
        Public gTabColors As New List(Of Color) From {Color.LightSteelBlue, Color.LightGreen, Color.Khaki, Color.LightPink}
        Public gTabColorIndex As Integer

        ''' <summary>What a patient tab carries in its Tag.</summary>
        Public Structure structPatientEnvironmentVariables
            Public gnCurrentPatientId As Integer
        End Structure

        Public Function intNullToEmpty(ByVal value As Object) As Integer
            If IsDBNull(value) OrElse value Is Nothing Then Return 0
            Return CInt(value)
        End Function

        Public Function smallintNullToEmpty(ByVal value As Object) As Short
            If IsDBNull(value) OrElse value Is Nothing Then Return 0
            Return CShort(value)
        End Function

        Public Function sNullToEmpty(ByVal value As Object) As String
            If IsDBNull(value) OrElse value Is Nothing Then Return ""
            Return CStr(value)
        End Function

        ''' <summary>Date.MinValue (year 1) for a null.</summary>
        Public Function dtNullToEmpty(ByVal value As Object) As Date
            If IsDBNull(value) OrElse value Is Nothing Then Return Date.MinValue
            Return CDate(value)
        End Function

        Public Function decNullToZero(ByVal value As Object) As Decimal
            If IsDBNull(value) OrElse value Is Nothing Then Return 0D
            Return CDec(value)
        End Function

        ''' <summary>True for a true bit or a non-zero number, False for null.</summary>
        Public Function booleanNullToEmpty(ByVal value As Object) As Boolean
            If IsDBNull(value) OrElse value Is Nothing Then Return False
            Return CBool(value)
        End Function

        Public Function FixQuotesForSql(ByVal text As String) As String
            If text Is Nothing Then Return ""
            Return text.Replace("'", "''")
        End Function

        Public Sub LogErrorToFile(ByVal message As String)
            File.AppendAllText(gLogFile, Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & message & Environment.NewLine)
        End Sub

        Public Sub HourGlass(ByVal busy As Boolean)
            Cursor.Current = If(busy, Cursors.WaitCursor, Cursors.Default)
        End Sub

        ''' <summary>
        ''' user32's SetParent is not on these machines: the child form is moved into the parent
        ''' control in managed code.
        ''' </summary>
        Public Function SetParent(ByVal hWndChild As IntPtr, ByVal hWndNewParent As IntPtr) As IntPtr
            Dim child = Control.FromHandle(hWndChild)
            Dim parent = Control.FromHandle(hWndNewParent)
            If child Is Nothing OrElse parent Is Nothing Then Return IntPtr.Zero
            Dim previous = If(child.Parent Is Nothing, IntPtr.Zero, child.Parent.Handle)
            If TypeOf child Is Form Then DirectCast(child, Form).TopLevel = False
            parent.Controls.Add(child)
            Return previous
        End Function

        ''' <summary>The next key of a table: one above the highest in that column, 1 when empty.</summary>
        Public Function GetKey(ByVal table As String, ByVal column As String) As Integer
            Using cmd As New SqlCommand("select isnull(max(" & column & "), 0) + 1 from " & table, gDBConnection1)
                Return CInt(cmd.ExecuteScalar())
            End Using
        End Function

        ''' <summary>Writes one audit row with the values given, the employee and the time.</summary>
        Public Sub AuditInsert(ByVal appointmentId As Integer, ByVal patientId As Integer, ByVal caseId As Integer, ByVal paymentId As Integer,
                               ByVal auditEvent As String, ByVal description As String, ByVal tableName As String, ByVal columnName As String, ByVal action As String)
            Using cmd As New SqlCommand("insert into audit_log (appointment_id, patient_id, case_id, payment_id, audit_event, description, table_name, column_name, action, employee_id, audit_dt) " &
                                        "values (@appointment, @patient, @case, @payment, @event, @description, @table, @column, @action, @employee, dbo.offsetdate(@offset))", gDBConnection1)
                cmd.Parameters.AddWithValue("@appointment", appointmentId)
                cmd.Parameters.AddWithValue("@patient", patientId)
                cmd.Parameters.AddWithValue("@case", caseId)
                cmd.Parameters.AddWithValue("@payment", paymentId)
                cmd.Parameters.AddWithValue("@event", auditEvent)
                cmd.Parameters.AddWithValue("@description", description)
                cmd.Parameters.AddWithValue("@table", tableName)
                cmd.Parameters.AddWithValue("@column", columnName)
                cmd.Parameters.AddWithValue("@action", action)
                cmd.Parameters.AddWithValue("@employee", gnEmployeeId)
                cmd.Parameters.AddWithValue("@offset", gTimeOffset)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Recomputes a claim's totals. When its payments are distributed (calc_level above 0) the
        ''' amounts live on the detail lines (or on the payment row of a payment without lines) and
        ''' the claim takes their sums; otherwise the claim row already holds what the caller wrote.
        ''' </summary>
        Public Sub UpdateClaimBalances(ByVal claimId As Integer)
            Const lines As String =
                "select d.ins_payments, d.pat_payments, d.ins_balance, d.pat_balance, d.adjust_writeoff, d.writeoff " &
                "from patient_claims_payments cp, patient_payment p, patient_payment_detail d " &
                "where cp.claim_id = @claim and p.payment_id = cp.payment_id and p.calc_level > 0 and d.payment_id = p.payment_id " &
                "union all select p.ins_payments, p.pat_payments, p.ins_balance, p.pat_balance, p.adjust_writeoff, p.writeoff " &
                "from patient_claims_payments cp, patient_payment p " &
                "where cp.claim_id = @claim and p.payment_id = cp.payment_id and p.calc_level > 0 " &
                "and not exists (select 1 from patient_payment_detail d where d.payment_id = p.payment_id)"
            Dim sums(5) As Decimal
            Dim distributed As Boolean
            Using cmd As New SqlCommand(lines, gDBConnection1)
                cmd.Parameters.AddWithValue("@claim", claimId)
                Using rdr = cmd.ExecuteReader()
                    While rdr.Read()
                        distributed = True
                        For i = 0 To 5
                            sums(i) += decNullToZero(rdr(i))
                        Next
                    End While
                End Using
            End Using
            If Not distributed Then Return
            Using cmd As New SqlCommand("update patient_claims set payments = @insPaid + @patPaid, ins_payments = @insPaid, pat_payments = @patPaid, " &
                                        "ins_balance = @insBal, pat_balance = @patBal, balance = @insBal + @patBal, adjust_writeoff = @adjust, writeoff = @writeoff " &
                                        "where claim_id = @claim", gDBConnection1)
                cmd.Parameters.AddWithValue("@insPaid", sums(0))
                cmd.Parameters.AddWithValue("@patPaid", sums(1))
                cmd.Parameters.AddWithValue("@insBal", sums(2))
                cmd.Parameters.AddWithValue("@patBal", sums(3))
                cmd.Parameters.AddWithValue("@adjust", sums(4))
                cmd.Parameters.AddWithValue("@writeoff", sums(5))
                cmd.Parameters.AddWithValue("@claim", claimId)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Records, against the patient payment, money the patient paid beyond a share that was
        ''' lowered, so that it is not lost. The caller has already changed the line itself.
        ''' </summary>
        Public Sub AdjustPatientPaymentToPatientResponsibility(ByVal paymentId As Integer, ByVal detailId As Integer, ByVal direction As String, ByVal adjustDate As Date, ByVal amount As Decimal)
            Using cmd As New SqlCommand("insert into patient_payment_adjustments (payment_id, detail_id, direction, adjust_dt, amount, employee_id, create_dt) " &
                                        "values (@payment, @detail, @direction, @date, @amount, @employee, dbo.offsetdate(@offset))", gDBConnection1)
                cmd.Parameters.AddWithValue("@payment", paymentId)
                cmd.Parameters.AddWithValue("@detail", detailId)
                cmd.Parameters.AddWithValue("@direction", direction)
                cmd.Parameters.AddWithValue("@date", adjustDate)
                cmd.Parameters.AddWithValue("@amount", amount)
                cmd.Parameters.AddWithValue("@employee", gnEmployeeId)
                cmd.Parameters.AddWithValue("@offset", gTimeOffset)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

    End Module

End Namespace
