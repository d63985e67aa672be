''' <summary>Receipt images, patient alerts, the Google sync queue and insurance names in the database.</summary>
Public Class PatientRecordsTests

    Public Sub New()
        ' Empties only the four tables these tests write to.
        Database.Connect("patient_payment", "patient", "google_sync_queue", "insurance")
    End Sub

    <Fact>
    Public Sub ReceiptImageReadsBackAsSaved()
        ' Payment 6 is a control, showing that only row 5 receives the image.
        Database.Execute("insert into patient_payment (payment_id, patient_id) values (5, 42), (6, 43)")
        Dim image As New MemoryStream()
        Using receipt As New Bitmap(40, 30)
            receipt.SetPixel(3, 4, Color.Red)
            receipt.Save(image, Imaging.ImageFormat.Png)
        End Using
        ' Save leaves the stream at its end, yet the stored bytes equal the full PNG, so
        ' SaveReceiptImageToDB reads the whole stream whatever its position.
        Dim saved = image.ToArray()
        Using boxes As New MessageBoxes
            globals.SaveReceiptImageToDB(5, "patient_payment", "receipt_image", image)
            Assert.Empty(boxes.Shown)
        End Using
        Assert.Equal(saved, CType(Database.Scalar("select receipt_image from patient_payment where payment_id = 5"), Byte()))
        Assert.True(IsDBNull(Database.Scalar("select receipt_image from patient_payment where payment_id = 6")))
    End Sub

    <Fact>
    Public Sub SchedulerAlertsReadEachAlertType()
        ' Patient 43 has every alert set to null, and patient 44 does not exist.
        Database.Execute("insert into patient (patient_id, alert_on_checkin, alert_on_checkout, alert_on_appointment_booked) values (42, 'Collect copay', 'Book follow-up', 'Needs X-ray'), (43, null, null, null)")
        Using boxes As New MessageBoxes
            ' Types 1, 2 and 3 select the check-in, check-out and booking alerts.
            Assert.Equal({"Collect copay", "Book follow-up", "Needs X-ray"}, {1, 2, 3}.Select(Function(t) globals.GetPatientSchedulerAlerts(42, t)))
            ' A null alert and a missing patient both give "", and neither shows a box.
            Assert.Equal("", globals.GetPatientSchedulerAlerts(43, 1))
            Assert.Equal("", globals.GetPatientSchedulerAlerts(44, 2))
            Assert.Empty(boxes.Shown)
            ' Any other type sends an empty query, which fails with the job's message.
            Assert.Equal("", globals.GetPatientSchedulerAlerts(42, 4))
            ' The message is compared exactly as the library spells it.
            Assert.Equal("Failed to retreive patient scheduler alerts", boxes.Shown.First())
        End Using
    End Sub

    <Fact>
    Public Sub GoogleSyncChangesAreQueuedWithTheirArguments()
        ' The token path is shared state, so it is reset in Finally. Its backslashes appear
        ' doubled inside the queued arguments.
        swglobals.gAccessTokenPath = "C:\tokens\office.json"
        Try
            Using boxes As New MessageBoxes
                globals.QueueGoogleSyncAdd("doc@example.com", "17", "2026-12-15 09:00", "2026-12-15 09:30")
                ' Empty appointment and external ids still appear as empty quoted arguments, but
                ' the columns are stored as NULL, as checked below.
                globals.QueueGoogleSyncDelete("doc@example.com", "", "")
                ' An update queues a delete (command 3) and then an add (command 1) for
                ' appointment 18. The add carries an empty externalid.
                globals.QueueGoogleSyncUpdate("doc@example.com", "18", "ext-18", "2026-12-16 10:00", "2026-12-16 10:15")
                globals.QueueGoogleSyncAdd("", "", "", "")
                Assert.Empty(boxes.Shown)
            End Using
        Finally
            swglobals.gAccessTokenPath = ""
        End Try
        ' sync_id runs from 1 to 5 in the order the calls were queued.
        Dim rows = Database.Rows("select sync_id, command, arguments, appointment_id, ext_event_id, create_dt from google_sync_queue order by sync_id")
        Dim file = "file=""C:\\tokens\\office.json"""
        ' Columns: sync_id|command|arguments|appointment_id|ext_event_id (nulls show as empty).
        Assert.Equal({
            $"1|1|command=1 {file} appointmentid=""17"" email=""doc@example.com"" externalid="""" appstart=""2026-12-15 09:00"" append=""2026-12-15 09:30"" debug=""on""|17|",
            $"2|3|command=3 {file} appointmentid="""" email=""doc@example.com"" externalid="""" debug=""on""||",
            $"3|3|command=3 {file} appointmentid=""18"" email=""doc@example.com"" externalid=""ext-18"" debug=""on""|18|ext-18",
            $"4|1|command=1 {file} appointmentid=""18"" email=""doc@example.com"" externalid="""" appstart=""2026-12-16 10:00"" append=""2026-12-16 10:15"" debug=""on""|18|",
            $"5|1|command=1 {file} appointmentid="""" email="""" externalid="""" appstart="""" append="""" debug=""on""||"},
            rows.Select(Function(r) String.Join("|", r.Take(5))))
        Assert.True(IsDBNull(rows(1)(3)) AndAlso IsDBNull(rows(1)(4)) AndAlso IsDBNull(rows(4)(3)))
        ' Every queued row gets a create_dt timestamp.
        Assert.All(rows, Sub(r) Assert.IsType(Of Date)(r(5)))
    End Sub

    <Fact>
    Public Sub InsuranceNamesAndClaimsSentByLevel()
        ' Cigna's null clearinghouse reads back as 0, and Humana's null claims_sent as an empty
        ' string.
        Database.Execute("insert into insurance (insurance_id, name, claims_sent, non_primary_claims_sent, clearinghouse_id) values (1, 'Aetna', 'E1', 'P1', 4), (2, 'Cigna', 'E2', 'P2', null), (3, 'Humana', null, 'P3', 5)")
        ' Starts from an empty shared list so the three loaded insurers are the only entries.
        globals.gInsuranceNames.Clear()
        Using New MessageBoxes
            globals.LoadInsurance()
        End Using
        Assert.Equal({"1 Aetna E1 P1 4", "2 Cigna E2 P2 0", "3 Humana  P3 5"},
                     globals.gInsuranceNames.Cast(Of globals.StructInsurances)().OrderBy(Function(i) i.InsuranceId).Select(Function(i) $"{i.InsuranceId} {i.Name} {i.ClaimsSent} {i.NonPrimaryClaimsSent} {i.ClearinghouseId}"))
        Dim sent = "kept"
        ' The name and the claims-sent value come from the last nonzero id. A primary plan alone
        ' gives its ClaimsSent. A secondary or tertiary plan gives that plan's
        ' NonPrimaryClaimsSent.
        Assert.Equal("Aetna", globals.GetInsuranceNameByIds(1, 0, 0, sent))
        Assert.Equal("E1", sent)
        Assert.Equal("Cigna", globals.GetInsuranceNameByIds(1, 2, 0, sent))
        Assert.Equal("P2", sent)
        Assert.Equal("Humana", globals.GetInsuranceNameByIds(1, 2, 3, sent))
        Assert.Equal("P3", sent)
        sent = "kept"
        ' An unknown id returns "Unknown" and leaves sent unchanged.
        Assert.Equal("Unknown", globals.GetInsuranceNameByIds(9, 0, 0, sent))
        Assert.Equal("kept", sent)
        ' Empties the shared list again so other tests do not see these entries.
        globals.gInsuranceNames.Clear()
    End Sub
End Class
