Imports C1.Win.C1Command
Imports melralin.solutions.chirowrite.patient
Imports melralin.solutions.swfrmBase

''' <summary>Patient tabs in the main tab strip (a real C1DockingTab as gMdiMainTab).</summary>
Public Class PatientTabTests

    ''' <summary>
    ''' Counts each FormActivated call in Refreshed, so a test can see exactly when the tab strip
    ''' reactivates the summary form.
    ''' </summary>
    Private Class QuickSummary
        Inherits swfrmBase
        Public Refreshed As Integer
        Public Overrides Sub FormActivated()
            Refreshed += 1
        End Sub
    End Class

    ''' <summary>
    ''' Installs a new 800x600 strip as the global tab strip and gives it a window handle, so its
    ''' tab pages have a real ClientRectangle. It also resets gTabColorIndex to 0, so the colour
    ''' each new tab gets is the same in every test.
    ''' </summary>
    Private Shared Function NewStrip() As C1DockingTab
        swglobals.gMdiMainTab = New C1DockingTab With {.Size = New Size(800, 600)}
        swglobals.gMdiMainTab.CreateControl()
        swglobals.gTabColorIndex = 0
        Return swglobals.gMdiMainTab
    End Function

    <Fact>
    Public Sub FormsOpenInThePatientsTabWhichClosesWithItsLastForm()
        Dim strip = NewStrip()
        globals.AddNewTabPage(New Form, "Schedule", 0, False)
        Dim first As New Form With {.Size = New Size(400, 300)}
        globals.AddNewTabPage(first, Nothing, 42, False)

        Assert.Equal(2, strip.TabCount)
        Dim tab = DirectCast(strip.TabPages(1), C1DockingTabPage)
        Assert.Equal(first.Text, tab.Text)
        Assert.Equal(42, tab.Tag)
        ' With the colour index reset, the patient tab added after the Schedule tab takes
        ' gTabColors(2).
        Assert.Equal(swglobals.gTabColors(2), tab.TabBackColor)
        ' TabPageAlreadyExists returns the strip index of the tab tagged with the id, here 1 for
        ' 42. For the unused id 43 it returns 0.
        Assert.Equal(1, globals.TabPageAlreadyExists("", 42))
        Assert.Equal(0, globals.TabPageAlreadyExists("", 43))
        Assert.Same(tab, first.Parent)
        Assert.False(first.TopLevel)
        ' The 400x300 form is centred across the page (x = half width - 200). Its y is half height
        ' - 190, which is 40 px above true centre, since half of 300 is 150.
        Assert.Equal(New Point(CInt(tab.ClientRectangle.Width / 2 - 200), CInt(tab.ClientRectangle.Height / 2 - 190)), first.Location)

        Dim second As New Form With {.Size = New Size(2000, 2000)}
        globals.AddNewTabPage(second, "Other", 42, False)
        Assert.Equal(2, strip.TabCount)
        Assert.Same(tab, second.Parent)
        ' The 2000x2000 form is taller than the page, so its y is clamped to 0 while x still
        ' follows half width - 1000 and may go negative.
        Assert.Equal(New Point(CInt(tab.ClientRectangle.Width / 2 - 1000), 0), second.Location)

        globals.AddNewTabPage(New Form, "Lee", 43, False)
        strip.SelectedIndex = 1
        ' Removing the first form leaves the tab open because the second form is still on it, so
        ' the count stays 3.
        tab.Controls.Remove(first)
        Assert.Equal(3, strip.TabCount)
        ' Removing the tab's last form closes the tab. The count drops to 2 and Schedule keeps
        ' index 0.
        tab.Controls.Remove(second)
        Assert.Equal(2, strip.TabCount)
        Assert.Equal("Schedule", strip.TabPages(0).Text)

        ' The selected tab is reused by its place in the strip, which its TabIndex no longer gives.
        strip.SelectedIndex = 1
        Dim third As New Form
        ' With True as the last argument, the form goes onto the selected tab and the id 0 is not
        ' looked up.
        globals.AddNewTabPage(third, Nothing, 0, True)
        Assert.Same(strip.TabPages(1), third.Parent)
    End Sub

    <Fact>
    Public Sub ClosingAPaymentRefreshesTheQuickSummary()
        Dim strip = NewStrip()
        ' The form is named PatientQuickSummary; the test expects it to be refreshed under that
        ' name when the payment form on its tab is removed.
        Dim summary As New QuickSummary With {.Name = "PatientQuickSummary"}
        Dim payment As New PatientPayment
        globals.AddNewTabPage(summary, "Jones", 7, False)
        globals.AddNewTabPage(payment, "Jones", 7, False)
        ' True with id 0 places this form on the selected tab, so all three forms share one tab.
        globals.AddNewTabPage(New Form, Nothing, 0, True)
        Assert.Equal(1, strip.TabCount)
        Assert.Equal(3, strip.SelectedTab.Controls.Count)

        ' Removing the PatientPayment form calls FormActivated on the summary exactly once.
        strip.SelectedTab.Controls.Remove(payment)
        Assert.Equal(1, summary.Refreshed)
        strip.SelectedTab.Controls.Remove(New Label)
        strip.SelectedTab.Controls.Add(New Label)
        ' A label removed without being present, and a label added then removed, cause no refresh
        ' and do not close the tab.
        strip.SelectedTab.Controls.RemoveAt(strip.SelectedTab.Controls.Count - 1)
        Assert.Equal(1, summary.Refreshed)
        Assert.Equal(1, strip.TabCount)
    End Sub
End Class
