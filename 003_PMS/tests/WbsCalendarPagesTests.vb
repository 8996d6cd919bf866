' The WBS and calendar pages as the site serves them: WBSOrderChange (renumbering a node's children and
' their descendants), SetWeight (the children's weights), WorkCalendar (the off days of every project) and the
' calendar pop-ups DatePicker, PopupCalendar and PopupCalendar2, behind the passed licence check where it gates them.
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports Xunit

Public Class WbsCalendarPagesTests

    ''' <summary>A project's schedule with children of these WBS codes (a task each, weight 50), in that order.</summary>
    Private Shared Function ScheduleWith(ByVal ParamArray Codes() As String) As ISmObject()
        ' Each schedule gets its own project with a unique number, so tests never share tasks.
        Dim Project = Add("Project", "CN_PROJECT_NO", Unique("P"), "CN_PROJECT_NM", "Weights")
        ' Nodes(0) is the schedule and Nodes(1) onward are the tasks in the order of Codes; for
        ' example, ScheduleWith("01", "02") gives {schedule, task 01, task 02}.
        Dim Nodes As New List(Of ISmObject) From {Add("Schedule", "CN_PMS_NAME", "Plan", "CN_PMS_ID", Unique("S"), "CN_PROJECT_ID", Project.ObjectId)}
        For Each Code In Codes
            Dim t = Add("Task", "CN_PMS_NAME", "Task " & Code, "CN_WBS_CODE", Code, "CN_WEIGHT", 50, "CN_TERM", 5, "CN_PROJECT_ID", Project.ObjectId)
            ' Every task hangs directly under the schedule, so all of them are siblings.
            Hang(Nodes(0), t)
            Nodes.Add(t)
        Next
        Return Nodes.ToArray()
    End Function

    ''' <summary>
    ''' Builds the query string the pages take to find the parent node: its class id and object id.
    ''' </summary>
    Private Shared Function Query(ByVal o As ISmObject) As String
        Return "cid=" & o.ClassId & "&oid=" & o.ObjectId
    End Function

    <Fact>
    Public Sub WbsOrderChangeRenumbersTheChildrenInTheirNewOrderAndCarriesTheCodesToTheirDescendants()
        ' The third child has an empty code, and Deep under the second child starts with that
        ' child's code, 02.
        Dim Nodes = ScheduleWith("01", "02", "")
        Dim Deep = Add("Task", "CN_PMS_NAME", "Deep", "CN_WBS_CODE", "0201")
        Hang(Nodes(2), Deep)
        Dim Client As New SiteClient
        Dim Opened = Client.Get("WBSOrderChange.aspx", Query(Nodes(0)), SessionSetup.LicenseCheckPassed())
        ' Rows show a sequence number, then the stored code; the third row is 03 with an empty
        ' code and the name "Task ".
        Assert.Matches("<td>01</td>\s*<td>01</td>[\s\S]*<td>02</td>\s*<td>02</td>[\s\S]*<td>03</td>\s*<td></td>\s*<td>Task </td>", Opened.Body)

        ' The posted order is old 02, the empty code, then old 01, so they become 01, 02 and 03.
        ' ClassIds and ObjectIds must line up position by position.
        Dim Saved = Client.PostBack("WBSOrderChange.aspx", Query(Nodes(0)), Opened, "ClassIds", String.Join(",", Nodes(2).ClassId, Nodes(3).ClassId, Nodes(1).ClassId),
                                    "ObjectIds", String.Join(",", Nodes(2).ObjectId, Nodes(3).ObjectId, Nodes(1).ObjectId), "btnSave.x", "1", "btnSave.y", "1")

        ' The page closes itself only after a save goes through.
        Assert.Contains("self.close();", Saved.Body)
        ' Deep's prefix follows its parent's new code: 0201 under old 02 becomes 0101 under new
        ' 01.
        Assert.Equal({"01", "0101", "02", "03"}, {Nodes(2), Deep, Nodes(3), Nodes(1)}.Select(Function(n) Reread(n).Data.ValueAsString("CN_WBS_CODE")))
    End Sub

    <Fact>
    Public Sub WbsOrderChangeRenumbersNothingForAUserWhoMayOnlyViewTheChildren()
        Dim Nodes = ScheduleWith("01", "02")
        Dim Client As New SiteClient

        ' Both the GET and the postback run as a user who may only view the children, with the two
        ' children swapped.
        Dim Saved = Client.PostBack("WBSOrderChange.aspx", Query(Nodes(0)), Client.Get("WBSOrderChange.aspx", Query(Nodes(0)), SignedInUser("View")),
                                    "ClassIds", Nodes(2).ClassId & "," & Nodes(1).ClassId, "ObjectIds", Nodes(2).ObjectId & "," & Nodes(1).ObjectId, "btnSave.x", "1", "btnSave.y", "1")

        Assert.Contains("alert('You don`t have permission. Contact system administrator.')", Saved.Body)
        ' Codes unchanged shows the refused save wrote nothing.
        Assert.Equal({"01", "02"}, {Nodes(1), Nodes(2)}.Select(Function(n) Reread(n).Data.ValueAsString("CN_WBS_CODE")))
    End Sub

    <Fact>
    Public Sub SetWeightSavesTheChildrensChangedWeightsAndRecomputesTheParentsProgress()
        Dim Nodes = ScheduleWith("01", "02")
        ' Sets the first child to 100% done, so the parent's recomputed progress depends on the
        ' new weights.
        Sql("update tn_pms set cn_progress = 100 where object_id = @p0", Nodes(1).ObjectId)
        Dim Client As New SiteClient
        Dim Opened = Client.Get("SetWeight.aspx", Query(Nodes(0)), SessionSetup.LicenseCheckPassed())
        ' Each child has a txtWeight_ field named by its object id, filled with the stored weight
        ' of 50.
        Assert.Contains("name=""txtWeight_" & Nodes(1).ObjectId & """ value=""50""", Opened.Body)

        ' The weights are posted as text, and 70.5 checks that fractional weights are kept.
        Dim Saved = Client.PostBack("SetWeight.aspx", Query(Nodes(0)), Opened, "txtWeight_" & Nodes(1).ObjectId, "30", "txtWeight_" & Nodes(2).ObjectId, "70.5",
                                    "btnSave.x", "1", "btnSave.y", "1")

        Assert.Contains("alert('Successfully Saved.');window.close();", Saved.Body)
        Assert.Equal({30.0, 70.5}, {Nodes(1), Nodes(2)}.Select(Function(n) Reread(n).Data.ValueAsDouble("CN_WEIGHT")))
        ' 30% of the first child's 100 and 70.5% of the second's 0.
        Assert.Equal(30.0, Reread(Nodes(0)).Data.ValueAsDouble("CN_PROGRESS"))
    End Sub

    <Fact>
    Public Sub SetWeightRefusesASumUnderOrOver100SavesNothingUnchangedAndGivesALoneChild100()
        Dim Nodes = ScheduleWith("01", "02")
        Dim Client As New SiteClient
        Dim Opened = Client.Get("SetWeight.aspx", Query(Nodes(0)), SessionSetup.LicenseCheckPassed())

        ' Under sums to 90, Over to 150, and Same posts no weight fields of its own; all three
        ' start from the same opened page, so each is judged alone.
        Dim Under = Client.PostBack("SetWeight.aspx", Query(Nodes(0)), Opened, "txtWeight_" & Nodes(1).ObjectId, "30", "txtWeight_" & Nodes(2).ObjectId, "60", "btnSave.x", "1", "btnSave.y", "1")
        Dim Over = Client.PostBack("SetWeight.aspx", Query(Nodes(0)), Opened, "txtWeight_" & Nodes(1).ObjectId, "80", "txtWeight_" & Nodes(2).ObjectId, "70", "btnSave.x", "1", "btnSave.y", "1")
        Dim Same = Client.PostBack("SetWeight.aspx", Query(Nodes(0)), Opened, "btnSave.x", "1", "btnSave.y", "1")

        Assert.Contains("alert('The sum of weights are less than 100. Please, make the sum be 100.')", Under.Body)
        Assert.Contains("alert('assignable weight is not available.')", Over.Body)
        Assert.Contains("alert('Nothing has been modified since last save. Save has been canceled.')", Same.Body)
        ' The weights are still 50 each, so none of the three postbacks saved anything.
        Assert.Equal({50.0, 50.0}, {Nodes(1), Nodes(2)}.Select(Function(n) Reread(n).Data.ValueAsDouble("CN_WEIGHT")))
        Dim Lone = ScheduleWith("01")
        ' Opening the page for a parent with one child sets that child's weight to 100 at once and
        ' closes the window, with no save click.
        Assert.Contains("alert('There is a child. Its weight shall be set as 100.');window.close();", New SiteClient().Get("SetWeight.aspx", Query(Lone(0)), SessionSetup.LicenseCheckPassed()).Body)
        Assert.Equal(100.0, Reread(Lone(1)).Data.ValueAsDouble("CN_WEIGHT"))
    End Sub

    <Fact>
    Public Sub SetWeightShowsTheStoredNameOfTheParentAsText()
        Dim Nodes = ScheduleWith("01", "02")
        ' A name with & and angle brackets checks that the label HTML-encodes the stored name.
        Sql("update tn_pms set cn_pms_name = @p1 where object_id = @p0", Nodes(0).ObjectId, "R&D <Pumps>")

        Dim Page = New SiteClient().Get("SetWeight.aspx", Query(Nodes(0)), SessionSetup.LicenseCheckPassed())

        Assert.Contains("id=""lblParentSchedule"">Parent : R&amp;D &lt;Pumps&gt;</span>", Page.Body)
    End Sub

    ''' <summary>The month the work calendar opens on (this one), whose days off of every project the tests set.</summary>
    Private Shared ReadOnly ThisMonth As Date = New Date(Today.Year, Today.Month, 1)

    ''' <summary>The days off of every project in this month: "DD share description" of each.</summary>
    Private Shared Function OffDays() As String()
        ' project_object_id 0 holds the days set for every project; the result is ordered by day,
        ' as "DD share description", for example "15 1 Holiday".
        Return Column("select to_char(off_day, 'DD') || ' ' || yes_no || ' ' || description from off_day where project_object_id = 0 and off_day >= @p0 and off_day < @p1 order by off_day",
                      ThisMonth, ThisMonth.AddMonths(1))
    End Function

    ''' <summary>The month's Saturdays and Sundays, each with what a preset gives it ("DD share description").</summary>
    Private Shared Function Weekends(ByVal Preset As Func(Of Date, String)) As String()
        ' Builds one "DD preset" entry for each Saturday and Sunday of the month in date order,
        ' the same order OffDays returns them, so the two arrays compare directly.
        Return (From i In Enumerable.Range(0, Date.DaysInMonth(ThisMonth.Year, ThisMonth.Month)) Let d = ThisMonth.AddDays(i)
                Where d.DayOfWeek = DayOfWeek.Saturday OrElse d.DayOfWeek = DayOfWeek.Sunday Select d.ToString("dd") & " " & Preset(d)).ToArray()
    End Function

    ''' <summary>A calendar's postback for a day: its days since 2000-01-01.</summary>
    Private Shared Function Day(ByVal d As Date) As String
        ' For example, 2000-01-31 gives "30"; this is the day number the calendar's
        ' __EVENTARGUMENT carries.
        Return CStr((d - #1/1/2000#).Days)
    End Function

    <Fact>
    Public Sub WorkCalendarSetsAChosenDayOffAndOnAgain()
        ' Clears this month's rows for every project first, so the checks see only what this test
        ' sets.
        Sql("delete from off_day where project_object_id = 0 and off_day >= @p0 and off_day < @p1", ThisMonth, ThisMonth.AddMonths(1))
        Dim Client As New SiteClient
        ' Clicks day 15 (ThisMonth plus 14 days); an administrator then gets the lstOffDay list
        ' for that day.
        Dim Chosen = Client.PostBack("WorkCalendar.aspx", "", Client.Get("WorkCalendar.aspx", "", SessionSetup.LicenseCheckPassed()), "__EVENTTARGET", "PWCalendar", "__EVENTARGUMENT", Day(ThisMonth.AddDays(14)))
        Assert.Contains("<select name=""lstOffDay""", Chosen.Body)

        ' lstOffDay 1 makes the chosen day a full day off, stored with txtDesc as its description.
        Dim Off = Client.PostBack("WorkCalendar.aspx", "", Chosen, "lstOffDay", "1", "txtDesc", "Holiday")
        Assert.Equal({"15 1 Holiday"}, OffDays())
        ' A day off is drawn with this background and its description under the day number.
        Assert.Matches("background-color:#FFC0C0;[^>]*><a[^>]*>15</a><br>Holiday", Off.Body)
        ' Picks day 15 again and sets lstOffDay 0, which removes the row instead of storing a zero
        ' share.
        Client.PostBack("WorkCalendar.aspx", "", Client.PostBack("WorkCalendar.aspx", "", Off, "__EVENTTARGET", "PWCalendar", "__EVENTARGUMENT", Day(ThisMonth.AddDays(14))), "lstOffDay", "0")

        Assert.Empty(OffDays())
    End Sub

    <Fact>
    Public Sub WorkCalendarPresetsTheMonthsWeekendsKeepingDaysSetAndClearsTheMonth()
        Sql("delete from off_day where project_object_id = 0 and off_day >= @p0 and off_day < @p1", ThisMonth, ThisMonth.AddMonths(1))
        ' The first Saturday among days 8 to 14, the month's second Saturday: (d.Day - 1) \ 7 is 1
        ' there, so the preset would make it a half day, which lets the test show that the preset
        ' keeps an existing row.
        Dim Kept = Enumerable.Range(7, 7).Select(Function(i) ThisMonth.AddDays(i)).First(Function(d) d.DayOfWeek = DayOfWeek.Saturday)
        ' Columns in table order: project 0, the day, share 1 and description.
        Sql("insert into off_day values (0, @p0, 1, 'Trip')", Kept)
        Dim Client As New SiteClient

        Dim Preset = Client.PostBack("WorkCalendar.aspx", "", Client.Get("WorkCalendar.aspx", "", SessionSetup.LicenseCheckPassed()), "btnSetDefault.x", "1", "btnSetDefault.y", "1")

        ' Sundays and the first and third Saturdays are days off, the other Saturdays half days; a day set before stays.
        Assert.Equal(Weekends(Function(d) If(d = Kept, "1 Trip", If(d.DayOfWeek = DayOfWeek.Sunday, "1 Sunday",
                                          If((d.Day - 1) \ 7 = 0, "1 First Week Saturday", If((d.Day - 1) \ 7 = 2, "1 Third Week Saturday", "0.5 Saturday"))))), OffDays())
        ' btnInitCalendar removes every day off of the month, including the kept one.
        Dim Cleared = Client.PostBack("WorkCalendar.aspx", "", Preset, "btnInitCalendar.x", "1", "btnInitCalendar.y", "1")
        Assert.Empty(OffDays())
        ' btnSet5Days makes every Saturday and Sunday a full day off, described by the weekday
        ' name.
        Dim FiveDays = Client.PostBack("WorkCalendar.aspx", "", Cleared, "btnSet5Days.x", "1", "btnSet5Days.y", "1")
        Assert.Equal(Weekends(Function(d) "1 " & d.DayOfWeek.ToString()), OffDays())
        Client.PostBack("WorkCalendar.aspx", "", FiveDays, "btnInitCalendar.x", "1", "btnInitCalendar.y", "1")
        Assert.Empty(OffDays())
    End Sub

    <Fact>
    Public Sub WorkCalendarLetsAUserWhoIsNoAdminChangeNoDay()
        Sql("delete from off_day where project_object_id = 0 and off_day >= @p0 and off_day < @p1", ThisMonth, ThisMonth.AddMonths(1))
        Sql("insert into off_day values (0, @p0, 1, 'Trip')", ThisMonth.AddDays(9))
        Dim Client As New SiteClient
        ' SignedInUser with no argument is a user who is not an administrator.
        Dim Opened = Client.Get("WorkCalendar.aspx", "", SignedInUser())

        Dim Chosen = Client.PostBack("WorkCalendar.aspx", "", Opened, "__EVENTTARGET", "PWCalendar", "__EVENTARGUMENT", Day(Today))

        ' Such a user is not shown the preset button.
        Assert.DoesNotContain("btnSetDefault", Opened.Body)
        ' Choosing a day gives such a user no off-day list to set.
        Assert.DoesNotContain("<select name=""lstOffDay""", Chosen.Body)
        ' The preset and clear buttons of the page as an administrator opened it, clicked once such a user signed in.
        Dim Admin As New SiteClient
        ' The administrator's page still has the buttons that the user's page lacks.
        Dim AsAdmin = Admin.Get("WorkCalendar.aspx", "", SessionSetup.LicenseCheckPassed())
        Dim User = SignedInUser()
        For Each Button In {"btnInitCalendar", "btnSetDefault", "btnSet5Days"}
            Assert.Contains("alert('You don`t have permission. Contact system administrator.')", Admin.PostBack(User, "WorkCalendar.aspx", "", AsAdmin, Button & ".x", "1", Button & ".y", "1").Body)
        Next
        ' The day set before is still there, so none of the three refused clicks changed the
        ' month.
        Assert.Equal({"10 1 Trip"}, OffDays())
    End Sub

    <Fact>
    Public Sub CalendarPopupsHandTheChosenDayBackIsoOrInTheSitesCulture()
        ' Each entry holds the pop-up, the day to click and the text it must hand back.
        ' PopupCalendar2 gives the day in the site's culture, for example 3/10/2095, while the
        ' other two give ISO dates.
        For Each Popup In {New Object() {"DatePicker.aspx", ThisMonth.AddDays(9), ThisMonth.AddDays(9).ToString("yyyy-MM-dd")},
                           New Object() {"PopupCalendar.aspx", #3/10/2095#, "2095-03-10"}, New Object() {"PopupCalendar2.aspx", #3/10/2095#, "3/10/2095"}}
            Dim Client As New SiteClient
            ' No session is given, since the pop-ups are opened without the licence check.
            Dim Opened = Client.Get(CStr(Popup(0)), "curDate=2095-03-05")

            ' Clicks the day through the Calendar1 control, using its day number since 2000-01-01.
            Dim Chosen = Client.PostBack(CStr(Popup(0)), "curDate=2095-03-05", Opened, "__EVENTTARGET", "Calendar1", "__EVENTARGUMENT", Day(CDate(Popup(1))))

            ' fnSetDate receives the chosen day as text for the opener.
            Assert.Contains("fnSetDate('" & CStr(Popup(2)) & "');", Chosen.Body)
        Next
    End Sub
End Class
