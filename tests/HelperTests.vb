''' <summary>The helpers that need no database: text and stream conversions, collection lookups, the claim array helpers, claim numbers and the time difference.</summary>
Public Class HelperTests

    <Fact>
    Public Sub TextGoesThroughAStreamAndBack()
        ' The returned stream is left at its end. StreamToString still reads the whole text,
        ' including non-ASCII characters, and leaves the position at the end.
        Dim stream = globals.StringToStream("Layout: ünïcode")
        Assert.Equal(stream.Length, stream.Position)
        Assert.Equal("Layout: ünïcode", globals.StreamToString(stream))
        Assert.Equal(stream.Length, stream.Position)
        ' An empty string gives Nothing, and a Nothing stream gives "".
        Assert.Null(globals.StringToStream(""))
        Assert.Equal("", globals.StreamToString(Nothing))
    End Sub

    <Fact>
    Public Sub SplitDecimalTruncatesTowardZero()
        Dim whole, fraction As Decimal
        ' Both parts keep the sign: 12.5 splits into 12 and 0.5, and -3.75 into -3 and -0.75.
        globals.SplitDecimal(12.5D, whole, fraction)
        Assert.Equal({12D, 0.5D}, {whole, fraction})
        globals.SplitDecimal(-3.75D, whole, fraction)
        Assert.Equal({-3D, -0.75D}, {whole, fraction})
    End Sub

    <Fact>
    Public Sub CollectionItemsAreFoundByTheFirstElementOfTheirKey()
        Dim labels As New List(Of C1.C1Schedule.Label) From {
            New C1.C1Schedule.Label(3) With {.Text = "New patient", .Color = Color.Red},
            New C1.C1Schedule.Label(5) With {.Text = "Follow-up", .Color = Color.Blue},
            New C1.C1Schedule.Label(5) With {.Text = "Duplicate"}}
        ' Two labels share key 5, and the first one in the list wins.
        Assert.Equal("Follow-up", globals.GetCollectionItem(5, labels).Text)
        Assert.Null(globals.GetCollectionItem(9, labels))

        Dim label = DirectCast(globals.GetLabelCollectionItem(5, labels), C1.C1Schedule.Label)
        Assert.Equal({5, "Follow-up", Color.Blue}, {label.Key(0), label.Text, label.Color})
        ' A missing key gives a label with empty text rather than Nothing. The status lookup below
        ' also returns an object for a missing key.
        Assert.Equal("", DirectCast(globals.GetLabelCollectionItem(9, labels), C1.C1Schedule.Label).Text)

        Dim statuses As New List(Of C1.C1Schedule.Status) From {New C1.C1Schedule.Status(2) With {.Text = "Arrived", .Color = Color.Green}}
        Dim status = DirectCast(globals.GetStatusCollectionItem(2, statuses), C1.C1Schedule.Status)
        Assert.Equal({2, "Arrived", Color.Green}, {status.Key(0), status.Text, status.Color})
        Assert.NotNull(globals.GetStatusCollectionItem(9, statuses))
    End Sub

    <Fact>
    Public Sub ArrayListsAreComparedCopiedAndRemovedByValue()
        Dim diagnoses As New ArrayList From {"M54.5", "S13.4"}
        Dim copy As New ArrayList From {"old"}
        ' The copy replaces the "old" entry. The comparison depends on both order and length.
        globals.CopyArrayList(diagnoses, copy)
        Assert.True(globals.CompareArrayLists(diagnoses, copy))
        Assert.False(globals.CompareArrayLists(diagnoses, New ArrayList From {"S13.4", "M54.5"}))
        Assert.False(globals.CompareArrayLists(diagnoses, New ArrayList From {"M54.5"}))

        Dim remaining As New ArrayList From {1, 2, 3, 2, 4}
        ' Every occurrence of a listed value is removed, so both 2s are removed.
        globals.RemoveArrayLists(New ArrayList From {2, 4}, remaining)
        Assert.Equal(New Object() {1, 3}, remaining.ToArray())
    End Sub

    <Fact>
    Public Sub ClaimNumbersArePaddedAndMarkedWithTheLevel()
        ' 42 pads to "000042" and 7 to "0007". Level 1 joins them with "-" and level 2 with "X",
        ' and the suffix follows.
        Assert.Equal("000042-0007S", globals.FormatClaimNumberByLevel(42, 7, 1, "S"))
        Assert.Equal("000042X0007T", globals.FormatClaimNumberByLevel(42, 7, 2, "T"))
        ' Longer numbers keep their last digits: 1234567 becomes "234567" and 12345 becomes
        ' "2345". This case ends without a suffix.
        Assert.Equal("234567-2345", globals.FormatClaimNumberByLevel(1234567, 12345, 1, "P"))
    End Sub

    <Fact>
    Public Sub TimeDifferencesAreSpelledOut()
        Dim start = #2026-12-15 09:00:00#
        ' 3721 s is 1 h 2 min 1 s, written with singular units. 7265 s is 2 h 1 min 5 s, written
        ' with plurals. A zero or negative span gives "n/a".
        Assert.Equal("1 hr 2 mins 1 sec", globals.FormatCalculatedTimeDiff(start, start.AddSeconds(3721)))
        Assert.Equal("2 hrs 1 min 5 secs", globals.FormatCalculatedTimeDiff(start, start.AddSeconds(7265)))
        Assert.Equal("n/a", globals.FormatCalculatedTimeDiff(start, start))
        Assert.Equal("n/a", globals.FormatCalculatedTimeDiff(start, start.AddMinutes(-5)))
    End Sub
End Class
