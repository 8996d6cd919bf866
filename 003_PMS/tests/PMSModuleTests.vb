Imports System.Text
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports Xunit

''' <summary>
''' The rules of the common module (PMSModule) through the code that calls them: the PMSClass facade, and the pages
''' UserPortalInfo (progress entry: cost, roll-up) and ProjectCopy (schedule-link refusal). Each test works on a
''' project of its own, whose work calendar (off_day rows of the project) has the weekend 2091-03-10/11 off and a
''' half day off on Tuesday 2091-03-13.
''' </summary>
Public Class PMSModuleTests

    Private ReadOnly Project As ISmObject = Add("Project", "CN_PROJECT_NO", Unique("P"), "CN_PROJECT_NM", "Rules")

    Public Sub New()
        Sql("insert into off_day (project_object_id, off_day, yes_no, description) values (@p0, @p1, 1, 'Saturday'), (@p0, @p2, 1, 'Sunday'), (@p0, @p3, 0.5, 'Half')",
            Project.ObjectId, #3/10/2091#, #3/11/2091#, #3/13/2091#)
    End Sub

    ''' <summary>A schedule of the project with a phase (WBS code 1, weight 100) under it, and the phase.</summary>
    Private Function ScheduleWithPhase(ByRef Phase As ISmObject) As ISmObject
        Dim Schedule = Add("Schedule", "CN_PMS_NAME", "Plan", "CN_PROJECT_ID", Project.ObjectId)
        Phase = Add("Task", "CN_PMS_NAME", "Phase", "CN_WBS_CODE", "1", "CN_WEIGHT", 100, "CN_PROJECT_ID", Project.ObjectId)
        Hang(Schedule, Phase)
        Return Schedule
    End Function

    Private Function TaskUnder(ByVal Parent As ISmObject, ByVal PlanStart As Date, ByVal PlanEnd As Date, ByVal Weight As Integer, ByVal Progress As Integer) As ISmObject
        Dim Task = Add("Task", "CN_PMS_NAME", Unique("t"), "CN_PROJECT_ID", Project.ObjectId, "CN_PLAN_START", PlanStart, "CN_PLAN_END", PlanEnd,
                       "CN_WEIGHT", Weight, "CN_PROGRESS", Progress)
        Hang(Parent, Task)
        Return Task
    End Function

    <Fact>
    Public Sub PropagationRollsDatesTermAndWeightedProgressUpToTheScheduleAndReportsEachAncestor()
        Dim Phase As ISmObject = Nothing
        Dim Schedule = ScheduleWithPhase(Phase)
        Dim A = TaskUnder(Phase, #3/5/2091#, #3/9/2091#, 60, 50)
        TaskUnder(Phase, #3/8/2091#, #3/14/2091#, 40, 100)
        Dim Script As New StringBuilder("")
        Dim Counter As Integer = 7

        Dim Result = New PMSClass().PropagationWeb(Session, A, ClassId("Task"), Script, Counter)

        Assert.Equal(0, Result)
        ' 5 to 14 March is 10 days less the weekend and a half day: 7.5. Progress 60% * 50 + 40% * 100 = 70.
        For Each Level In {Reread(Phase), Reread(Schedule)}
            Assert.Equal(#3/5/2091#, Level.Data.Value("CN_PLAN_START"))
            Assert.Equal(#3/14/2091#, Level.Data.Value("CN_PLAN_END"))
            Assert.Equal(7.5, Level.Data.ValueAsDouble("CN_TERM"))
            Assert.Equal(70, Level.Data.ValueAsDouble("CN_PROGRESS"))
        Next
        ' The phase with WBS code 1 gives the schedule its "pl" phase dates.
        Assert.Equal(#3/14/2091#, Reread(Schedule).Data.Value("CN_PLAN_PL_E"))
        Assert.Equal("arrPrecInfo[7] = new Array(" & Phase.ObjectId & ",7.5,'2091-03-05','2091-03-14');" &
                     "arrPrecInfo[8] = new Array(" & Schedule.ObjectId & ",7.5,'2091-03-05','2091-03-14');", Script.ToString())
        Assert.Equal(9, Counter)
    End Sub

    <Fact>
    Public Sub EndAndStartDatesCountWorkingDaysOfTheProjectsCalendar()
        Dim Facade As New PMSClass()

        ' From Thursday 8 March, 5 working days: 8, 9, 12, half of 13, 14 and half of 15.
        Assert.Equal("2091-03-15", Facade.GetEndDate(Session, Project.ObjectId, #3/8/2091#, CSng(5)))
        ' Backwards from the end, the same 5 days start on the 8th.
        Assert.Equal(#3/8/2091#.ToOADate(), Facade.GetStartDateAsDouble(Session, Project.ObjectId, #3/15/2091#, 5))
        ' Half a day starting on the half day off ends that day; starting on the weekend, it ends on Monday.
        Assert.Equal("2091-03-13", Facade.GetEndDate(Session, Project.ObjectId, #3/13/2091#, 0.5))
        Assert.Equal("2091-03-12", Facade.GetEndDate(Session, Project.ObjectId, #3/10/2091#, 0.5))
    End Sub

    <Fact>
    Public Sub NoDateIsWorkedOutForANegativeDurationOrAnUnsetDate()
        Dim Facade As New PMSClass()

        Assert.Equal(0, Facade.GetEndDateAsDouble(Session, Project.ObjectId, #3/8/2091#, -1))
        Assert.Equal(0, Facade.GetStartDateAsDouble(Session, Project.ObjectId, Date.FromOADate(0), 5))
    End Sub

    <Fact>
    Public Sub SavedProgressCostsEachAssignedUsersDaysRateAndShareAndRollsUp()
        Dim Phase As ISmObject = Nothing
        Dim Schedule = ScheduleWithPhase(Phase)
        Dim Task = TaskUnder(Phase, #6/2/2092#, #6/11/2092#, 100, 0)
        Task.Data.Value("CN_ADDITIONAL_COST") = 250
        Task.UpdateEx(Session.ObjectStore.DefaultBehavior)
        Dim Engineer = Add("Users", "LOGIN", Unique("u"), "CN_DAILY_RATE", 200)
        Dim Helper = Add("Users", "LOGIN", Unique("u"), "CN_DAILY_RATE", 100)
        Sql("insert into pms_taskuser values (@p0, @p1, 100, 'N'), (@p0, @p2, 50, 'N')", Task.ObjectId, Engineer.ObjectId, Helper.ObjectId)
        Dim Browser As New SiteClient()
        Dim Portal = Browser.Get("UserPortalInfo.aspx", "uid=" & Engineer.ObjectId)

        ' Progress 50 over 2 to 11 June 2092, 10 working days on the common calendar.
        Browser.PostBack("UserPortalInfo.aspx", "uid=" & Engineer.ObjectId, Portal, "__EVENTTARGET", "lbnSubmit", "ObjectId", CStr(Task.ObjectId),
                         "ClassId", CStr(Task.ClassId), "newRatio", "50", "newAsDate", "2092-06-02", "newAeDate", "2092-06-11")

        ' 10 days * 50 * (100% * 200 + 50% * 100) / 10000 = 1250, plus the additional cost 250.
        Task = Reread(Task)
        Assert.Equal(1250, Task.Data.ValueAsDouble("CN_LABOR_COST"))
        Assert.Equal(1500, Task.Data.ValueAsDouble("CN_COST"))
        Assert.Equal(50, Reread(Schedule).Data.ValueAsDouble("CN_PROGRESS"))
    End Sub

    <Fact>
    Public Sub OnlyTheLastRevisionOfAScheduleCountsAsLast()
        Dim Id = Unique("S")
        Dim First = Add("Schedule", "CN_PMS_ID", Id, "REVISION", "a", "CN_PROJECT_ID", Project.ObjectId)
        Dim Second = Add("Schedule", "CN_PMS_ID", Id, "REVISION", "b", "CN_PROJECT_ID", Project.ObjectId)
        Dim Facade As New PMSClass()

        Assert.Equal(1, Facade.IsLastRevision(Session, First, "Life Cycle"))
        Assert.Equal(0, Facade.IsLastRevision(Session, Second, "Life Cycle"))
    End Sub

    <Fact>
    Public Sub ProjectCopyRefusesAProjectThatAlreadyHasASchedule()
        Dim Linked = Project
        Dim Bare = Add("Project", "CN_PROJECT_NO", Unique("P"), "CN_PROJECT_NM", "Bare")
        Link("PMS Projects Relation", Linked, Add("Schedule", "CN_PMS_NAME", "Plan", "CN_PROJECT_ID", Linked.ObjectId))

        Dim Refused = New SiteClient().Get("ProjectCopy.aspx", "cid=" & Linked.ClassId & "&oid=" & Linked.ObjectId, SessionSetup.LicenseCheckPassed())
        Dim Accepted = New SiteClient().Get("ProjectCopy.aspx", "cid=" & Bare.ClassId & "&oid=" & Bare.ObjectId, SessionSetup.LicenseCheckPassed())

        Assert.Contains("alert('There are schedule object(s) linked to the project. \nCannot copy WBS.')", Refused.Body)
        Assert.DoesNotContain("alert(", Accepted.Body)
    End Sub
End Class
