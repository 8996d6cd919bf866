''' <summary>
''' The server hooks' jobs, each through PMSServerSideScript.Functions as the example's HookEngine calls them
''' (db/start must run), then the rules they rest on. Each test works on a schedule of its own; plan dates lie in
''' 2093, where no work calendar has days off.
''' </summary>
Public Class HookTests
    ''' <summary>
    ''' Every test in the class shares this one admin session; tests keep apart by building their
    ''' own schedule, project, users and documents under Unique names.
    ''' </summary>
    Private Shared ReadOnly Engine As New HookEngine("admin", "admin")

    ''' <summary>
    ''' Adds the first 8 hex digits of a new GUID to the prefix, so names from one run or the next
    ''' do not clash.
    ''' </summary>
    Private Shared Function Unique(ByVal prefix As String) As String
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>
    ''' Asserts see what the hooks stored; a deleted object comes back as Nothing, which the delete
    ''' test checks.
    ''' </summary>
    Private Shared Function Reread(ByVal obj As ISmObject) As ISmObject
        Return Engine.Session.ObjectStore.RetrieveObject(obj.ClassId, obj.ObjectId)
    End Function

    ''' <summary>A schedule added to a project of its own.</summary>
    Private Shared Function NewSchedule(Optional ByRef project As ISmObject = Nothing) As ISmObject
        ' The project is passed back through the ByRef parameter for tests that need it; the
        ' schedule carries the project's id and is also linked under it with link class 0.
        project = Engine.Add("Project", "CN_PROJECT_NO", Unique("P"), "CN_PROJECT_NM", Unique("Project "))
        Dim schedule As ISmObject = Engine.Add("Schedule", "CN_PMS_ID", Unique("S"), "CN_PROJECT_ID", project.ObjectId)
        project.LinkOneLevelEx(0, schedule, Nothing, Engine.Session.ObjectStore.DefaultBehavior)
        Return schedule
    End Function

    ''' <summary>A task with the values (name, value, ...), added and hung under the parent.</summary>
    Private Shared Function Hang(ByVal parent As ISmObject, ByVal ParamArray values() As Object) As ISmObject
        ' A unique CN_PMS_ID goes in front of the caller's name and value pairs, so every task has
        ' an id of its own.
        Dim task As ISmObject = Engine.Add("Task", New Object() {"CN_PMS_ID", Unique("T")}.Concat(values).ToArray())
        Engine.LinkToParent(parent, task)
        ' The reread object carries what the add and link hooks wrote, such as the WBS code, the
        ' root and rolled-up dates.
        Return Reread(task)
    End Function

    Private Shared Function NewUser(ByVal dailyRate As Double) As ISmObject
        ' The user gets no groups; only the daily rate matters to the cost tests.
        Return Engine.AddUser(Unique("u"), "pw", dailyRate)
    End Function

    ''' <summary>A document linked to the task with that weight.</summary>
    Private Shared Function Deliverable(ByVal task As ISmObject, ByVal weight As Double) As ISmObject
        Dim doc As ISmObject = Engine.Add("Document", "TDM_ID", Unique("D"))
        ' A release or a process step adds the link record's CN_WEIGHT to the task's progress.
        task.LinkOneLevelEx(Engine.Session.MetaInfo.SmClassByName("PMS Documents Relation").ClassId, doc, HookEngine.Record("CN_WEIGHT", weight), Engine.Session.ObjectStore.DefaultBehavior)
        Return doc
    End Function

    <Fact>
    Public Sub AddingAScheduleAndATaskNamesCostsAndRootsThem()
        ' The schedule is added with no CN_PMS_ID and with project id 7, for which no project is
        ' made here. The asserts expect the typed name replaced by New Schedule, CN_COST taken
        ' from the additional cost and the root set to the schedule itself.
        Dim schedule As ISmObject = Engine.Add("Schedule", "CN_PMS_NAME", "typed", "CN_ADDITIONAL_COST", 250, "CN_PROJECT_ID", 7)
        Dim task As ISmObject = Hang(schedule, "CN_ADDITIONAL_COST", 40)

        Assert.Equal("New Schedule", schedule.Data.Value("CN_PMS_NAME"))
        Assert.Equal(250.0, schedule.Data.ValueAsDouble("CN_COST"))
        Assert.Equal(schedule.ObjectId, schedule.Data.ValueAsInteger("CN_REF_PMS_ID"))
        Assert.Equal(40.0, task.Data.ValueAsDouble("CN_COST"))
        Assert.Equal("01", task.Data.Value("CN_WBS_CODE"))
        Assert.Equal(schedule.ObjectId, task.Data.ValueAsInteger("CN_REF_PMS_ID"))
        ' The task takes its project, the 7 given above, from the schedule.
        Assert.Equal(7, task.Data.ValueAsInteger("CN_PROJECT_ID"))
        ' This reads the schedule again because it stops being a leaf only once the task is hung
        ' under it, after the in-memory copy was taken.
        Assert.False(Reread(schedule).Data.ValueAsBoolean("CN_IS_LEAF"))
    End Sub

    <Fact>
    Public Sub UpdatingATaskSetsItsTermAndCostsItFromTheAssignedUsers()
        Dim task As ISmObject = Hang(NewSchedule(), "CN_ADDITIONAL_COST", 100, "CN_PLAN_START", #3/2/2093#, "CN_PLAN_END", #3/6/2093#)
        Engine.Assign(task, NewUser(200), 50)
        Engine.Assign(task, NewUser(300), 50)

        ' Both updates use the same dates: the first prices the progress stored before it, the
        ' second the 50 the first one set.
        Assert.True(Engine.Update(task, "CN_PROGRESS", 50, "CN_RESULT_START", #3/2/2093#, "CN_RESULT_END", #3/5/2093#))
        Assert.True(Engine.Update(task, "CN_RESULT_START", #3/2/2093#, "CN_RESULT_END", #3/5/2093#))

        ' 4 days at progress 50: 4 * 50 * 50 * (200 + 300) / 10000 = 500, plus the additional 100.
        Assert.Equal(5.0, task.Data.ValueAsDouble("CN_TERM"))
        Assert.Equal(500.0, task.Data.ValueAsDouble("CN_LABOR_COST"))
        Assert.Equal(600.0, task.Data.ValueAsDouble("CN_COST"))
    End Sub

    <Theory>
    <InlineData("CN_PLAN_START", "CN_PLAN_END")>
    <InlineData("CN_RESULT_START", "CN_RESULT_END")>
    Public Sub AnEndBeforeItsStartIsRefused(ByVal startName As String, ByVal endName As String)
        ' Both date pairs are set, so either pair's stored end can be checked after the refusal.
        Dim task As ISmObject = Hang(NewSchedule(), "CN_PLAN_START", #3/2/2093#, "CN_PLAN_END", #3/6/2093#, "CN_RESULT_START", #3/2/2093#, "CN_RESULT_END", #3/6/2093#)

        ' For 9 March to 4 March, Update returns False and leaves the refusal text in
        ' Engine.Refusal.
        Assert.False(Engine.Update(task, startName, #3/9/2093#, endName, #3/4/2093#))

        Assert.Equal("End date can not be earlier than start date : ", Engine.Refusal)
        ' Reread, the database must still hold the old end, 6 March.
        Assert.Equal(#3/6/2093#, Reread(task).Data.Value(endName))
    End Sub

    <Fact>
    Public Sub ATaskNotStartedTakesANewPlanEnd()
        ' With no actual dates the task has not started, so its plan end may move; 2 to 6 March
        ' inclusive gives term 5.
        Dim task As ISmObject = Hang(NewSchedule(), "CN_PLAN_START", #3/2/2093#, "CN_PLAN_END", #3/4/2093#)

        Assert.True(Engine.Update(task, "CN_PLAN_END", #3/6/2093#))

        Assert.Equal(#3/6/2093#, task.Data.Value("CN_PLAN_END"))
        Assert.Equal(5.0, task.Data.ValueAsDouble("CN_TERM"))
    End Sub

    <Fact>
    Public Sub CostTakesTheStoredProgressAndNoNegativeAdditionalCost()
        ' Progress 40 is stored when the task is added, before the update under test.
        Dim task As ISmObject = Hang(NewSchedule(), "CN_PROGRESS", 40, "CN_PLAN_START", #3/2/2093#, "CN_PLAN_END", #3/3/2093#)
        Engine.Assign(task, NewUser(100), 100)

        Engine.Update(task, "CN_PROGRESS", 90, "CN_ADDITIONAL_COST", -5, "CN_RESULT_START", #3/2/2093#, "CN_RESULT_END", #3/3/2093#)

        ' 2 days * 40 (the progress before the update) * 100 * 100 / 10000 = 80.
        Assert.Equal(80.0, task.Data.ValueAsDouble("CN_LABOR_COST"))
        ' The -5 given is stored as 0, so the cost is the labor cost alone.
        Assert.Equal(0.0, task.Data.ValueAsDouble("CN_ADDITIONAL_COST"))
        Assert.Equal(80.0, task.Data.ValueAsDouble("CN_COST"))
        Assert.Equal(90.0, task.Data.ValueAsDouble("CN_PROGRESS"))
    End Sub

    <Fact>
    Public Sub ATaskUpdateRollsUpItsParents()
        Dim schedule As ISmObject = NewSchedule()
        ' The phase weighs 100 under the schedule, so the schedule rolls up to the same values as
        ' the phase; its children weigh 60 and 40, with plans 2 to 6 and 5 to 11 March.
        Dim phase As ISmObject = Hang(schedule, "CN_WEIGHT", 100)
        Dim first As ISmObject = Hang(phase, "CN_WEIGHT", 60, "CN_PLAN_START", #3/2/2093#, "CN_PLAN_END", #3/6/2093#)
        Hang(phase, "CN_WEIGHT", 40, "CN_PLAN_START", #3/5/2093#, "CN_PLAN_END", #3/11/2093#)

        Assert.True(Engine.Update(first, "CN_PROGRESS", 50, "CN_RESULT_START", #3/2/2093#, "CN_RESULT_END", #3/3/2093#))

        ' 2 to 11 March: 10 days; progress 60% * 50 + 40% * 0 = 30.
        For Each level In {Reread(phase), Reread(schedule)}
            Assert.Equal(#3/2/2093#, level.Data.Value("CN_PLAN_START"))
            Assert.Equal(#3/11/2093#, level.Data.Value("CN_PLAN_END"))
            ' Only the first child has actual dates, so both levels take its actual end, 3 March.
            Assert.Equal(#3/3/2093#, level.Data.Value("CN_RESULT_END"))
            Assert.Equal(10.0, level.Data.ValueAsDouble("CN_TERM"))
            Assert.Equal(30.0, level.Data.ValueAsDouble("CN_PROGRESS"))
        Next
        ' The phase has WBS code 01: the schedule's "pl" phase dates.
        Assert.Equal(#3/11/2093#, Reread(schedule).Data.Value("CN_PLAN_PL_E"))
    End Sub

    <Fact>
    Public Sub AScheduleUpdatePushesProjectAndRootToEveryNodeBelow()
        Dim schedule As ISmObject = NewSchedule()
        Dim phase As ISmObject = Hang(schedule, "CN_WEIGHT", 100)
        Dim task As ISmObject = Hang(phase, "CN_WEIGHT", 100, "CN_PLAN_START", #3/2/2093#, "CN_PLAN_END", #3/3/2093#, "CN_RESULT_START", #3/2/2093#, "CN_RESULT_END", #3/3/2093#)
        ' This project is linked to nothing; only its id is needed as the new CN_PROJECT_ID.
        Dim other As ISmObject = Engine.Add("Project", "CN_PROJECT_NO", Unique("P"))

        ' CN_REF_PMS_ID 12345 is pushed down as given, so the nodes take the value sent in the
        ' update, not the schedule's own id.
        Assert.True(Engine.Update(schedule, "CN_PROJECT_ID", other.ObjectId, "CN_REF_PMS_ID", 12345))

        For Each node In {phase, task}
            Assert.Equal(other.ObjectId, Reread(node).Data.ValueAsInteger("CN_PROJECT_ID"))
            Assert.Equal(12345, Reread(node).Data.ValueAsInteger("CN_REF_PMS_ID"))
        Next
    End Sub

    <Fact>
    Public Sub DeletingAScheduleRemovesItsTreeAssignmentsAndPrecedences()
        Dim schedule As ISmObject = NewSchedule()
        Dim phase As ISmObject = Hang(schedule)
        Dim first As ISmObject = Hang(phase)
        Dim second As ISmObject = Hang(phase)
        Engine.Assign(first, NewUser(100), 100)
        ' Second is given a finish-to-start precedence on first, written straight to the table.
        Engine.Session.DatabaseConnection.ExecSQL("insert into pms_prectask (cn_task_id, cn_reltask_id, cn_relation) values (@p0, @p1, 'FS')", second.ObjectId, first.ObjectId)
        Dim ids() As Integer = {schedule.ObjectId, phase.ObjectId, first.ObjectId, second.ObjectId}

        Assert.True(Engine.Delete(schedule))

        Assert.Equal(0, Engine.Count("select count(*) n from tn_pms where object_id = any (@p0)", ids))
        Assert.Equal(0, Engine.Count("select count(*) n from pms_taskuser where cn_task_id = any (@p0)", ids))
        ' Both columns are counted, so a precedence that only points at a deleted task must go
        ' too.
        Assert.Equal(0, Engine.Count("select count(*) n from pms_prectask where cn_task_id = any (@p0) or cn_reltask_id = any (@p0)", ids))
        Assert.Equal(0, Engine.Count("select count(*) n from pms_tree where par_object_id = any (@p0) or son_object_id = any (@p0)", ids))
    End Sub

    <Fact>
    Public Sub AnObjectWithoutChildrenIsDeletedAlone()
        Dim phase As ISmObject = Hang(NewSchedule())
        Dim task As ISmObject = Hang(phase)

        Assert.True(Engine.Delete(task))

        Assert.Null(Reread(task))
        Assert.NotNull(Reread(phase))
        ' The phase object is asked afresh for its children, which shows the link was removed
        ' along with the task.
        Assert.Equal(0, phase.RetrieveChildren(Nothing).Count)
    End Sub

    <Fact>
    Public Sub ANewRevisionTakesTheAssignmentsAndAnOlderRevisionIsRefused()
        Dim task As ISmObject = Hang(NewSchedule())
        ' The two assignments, with shares 60 and 40, are what the count on the new revision
        ' expects to find copied.
        Engine.Assign(task, NewUser(100), 60)
        Engine.Assign(task, NewUser(200), 40)

        Dim revision As ISmObject = Engine.NewRevision(task)

        Assert.Equal("b", revision.Data.Value("REVISION"))
        Assert.Equal(2, Engine.Count("select count(*) n from pms_taskuser where cn_task_id = @p0", revision.ObjectId))
        ' The original task is no longer the last revision, so a second NewRevision on it returns
        ' Nothing.
        Assert.Null(Engine.NewRevision(task))
        Assert.Equal("Current object is not last revision. Please check revision.", Engine.Refusal)
    End Sub

    <Fact>
    Public Sub MovingATaskCodesItUnderItsNewParentAndUnlinksTheOldOne()
        Dim schedule As ISmObject = NewSchedule()
        Dim first As ISmObject = Hang(schedule)
        Dim second As ISmObject = Hang(schedule)
        ' Hung under first, the task is coded 0101 before the move.
        Dim task As ISmObject = Hang(first, "CN_PLAN_START", #3/2/2093#, "CN_PLAN_END", #3/4/2093#)
        ' Second gets a child first, so the moved task becomes its second child.
        Hang(second)
        ' After a schedule is added the link checks apply (second passes them).
        Engine.Add("Schedule", "CN_PMS_ID", Unique("S"))

        Assert.True(Engine.LinkToParent(second, task))

        ' This is the second child (02) of the schedule's second child (02).
        Assert.Equal("0202", Reread(task).Data.Value("CN_WBS_CODE"))
        Dim parents As ISmObjects = task.RetrieveParents(Nothing)
        Assert.Equal(1, parents.Count)
        Assert.Equal(second.ObjectId, parents(0).ObjectId)
        ' Second's plan start comes from the moved task's 2 March.
        Assert.Equal(#3/2/2093#, Reread(second).Data.Value("CN_PLAN_START"))
    End Sub

    <Theory>
    <InlineData(3, True, "You cannot change WBS of Released status.")>
    <InlineData(4, True, "You cannot change WBS of Obsoleted status.")>
    <InlineData(1, False, Nothing)>
    Public Sub NothingIsHungUnderAReleasedOrObsoleteParentOrOneWithoutProject(ByVal state As Integer, ByVal withProject As Boolean, ByVal message As String)
        ' Project id 1 is used for the released and obsolete cases and -1 for the state-1 case,
        ' which is refused for lacking a project.
        Dim parent As ISmObject = Engine.Add("Task", "CN_PMS_ID", Unique("T"), "STATE", state, "CN_PROJECT_ID", If(withProject, 1, -1))
        Dim task As ISmObject = Engine.Add("Task", "CN_PMS_ID", Unique("T"))
        ' The schedule added last keeps the link from coming right after a task's add, which would
        ' skip the checks.
        Engine.Add("Schedule", "CN_PMS_ID", Unique("S"))

        Assert.False(Engine.LinkToParent(parent, task))

        ' The state-1 case has no message to compare.
        If message IsNot Nothing Then Assert.Equal(message, Engine.Refusal)
        Assert.Equal(0, task.RetrieveParents(Nothing).Count)
    End Sub

    <Fact>
    Public Sub RightAfterATaskIsAddedItsLinkSkipsTheChecks()
        Dim released As ISmObject = Engine.Add("Task", "CN_PMS_ID", Unique("T"), "STATE", 3)
        Dim task As ISmObject = Engine.Add("Task", "CN_PMS_ID", Unique("T"))

        ' The link comes straight after the task's add, so the parent's released state is not
        ' checked.
        Assert.True(Engine.LinkToParent(released, task))
    End Sub

    <Fact>
    Public Sub UnlinkingATaskRemovesTheLinkAndRollsItsOldParentUpFromTheChildrenItKeeps()
        Dim schedule As ISmObject = NewSchedule()
        Dim phase As ISmObject = Hang(schedule, "CN_WEIGHT", 100)
        Dim group As ISmObject = Hang(phase, "CN_WEIGHT", 100)
        ' The first child weighs 50, is at progress 100 and is planned 2 to 6 March; the task hung
        ' next ends on 11 March.
        Hang(group, "CN_WEIGHT", 50, "CN_PROGRESS", 100, "CN_PLAN_START", #3/2/2093#, "CN_PLAN_END", #3/6/2093#)
        Dim task As ISmObject = Hang(group, "CN_WEIGHT", 50, "CN_PLAN_START", #3/2/2093#, "CN_PLAN_END", #3/11/2093#)
        Assert.Equal(#3/11/2093#, Reread(schedule).Data.Value("CN_PLAN_END"))

        ' After the unlink every level rolls up from the first child alone: end 6 March and
        ' progress 50 * 100 / 100 = 50, so the removed child's weight is not handed to the one
        ' that stays.
        Assert.True(Engine.UnlinkFromParent(group, task))

        Assert.Equal(0, task.RetrieveParents(Nothing).Count)
        For Each level In {Reread(group), Reread(phase), Reread(schedule)}
            Assert.Equal(#3/6/2093#, level.Data.Value("CN_PLAN_END"))
            Assert.Equal(50.0, level.Data.ValueAsDouble("CN_PROGRESS"))
        Next
    End Sub

    <Fact>
    Public Sub RenamingAProjectRenamesItsSchedule()
        Dim project As ISmObject = Nothing
        Dim schedule As ISmObject = NewSchedule(project)

        Assert.True(Engine.Update(project, "CN_PROJECT_NM", "Renamed project"))

        Assert.Equal("Renamed project", Reread(schedule).Data.Value("CN_PMS_NAME"))
    End Sub

    <Fact>
    Public Sub ReleasingADocumentRaisesItsTasksProgressDatesAndCost()
        Dim phase As ISmObject = Hang(NewSchedule(), "CN_WEIGHT", 100)
        ' The task started yesterday at progress 80 and has no actual end.
        Dim task As ISmObject = Hang(phase, "CN_WEIGHT", 100, "CN_PROGRESS", 80, "CN_RESULT_START", Today.AddDays(-1))
        Engine.Assign(task, NewUser(100), 100)

        Engine.Release(Deliverable(task, 30))

        task = Reread(task)
        ' 80 + 30, at most 100; 2 days * 100 * 100 * 100 / 10000 = 200.
        Assert.Equal(100.0, task.Data.ValueAsDouble("CN_PROGRESS"))
        Assert.Equal(Today.AddDays(-1), task.Data.Value("CN_RESULT_START"))
        Assert.Equal(Today, CDate(task.Data.Value("CN_RESULT_END")).Date)
        Assert.Equal(200.0, task.Data.ValueAsDouble("CN_COST"))
        ' The phase takes the task's 100 at weight 100.
        Assert.Equal(100.0, Reread(phase).Data.ValueAsDouble("CN_PROGRESS"))
    End Sub

    <Theory>
    <InlineData(3, 3, -2)>
    <InlineData(0, 1, 0)>
    Public Sub ReleasingForATaskNotStartedStartsItItsTermBeforeToday(ByVal term As Integer, ByVal termAfter As Integer, ByVal startDay As Integer)
        ' The task has only a term and no actual dates, so it has not started when its document is
        ' released.
        Dim task As ISmObject = Hang(NewSchedule(), "CN_TERM", term)

        ' The start is set term − 1 days before today: term 3 starts two days back, while term 0
        ' starts today and becomes term 1.
        Engine.Release(Deliverable(task, 10), spw:=True)

        task = Reread(task)
        Assert.Equal(Today.AddDays(startDay), CDate(task.Data.Value("CN_RESULT_START")).Date)
        Assert.Equal(CDbl(termAfter), task.Data.ValueAsDouble("CN_TERM"))
        ' Progress is the document's weight of 10, added to none.
        Assert.Equal(10.0, task.Data.ValueAsDouble("CN_PROGRESS"))
    End Sub

    <Fact>
    Public Sub RetrievingDocumentsLeavesOutTheSecurityDocuments()
        Dim open As ISmObject = Engine.Add("Document", "TDM_ID", Unique("D"))
        ' CN_SECURITY is set at the add, so no update is involved.
        Dim secret As ISmObject = Engine.Add("Document", "TDM_ID", Unique("D"), "CN_SECURITY", True)

        ' Secret is passed first, so the one record left must be the open document's, checked by
        ' id and TDM_ID.
        Dim list As SmRecordList = Engine.RetrieveDocuments(secret, open)

        Assert.Equal(1, list.RecordCount)
        Assert.Equal(open.ObjectId, list.ValueAsInteger("OBJECT_ID", 0))
        Assert.Equal(open.Data.Value("TDM_ID"), list.Value("TDM_ID", 0))
    End Sub

    <Fact>
    Public Sub SendingAProcessSetsProgressFromTheWeightsAndTheNodeReached()
        Dim task As ISmObject = Hang(NewSchedule())
        Dim drawing As ISmObject = Deliverable(task, 30)
        Deliverable(task, 40)
        Dim process As ISmObject = Engine.NewProcess(Unique("F"), drawing, "Start", "Check")
        Dim seen As New List(Of Double)
        Dim look As Action = Sub() seen.Add(Reread(task).Data.ValueAsDouble("CN_PROGRESS"))

        ' Each Send calls look twice, so two sends give the four values below.
        Engine.Send(process, look)
        Engine.Send(process, look)

        ' At Start: the drawing's 30 * 0.25 (the other document is in no process), then OnSendAfter's (30 + 40) * 0.25;
        ' at Check: 30 * 0.5, then 0 (OnSendAfter counts the Start node only).
        Assert.Equal({8.0, 18.0, 15.0, 0.0}, seen)
        Assert.Equal(Today, CDate(Reread(task).Data.Value("CN_RESULT_END")).Date)
    End Sub

    <Theory>
    <InlineData("Project Manager,Project Leader", "Project Leader")>
    <InlineData("PMS Engineer", "NULL")>
    Public Sub LoginStoresTheFirstGroupOfAUserInTwo(ByVal groups As String, ByVal role As String)
        Dim login As String = Unique("u")
        ' The comma list is split into AddUser's group arguments; the rate is 0 because no cost is
        ' figured here.
        Engine.AddUser(login, "pw", 0, groups.Split(","c))

        Dim session As ISmSession = New HookEngine(login, "pw").Session

        ' Two groups give Project Leader, the second group as listed; one group gives the text
        ' NULL, not Nothing.
        Assert.Equal(role, session.Engine.GlobalData.Value("GROUP_ROLE"))
    End Sub
End Class
