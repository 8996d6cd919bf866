' The task pages as the site serves them: the task sheet (TaskAttrib), its location dialog (TaskInfoCall,
' TaskInfo), the frame page (TaskSetting), the search dialogs for deliverables and sub-projects (TaskLinkOutput,
' TaskLinkSubProject), the sub-project and deliverable lists (Pms_Outputs_SubProject, RetrieveOutputs) and the
' precedence dialog with its loop check (PrecRelation).
Imports System.Text.RegularExpressions
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports Xunit

''' <summary>
''' A project with Ann (Design) and Bo (Test) and a schedule, Plan, from 1 March to 31 May 2090: Design (01) over Spec
''' (0101, 10 days, on time) and Review (0102, 8 days, finished early), Manual (02, after Spec, half done), Build (03, after
''' Review, 40% and late) and Test (04, after Build). Ann does Spec, half of Review and Manual, and Test; Bo the other half of
''' Review and Manual, and Build.
''' </summary>
Friend Class TaskPlan
    ''' <summary>
    ''' Each object of the plan is kept so tests can pass its ids to the pages and compare what they
    ''' show; each new plan makes new objects, so each test gets rows of its own.
    ''' </summary>
    Public ReadOnly Project, Ann, Bo, Schedule, Design, Spec, Review, Manual, Build, Test As ISmObject

    ''' <summary>
    ''' Project and Schedule are made first because Task writes both ids into every task; the
    ''' assignment and precedence rows come last because they need the ids of all tasks and users.
    ''' </summary>
    Public Sub New()
        Project = Add("Project", "CN_PROJECT_NO", Unique("P"), "CN_PROJECT_NM", "Plan project")
        Ann = Add("Users", "LOGIN", Unique("ann"), "FIRST_NAME", "Ann", "LAST_NAME", "Lee", "USER_DIVISION", "Design", "USER_TITLE", "Engineer", "USER_EMAIL", "ann@example.com")
        Bo = Add("Users", "LOGIN", Unique("bo"), "FIRST_NAME", "Bo", "LAST_NAME", "Park", "USER_DIVISION", "Test", "USER_TITLE", "Tester")
        Link("Project Users Relation", Project, Ann)
        Link("Project Users Relation", Project, Bo)
        Schedule = Add("Schedule", "CN_PMS_ID", Unique("S"), "CN_PMS_NAME", "Plan", "CN_PROJECT_ID", Project.ObjectId,
                       "CN_PLAN_START", #3/1/2090#, "CN_PLAN_END", #5/31/2090#, "CN_RESULT_START", #3/1/2090#, "CN_TERM", 66)
        Link("PMS Projects Relation", Project, Schedule)
        ' Design hangs under the schedule, Spec and Review under Design, and the other three under
        ' the schedule, which gives the WBS tree the pages draw; the last two dates are the actual
        ' ones, left as Nothing for Test.
        Design = Task(Schedule, "01", "Design", #3/1/2090#, #3/20/2090#, 18, 100, #3/1/2090#, #3/18/2090#)
        Spec = Task(Design, "0101", "Spec", #3/1/2090#, #3/10/2090#, 10, 100, #3/1/2090#, #3/10/2090#)
        Review = Task(Design, "0102", "Review", #3/13/2090#, #3/20/2090#, 6, 100, #3/13/2090#, #3/18/2090#)
        Manual = Task(Schedule, "02", "Manual", #3/11/2090#, #4/10/2090#, 20, 50, #3/11/2090#, #4/10/2090#)
        Build = Task(Schedule, "03", "Build", #3/21/2090#, #4/30/2090#, 30, 40, #3/21/2090#, #5/5/2090#)
        Test = Task(Schedule, "04", "Test", #5/1/2090#, #5/31/2090#, 20, 0, Nothing, Nothing)
        ' Parameters p0 to p4 are the five leaf tasks and p5 and p6 the two users; each row is
        ' task, user, rate and delegate flag, and the rates of each task add up to 100, split 50
        ' and 50 for Review and Manual.
        Sql("insert into pms_taskuser values (@p0, @p5, 100, 'Y'), (@p1, @p5, 50, 'Y'), (@p1, @p6, 50, 'N'), (@p2, @p5, 50, 'Y'), (@p2, @p6, 50, 'N'), " &
            "(@p3, @p6, 100, 'Y'), (@p4, @p5, 100, 'Y')", Spec.ObjectId, Review.ObjectId, Manual.ObjectId, Build.ObjectId, Test.ObjectId, Ann.ObjectId, Bo.ObjectId)
        ' Each row is task, predecessor and relation kind: Review and Manual follow Spec, Build
        ' follows Review and Test follows Build, so Test reaches Spec through three rows.
        Sql("insert into pms_prectask values (@p0, @p1, 'FS'), (@p2, @p1, 'FS'), (@p3, @p0, 'FS'), (@p4, @p3, 'FS')",
            Review.ObjectId, Spec.ObjectId, Manual.ObjectId, Build.ObjectId, Test.ObjectId)
    End Sub

    ''' <summary>
    ''' Each task gets a unique id but the given WBS code, records the project and the schedule
    ''' whatever its parent, and hangs under the parent passed; the result dates are Object so
    ''' Nothing can be stored.
    ''' </summary>
    Private Function Task(ByVal Parent As ISmObject, ByVal Code As String, ByVal Name As String, ByVal Start As Date, ByVal Finish As Date,
                          ByVal Term As Integer, ByVal Progress As Integer, ByVal ResultStart As Object, ByVal ResultEnd As Object) As ISmObject
        Dim t = Add("Task", "CN_PMS_ID", Unique("T"), "CN_WBS_CODE", Code, "CN_PMS_NAME", Name, "CN_PROJECT_ID", Project.ObjectId, "CN_REF_PMS_ID", Schedule.ObjectId,
                    "CN_PLAN_START", Start, "CN_PLAN_END", Finish, "CN_TERM", Term, "CN_PROGRESS", Progress, "CN_RESULT_START", ResultStart, "CN_RESULT_END", ResultEnd)
        Hang(Parent, t)
        Return t
    End Function

    Public Shared Function Ids(ByVal o As ISmObject) As String
        Return "oid=" & o.ObjectId & "&cid=" & o.ClassId
    End Function
End Class

Public Class TaskPagesTests

    <Fact>
    Public Sub TaskAttribShowsTheTaskItsPlaceInTheWbsItsOperatorsAndPredecessors()
        Dim Plan As New TaskPlan

        Dim Page = New SiteClient().Get("TaskAttrib.aspx", TaskPlan.Ids(Plan.Review) & "&nb=Tasks")

        Assert.Equal("Tasks>Task Attribute", Page.Text("lblPageNav"))
        ' Collapsing the whitespace before each tag puts the sheet on one line with adjacent
        ' cells, so the pattern can require each value right after its heading; Review is at 100
        ' percent, so its status reads Completion.
        Assert.Matches("TASK NAME</td><td[^>]*>Review</td>.*PLAN START DATE</td><td[^>]*>3/13/2090</td>.*" &
                       "ACTUAL END DATE</td><td[^>]*>3/18/2090</td>.*STATUS</td><td[^>]*>Completion</td>", Regex.Replace(Page.Body, "\s+<", "<"))
        Assert.Equal("Completed", Page.Text("lblMsg"))
        ' The tree shows each node as name and progress and marks the passed task as selected; the
        ' icon is optional and line feeds are removed because the dot does not match them.
        Assert.Matches("Plan</a>.*Design 100</a>.*class=""selected""[^>]*>(<img[^>]*>)?<a[^>]*>Review 100</a>", Page.Text("tvWBS").Replace(vbLf, ""))
        ' The operator row lists the assigned user with the rate from pms_taskuser, then the
        ' user's division and email.
        Assert.Matches("Lee,Ann</td><td[^>]*>50</td><td[^>]*>Design</td>.*ann@example.com", Regex.Replace(Page.Text("tblOperator"), "\s+<", "<"))
        ' The predecessor row calls fnLinkURL with the predecessor's object and class ids, then
        ' shows its name, the relation kind and its plan start written year first.
        Assert.Matches("fnLinkURL\(" & Plan.Spec.ObjectId & "," & Plan.Spec.ClassId & "\)"".*Spec</td><td[^>]*>FS</td><td[^>]*>2090-03-01</td>", Regex.Replace(Page.Text("tblPrecedence"), "\s+<", "<"))
    End Sub

    <Fact>
    Public Sub TaskAttribListsAPredecessorNotStartedYetWithoutActualDates()
        ' Neither task has progress or actual dates, so the row must show progress 0 and two empty
        ' actual-date cells, and no DBNull text may reach the page.
        Dim Before = Add("Task", "CN_PMS_NAME", "Draft", "CN_PLAN_START", #5/1/2090#, "CN_PLAN_END", #5/31/2090#, "CN_TERM", 20)
        Dim Task = Add("Task", "CN_PMS_NAME", "Print")
        Sql("insert into pms_prectask values (@p0, @p1, 'FS')", Task.ObjectId, Before.ObjectId)

        Dim Page = New SiteClient().Get("TaskAttrib.aspx", TaskPlan.Ids(Task))

        Assert.DoesNotContain("DBNull", Page.Body)
        Assert.Matches("Draft</td><td[^>]*>FS</td><td[^>]*>2090-05-01</td><td[^>]*>2090-05-31</td><td[^>]*>20</td><td[^>]*>0</td><td[^>]*></td><td[^>]*></td>",
                       Regex.Replace(Page.Text("tblPrecedence"), "\s+<", "<"))
    End Sub

    ''' <summary>
    ''' Status follows progress alone: 0 is Not Started, 40 In Progress, 100 Completion. The message
    ''' compares today with the plan start before the task starts and with the plan end while it
    ''' runs: 3 days ahead gives 3days are left, 0 gives today, 5 days back gives 5days have past.
    ''' </summary>
    <Theory>
    <InlineData(0, 3, 9, "Not Started", "Progress is acceptable. 3days are left until the plan start date.")>
    <InlineData(0, 0, 9, "Not Started", "You should start this task today!")>
    <InlineData(0, -5, 9, "Not Started", "Warning! 5days have past since the plan start date.")>
    <InlineData(40, -5, 2, "In Progress", "Progress is acceptable. 2days are left until the plan end date.")>
    <InlineData(40, -9, 0, "In Progress", "You should finish this task no later than today!")>
    <InlineData(40, -9, -4, "In Progress", "Warning! 4days have past since the plan end date.")>
    <InlineData(100, -9, -4, "Completion", "Completed")>
    Public Sub TaskAttribTellsTheStatusFromProgressAndThePlanDatesAgainstToday(ByVal Progress As Integer, ByVal StartIn As Integer, ByVal EndIn As Integer, ByVal Status As String, ByVal Message As String)
        ' Plan dates are offsets from Today, so each case keeps its distance to today whenever the
        ' test runs.
        Dim Task = Add("Task", "CN_PMS_NAME", "Dated", "CN_PROGRESS", Progress, "CN_PLAN_START", Today.AddDays(StartIn), "CN_PLAN_END", Today.AddDays(EndIn))

        Dim Page = New SiteClient().Get("TaskAttrib.aspx", TaskPlan.Ids(Task))

        Assert.Matches("STATUS</td><td[^>]*>" & Status & "</td>", Regex.Replace(Page.Body, "\s+<", "<"))
        Assert.Equal(Message, Page.Text("lblMsg"))
    End Sub

    <Fact>
    Public Sub TaskAttribListsTheDeliverablesOfTheTask()
        Dim Plan As New TaskPlan
        ' Link stores the relation without a weight, so the weight is written straight into
        ' tn_pms_doc_rel; the row then shows the TDM_ID after an icon, weight 70, revision a, the
        ' state by name and the description.
        Dim Drawing = Add("Document", "TDM_ID", Unique("D"), "TDM_DESCRIPTION", "Drawing", "STATE", 3)
        Link("PMS Documents Relation", Plan.Spec, Drawing)
        Sql("update tn_pms_doc_rel set cn_weight = 70 where object_id1 = @p0", Plan.Spec.ObjectId)

        Dim Page = New SiteClient().Get("TaskAttrib.aspx", TaskPlan.Ids(Plan.Spec))

        Assert.Matches("fnLinkURL\(" & Drawing.ObjectId & "," & Drawing.ClassId & "\)""><td[^>]*><img[^>]*> " & Drawing.Data.ValueAsString("TDM_ID") &
                       "</td><td[^>]*>70</td><td[^>]*>a</td><td[^>]*>Released</td><td[^>]*>Drawing</td>", Regex.Replace(Page.Text("tblDeliver"), "\s+<", "<"))
    End Sub

    <Fact>
    Public Sub TaskInfoCallKeepsTheTaskForTheDialogThatShowsItsLocation()
        Dim Plan As New TaskPlan
        Dim Client As New SiteClient

        ' TaskInfoCall answers with script that opens TaskInfo.aspx as a modal dialog with no ids,
        ' so the same client and its session make the second call, and the dialog selecting Spec
        ' shows the first call kept the task in the session.
        Dim Opened = Client.Get("TaskInfoCall.aspx", "ItmClassId=" & Plan.Spec.ClassId & "&ItmObjectId=" & Plan.Spec.ObjectId)
        Dim Dialog = Client.Get("TaskInfo.aspx")

        Assert.Contains("window.showModalDialog('TaskInfo.aspx',window,", Opened.Body)
        Assert.Matches("Plan</a>.*Design 100</a>.*class=""selected""[^>]*>(<img[^>]*>)?<a[^>]*>Spec 100</a>", Dialog.Text("tvWBS").Replace(vbLf, ""))
    End Sub

    <Fact>
    Public Sub TaskSettingFramesTheSheetOfTheTaskItIsGiven()
        ' The ids need not exist: the frame page only carries its query over to the sheet, with
        ' each ampersand encoded inside the src attribute.
        Dim Page = New SiteClient().Get("TaskSetting.aspx", "oid=5&cid=112&nb=Tasks")

        Assert.Contains("<frame name=""frTaskAttrib"" src=""TaskAttrib.aspx?oid=5&amp;cid=112&amp;nb=Tasks"" />", Page.Body)
    End Sub

    <Fact>
    Public Sub TaskLinkOutputOffersTheStatesToSearchDocumentsBy()
        ' The state list starts with an empty option, then gives each state with its number as the
        ' value and its name as the text.
        Dim Page = New SiteClient().Get("TaskLinkOutput.aspx", "oid=1&cid=112&nb=Task", SessionSetup.LicenseCheckPassed())

        Assert.Equal("Task>Documents Link Output", Page.Text("lblPageNav"))
        Assert.Matches("<option[^>]*value="""">\s*</option>\s*<option value=""1"">New</option>\s*<option value=""2"">Checked In</option>", Page.Text("cboState"))
    End Sub

    <Fact>
    Public Sub TaskLinkSubProjectOpensItsScheduleSearch()
        Dim Page = New SiteClient().Get("TaskLinkSubProject.aspx", "oid=1&cid=112&nb=Task", SessionSetup.LicenseCheckPassed())

        Assert.Equal("Task>SubProject Link", Page.Text("lblPageNav"))
        Assert.Equal("Cost", Page.Text("lblCost"))
        ' The page writes this alert into the body on a plain open, before any sub-project is
        ' posted.
        Assert.Contains("alert('You can link sub project only one.')", Page.Body)
    End Sub

    ''' <summary>Searches in the dialog with the number prefix and the filter set, and gives the found rows ("oid|cid").</summary>
    Private Shared Function Search(ByVal Dialog As String, ByVal Task As ISmObject, ByVal No As String, ByVal Filter As String, ByVal Value As String) As String()
        ' The first Get, behind the passed licence check, gives the form the postback is built
        ' from; the search is the click of the btnFind image button, sent as its x and y
        ' coordinates.
        Dim Client As New SiteClient
        Dim Query = TaskPlan.Ids(Task)
        ' txtDocNo always carries this run's prefix, narrowing the search to the objects the test
        ' made; when the filter is txtDocNo itself its value is the prefix plus the suffix, and
        ' any other filter gets the value alone.
        Dim Found = Client.PostBack(Dialog, Query, Client.Get(Dialog, Query, SessionSetup.LicenseCheckPassed()),
                                    "txtDocNo", No, Filter, If(Filter = "txtDocNo", No, "") & Value, "btnFind.x", "1", "btnFind.y", "1")
        Return (From m As Match In Regex.Matches(Found.Body, "data-oid='(\d+)' data-cid='(\d+)'") Select m.Groups(1).Value & "|" & m.Groups(2).Value).ToArray()
    End Function

    <Theory>
    <InlineData("txtDocNo", "-1")>
    <InlineData("txtRevision", "b")>
    <InlineData("cboState", "3")>
    <InlineData("txtDescription", "Gear")>
    Public Sub TaskLinkOutputFindsDocumentsByEachFilterForTheDeliverablesToLink(ByVal Filter As String, ByVal Value As String)
        ' Gear matches every filter value, its number suffix, revision b, state 3 and description,
        ' while the other document matches none, so each case must find Gear alone.
        Dim Plan As New TaskPlan
        Dim No = Unique("D")
        Dim Gear = Add("Document", "TDM_ID", No & "-1", "REVISION", "b", "TDM_DESCRIPTION", "Gear", "STATE", 3)
        Add("Document", "TDM_ID", No & "-2", "TDM_DESCRIPTION", "Shaft", "STATE", 1)

        Dim Found = Search("TaskLinkOutput.aspx", Plan.Spec, No, Filter, Value)
        Dim Client As New SiteClient
        Dim Query = TaskPlan.Ids(Plan.Spec)
        ' Posting the found ids into the hidden fields with weight 100 and clicking btnSave links
        ' the search result to the task as its deliverable.
        Client.PostBack("RetrieveOutputs.aspx", Query, Client.Get("RetrieveOutputs.aspx", Query), "hidObjectIds", Found(0).Split("|"c)(0),
                        "hidClassIds", Found(0).Split("|"c)(1), "hidWeights", "100", "btnSave.x", "1", "btnSave.y", "1")

        Assert.Equal({Gear.ObjectId & "|" & Gear.ClassId}, Found)
        Assert.Equal({Gear.ObjectId & ":100"}, Column("select object_id2 || ':' || cn_weight from tn_pms_doc_rel where object_id1 = @p0", Plan.Spec.ObjectId))
    End Sub

    <Theory>
    <InlineData("txtDocNo", "-1")>
    <InlineData("txtCost", "5")>
    <InlineData("txtProgress", "5")>
    <InlineData("txtDescription", "Supplier")>
    Public Sub TaskLinkSubProjectFindsSchedulesByEachFilterForTheSubProjectToLink(ByVal Filter As String, ByVal Value As String)
        Dim Plan As New TaskPlan
        Dim No = Unique("S")
        ' The cost 150 and progress 50 contain the digit 5 while the other schedule's 300 and 40
        ' do not, so the cost and progress cases also find this schedule alone.
        Dim Supplier = Add("Schedule", "CN_PMS_ID", No & "-1", "CN_PMS_NAME", "Supplier plan", "CN_COST", 150, "CN_PROGRESS", 50)
        Add("Schedule", "CN_PMS_ID", No & "-2", "CN_PMS_NAME", "Inhouse plan", "CN_COST", 300, "CN_PROGRESS", 40)

        Dim Found = Search("TaskLinkSubProject.aspx", Plan.Build, No, Filter, Value)
        ' Each list puts a comma before every entry, the form in which fnSave posts them.
        SaveSubProjects(Plan.Build, "," & Found(0), ",100")

        Assert.Equal({Supplier.ObjectId & "|" & Supplier.ClassId}, Found)
        Assert.Equal({Supplier.ObjectId & ":100"}, SubProjects(Plan.Build))
    End Sub

    ''' <summary>The sub-project links of the task: "schedule id:weight" each.</summary>
    Private Shared Function SubProjects(ByVal Task As ISmObject) As String()
        Return Column("select object_id2 || ':' || cn_weight from tn_pms_dep where object_id1 = @p0 order by object_id2", Task.ObjectId)
    End Function

    ''' <summary>Opens the sub-project list of the task and saves it with those lists, as fnSave and fnRemove leave them.</summary>
    Private Shared Function SaveSubProjects(ByVal Task As ISmObject, ByVal Current As String, ByVal Weights As String, Optional ByVal Removed As String = "") As PageResponse
        Dim Client As New SiteClient
        Dim Query = TaskPlan.Ids(Task)
        ' DocCurList holds the listed entries as oid|cid, WeightList their weights in the same
        ' order and DocDelList the removed entries; the page is opened first so the postback
        ' carries its form.
        Return Client.PostBack("Pms_Outputs_SubProject.aspx", Query, Client.Get("Pms_Outputs_SubProject.aspx", Query, SessionSetup.LicenseCheckPassed()),
                               "DocCurList", Current, "WeightList", Weights, "DocDelList", Removed, "btnSave.x", "1", "btnSave.y", "1")
    End Function

    <Fact>
    Public Sub PmsOutputsSubProjectLinksTheChosenScheduleWithItsWeight()
        Dim Plan As New TaskPlan
        Dim Other = Add("Schedule", "CN_PMS_ID", Unique("S"), "CN_PMS_NAME", "Supplier plan", "CN_TERM", 12, "CN_COST", 300)

        Dim Saved = SaveSubProjects(Plan.Build, "," & Other.ObjectId & "|" & Other.ClassId, ",60")
        Dim Listed = New SiteClient().Get("Pms_Outputs_SubProject.aspx", TaskPlan.Ids(Plan.Build), SessionSetup.LicenseCheckPassed())

        ' The save reports added and removed links in one alert, calling the linked schedules
        ' documents.
        Assert.Contains("alert('1 documents have been added to the task.\n0 documents have been removed from the task.')", Saved.Body)
        Assert.Equal({Other.ObjectId & ":60"}, SubProjects(Plan.Build))
        ' Reopened, the row shows the weight box with 60, then the schedule's term, cost, a
        ' progress of 0 and its name.
        Assert.Matches("name=""txtWeight"" size=""4"" value='60' />\s*</td>\s*<td>12</td>\s*<td>300</td>\s*<td>0</td>\s*<td>Supplier plan</td>", Listed.Body)
    End Sub

    <Fact>
    Public Sub PmsOutputsSubProjectKeepsUnchangedWeightsAndUnlinksTheRemovedSchedules()
        Dim Plan As New TaskPlan
        Dim Kept = Add("Schedule", "CN_PMS_NAME", "Kept")
        Dim Dropped = Add("Schedule", "CN_PMS_NAME", "Dropped")
        ' The first save links Kept at 70 and Dropped at 30, the state the rest of the test starts
        ' from.
        SaveSubProjects(Plan.Build, "," & Kept.ObjectId & "|" & Kept.ClassId & "," & Dropped.ObjectId & "|" & Dropped.ClassId, ",70,30")

        Dim Client As New SiteClient
        Dim Query = TaskPlan.Ids(Plan.Build)
        Dim Listed = Client.Get("Pms_Outputs_SubProject.aspx", Query, SessionSetup.LicenseCheckPassed())
        ' fnSave posts the listed schedules with the weights in their boxes.
        Dim Rows = Regex.Matches(Listed.Body, "data-oid='(\d+)' data-cid='(\d+)'>.*?name=""txtWeight"" size=""4"" value='([^']*)'", RegexOptions.Singleline).Cast(Of Match)()
        ' Posting back exactly what the page lists changes nothing, which the page answers with
        ' the cancel alert instead of a save.
        Dim Unchanged = Client.PostBack("Pms_Outputs_SubProject.aspx", Query, Listed, "DocCurList", String.Concat(Rows.Select(Function(m) "," & m.Groups(1).Value & "|" & m.Groups(2).Value)),
                                        "WeightList", String.Concat(Rows.Select(Function(m) "," & m.Groups(3).Value)), "btnSave.x", "1", "btnSave.y", "1")
        ' Posting Kept with its old weight and Dropped in the removed list unlinks Dropped and
        ' leaves Kept at 70.
        Dim Removed = SaveSubProjects(Plan.Build, "," & Kept.ObjectId & "|" & Kept.ClassId, ",70", "," & Dropped.ObjectId & "|" & Dropped.ClassId)

        Assert.Contains("alert('Not Changed. Save Canceled.')", Unchanged.Body)
        Assert.Contains("alert('0 documents have been added to the task.\n1 documents have been removed from the task.')", Removed.Body)
        Assert.Equal({Kept.ObjectId & ":70"}, SubProjects(Plan.Build))
    End Sub

    <Fact>
    Public Sub PmsOutputsSubProjectLinksNothingForAUserWithoutTheRightToUpdateTheTask()
        Dim Plan As New TaskPlan
        Dim Other = Add("Schedule", "CN_PMS_NAME", "Supplier plan")
        Dim Client As New SiteClient
        Dim Query = TaskPlan.Ids(Plan.Build)

        ' SignedInUser with no operations signs in a user whose fresh group has no granted right,
        ' so the save meets the permission check and writes no link.
        Dim Saved = Client.PostBack("Pms_Outputs_SubProject.aspx", Query, Client.Get("Pms_Outputs_SubProject.aspx", Query, SignedInUser()),
                                    "DocCurList", "," & Other.ObjectId & "|" & Other.ClassId, "WeightList", ",60", "btnSave.x", "1", "btnSave.y", "1")

        Assert.Contains("alert('You don`t have permission. Contact system administrator.')", Saved.Body)
        Assert.Empty(SubProjects(Plan.Build))
    End Sub

    <Fact>
    Public Sub RetrieveOutputsLinksNothingForAUserWithoutTheRightToUpdateTheTask()
        Dim Plan As New TaskPlan
        Dim Drawing = Add("Document", "TDM_ID", Unique("D"), "TDM_DESCRIPTION", "Drawing")
        Dim Client As New SiteClient
        Dim Query = TaskPlan.Ids(Plan.Spec)

        Dim Saved = Client.PostBack("RetrieveOutputs.aspx", Query, Client.Get("RetrieveOutputs.aspx", Query, SignedInUser()),
                                    "hidObjectIds", CStr(Drawing.ObjectId), "hidClassIds", CStr(Drawing.ClassId), "hidWeights", "100", "btnSave.x", "1", "btnSave.y", "1")

        Assert.Contains("alert('You don`t have permission. Contact system administrator.')", Saved.Body)
        Assert.Empty(Column("select object_id2 from tn_pms_doc_rel where object_id1 = @p0", Plan.Spec.ObjectId))
    End Sub

    <Fact>
    Public Sub RetrieveOutputsLinksThePostedDocumentsWithTheirWeights()
        Dim Plan As New TaskPlan
        Dim Drawing = Add("Document", "TDM_ID", Unique("D"), "TDM_DESCRIPTION", "Drawing")
        Dim Sheet = Add("Document", "TDM_ID", Unique("D"), "TDM_DESCRIPTION", "Sheet")
        Dim Client As New SiteClient
        Dim Query = TaskPlan.Ids(Plan.Spec)

        ' The three hidden fields are parallel comma lists: the nth id, class id and weight form
        ' one link, here Drawing at 70 and Sheet at 30.
        Dim Saved = Client.PostBack("RetrieveOutputs.aspx", Query, Client.Get("RetrieveOutputs.aspx", Query),
                                    "hidObjectIds", Drawing.ObjectId & "," & Sheet.ObjectId, "hidClassIds", Drawing.ClassId & "," & Sheet.ClassId,
                                    "hidWeights", "70,30", "btnSave.x", "1", "btnSave.y", "1")

        Assert.Contains("alert('2 documents have been added to the task.\n0 documents have been removed from the task.')", Saved.Body)
        Assert.Equal({Drawing.ObjectId & ":70", Sheet.ObjectId & ":30"},
                     Column("select object_id2 || ':' || cn_weight from tn_pms_doc_rel where object_id1 = @p0 order by object_id2", Plan.Spec.ObjectId))
    End Sub

    <Fact>
    Public Sub RetrieveOutputsListsTheLinkedDocumentsAndUnlinksTheOnesLeftOut()
        Dim Plan As New TaskPlan
        Dim Drawing = Add("Document", "TDM_ID", Unique("D"), "TDM_DESCRIPTION", "Drawing", "STATE", 3)
        Dim Sheet = Add("Document", "TDM_ID", Unique("D"), "TDM_DESCRIPTION", "Sheet", "STATE", Nothing)
        Link("PMS Documents Relation", Plan.Spec, Drawing)
        Link("PMS Documents Relation", Plan.Spec, Sheet)
        ' One update sets both weights, 70 for Drawing and 30 for every other row of the task,
        ' which here is only Sheet.
        Sql("update tn_pms_doc_rel set cn_weight = case object_id2 when @p1 then 70 else 30 end where object_id1 = @p0", Plan.Spec.ObjectId, Drawing.ObjectId)
        Dim Client As New SiteClient
        Dim Query = TaskPlan.Ids(Plan.Spec)

        Dim Listed = Client.Get("RetrieveOutputs.aspx", Query)
        ' The post names Drawing alone, and Sheet, listed before but left out, counts as removed,
        ' so the posted lists replace the task's links rather than add to them.
        Dim Saved = Client.PostBack("RetrieveOutputs.aspx", Query, Listed, "hidObjectIds", CStr(Drawing.ObjectId), "hidClassIds", CStr(Drawing.ClassId), "hidWeights", "70",
                                    "btnSave.x", "1", "btnSave.y", "1")

        For Each d In {Drawing, Sheet}
            ' Each listed row carries the document's ids, its TDM_ID, the stored weight in an
            ' input box, revision a, the state by name, empty for Sheet which has none, and the
            ' description.
            Assert.Matches("(?s)data-oid='" & d.ObjectId & "' data-cid='122'>.*?<td>" & d.Data.ValueAsString("TDM_ID") & "</td>\s*<td><input[^>]*value='" & If(d Is Drawing, "70", "30") &
                           "' /></td>\s*<td>a</td>\s*<td>" & If(d Is Drawing, "Released", "") & "</td>\s*<td>" & d.Data.ValueAsString("TDM_DESCRIPTION") & "</td>", Listed.Body)
        Next
        Assert.Contains("alert('0 documents have been added to the task.\n1 documents have been removed from the task.')", Saved.Body)
        Assert.Equal({Drawing.ObjectId & ":70"}, Column("select object_id2 || ':' || cn_weight from tn_pms_doc_rel where object_id1 = @p0", Plan.Spec.ObjectId))
    End Sub

    <Fact>
    Public Sub PrecRelationRefusesAPrecedenceThatClosesALoopAndOffersTheFourRelationsForOneThatDoesNot()
        Dim Plan As New TaskPlan

        ' Test follows Build, Build Review and Review Spec: Spec after Test would close a loop; Manual after Build would not.
        Dim Looping = New SiteClient().Get("PrecRelation.aspx", "PrevOID=" & Plan.Test.ObjectId & "&NextOID=" & Plan.Spec.ObjectId & "&nb=Spec")
        Dim Page = New SiteClient().Get("PrecRelation.aspx", "PrevOID=" & Plan.Build.ObjectId & "&NextOID=" & Plan.Manual.ObjectId & "&nb=Manual")

        Assert.Contains("alert('Task makes Endless Loop in Precedence. Cannot add to Preceding Task.')", Looping.Body)
        Assert.Equal("", Looping.Text("lblPrec1"))
        Assert.DoesNotContain("alert(", Page.Body)
        ' For an accepted pair the navigation label starts with nb, and the first and fourth
        ' relation labels open with FS and SF.
        Assert.Equal("Manual>All Precedence Task", Page.Text("lblPageNav"))
        Assert.StartsWith("FS : After Preceding Task finishes", Page.Text("lblPrec1"))
        Assert.StartsWith("SF : After Preceding Task starts", Page.Text("lblPrec4"))
    End Sub
End Class
