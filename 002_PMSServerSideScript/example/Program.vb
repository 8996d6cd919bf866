' Runs 002's server hooks through HookEngine (SmarTeam's hook engine played over the stand-in) on a schedule of its
' own: a project with a schedule, phases and tasks with dates, users with daily rates and shares, documents linked to
' tasks and a flow process. Each step prints what the hooks answered and what then stands in the database.
' Needs the database running (db/start).
Module Program
    ''' <summary>
    ''' Show, Parents and NewId all use this field, and it is only set at the start of Main, so none
    ''' of them may run before Main has logged admin in.
    ''' </summary>
    Private Engine As HookEngine

    ''' <summary>Prints the object's values as they now stand in the database.</summary>
    Private Sub Show(ByVal label As String, ByVal obj As ISmObject, ByVal ParamArray names() As String)
        ' Rereads the object by class and id, so the line shows what the hooks left in the
        ' database rather than the values held in obj; a deleted object comes back as Nothing.
        Dim fresh As ISmObject = Engine.Session.ObjectStore.RetrieveObject(obj.ClassId, obj.ObjectId)
        If fresh Is Nothing Then
            Console.WriteLine("  " & label & ": gone")
            Return
        End If
        Dim text As String = "  " & label & ":"
        For Each name In names
            Dim v As Object = fresh.Data.Value(name)
            ' Dates print as the day only, e.g. 2024-03-04, and a missing value prints as null.
            If TypeOf v Is Date Then v = CDate(v).ToString("yyyy-MM-dd")
            text &= " " & name & "=" & If(v Is Nothing, "null", CStr(v))
        Next
        Console.WriteLine(text)
    End Sub

    Private Function Parents(ByVal obj As ISmObject) As String
        Dim list As ISmObjects = obj.RetrieveParents(Nothing)
        Dim names As New List(Of String)
        For i As Integer = 0 To list.Count - 1
            names.Add(CStr(list(i).Data.Value("CN_PMS_NAME")))
        Next
        Return String.Join(", ", names)
    End Function

    Private Function NewId() As String
        ' Each call increments the global sequence named PMS Id, so every schedule and task added
        ' with it gets a CN_PMS_ID of its own.
        Return CStr(Engine.Session.ObjectStore.Sequences.ItemByName("PMS Id").IncrementGlobal())
    End Function

    Sub Main()
        ' The clock time as HHmmss is appended to logins and TDM_IDs, so runs started at different
        ' seconds do not add duplicates.
        Dim run As String = Date.Now.ToString("HHmmss")
        Dim behavior As ISmBehavior
        Console.WriteLine("1. Login (After_OnLogin) of the engine's user, admin, in no group:")
        Engine = New HookEngine("admin", "admin")
        behavior = Engine.Session.ObjectStore.DefaultBehavior
        Console.WriteLine("  GROUP_ROLE=" & CStr(Engine.Session.Engine.GlobalData.Value("GROUP_ROLE")))
        ' AddUser takes login, password, daily rate and then any number of groups. The login test
        ' expects GROUP_ROLE Project Leader for kim's two groups and NULL for a user in one group.
        Dim kim As ISmObject = Engine.AddUser("kim" & run, "kim", 200, "Project Manager", "Project Leader")
        Dim lee As ISmObject = Engine.AddUser("lee" & run, "lee", 300, "PMS Engineer")
        Console.WriteLine("    Login of kim" & run & ", in two groups:")
        Dim kimEngine As New HookEngine("kim" & run, "kim")
        Console.WriteLine("  GROUP_ROLE=" & CStr(kimEngine.Session.Engine.GlobalData.Value("GROUP_ROLE")))

        Dim project As ISmObject = Engine.Add("Project", "TDM_ID", "PRJ-" & run, "CN_PROJECT_NO", "PRJ-" & run, "CN_PROJECT_NM", "Example project")

        Console.WriteLine("2. Add a schedule (Before/After_Add_PMS) to the project:")
        ' By the tests, CN_COST starts from the additional cost (1000 here) and CN_REF_PMS_ID
        ' becomes the schedule's own object id.
        Dim schedule As ISmObject = Engine.Add("Schedule", "CN_PMS_ID", NewId(), "CN_PMS_NAME", "typed name", "CN_PROJECT_ID", project.ObjectId, "CN_ADDITIONAL_COST", 1000)
        project.LinkOneLevelEx(0, schedule, Nothing, behavior)
        Show("schedule " & schedule.ObjectId, schedule, "CN_PMS_NAME", "CN_COST", "CN_REF_PMS_ID", "CN_PROJECT_ID")
        Console.WriteLine("   Phases and tasks, each hung under its parent (Before/After_Add_PMSTree):")
        Dim design As ISmObject = Engine.Add("Task", "CN_PMS_ID", NewId(), "CN_PMS_NAME", "Design", "CN_WEIGHT", 60)
        ' Linking runs the tree hooks, which code the child by its place under the parent; the
        ' tests expect 01 for a schedule's first child and 0202 for the second child of its
        ' second.
        Engine.LinkToParent(schedule, design)
        Dim build As ISmObject = Engine.Add("Task", "CN_PMS_ID", NewId(), "CN_PMS_NAME", "Build", "CN_WEIGHT", 40)
        Engine.LinkToParent(schedule, build)
        Dim spec As ISmObject = Engine.Add("Task", "CN_PMS_ID", NewId(), "CN_PMS_NAME", "Spec", "CN_WEIGHT", 50, "CN_ADDITIONAL_COST", 100,
                                           "CN_PLAN_START", #3/4/2024#, "CN_PLAN_END", #3/8/2024#)
        Engine.LinkToParent(design, spec)
        Dim review As ISmObject = Engine.Add("Task", "CN_PMS_ID", NewId(), "CN_PMS_NAME", "Review", "CN_WEIGHT", 50,
                                             "CN_PLAN_START", #3/11/2024#, "CN_PLAN_END", #3/15/2024#)
        Engine.LinkToParent(design, review)
        Dim code As ISmObject = Engine.Add("Task", "CN_PMS_ID", NewId(), "CN_PMS_NAME", "Code", "CN_WEIGHT", 100, "CN_TERM", 3,
                                           "CN_PLAN_START", #3/18/2024#, "CN_PLAN_END", #3/29/2024#)
        Engine.LinkToParent(build, code)
        For Each t In {design, build, spec, review, code}
            Show("task " & t.ObjectId, t, "CN_PMS_NAME", "CN_WBS_CODE", "CN_IS_LEAF", "CN_REF_PMS_ID", "CN_PROJECT_ID", "CN_COST")
        Next
        ' Arguments are task, user and share in percent; these shares and the daily rates feed the
        ' labor cost.
        Engine.Assign(spec, kim, 50)
        Engine.Assign(spec, lee, 50)
        Engine.Assign(code, lee, 100)

        Console.WriteLine("3. Update a task (Before_Update_PMS): end before start")
        ' An end of 4 March with a start of 8 March is refused, so the stored dates stay 4 to 8
        ' March, and those are what Show prints.
        Engine.Update(spec, "CN_PLAN_START", #3/8/2024#, "CN_PLAN_END", #3/4/2024#)
        Show("Spec", spec, "CN_PLAN_START", "CN_PLAN_END")
        Console.WriteLine("   progress 50 with actual dates 4 to 7 March, then the same dates again (kim 200/day, lee 300/day, 50% each):")
        ' Labor cost uses the progress stored before the update, so only the repeat prices the 50:
        ' 4 days * 50 * 50 * (200 + 300) / 10000 = 500, plus the additional 100, gives 600.
        Engine.Update(spec, "CN_PROGRESS", 50, "CN_RESULT_START", #3/4/2024#, "CN_RESULT_END", #3/7/2024#)
        Show("Spec", spec, "CN_TERM", "CN_PROGRESS", "CN_LABOR_COST", "CN_COST")
        Engine.Update(spec, "CN_RESULT_START", #3/4/2024#, "CN_RESULT_END", #3/7/2024#)
        Show("Spec", spec, "CN_TERM", "CN_PROGRESS", "CN_LABOR_COST", "CN_COST")

        Console.WriteLine("4. Roll-up after that update (After_Update_Task):")
        ' Design takes plan 4 to 15 March from Spec and Review, and progress 50% * 50 + 50% * 0 =
        ' 25; the schedule then gets 60% * 25 = 15 from Design and nothing from Build.
        For Each t In {design, schedule}
            Show(CStr(t.Data.Value("CN_PMS_NAME")), t, "CN_PLAN_START", "CN_PLAN_END", "CN_RESULT_START", "CN_RESULT_END", "CN_TERM", "CN_PROGRESS")
        Next
        ' Design holds WBS code 01, so these schedule fields carry Design's dates.
        Show("schedule, phase 01", schedule, "CN_PLAN_PL_S", "CN_PLAN_PL_E", "CN_ACTUAL_PL_S", "CN_ACTUAL_PL_E")

        Console.WriteLine("5. Update the schedule (After_Update_Schedule): another project for the whole tree:")
        Dim project2 As ISmObject = Engine.Add("Project", "TDM_ID", "PRJ2-" & run, "CN_PROJECT_NM", "Second project")
        ' The new CN_PROJECT_ID is written to every node below the schedule, so each line below
        ' should show project2's id.
        Engine.Update(schedule, "CN_PROJECT_ID", project2.ObjectId)
        For Each t In {schedule, design, spec, review, build, code}
            Show(CStr(t.Data.Value("CN_PMS_NAME")), t, "CN_PROJECT_ID", "CN_REF_PMS_ID")
        Next

        Console.WriteLine("6. WBS links: a second schedule (no project yet), a released and an obsolete phase:")
        Dim other As ISmObject = Engine.Add("Schedule", "CN_PMS_ID", NewId())
        Dim released As ISmObject = Engine.Add("Task", "CN_PMS_ID", NewId(), "CN_PMS_NAME", "Released phase", "STATE", 3, "CN_PROJECT_ID", project.ObjectId)
        Dim obsolete As ISmObject = Engine.Add("Task", "CN_PMS_ID", NewId(), "CN_PMS_NAME", "Obsolete phase", "STATE", 4, "CN_PROJECT_ID", project.ObjectId)
        ' This last add keeps the links below from coming right after a task's add, which the
        ' tests show skips the link checks.
        Engine.Add("Schedule", "CN_PMS_ID", NewId())
        Console.WriteLine("   Review hung under each of them, then moved from Design to Build:")
        ' The tests refuse a released parent, an obsolete one and one without a project, so Review
        ' keeps Design as its only parent until the move.
        Engine.LinkToParent(released, review)
        Engine.LinkToParent(obsolete, review)
        Engine.LinkToParent(other, review)
        ' This is a move: the Design link goes, Review becomes Build's second child (0202), and
        ' Build widens to cover Review's 11 to 15 March along with Code's dates.
        Engine.LinkToParent(build, review)
        Show("Review", review, "CN_WBS_CODE", "CN_PROJECT_ID", "CN_REF_PMS_ID")
        Console.WriteLine("  Review's parents: " & Parents(review))
        Show("Build", build, "CN_PLAN_START", "CN_PLAN_END", "CN_TERM", "CN_PROGRESS")
        Console.WriteLine("   Code unlinked from Build (Before_Delete_PMSTree hands Build on to After_Delete_PMSTree's roll-up):")
        Engine.UnlinkFromParent(build, code)
        ' Before_Delete_PMSTree leaves the old parent's id in M1PAR_OBJECT_ID, so it is printed
        ' next to Build's id for comparison.
        Console.WriteLine("  Code's parents: " & Parents(code) & "; M1PAR_OBJECT_ID=" & CStr(Engine.Session.GlobalData.Value("M1PAR_OBJECT_ID")) & " (Build " & build.ObjectId & ")")
        Engine.LinkToParent(build, code)

        Console.WriteLine("7. Rename the project (After_Update_Pjt):")
        Engine.Update(project, "CN_PROJECT_NM", "Example project, renamed")
        Show("schedule", schedule, "CN_PMS_NAME")

        Console.WriteLine("8. Release documents linked to tasks (After_Release_Doc, SPW_After_Release_Doc):")
        ' The link record's CN_WEIGHT is what a release or a flow step adds to the task's
        ' progress.
        Dim docRel As Integer = Engine.Session.MetaInfo.SmClassByName("PMS Documents Relation").ClassId
        Dim drawing As ISmObject = Engine.Add("Document", "TDM_ID", "DOC-A-" & run, "TDM_DESCRIPTION", "Spec drawing")
        Dim notes As ISmObject = Engine.Add("Document", "TDM_ID", "DOC-B-" & run, "TDM_DESCRIPTION", "Spec notes")
        Dim listing As ISmObject = Engine.Add("Document", "TDM_ID", "DOC-C-" & run, "TDM_DESCRIPTION", "Code listing")
        spec.LinkOneLevelEx(docRel, drawing, HookEngine.Record("CN_WEIGHT", 30), behavior)
        spec.LinkOneLevelEx(docRel, notes, HookEngine.Record("CN_WEIGHT", 40), behavior)
        code.LinkOneLevelEx(docRel, listing, HookEngine.Record("CN_WEIGHT", 60), behavior)
        ' A release adds the weight to progress, capped at 100, sets the actual end to today and
        ' recosts the task: Spec goes from 50 to 80, and Design, holding Spec alone at weight 50,
        ' to 40.
        Engine.Release(drawing)
        Show("Spec", spec, "CN_PROGRESS", "CN_RESULT_START", "CN_RESULT_END", "CN_TERM", "CN_LABOR_COST", "CN_COST")
        Show("Design", design, "CN_RESULT_START", "CN_RESULT_END", "CN_PROGRESS")
        ' True picks the SPW hook. The tests expect a task that has not started to begin term − 1
        ' days before today (term 3 means two days back) and to take the weight, here 60, as its
        ' progress.
        Engine.Release(listing, True)
        Show("Code", code, "CN_PROGRESS", "CN_RESULT_START", "CN_RESULT_END", "CN_TERM", "CN_LABOR_COST", "CN_COST")
        Show("Build", build, "CN_RESULT_START", "CN_RESULT_END", "CN_PROGRESS")

        Console.WriteLine("9. A flow process on the drawing (OnSendBefore/OnSendAfter); Spec's documents: drawing 30, notes 40:")
        Dim process As ISmObject = Engine.NewProcess("Drawing approval " & run, drawing, "Start", "Check", "Approve", "Release")
        Dim shown As Action = Sub() Show("Spec", spec, "CN_PROGRESS", "CN_RESULT_START", "CN_RESULT_END")
        ' The process test collects four values from two sends, so shown runs twice per Send.
        Engine.Send(process, shown)
        Engine.Send(process, shown)

        Console.WriteLine("10. Lifecycle: a new revision of Spec (Before/After_LifeCycle_PMS), then the old one again:")
        ' The tests expect revision b, with Spec's assignments (kim and lee) copied onto it.
        Dim spec2 As ISmObject = Engine.NewRevision(spec)
        Show("Spec's new revision", spec2, "REVISION", "PAR_REVISION", "CN_PMS_ID")
        Console.WriteLine("  its assignments: " & Engine.Count("select count(*) n from pms_taskuser where cn_task_id = @p0", spec2.ObjectId))
        ' Spec is no longer the last revision, so this call is refused and returns Nothing.
        Engine.NewRevision(spec)

        Console.WriteLine("11. Delete the first schedule (Instead_Delete_PMS) with its tree, assignments and precedences:")
        ' A finish-to-start precedence is written straight to the table, so the delete has one to
        ' remove.
        Engine.Session.DatabaseConnection.ExecSQL("insert into pms_prectask (cn_task_id, cn_reltask_id, cn_relation) values (@p0, @p1, 'FS')", review.ObjectId, spec.ObjectId)
        Dim ids() As Integer = {schedule.ObjectId, design.ObjectId, spec.ObjectId, review.ObjectId, build.ObjectId, code.ObjectId}
        ' Each call reruns the four counts over the first tree's ids, which are passed as one
        ' array parameter.
        Dim counts As Func(Of String) = Function() "objects " & Engine.Count("select count(*) n from tn_pms where object_id = any (@p0)", ids) &
                                                   ", assignments " & Engine.Count("select count(*) n from pms_taskuser where cn_task_id = any (@p0)", ids) &
                                                   ", precedences " & Engine.Count("select count(*) n from pms_prectask where cn_task_id = any (@p0)", ids) &
                                                   ", tree links " & Engine.Count("select count(*) n from pms_tree where par_object_id = any (@p0) or son_object_id = any (@p0)", ids)
        Console.WriteLine("  before: " & counts())
        Engine.Delete(schedule)
        Console.WriteLine("  after: " & counts())

        Console.WriteLine("12. Retrieve the three documents (After_DocsRetrieve), the notes marked as a security document:")
        ' The flag is written with UpdateEx, not Engine.Update; RetrieveDocuments should then list
        ' only the drawing and the listing.
        notes.Data.Value("CN_SECURITY") = True
        notes.UpdateEx(behavior)
        Dim docs As SmRecordList = Engine.RetrieveDocuments(drawing, notes, listing)
        For i As Integer = 0 To docs.RecordCount - 1
            Console.WriteLine("  " & CStr(docs.Value("TDM_ID", i)))
        Next
    End Sub
End Module
