''' <summary>The rules the ban jobs and Grab level rest on.</summary>
Public Class RulesTests
    <Test>
    Public Sub BanEndsFiveDaysAfterALocalStartAndCountsDownInMinutesHoursAndDays()
        Dim id = Guid.NewGuid()
        ' Started five days and one minute ago, so the end passed a minute back: the record is
        ' inactive and reads Completed.
        Dim ended As New ShadowBanRecord(id, Game.DMZ, Date.Now.AddDays(-5).AddMinutes(-1))
        ' Ends in 50 seconds, and expects "1 min left", so part of a minute rounds up to a whole
        ' one.
        Dim lastMinute As New ShadowBanRecord(id, Game.DMZ, Date.Now.AddDays(-5).AddSeconds(50))
        Assert.That((ended.IsActive, ended.TimeRemainingText), [Is].EqualTo((False, "Completed")))
        Assert.That((lastMinute.IsActive, lastMinute.TimeRemainingText), [Is].EqualTo((True, "1 min left")))
        Assert.That(New ShadowBanRecord().IsActive, [Is].False)

        Dim left = Function(span As TimeSpan) New ShadowBanRecord With {.EndDate = Date.UtcNow.Add(span)}.TimeRemainingText
        ' 30.2 minutes expects 31, rounded up. The hour and day cases expect the smaller unit
        ' truncated: 30 seconds and 30 minutes are dropped.
        Assert.That(left(TimeSpan.FromMinutes(30.2)), [Is].EqualTo("31 min left"))
        Assert.That(left(New TimeSpan(5, 42, 30)), [Is].EqualTo("5h 42m left"))
        Assert.That(left(New TimeSpan(4, 12, 30, 0)), [Is].EqualTo("4d 12h left"))
    End Sub

    <Test>
    Public Sub ExtractLevelTakesBareOrLabelledNumberAndIgnoresLongRuns()
        Dim cases As New Dictionary(Of String, String) From {
            {" 239 ", "239"}, {"Level: 57", "57"}, {"LVL12", "12"}, {"rank 7 of 9", "7"},
            {"XP 12345 then 88", "88"}, {"12345", ""}, {"no digits", ""}, {"", ""}}
        For Each c In cases
            Assert.That(OcrHelper.ExtractLevel(c.Key), [Is].EqualTo(c.Value), c.Key)
        Next
    End Sub
End Class
