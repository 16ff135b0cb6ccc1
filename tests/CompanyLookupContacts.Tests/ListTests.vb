Imports Act.Framework.Activities
Imports Act.Framework.Histories

Public Class ListTests
    Private ReadOnly H As New Host

    <Fact>
    Public Sub ACTGetActivitiesListsThoseOverlappingTheRange()
        Dim objCall As ActivityType = ACTFM.Activities.GetActivityType(StandardActivityType.Call)
        ' The four activities sit before the searched range, across its start, inside it and after
        ' it; only those that overlap the range come back.
        Assert.True(ACTCreateActivity(H.Ann, #2026-03-01 09:00:00#, #2026-03-01 10:00:00#, objCall, "before"))
        ' This activity starts before the range and ends inside it, yet it still counts.
        Assert.True(ACTCreateActivity(H.Ann, #2026-03-02 23:00:00#, #2026-03-03 01:00:00#, objCall, "across"))
        Assert.True(ACTCreateActivity(H.Bob, #2026-03-03 09:00:00#, #2026-03-03 10:00:00#, objCall, "inside"))
        Assert.True(ACTCreateActivity(H.Cal, #2026-03-05 09:00:00#, #2026-03-05 10:00:00#, objCall, "after"))
        Dim colFound As ActivityList = ACTGetActivities(#2026-03-03#, #2026-03-04#)
        Assert.Equal({"across", "inside"}, colFound.Cast(Of Activity).Select(Function(a) a.Regarding))
        ' The extra field and value pairs narrow the range result, here to a single Regarding
        ' text.
        Dim colFiltered As ActivityList = ACTGetActivities(#2026-03-01#, #2026-03-06#, {ActivityField.Regarding}, New Object() {"inside"})
        Assert.Equal("inside", colFiltered(0).Regarding)
        Assert.Equal(1, colFiltered.Count)
        ' A range with no activities gives an empty list, not Nothing.
        Dim colNone As ActivityList = ACTGetActivities(#2027-01-01#, #2027-01-02#)
        Assert.Equal(0, colNone.Count)
    End Sub

    <Fact>
    Public Sub ACTGetHistoriesFiltersByEntityRangeAndType()
        Dim objCall As HistoryType = ACTFM.Histories.GetHistoryType("Call Completed")
        Dim objMeeting As HistoryType = ACTFM.Histories.GetHistoryType("Meeting Held")
        ACTCreateHistory(H.Ann, objCall, "ann call", #2026-03-02 09:00:00#, #2026-03-02 09:30:00#, "")
        ACTCreateHistory(H.Bob, objMeeting, "bob meeting", #2026-03-02 11:00:00#, #2026-03-02 12:00:00#, "")
        ACTCreateHistory(H.Cal, objCall, "cal call later", #2026-04-02 09:00:00#, #2026-04-02 09:30:00#, "")
        ACTCreateHistory(H.KeyAccounts, objMeeting, "group meeting", #2026-03-02 13:00:00#, #2026-03-02 14:00:00#, "")
        ' Sorting the Regarding texts makes each comparison independent of result order.
        Dim Regardings = Function(l As ArrayList) String.Join(",", l.Cast(Of History).Select(Function(h) h.Regarding).OrderBy(Function(r) r))
        Assert.Equal("ann call,bob meeting", Regardings(ACTGetHistories(#2026-03-01#, #2026-03-31#, "Contact")))
        ' The entity name matches regardless of case, and the type array keeps only call
        ' histories.
        Assert.Equal("ann call", Regardings(ACTGetHistories(#2026-03-01#, #2026-03-31#, "contact", {objCall})))
        ' A history on a group is found only when the entity name is Group.
        Assert.Equal("group meeting", Regardings(ACTGetHistories(#2026-03-01#, #2026-03-31#, "Group")))
        ' No history belongs to a company, so the result is empty rather than Nothing.
        Assert.Equal("", Regardings(ACTGetHistories(#2026-03-01#, #2026-03-31#, "Company")))
        ' The April range leaves out every March history, even with both types allowed.
        Assert.Equal("cal call later", Regardings(ACTGetHistories(#2026-04-01#, #2026-04-30#, "Contact", {objCall, objMeeting})))
    End Sub
End Class
