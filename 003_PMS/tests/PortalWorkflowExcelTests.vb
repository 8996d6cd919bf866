' The portal, workflow and download pages as the site serves them: the user portal (frames, tree, task grid), the workflow's approval
' and mail pages (mail to the SMTP sink of stubs/SmtpSink, on the server the settings name) and the Excel downloads.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Npgsql
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports Xunit

''' <summary>The workflow event the SmarTeam web host leaves in the session under the GUID it passes as GuiIdForWFEvent (the host's part).</summary>
<Serializable()> Public Class WorkflowEvent
    ''' <summary>
    ''' Defaults to 3, the class id that the sendMail test passes to RetrieveObject and finds in the
    ''' ProfileCard link as CID=3.
    ''' </summary>
    Public Property ProcessClassId As Integer = 3
    Public Property ProcessObjectId As Integer
    Public Property NodeObjectId As Integer
    Public Property ResponseObject As Object
    ''' <summary>
    ''' The trailing space matters: the sendMail page joins Comment and SendMail into "Checked.
    ''' Please approve.".
    ''' </summary>
    Public Property Comment As String
    Public Property SendMail As String
End Class

Public Class PortalWorkflowExcelTests

    ''' <summary>A user with tasks in a project: (user, project, schedule, task 1 not started, task 2 in progress, task 3 done).</summary>
    Private Function UserWithTasks() As ISmObject()
        ' Title and division are set so the user's card and labels have values to show.
        Dim User = Add("Users", "LOGIN", Unique("u"), "FIRST_NAME", "Eun", "LAST_NAME", "Park", "USER_TITLE", "Engineer", "USER_DIVISION", "Design")
        Dim Project = Add("Project", "CN_PROJECT_NO", Unique("P"), "CN_PROJECT_NM", Unique("Portal "))
        Dim Schedule = Add("Schedule", "CN_PMS_ID", Unique("S"), "CN_PMS_NAME", "Plan", "CN_PROJECT_ID", Project.ObjectId)
        Dim Tasks As New List(Of ISmObject) From {User, Project, Schedule}
        ' Each row is WBS code, name, progress, plan start and plan end. Task 1 (0%) is planned in
        ' 2090. Task 2 (40%) ended in January 2020. Task 3 (100%) is a single day in 2020.
        For Each t In {New Object() {"01", "Review", 0, #1/7/2090#, #1/11/2090#}, New Object() {"02", "Prototype", 40, #1/14/2020#, #1/18/2020#}, New Object() {"03", "Kick-off", 100, #1/2/2020#, #1/2/2020#}}
            Dim Task = Add("Task", "CN_PMS_ID", Unique("T"), "CN_PMS_NAME", t(1), "CN_WBS_CODE", t(0), "CN_PROGRESS", t(2), "CN_TERM", 5,
                           "CN_PLAN_START", t(3), "CN_PLAN_END", t(4), "CN_PROJECT_ID", Project.ObjectId)
            Hang(Schedule, Task)
            ' Every task is assigned to the user at 60%, not in charge.
            Sql("insert into pms_taskuser (cn_task_id, cn_reluser_id, cn_prate, cn_delegate) values (@p0, @p1, 60, 'N')", Task.ObjectId, User.ObjectId)
            Tasks.Add(Task)
        Next
        ' Index 0 is the user, 1 the project, 2 the schedule, and 3 to 5 the tasks in WBS order.
        Return Tasks.ToArray()
    End Function

    ''' <summary>The grid's task rows: WBS code and status of each, in order.</summary>
    Private Shared Function Rows(ByVal Page As PageResponse) As String()
        ' Only rows with the fnClickEdit onclick are matched, and their first four "off" cells are
        ' captured. Groups 2 and 4 give the WBS code and the status. Singleline lets .*? run
        ' across lines, and the lazy match stops each row at its own </tr>.
        Return (From m As Match In Regex.Matches(Page.Body, "<tr[^>]*onclick=""fnClickEdit\(\)""[^>]*>\s*<td class=""off""[^>]*>(.*?)</td>\s*<td class=""off""[^>]*>(.*?)</td>\s*<td class=""off""[^>]*>(.*?)</td>\s*<td class=""off""[^>]*>(.*?)</td>.*?</tr>", RegexOptions.Singleline)
                Select m.Groups(2).Value & " " & m.Groups(4).Value).ToArray()
    End Function

    Private Shared Function Field(ByVal Page As PageResponse, ByVal Name As String) As String
        ' Returns Nothing when the page has no field of that name.
        Return Page.FormFields().Where(Function(f) f.Key = Name).Select(Function(f) f.Value).FirstOrDefault()
    End Function

    <Fact>
    Public Sub UserPortalListShowsTheUserAndTheProjectsTheUserTakesPartIn()
        Dim Data = UserWithTasks()
        ' The user also takes part in a project whose name contains TEMPLATE. The expected tree
        ' closes its list after one project, so that template project must not appear.
        Dim Template = Add("Project", "CN_PROJECT_NO", Unique("P"), "CN_PROJECT_NM", "Line TEMPLATE")
        Link("Project Users Relation", Data(1), Data(0))
        Link("Project Users Relation", Template, Data(0))

        Dim Page = New SiteClient().Get("UserPortalList.aspx", "uid=" & Data(0).ObjectId, SessionSetup.LicenseCheckPassed())

        Assert.DoesNotContain("alert('", Page.Body)
        Assert.Matches("<li nodedata=""ALLTASKS"" class=""selected""><img[^>]*user.gif"" /><a[^>]*>" & Data(0).Data.ValueAsString("LOGIN") & "</a><ul>\s*" &
                       "<li nodedata=""S" & Data(1).ObjectId & """><img[^>]*Projects.gif"" /><a[^>]*>" & Data(1).Data.ValueAsString("CN_PROJECT_NM") & "</a></li>\s*</ul>", Page.Body)
    End Sub

    <Theory>
    <InlineData("UserPortalTop.aspx", "Task")>
    <InlineData("UserProjectTop.aspx", "User Project")>
    Public Sub PortalHeadersLeadTheNavigationWithSmartProjectOnlyForTheSignedInUser(ByVal Top As String, ByVal Subject As String)
        Dim Client As New SiteClient

        ' Without uid the navigation starts with "Smart Project"; with a uid it starts at Home.
        Assert.Equal("Smart Project>Home>" & Subject, Client.Get(Top, "nb=Home").Text("lblPageNav"))
        Assert.Equal("Home>" & Subject, Client.Get(Top, "nb=Home&uid=7").Text("lblPageNav"))
        Assert.Equal(Subject, Client.Get(Top, "uid=7").Text("lblPageSubject"))
    End Sub

    <Fact>
    Public Sub UserPortalFramesHandTheirQueryToTheHeaderTreeAndTaskGrid()
        Dim Page = New SiteClient().Get("UserPortal.aspx", "uid=5&nb=Home")

        ' The frames pass the query on unchanged. The & is written as &amp; inside the src
        ' attribute.
        Assert.Contains("src=""UserPortalTop.aspx?uid=5&amp;nb=Home""", Page.Body)
        Assert.Contains("name=""frUserPortalList"" src=""UserPortalList.aspx?uid=5&amp;nb=Home""", Page.Body)
        Assert.Contains("name=""frUserPortalInfo"" src=""UserPortalInfo.aspx?uid=5&amp;nb=Home""", Page.Body)
    End Sub

    <Fact>
    Public Sub UserPortalInfoSavesTheProgressAndActualDatesOfATask()
        Dim Data = UserWithTasks()
        ' key=S followed by a project id limits the grid to that project's tasks.
        Dim Query = "uid=" & Data(0).ObjectId & "&key=S" & Data(1).ObjectId
        Dim Client As New SiteClient
        Dim Grid = Client.Get("UserPortalInfo.aspx", Query)
        ' Task 3 is complete, so the default view leaves it out.
        Assert.Equal({"01 Not Started", "02 In Progress"}, Rows(Grid))

        ' __EVENTTARGET lbnSubmit drives the link button's postback. The end date carries a
        ' trailing space and is still stored as 20 January 2020.
        Dim Saved = Client.PostBack("UserPortalInfo.aspx", Query, Grid, "__EVENTTARGET", "lbnSubmit", "ObjectId", CStr(Data(4).ObjectId), "ClassId", CStr(Data(4).ClassId),
                                    "newRatio", "100", "newAsDate", "2020-01-14", "newAeDate", "2020-01-20 ")

        Dim Task = Reread(Data(4))
        Assert.Equal(100, CInt(Task.Data.Value("CN_PROGRESS")))
        Assert.Equal(#1/14/2020#, CDate(Task.Data.Value("CN_RESULT_START")))
        Assert.Equal(#1/20/2020#, CDate(Task.Data.Value("CN_RESULT_END")))
        Assert.DoesNotContain("alert('", Saved.Body)
        ' At 100% progress task 2 counts as done and drops out of the open list.
        Assert.Equal({"01 Not Started"}, Rows(Saved))
    End Sub

    <Fact>
    Public Sub UserPortalInfoSavesNoProgressOfATaskTheUserMayNotUpdate()
        Dim Data = UserWithTasks()
        Dim Client As New SiteClient

        ' An empty query and a signed-in user without update rights. The task's progress must stay
        ' at its original 40.
        Dim Saved = Client.PostBack("UserPortalInfo.aspx", "", Client.Get("UserPortalInfo.aspx", "", SignedInUser()), "__EVENTTARGET", "lbnSubmit",
                                    "ObjectId", CStr(Data(4).ObjectId), "ClassId", CStr(Data(4).ClassId), "newRatio", "100", "newAsDate", "2020-01-14", "newAeDate", "2020-01-20")

        Assert.Contains("alert('You don`t have permission. Contact system administrator.')", Saved.Body)
        Assert.Equal(40, CInt(Reread(Data(4)).Data.Value("CN_PROGRESS")))
    End Sub

    <Fact>
    Public Sub UserPortalShowsAnotherUsersTreeAndCardOnlyToAUserWithTheRightToViewThem()
        Dim Data = UserWithTasks()
        Dim Login = Data(0).Data.ValueAsString("LOGIN")

        For Each Page In {"UserPortalList.aspx", "UserPortalInfo.aspx"}
            ' The same request is made by a user without and a user with the View right. Viewing
            ' one's own card (no uid) must not be refused.
            Dim Refused = New SiteClient().Get(Page, "uid=" & Data(0).ObjectId & "&key=USER", SignedInUser())
            Dim Shown = New SiteClient().Get(Page, "uid=" & Data(0).ObjectId & "&key=USER", SignedInUser("View"))
            Assert.Contains("alert('You don`t have permission. Contact system administrator.')", Refused.Body)
            Assert.DoesNotContain(Login, Refused.Body)
            Assert.DoesNotContain("alert('", Shown.Body)
            Assert.Contains(Login, Shown.Body)
            Assert.DoesNotContain("alert('", New SiteClient().Get(Page, "key=USER", SignedInUser()).Body)
        Next
    End Sub

    <Fact>
    Public Sub UserPortalInfoListsTheLatestRevisionOfEachOpenTaskOfTheUserAndAllOnRequest()
        Dim Data = UserWithTasks()
        Dim Other = UserWithTasks()
        ' Task 1 of the second user is reassigned to the first user, so the unfiltered grid holds
        ' two "01 Not Started" rows.
        Sql("update pms_taskuser set cn_reluser_id = @p0 where cn_task_id = @p1", Data(0).ObjectId, Other(3).ObjectId)
        ' Revision b of task 2: only the latest revision of a PMS_ID is listed.
        Dim Revised = Add("Task", "CN_PMS_ID", Data(4).Data.Value("CN_PMS_ID"), "REVISION", "b", "CN_PMS_NAME", "Prototype b", "CN_WBS_CODE", "02", "CN_PROGRESS", 50,
                          "CN_TERM", 5, "CN_PLAN_START", #1/14/2090#, "CN_PLAN_END", #1/18/2090#, "CN_PROJECT_ID", Data(1).ObjectId)
        Hang(Data(2), Revised)
        ' The revision is assigned to the user too. The listing shows it in place of revision a,
        ' and the item count stays 2.
        Sql("insert into pms_taskuser (cn_task_id, cn_reluser_id, cn_prate, cn_delegate) values (@p0, @p1, 60, 'N')", Revised.ObjectId, Data(0).ObjectId)
        Dim Client As New SiteClient
        Dim User = "uid=" & Data(0).ObjectId

        Dim Project = Client.Get("UserPortalInfo.aspx", User & "&key=S" & Data(1).ObjectId)
        Dim All = Client.Get("UserPortalInfo.aspx", User & "&key=S" & Data(1).ObjectId & "&vo=a")
        Dim Everywhere = Client.Get("UserPortalInfo.aspx", User)

        Assert.Equal({"01 Not Started", "02 In Progress"}, Rows(Project))
        Assert.Contains(">Prototype b<", Project.Body)
        Assert.Contains("'Number of Items : 2'", Project.Body)
        Assert.Equal({"01 Not Started", "02 In Progress", "03 Completed"}, Rows(All))
        ' With no key, the grid spans every project of the user: task 1 of each project and the
        ' revised task 2.
        Assert.Equal({"01 Not Started", "01 Not Started", "02 In Progress"}, Rows(Everywhere))
    End Sub

    <Fact>
    Public Sub UserPortalInfoShowsTheStoredCodesAndNamesOfTheTasksAsText()
        Dim Data = UserWithTasks()
        ' Every task gets an apostrophe in its WBS code and "&" and "<>" in its name, and the
        ' schedule name gets quotes. All of them must come out as encoded text.
        Sql("update tn_pms set cn_wbs_code = cn_wbs_code || @p3, cn_pms_name = cn_pms_name || @p4 where object_id in (@p0, @p1, @p2)",
            Data(3).ObjectId, Data(4).ObjectId, Data(5).ObjectId, "'A", " & <Pumps>")
        Sql("update tn_pms set cn_pms_name = @p1 where object_id = @p0", Data(2).ObjectId, "O'Brien ""A""")

        Dim Page = New SiteClient().Get("UserPortalInfo.aspx", "uid=" & Data(0).ObjectId & "&key=S" & Data(1).ObjectId & "&vo=a")

        Assert.Equal({"01&#39;A Not Started", "02&#39;A In Progress", "03&#39;A Completed"}, Rows(Page))
        Assert.Equal(3, Regex.Matches(Page.Body, "<td class=""off""[^>]*>[\w-]+ &amp; &lt;Pumps&gt;</td>").Count)
        ' The schedule name is shown once in each of the three task rows.
        Assert.Equal(3, Regex.Matches(Page.Body, "<td class=""off""[^>]*>O&#39;Brien &quot;A&quot;</td>").Count)
    End Sub

    <Fact>
    Public Sub UserPortalInfoMarksOpenTasksRedOnceTheyAreDue()
        Dim Data = UserWithTasks()
        Dim Client As New SiteClient
        Dim Query = "uid=" & Data(0).ObjectId & "&key=S" & Data(1).ObjectId & "&vo=a"
        ' Each call fetches the page again, so the icons reflect the SQL updates made between
        ' calls.
        Dim Icons = Function() (From m As Match In Regex.Matches(Client.Get("UserPortalInfo.aspx", Query).Body, "treeimages/(\w+)\.gif") Select m.Groups(1).Value).ToArray()

        ' Task 1 has not started and its start is in 2090: green. Task 2 is in progress and its
        ' end has passed: red. Task 3 is complete: green.
        Assert.Equal({"green", "red", "green"}, Icons())
        Sql("update tn_pms set cn_plan_start = @p0 where object_id = @p1", #1/7/2020#, Data(3).ObjectId)
        Sql("update tn_pms set cn_plan_end = @p0 where object_id = @p1", #1/18/2090#, Data(4).ObjectId)
        ' With task 1's start moved back to 2020 it turns red. With task 2's end moved to 2090 it
        ' turns green. So a task that has not started is judged by its plan start, and one in
        ' progress by its plan end.
        Assert.Equal({"red", "green", "green"}, Icons())
    End Sub

    <Fact>
    Public Sub UserPortalInfoShowsTheUsersCard()
        Dim Data = UserWithTasks()

        Dim Page = New SiteClient().Get("UserPortalInfo.aspx", "uid=" & Data(0).ObjectId & "&key=USER")

        Assert.Matches("Logon ID</td><td[^>]*>" & Data(0).Data.ValueAsString("LOGIN") & "</td>", Page.Body)
        Assert.Matches("Division</td><td[^>]*>Design</td>", Page.Body)
        ' The card view has no task rows.
        Assert.Empty(Rows(Page))
    End Sub

    <Fact>
    Public Sub UserPortalInfoShowsTheStoredFieldsOfTheUsersCardAsText()
        ' The login contains & so the Logon ID cell must show it as &amp;.
        Dim Login = Unique("u&")
        Dim User = Add("Users", "LOGIN", Login, "FIRST_NAME", "O'Brien ""A""", "USER_TITLE", "R&D <Pumps>", "USER_DIVISION", "<Valves>", "CN_SKILL_CATEGORY1", "A&B",
                       "CN_SKILL_CATEGORY2", "<CAD>", "CN_SKILL_SUBCATEGORY1", "<Sheet>", "CN_SKILL_SUBCATEGORY2", "<Bend>", "CN_ADDITIONAL_SKILL", "<Welding>")

        Dim Page = New SiteClient().Get("UserPortalInfo.aspx", "uid=" & User.ObjectId & "&key=USER")

        For Each Cell In {"Logon ID|" & Login.Replace("&", "&amp;"), "Name|O&#39;Brien &quot;A&quot;", "Title|R&amp;D &lt;Pumps&gt;", "Division|&lt;Valves&gt;", "SkillGroup|A&amp;B",
                          "Skill|&lt;CAD&gt;", "Sub SkillGroup|&lt;Sheet&gt;", "Sub Skill|&lt;Bend&gt;", "Additional Skill|&lt;Welding&gt;"}
            ' Each entry is "label|expected text". The | becomes the cell boundary of the pattern.
            Assert.Matches(">" & Cell.Replace("|", "</td><td[^>]*>") & "</td>", Page.Body)
        Next
    End Sub

    ''' <summary>A new object id of the stand-in's sequence (for rows of its workflow tables).</summary>
    Private Shared Function NewId() As Integer
        Using Conn = Connect()
            ' Ids for the workflow rows are drawn from the same sequence as object ids, so they
            ' cannot clash with existing objects.
            Using Cmd As New NpgsqlCommand("select nextval('sm_object_id_seq')", Conn)
                Return CInt(Cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' A flow process with the schedule attached, at its node Approve (the approvers act on it; Approved leads on to
    ''' Release, Rejected back to Prepare), and the event the host leaves for it.
    ''' </summary>
    Private Function Flow(ByVal Schedule As ISmObject, ByVal ParamArray Approvers() As ISmObject) As WorkflowEvent
        Dim Process = Add("Flow Process", "TDM_NAME", Unique("WF-"))
        Link("Flow Process Content", Process, Schedule)
        Dim Prepare = NewId(), Approve = NewId(), Release = NewId()
        ' Prepare is DONE, Approve is WORKING and Release is WAITING, so Approve is the current
        ' node.
        Sql("insert into tdm_sf_node (object_id, process_object_id, tdm_name, node_status) values (@p0, @p3, 'Prepare', 'DONE'), (@p1, @p3, 'Approve', 'WORKING'), (@p2, @p3, 'Release', 'WAITING')",
            Prepare, Approve, Release, Process.ObjectId)
        For Each User In Approvers
            Sql("insert into tdm_sf_node_user (node_object_id, usr_object_id) values (@p0, @p1)", Approve, User.ObjectId)
        Next
        ' The approved arc leads to Release with reject false. The rejected arc leads back to
        ' Prepare with reject true.
        Sql("insert into tdm_sf_arc (from_node_id, to_node_id, response_name, reject) values (@p0, @p1, 'Approved', false), (@p0, @p2, 'Rejected', true)", Approve, Release, Prepare)
        Return New WorkflowEvent With {.ProcessObjectId = Process.ObjectId, .NodeObjectId = Approve, .Comment = "Checked. ", .SendMail = "Please approve."}
    End Function

    ''' <summary>A schedule of a project with one task under it, and two approvers with mail addresses.</summary>
    Private Function ScheduleToApprove() As ISmObject()
        Dim Project = Add("Project", "CN_PROJECT_NO", Unique("P"), "CN_PROJECT_NM", "Line 2", "CN_PROJECT_COMNT", "Pilot")
        ' The term of 10 is what the mail body shows as "Duration : 10".
        Dim Schedule = Add("Schedule", "CN_PMS_ID", Unique("S"), "CN_PMS_NAME", "Plan 2", "CN_PROJECT_ID", Project.ObjectId, "CN_TERM", 10)
        Dim Task = Add("Task", "CN_PMS_ID", Unique("T"), "CN_PMS_NAME", "Draw", "CN_WBS_CODE", "01", "CN_PROJECT_ID", Project.ObjectId)
        Hang(Schedule, Task)
        ' Mail addresses are made unique so each test can find its own recipients in the received
        ' messages.
        Dim Ann = Add("Users", "LOGIN", Unique("u"), "USER_EMAIL", Unique("ann") & "@example.com")
        Dim Ben = Add("Users", "LOGIN", Unique("u"), "USER_EMAIL", Unique("ben") & "@example.com")
        Return {Project, Schedule, Task, Ann, Ben}
    End Function

    ''' <summary>Runs the action with the mail server of the settings listening; returns the messages it received.</summary>
    Private Shared Function MailsDuring(ByVal Action As Action) As String()
        ' Each call gets its own folder, so only messages from this action are read.
        Dim Folder = Path.Combine(Path.GetTempPath(), Unique("mail"))
        Dim Sink = SmtpSink.SmtpSink.FromSettings(Path.Combine(Site.Root, "db", "Ds.Bpc.SmartProject.config"), Folder)
        Sink.Start()
        Try
            Action()
        Finally
            ' The sink is stopped in Finally so its listener is released even if the action
            ' throws. The files are read only after it stops.
            Sink.Stop()
        End Try
        Return Directory.GetFiles(Folder, "*.eml").Select(Function(f) File.ReadAllText(f)).ToArray()
    End Function

    <Fact>
    Public Sub ApproveApprovesTheFlowsScheduleWithItsTasksAndMailsTheApprovers()
        Dim Data = ScheduleToApprove()
        Dim Guid = System.Guid.NewGuid().ToString()
        Dim Client As New SiteClient
        ' The event is stored in the session under the GUID that the query names. The GET alone
        ' already applies the approval, as the state checks below show.
        Dim Page = Client.Get("Approve.aspx", "GuiIdForWFEvent=" & Guid, SessionSetup.LicenseCheckPassed().Item(Guid, Flow(Data(1), Data(3), Data(4))))

        Assert.DoesNotContain("alert('", Page.Body)
        ' STATE holds the id of a class-2 object whose TDM_NAME is the state's name. The task must
        ' end in the same state as the schedule.
        Assert.Equal("Released", CStr(Session.ObjectStore.RetrieveObject(2, CInt(Reread(Data(1)).Data.Value("STATE"))).Data.Value("TDM_NAME")))
        Assert.Equal(Reread(Data(1)).Data.Value("STATE"), Reread(Data(2)).Data.Value("STATE"))
        Dim Mails = Data(3).Data.ValueAsString("USER_EMAIL") & ";" & Data(4).Data.ValueAsString("USER_EMAIL")
        ' Recipients are the approvers' addresses joined with ";".
        Assert.Equal(Mails, Field(Page, "Text1"))
        Assert.Equal("The schedule of Plan 2 is approved.", Field(Page, "Text2"))
        Dim Body = Field(Page, "TEXTAREA1")
        Assert.Contains("Project Code : " & Data(0).Data.ValueAsString("CN_PROJECT_NO"), Body)
        Assert.Contains("Project Name : Line 2" & vbCrLf & "Comments : Pilot" & vbCrLf & "WBS Revision : a" & vbCrLf & "Duration : 10", Body)

        Dim Sent As PageResponse = Nothing
        ' Sent is assigned inside the action, so the postback runs while the sink is listening.
        Dim Received = MailsDuring(Sub() Sent = Client.PostBack("Approve.aspx", "GuiIdForWFEvent=" & Guid, Page, "ImageButton1.x", "3", "ImageButton1.y", "4"))

        Assert.Contains("parent.location.href = ""/WebEditor/Views/SmartBox/""", Sent.Body)
        ' Both approvers receive one single message.
        Dim Mail = Assert.Single(Received)
        Assert.Contains("<" & Data(3).Data.ValueAsString("USER_EMAIL") & ">", Mail)
        Assert.Contains("<" & Data(4).Data.ValueAsString("USER_EMAIL") & ">", Mail)
        Assert.Contains("Subject: The schedule of Plan 2 is approved.", Mail)
        Assert.Contains("Project Code : " & Data(0).Data.ValueAsString("CN_PROJECT_NO"), Mail)
    End Sub

    <Fact>
    Public Sub SendMailComposesTheMailOfTheWorkflowEventAndSendsIt()
        Dim Data = ScheduleToApprove()
        Dim Guid = System.Guid.NewGuid().ToString()
        Dim Client As New SiteClient
        ' Only Ben approves here, so the To field holds just his address.
        Dim Flow = Me.Flow(Data(1), Data(4))
        Dim Page = Client.Get("sendMail.aspx", "GuiIdForWFEvent=" & Guid, SessionSetup.LicenseCheckPassed().Item(Guid, Flow))

        Assert.DoesNotContain("alert('", Page.Body)
        Assert.Equal(Data(4).Data.ValueAsString("USER_EMAIL"), Field(Page, "Text1"))
        Assert.Equal("Plan 2", Field(Page, "Text2"))
        Assert.Equal("Checked. Please approve.", Field(Page, "TEXTAREA2"))
        Dim Body = Field(Page, "TEXTAREA1")
        ' The workflow number is the TDM_NAME of the process object, read through class id 3.
        Assert.Contains("WorkFlow No : " & CStr(Session.ObjectStore.RetrieveObject(3, Flow.ProcessObjectId).Data.Value("TDM_NAME")), Body)
        Assert.Contains("Schedule No : " & Data(1).Data.ValueAsString("CN_PMS_ID"), Body)
        Assert.Contains("Requested by : admin", Body)
        Assert.Contains("ProfileCard.aspx?CID=3&OID=" & Flow.ProcessObjectId & "&", Body)

        Dim Sent As PageResponse = Nothing
        Dim Received = MailsDuring(Sub() Sent = Client.PostBack("sendMail.aspx", "GuiIdForWFEvent=" & Guid, Page, "ImageButton1.x", "3", "ImageButton1.y", "4"))

        Assert.Contains("parent.location.href = ""/WebEditor/Views/SmartBox/""", Sent.Body)
        Dim Mail = Assert.Single(Received)
        Assert.Contains("To: <" & Data(4).Data.ValueAsString("USER_EMAIL") & ">", Mail)
        Assert.Contains("Subject: Plan 2", Mail)
        Assert.Contains("Requested by : admin", Mail)
    End Sub

    <Theory>
    <InlineData("SaveExcel.aspx", "Output.xls")>
    <InlineData("SaveCostExcel.aspx", "Cost.xls")>
    Public Sub ExcelPagesSendTheSessionsTableAsAnXlsDownload(ByVal Page As String, ByVal FileName As String)
        ' The table goes into the session under "dtOutput". Its cells contain < and & to check
        ' encoding, and a Double column to check number formatting.
        Dim Table As New System.Data.DataTable("dtOutput")
        Table.Columns.Add("WBS")
        Table.Columns.Add("Task")
        Table.Columns.Add("Cost", GetType(Double))
        Table.Rows.Add("01", "Design <review>", 1200.5)
        Table.Rows.Add("02", "Test & fix", 300)

        ' A plain SessionSetup is used here, without LicenseCheckPassed.
        Dim Download = New SiteClient().Get(Page, "", New SessionSetup().Item("dtOutput", Table))

        Assert.StartsWith("application/vnd.ms-excel", Download.Headers("Content-Type"))
        ' Each page names its own download file.
        Assert.Equal("attachment;filename=" & FileName, Download.Headers("Content-Disposition"))
        ' The header row comes from the column names and each data row follows in order. The text
        ' is HTML-encoded, and 1200.5 and 300 are written as is.
        Assert.Matches("<table border=""1""><tr><th>WBS</th><th>Task</th><th>Cost</th></tr>\s*" &
                       "<tr><td>01</td><td>Design &lt;review&gt;</td><td>1200.5</td></tr>\s*<tr><td>02</td><td>Test &amp; fix</td><td>300</td></tr>\s*</table>", Download.Body)
    End Sub
End Class
