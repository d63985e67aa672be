' Loads insurance rows into the shared gInsuranceNames list and answers lookups from it, so
' LoadInsurance must run before GetInsuranceNameByIds can find anything. The lookup picks the most
' specific insurance id given and returns its name and the matching claims-sent value.
' FormatClaimNumberByLevel builds a zero-padded claim number with an optional level suffix.
Imports C1.Win.C1Command
Imports C1.Win.C1Schedule
Imports System.Drawing.Printing
Imports melralin.solutions.swdbhelper.dbHelper
Imports melralin.solutions.swdbhelper.dbSwHelper
Imports melralin.solutions.globals.swglobals

Partial Public Class globals

    Public Shared Sub LoadInsurance()
        Dim drInsurance As SqlClient.SqlDataReader
        Dim sSQL As String
        Dim NewInsurance As StructInsurances

        sSQL = "select insurance_id, name, claims_sent, non_primary_claims_sent,clearinghouse_id from insurance "
        drInsurance = ExecuteReader(gDBConnection2, CommandType.Text, sSQL)
        While drInsurance.Read
            NewInsurance.InsuranceId = intNullToEmpty(drInsurance("insurance_id"))
            NewInsurance.Name = sNullToEmpty(drInsurance("name"))
            NewInsurance.ClaimsSent = sNullToEmpty(drInsurance("claims_sent"))
            NewInsurance.NonPrimaryClaimsSent = sNullToEmpty(drInsurance("non_primary_claims_sent"))
            NewInsurance.ClearinghouseId = intNullToEmpty(drInsurance("clearinghouse_id"))
            gInsuranceNames.Add(NewInsurance)
            NewInsurance = Nothing
        End While

        drInsurance.Close()

    End Sub

    Public Shared Function GetInsuranceNameByIds(ByVal InsId1 As Integer, ByVal InsId2 As Integer, ByVal InsId3 As Integer, ByRef ClaimsSent As String) As String

        Dim i As Integer
        Dim IsPrimaryIns As Boolean = True

        Dim ins As StructInsurances
        Dim InsId As Integer

        ' If no entry matches, the result stays "Unknown" and ClaimsSent is left untouched.
        GetInsuranceNameByIds = "Unknown"
        ' The third id wins over the second, which wins over the first, and only the first counts
        ' as primary. For example, (5, 0, 0) looks up id 5 as primary, while (5, 7, 0) looks up id
        ' 7 as non-primary.
        If InsId3 > 0 Then
            InsId = InsId3
            IsPrimaryIns = False
        Else
            If InsId2 > 0 Then
                InsId = InsId2
                IsPrimaryIns = False
            Else
                InsId = InsId1
            End If
        End If

        i = 0
        While i < gInsuranceNames.Count
            ins = gInsuranceNames(i)
            If ins.InsuranceId = InsId Then
                GetInsuranceNameByIds = ins.Name
                If IsPrimaryIns Then
                    ClaimsSent = ins.ClaimsSent
                Else
                    ClaimsSent = ins.NonPrimaryClaimsSent
                End If

                ' Jumping i to Count ends the loop, so the first matching entry is used.
                i = gInsuranceNames.Count
            End If
            i += 1
        End While

        Return GetInsuranceNameByIds

    End Function

    Public Shared Function FormatClaimNumberByLevel(ByVal PatientId As Integer, ByVal PatientClaimNo As Integer, ByVal Format As Integer, ByVal InsuranceLevel As String) As String

        Dim sPatientId As String
        Dim sPatientClaimNo As String

        FormatClaimNumberByLevel = ""
        ' Right keeps the last characters, so PatientId 42 gives "000042" and ClaimNo 7 gives
        ' "0007"; longer numbers keep only their trailing digits.
        sPatientId = Microsoft.VisualBasic.Right("00000" & PatientId.ToString, 6)
        sPatientClaimNo = Microsoft.VisualBasic.Right("000" & PatientClaimNo.ToString, 4)

        If Format = 1 Then
            FormatClaimNumberByLevel = sPatientId & "-" & sPatientClaimNo
        Else
            FormatClaimNumberByLevel = sPatientId & "X" & sPatientClaimNo
        End If

        'Now add insurance level.
        If InsuranceLevel = "S" Then
            FormatClaimNumberByLevel += "S"
        ElseIf InsuranceLevel = "T" Then
            FormatClaimNumberByLevel += "T"
        End If
        ' For example, 42, 7, format 2 and level "T" give "000042X0007T"; levels other than "S" or
        ' "T" add nothing.
        Return FormatClaimNumberByLevel

    End Function

End Class
