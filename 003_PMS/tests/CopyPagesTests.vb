' The copy pages as the site serves them: ProjectCopy (schedules, tasks, their users and precedences, then
' documents, then the task-document links), WBSCopy (the WBS alone) and BuildDocDefaultStructure (the document tree,
' files through the vault), each behind the passed licence check.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Npgsql
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports Xunit

''' <summary>Rows the copy tests read back.</summary>
Friend Module PageRows
    ''' <summary>The rows of a select with values for @p0, @p1 ...</summary>
    Friend Function Query(ByVal Statement As String, ByVal ParamArray Values() As Object) As DataTable
        Using Conn = Connect()
            Using Cmd As New NpgsqlCommand(Statement, Conn)
                For i As Integer = 0 To Values.Length - 1
                    ' Each value is bound by its position, so Values(0) fills @p0, Values(1) fills
                    ' @p1 and so on; a placeholder with no matching value is left unbound.
                    Cmd.Parameters.AddWithValue("p" & i, Values(i))
                Next
                Dim Table As New DataTable
                ' Load reads every row into the table before the connection is disposed, so the
                ' returned table stays usable afterwards.
                Table.Load(Cmd.ExecuteReader())
                Return Table
            End Using
        End Using
    End Function

    ''' <summary>The first column of a select's rows, as text.</summary>
    Friend Function Column(ByVal Statement As String, ByVal ParamArray Values() As Object) As String()
        ' Convert.ToString turns a NULL (DBNull) first column into an empty string and numbers
        ' into plain decimal text, which is why the tests compare ids with CStr or string
        ' concatenation.
        Return (From r As DataRow In Query(Statement, Values).Rows Select Convert.ToString(r(0))).ToArray()
    End Function
End Module

''' <summary>
''' A project group with a source project: its team (Ann, Bo), a schedule (Plan) with Design (01) and Build (02) over
''' Assemble (0201), Build after Design (FS), Ann 60% in charge and Bo 40% on Design, a document (Spec) whose file lies
''' in a vault folder, with a child document (Notes), and Design's deliverable link to Spec (weight 70).
''' </summary>
Friend Class SourceProject
    ''' <summary>
    ''' Each of these is set once in the constructor; the tests read them to know which source ids
    ''' the copies should point back to.
    ''' </summary>
    Public ReadOnly Group, Project, Ann, Bo, Schedule, Design, Build, Assemble, Spec, Notes As ISmObject
    ''' <summary>
    ''' A separate folder under the system temp directory, named through Unique; the constructor
    ''' creates it before any document refers to it.
    ''' </summary>
    Public ReadOnly Vault As String = Path.Combine(Path.GetTempPath(), Unique("vault"))

    Public Sub New()
        Group = Add("Project Group", "CN_PROJECT_NO", Unique("G"), "CN_PROJECT_NM", Unique("Group "))
        ' The source starts on 3/1/2090, the same day as Plan and as the default Target start, so
        ' a WBS copy into a default target keeps the task dates unchanged.
        Project = Add("Project", "CN_PROJECT_NO", Unique("S"), "CN_PROJECT_NM", "Source", "CN_UNT_SYR", #3/1/2090#)
        Hang(Group, Project)
        Ann = Add("Users", "LOGIN", Unique("ann"), "FIRST_NAME", "Ann", "LAST_NAME", "Ahn")
        Bo = Add("Users", "LOGIN", Unique("bo"), "FIRST_NAME", "Bo", "LAST_NAME", "Baek")
        Link("Project Users Relation", Project, Ann)
        Link("Project Users Relation", Project, Bo)
        Schedule = Add("Schedule", "CN_PMS_NAME", "Plan", "CN_PROJECT_ID", Project.ObjectId, "CN_PLAN_START", #3/1/2090#, "CN_PLAN_END", #3/20/2090#, "CN_TERM", 20)
        Link("PMS Projects Relation", Project, Schedule)
        Design = Task(Schedule, "01", "Design", #3/1/2090#, #3/5/2090#)
        Build = Task(Schedule, "02", "Build", #3/6/2090#, #3/20/2090#)
        Assemble = Task(Build, "0201", "Assemble", #3/6/2090#, #3/10/2090#)
        ' The rows are task, user, rate and delegate flag, in that order, matching the columns the
        ' ProjectCopy test reads back as "id 60 Y" for Ann and "id 40 N" for Bo.
        Sql("insert into pms_taskuser values (@p0, @p1, 60, 'Y'), (@p0, @p2, 40, 'N')", Design.ObjectId, Ann.ObjectId, Bo.ObjectId)
        ' The row reads as Build depending on Design with a finish-to-start relation; the test
        ' reads it back with cn_task_id holding the copied Build and cn_reltask_id holding the
        ' copied Design.
        Sql("insert into pms_prectask values (@p0, @p1, 'FS')", Build.ObjectId, Design.ObjectId)
        ' The file must be on disk before Spec points at it, since FileOf on a copy expects to
        ' read back "specification".
        Directory.CreateDirectory(Vault)
        File.WriteAllText(Path.Combine(Vault, "spec.txt"), "specification")
        Spec = Document("Spec", "spec.txt", "Text")
        ' Notes has no file or directory, so only Spec's file is checked in the copies.
        Notes = Add("Document", "TDM_DESCRIPTION", "Notes")
        Link("Project Documents Relation", Project, Spec)
        ' Spec becomes the parent of Notes, which the tests see as children = 1 on the copied
        ' Spec.
        Hang(Spec, Notes)
        Deliverable(Design, Spec, 70)
    End Sub

    Private Function Task(ByVal Parent As ISmObject, ByVal Code As String, ByVal Name As String, ByVal Start As Date, ByVal Finish As Date) As ISmObject
        ' Every task gets weight 50 and the source project's id; the WBS codes sort as text, so
        ' "01" < "02" < "0201" gives the Design, Build, Assemble order that Wbs returns.
        Dim t = Add("Task", "CN_WBS_CODE", Code, "CN_PMS_NAME", Name, "CN_PROJECT_ID", Project.ObjectId, "CN_PLAN_START", Start, "CN_PLAN_END", Finish, "CN_WEIGHT", 50)
        Hang(Parent, t)
        Return t
    End Function

    ''' <summary>A document whose file lies in the vault, of a file type with that description.</summary>
    Public Function Document(ByVal Name As String, ByVal FileName As String, ByVal FileType As String) As ISmObject
        ' Each call adds its own File Type carrying the given description, so one document's type
        ' never affects another's; the CAD test relies on the "SolidWorks Part" description.
        Dim Type = Add("File Type", "TDM_NAME", Unique("ft"), "DESCRIPTION", FileType)
        ' The document's DIRECTORY is the vault and FILE_NAME is the bare name, so directory plus
        ' file_name locates the file on disk, as FileOf does for copies.
        Return Add("Document", "TDM_DESCRIPTION", Name, "FILE_NAME", FileName, "CAD_REF_FILE_NAME", FileName, "DIRECTORY", Vault, "FILE_TYPE", Type.ObjectId)
    End Function

    Public Sub Deliverable(ByVal Task As ISmObject, ByVal Doc As ISmObject, ByVal Weight As Integer)
        Link("PMS Documents Relation", Task, Doc)
        ' The weight is set on the relation row matched by both ids, so this update must come
        ' after the Link; if it ran first, no row would match and the weight would stay unset.
        Sql("update tn_pms_doc_rel set cn_weight = @p0 where object_id1 = @p1 and object_id2 = @p2", Weight, Task.ObjectId, Doc.ObjectId)
    End Sub

    ''' <summary>A project of the group to copy into, starting when the source's schedule starts unless a start is given.</summary>
    Public Function Target(Optional ByVal Start As Date = #3/1/2090#) As ISmObject
        ' The target hangs under the same group as the source, so it is among the group's
        ' projects; the listing test checks that the pages leave it out.
        Dim t = Add("Project", "CN_PROJECT_NO", Unique("T"), "CN_PROJECT_NM", "Target", "CN_UNT_SYR", Start)
        Hang(Group, t)
        Return t
    End Function

    ''' <summary>Opens the copy page for the target and picks the group, as a user does.</summary>
    Public Function Pick(ByVal Client As SiteClient, ByVal Page As String, ByVal Target As ISmObject) As PageResponse
        Dim Query = "cid=" & Target.ClassId & "&oid=" & Target.ObjectId
        ' The GET passes the licence check; the postback then chooses the group in cboSourceGroup
        ' by its "number , name" text, and setting __EVENTTARGET to that list makes ASP.NET treat
        ' it as a change of that list.
        Return Client.PostBack(Page, Query, Client.Get(Page, Query, SessionSetup.LicenseCheckPassed()),
                               "cboSourceGroup", Group.Data.ValueAsString("CN_PROJECT_NO") & " , " & Group.Data.ValueAsString("CN_PROJECT_NM"), "__EVENTTARGET", "cboSourceGroup")
    End Function

    ''' <summary>Runs the copy page for the target: picks the group, then Start on its first project (the source); in the
    ''' client's web session when one is given.</summary>
    Public Function Copy(ByVal Page As String, ByVal Target As ISmObject, Optional ByVal Client As SiteClient = Nothing) As PageResponse
        ' Without a client passed in, each Copy runs in its own web session; pass one to chain
        ' pages in a single session.
        If Client Is Nothing Then Client = New SiteClient
        ' btnStart.x and btnStart.y are the click coordinates an image button posts, which ASP.NET
        ' takes as a click on btnStart; the form posted is the one Pick returned.
        Return Client.PostBack(Page, "cid=" & Target.ClassId & "&oid=" & Target.ObjectId, Pick(Client, Page, Target), "btnStart.x", "1", "btnStart.y", "1")
    End Function
End Class

Public Class CopyPagesTests
    ''' <summary>The schedules linked to the project.</summary>
    Private Shared Function Schedules(ByVal Project As ISmObject) As String()
        ' Ids come back as text, one per schedule linked to the project.
        Return Column("select object_id2 from tn_pms_prj_rel where object_id1 = @p0", Project.ObjectId)
    End Function

    ''' <summary>The nodes under a schedule, by WBS code: "code name" of each.</summary>
    Private Shared Function Wbs(ByVal Root As Integer) As String()
        ' The recursive query collects nodes at every depth below the root, not only direct
        ' children, and sorts them by WBS code as text.
        Return Column("with recursive t as (select son_object_id from pms_tree where par_object_id = @p0 union all " &
                      "select c.son_object_id from pms_tree c join t on c.par_object_id = t.son_object_id) " &
                      "select p.cn_wbs_code || ' ' || p.cn_pms_name from t join tn_pms p on p.object_id = t.son_object_id order by p.cn_wbs_code", Root)
    End Function

    ''' <summary>The node of the copied schedule with that WBS code.</summary>
    Private Shared Function Node(ByVal Root As Integer, ByVal Code As String) As Integer
        ' Single throws when zero or several nodes of the schedule carry that code, so this also
        ' checks that the code is unique within the copy.
        Return CInt(Column("select object_id from tn_pms where cn_ref_pms_id = @p0 and cn_wbs_code = @p1", Root, Code).Single())
    End Function

    ''' <summary>The copies of documents in the target project.</summary>
    Private Shared Function Documents(ByVal Target As ISmObject) As DataTable
        ' Copies are found by the target's project number, and children counts the document-tree
        ' rows whose parent is the copy; object_id order puts Spec before Notes in these tests.
        Return Query("select d.object_id, d.tdm_id, d.tdm_description, d.file_name, d.directory, d.state, (select count(*) from tn_doc_tree t where t.par_object_id = d.object_id) children " &
                     "from tn_documents d where d.cn_doc_prjcode = @p0 order by d.object_id", Target.Data.ValueAsString("CN_PROJECT_NO"))
    End Function

    Private Shared Function FileOf(ByVal Doc As DataRow) As String
        ' Reading the file through the copy's own directory and file name fails with an IO
        ' exception if either points nowhere.
        Return File.ReadAllText(Path.Combine(CStr(Doc("directory")), CStr(Doc("file_name"))))
    End Function

    <Fact>
    Public Sub ProjectCopyCopiesTheScheduleWithUsersAndPrecedencesThenTheDocumentsThenTheTaskDocumentLinks()
        Dim Source As New SourceProject
        Dim Target = Source.Target()

        Dim Page = Source.Copy("ProjectCopy.aspx", Target)

        ' window.close follows the alert only on the completed path, so the whole script text is
        ' matched.
        Assert.Contains("alert('It is completed.');window.close();", Page.Body)
        Dim Schedule = CInt(Assert.Single(Schedules(Target)))
        Assert.Equal({"01 Design", "02 Build", "0201 Assemble"}, Wbs(Schedule))
        ' Every copied node must belong to the target project, never to the source.
        Assert.Equal({CStr(Target.ObjectId)}, Column("select distinct cn_project_id from tn_pms where cn_ref_pms_id = @p0", Schedule))
        Dim Design = Node(Schedule, "01")
        Assert.Equal({Source.Ann.ObjectId & " 60 Y", Source.Bo.ObjectId & " 40 N"}, Column("select cn_reluser_id || ' ' || cn_prate || ' ' || cn_delegate from pms_taskuser where cn_task_id = @p0 order by 1", Design))
        Assert.Equal({Design & " FS"}, Column("select cn_reltask_id || ' ' || cn_relation from pms_prectask where cn_task_id = @p0", Node(Schedule, "02")))
        ' Each of the two team members is expected to come over with the "PMS Engineer" link type.
        Assert.Equal({"PMS Engineer", "PMS Engineer"}, Column("select l.tdm_name from tn_usr_prj_rel r join tn_link_type l on l.object_id = r.cn_link_type where r.object_id1 = @p0", Target.ObjectId))
        Dim Docs = Documents(Target)
        Assert.Equal({"Spec", "Notes"}, From r As DataRow In Docs.Rows Select CStr(r("tdm_description")))
        Assert.Equal(1L, CLng(Docs.Rows(0)("children")))
        Assert.Equal("specification", FileOf(Docs.Rows(0)))
        ' The copied Design, not the source Design, must link to the copied Spec, keeping weight
        ' 70.
        Assert.Equal({Design & " 70"}, Column("select object_id1 || ' ' || cn_weight from tn_pms_doc_rel where object_id2 = @p0", Docs.Rows(0)("object_id")))
    End Sub

    <Fact>
    Public Sub ProjectCopyLeavesOutATasksLinkToADocumentOutsideTheCopiedOnes()
        Dim Source As New SourceProject
        ' "Elsewhere" is linked to no project, so it is not among the copied documents; its link
        ' from Assemble should be dropped, while Assemble's link to Spec at weight 20 should be
        ' kept.
        Source.Deliverable(Source.Assemble, Add("Document", "TDM_DESCRIPTION", "Elsewhere"), 30)
        Source.Deliverable(Source.Assemble, Source.Spec, 20)
        Dim Target = Source.Target()

        Dim Page = Source.Copy("ProjectCopy.aspx", Target)

        Assert.Contains("alert('It is completed.')", Page.Body)
        ' Sorting the text by "name weight" gives "Assemble 20" before "Design 70".
        Assert.Equal({"Assemble 20", "Design 70"}, Column("select p.cn_pms_name || ' ' || r.cn_weight from tn_pms_doc_rel r join tn_pms p on p.object_id = r.object_id1 " &
                                                       "where p.cn_project_id = @p0 order by 1", Target.ObjectId))
    End Sub

    <Fact>
    Public Sub WbsCopyCopiesTheWbsAloneKeepingDatesWhenTheTargetStartsWithTheSchedule()
        Dim Source As New SourceProject
        Dim Target = Source.Target()

        Dim Page = Source.Copy("WBSCopy.aspx", Target)

        Assert.Contains("alert('It is completed.');window.close();", Page.Body)
        Dim Schedule = CInt(Assert.Single(Schedules(Target)))
        Assert.Equal({"01 Design", "02 Build", "0201 Assemble"}, Wbs(Schedule))
        ' Assemble runs 3/6 to 3/10 in the source; with both starts on 3/1 the offset is zero
        ' days.
        Assert.Equal({"2090-03-06 2090-03-10"}, Column("select to_char(cn_plan_start, 'YYYY-MM-DD') || ' ' || to_char(cn_plan_end, 'YYYY-MM-DD') from tn_pms where object_id = @p0", Node(Schedule, "0201")))
        ' The WBS page copies no documents.
        Assert.Equal(0, Documents(Target).Rows.Count)
    End Sub

    <Fact>
    Public Sub WbsCopyShiftsTheTasksToALaterTargetStartAndPushesTheirEndsPastTheOffDays()
        Dim Source As New SourceProject
        ' Assemble's term is set to 5 days, so the copied end is checked as counted from the
        ' shifted start.
        Sql("update tn_pms set cn_term = 5 where object_id = @p0", Source.Assemble.ObjectId)
        ' on conflict do nothing keeps the insert from failing when those off days are already
        ' present.
        Sql("insert into off_day values (0, @p0, 1, 'Off'), (0, @p1, 1, 'Off'), (0, @p2, 1, 'Off') on conflict do nothing", #3/17/2090#, #3/18/2090#, #3/22/2090#)
        Dim Target = Source.Target(#3/11/2090#)

        Dim Page = Source.Copy("WBSCopy.aspx", Target)

        Assert.Contains("alert('It is completed.');window.close();", Page.Body)
        ' Ten days later, five days from the 16th end on the 20th; the two off days in that range add two days, and the
        ' 22nd, off too, one more.
        Assert.Equal({"2090-03-16 2090-03-23"}, Column("select to_char(cn_plan_start, 'YYYY-MM-DD') || ' ' || to_char(cn_plan_end, 'YYYY-MM-DD') from tn_pms where object_id = @p0", Node(CInt(Schedules(Target).Single()), "0201")))
    End Sub

    <Fact>
    Public Sub WbsCopyCopiesNothingForAUserWithoutTheRightToAddToTheTarget()
        Dim Source As New SourceProject
        Dim Target = Source.Target()
        Dim Client As New SiteClient
        ' The group is picked in a session that passed the licence check, so the refusal on Start
        ' comes from the rights check, not the licence.
        Dim Picked = Source.Pick(Client, "WBSCopy.aspx", Target)

        ' Start, on the page as opened, once such a user signed in.
        Dim Page = Client.PostBack(SignedInUser(), "WBSCopy.aspx", "cid=" & Target.ClassId & "&oid=" & Target.ObjectId, Picked, "btnStart.x", "1", "btnStart.y", "1")

        Assert.Contains("alert('You don`t have permission. Contact system administrator.')", Page.Body)
        ' No schedule may be linked to the target after the refusal.
        Assert.Empty(Schedules(Target))
    End Sub

    <Theory>
    <InlineData("WBSCopy.aspx")>
    <InlineData("ProjectCopy.aspx")>
    Public Sub CopyPagesCopyNothingIntoATargetThatGotAScheduleSinceThePageOpened(ByVal CopyPage As String)
        Dim Source As New SourceProject
        Dim Target = Source.Target()
        Dim Client As New SiteClient
        Dim Picked = Source.Pick(Client, CopyPage, Target)
        ' The own schedule is added after Pick, so the check must happen when Start is pressed,
        ' not when the page opens.
        Dim Own = Add("Schedule", "CN_PMS_NAME", "Own plan", "CN_PROJECT_ID", Target.ObjectId)
        Link("PMS Projects Relation", Target, Own)

        Dim Page = Client.PostBack(CopyPage, "cid=" & Target.ClassId & "&oid=" & Target.ObjectId, Picked, "btnStart.x", "1", "btnStart.y", "1")

        Assert.Contains("alert('There are schedule object(s) linked to the project. \nCannot copy WBS.')", Page.Body)
        ' Only the own schedule stays linked to the target; nothing was copied next to it.
        Assert.Equal({CStr(Own.ObjectId)}, Schedules(Target))
    End Sub

    <Fact>
    Public Sub WbsCopyFromAProjectWithoutScheduleSaysSoAndCopiesNoSchedule()
        Dim Source As New SourceProject
        ' Removing every project-schedule row leaves the source with no schedule for the WBS page
        ' to find.
        Sql("delete from tn_pms_prj_rel where object_id1 = @p0", Source.Project.ObjectId)
        Dim Target = Source.Target()

        Dim Page = Source.Copy("WBSCopy.aspx", Target)

        Assert.Contains("alert('Can`t get source schedule object.')", Page.Body)
        Assert.Empty(Schedules(Target))
    End Sub

    <Fact>
    Public Sub WbsCopyCopiesEachScheduleOfTheSourceThoughOneHasNoTasks()
        Dim Source As New SourceProject
        ' Copied by revision, highest first: c without tasks, b the WBS with its precedence, a without tasks.
        Sql("update tn_pms set revision = 'b' where object_id = @p0", Source.Schedule.ObjectId)
        For Each Revision In {"c", "a"}
            Link("PMS Projects Relation", Source.Project, Add("Schedule", "CN_PMS_NAME", "Milestones", "REVISION", Revision, "CN_PROJECT_ID", Source.Project.ObjectId,
                                                              "CN_PLAN_START", #3/1/2090#, "CN_PLAN_END", #3/20/2090#, "CN_TERM", 20))
        Next
        Dim Target = Source.Target()

        Dim Page = Source.Copy("WBSCopy.aspx", Target)

        Assert.Contains("alert('It is completed.')", Page.Body)
        ' Three schedules must come over; the two without tasks join to empty strings, which sort
        ' before the WBS text.
        Assert.Equal({"", "", "01 Design,02 Build,0201 Assemble"}, From s In Schedules(Target) Select w = String.Join(",", Wbs(CInt(s))) Order By w)
    End Sub

    <Fact>
    Public Sub BuildDocDefaultStructureCopiesTheDocumentTreeWithItsFilesThroughTheVault()
        Dim Source As New SourceProject
        Dim Target = Source.Target()

        Dim Page = Source.Copy("BuildDocDefaultStructure.aspx", Target)

        ' This page adds refresh() after closing, unlike the other two pages.
        Assert.Contains("alert('It is completed.');window.close();refresh();", Page.Body)
        Dim Docs = Documents(Target)
        Assert.Equal({"Spec", "Notes"}, From r As DataRow In Docs.Rows Select CStr(r("tdm_description")))
        Assert.Equal(1L, CLng(Docs.Rows(0)("children")))
        Assert.Equal("specification", FileOf(Docs.Rows(0)))
        ' The copied Spec is expected in the "Checked In" state.
        Assert.Equal("Checked In", Column("select tdm_name from state where object_id = @p0", Docs.Rows(0)("state")).Single())
        Assert.Empty(Schedules(Target))
    End Sub

    <Fact>
    Public Sub BuildDocDefaultStructureCopiesADocumentUnderEachOfItsTwoParents()
        Dim Source As New SourceProject
        Dim Memo = Add("Document", "TDM_DESCRIPTION", "Memo")
        Link("Project Documents Relation", Source.Project, Memo)
        ' Notes now hangs under both Spec and Memo.
        Hang(Memo, Source.Notes)
        Dim Target = Source.Target()

        Dim Page = Source.Copy("BuildDocDefaultStructure.aspx", Target)

        Assert.Contains("alert('It is completed.')", Page.Body)
        ' Notes appears twice, once under each parent, and neither copy has children; ordering by
        ' text puts "Memo 1" first.
        Assert.Equal({"Memo 1", "Notes 0", "Notes 0", "Spec 1"}, From r As DataRow In Documents(Target).Rows Select d = r("tdm_description") & " " & r("children") Order By d)
    End Sub

    <Fact>
    Public Sub ProjectCopyThenBuildDocDefaultStructureInOneSessionLeaveBothCopiesTheirFiles()
        Dim Source As New SourceProject
        Dim Client As New SiteClient
        ' Two targets keep the copies apart, so the first check cannot be satisfied by the second
        ' copy.
        Dim First = Source.Target(), Second = Source.Target()

        ' Both copies share one client's session.
        Source.Copy("ProjectCopy.aspx", First, Client)
        Source.Copy("BuildDocDefaultStructure.aspx", Second, Client)

        Assert.Equal("specification", FileOf(Documents(First).Rows(0)))
        Assert.Equal("specification", FileOf(Documents(Second).Rows(0)))
    End Sub

    <Fact>
    Public Sub BuildDocDefaultStructureCopiesACadDocumentWithoutItsFile()
        Dim Source As New SourceProject
        ' The part file exists in the vault, so an empty file_name on the copy is not caused by a
        ' missing source file.
        File.WriteAllText(Path.Combine(Source.Vault, "part.sldprt"), "solid")
        Link("Project Documents Relation", Source.Project, Source.Document("Part", "part.sldprt", "SolidWorks Part"))
        Dim Target = Source.Target()

        Source.Copy("BuildDocDefaultStructure.aspx", Target)

        Dim Docs = Documents(Target)
        ' The copied Part row must hold an empty string, not NULL, as file_name.
        Assert.Equal("", Docs.Select("tdm_description = 'Part'").Single()("file_name"))
        ' Row 0 is the copied Spec; its directory must not hold the part file.
        Assert.False(File.Exists(Path.Combine(CStr(Docs.Rows(0)("directory")), "part.sldprt")))
    End Sub

    <Fact>
    Public Sub CopyPagesListAGroupsProjectsUnderTheirFolderPathsLeavingOutTheTarget()
        Dim Source As New SourceProject
        Dim Folder = Add("Project Group", "CN_PROJECT_NO", Unique("F"), "CN_PROJECT_NM", "Folder")
        ' Folder is a group inside the source's group, so Inner is listed under the path ". /
        ' Folder / Inner".
        Hang(Source.Group, Folder)
        Dim Inner = Add("Project", "CN_PROJECT_NO", Unique("I"), "CN_PROJECT_NM", "Inner")
        Hang(Folder, Inner)
        Dim Later = Add("Project", "CN_PROJECT_NO", Unique("L"), "CN_PROJECT_NM", "Later")
        Hang(Source.Group, Later)
        Dim Target = Source.Target()
        Dim Expected = {". / Source , " & Source.Project.Data.ValueAsString("CN_PROJECT_NO"), ". / Folder / Inner , " & Inner.Data.ValueAsString("CN_PROJECT_NO"),
                        ". / Later , " & Later.Data.ValueAsString("CN_PROJECT_NO")}

        For Each Page In {"BuildDocDefaultStructure.aspx", "ProjectCopy.aspx", "WBSCopy.aspx"}
            ' Singleline lets the lazy .*? span line breaks and stop at the first </select>, so
            ' only the cboSourceProject options are captured.
            Dim Listed = Regex.Match(Source.Pick(New SiteClient, Page, Target).Body, "<select name=""cboSourceProject""[^>]*>(.*?)</select>", RegexOptions.Singleline).Groups(1).Value
            ' Options are HTML-decoded before comparison, and the expected order is Source, Inner,
            ' Later with the target absent.
            Assert.Equal(Expected, From m As Match In Regex.Matches(Listed, "<option[^>]*>(.*?)</option>") Select System.Web.HttpUtility.HtmlDecode(m.Groups(1).Value))
        Next
    End Sub

    <Fact>
    Public Sub CopyPagesCopyFromAProjectWhoseNameHoldsAComma()
        Dim Source As New SourceProject
        ' The new name "Pumps, Valves" contains a comma of its own besides the " , " that
        ' separates name from number in the listed text.
        Sql("update tn_projects set cn_project_nm = @p0 where object_id = @p1", "Pumps, Valves", Source.Project.ObjectId)

        For Each Page In {"BuildDocDefaultStructure.aspx", "WBSCopy.aspx"}
            ' Each page gets a fresh target, since an earlier copy may leave the target with
            ' schedules or documents.
            Assert.Contains("alert('It is completed.')", Source.Copy(Page, Source.Target()).Body)
        Next
    End Sub
End Class
