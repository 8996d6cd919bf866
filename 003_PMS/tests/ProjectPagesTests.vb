' The project pages as the site serves them: the search frames (ProjectSearch, ProjectSearchTop), the result
' tree (ProjectList), a schedule's frames and header (ProjectSchedule, ProjectScheduleChart, ProjectScheduleInfo), the
' progress status (ProjectStat), the cockpit frame (TopCockpit), the project's record (ProjectBasicInfo) and the document
' tree (DocTree). Searches always name this run's project numbers: other tests leave projects without a name, which the
' pages' full scans cannot read.
Imports System.Text.RegularExpressions
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports Xunit

''' <summary>
''' Projects numbered No-1 Alpha (OEM Oem; PM Pm, PL Pl; schedule revisions a, finished, and b, 40% with no actual end),
''' No-2 Beta (PM Pl and the signed-in admin; schedule a finished before its plan end) and No-3 "Template Beta", with the
''' group No-0 and Alpha's document folder Specs.
''' </summary>
Friend Class ProjectSet
    ''' <summary>
    ''' No is the prefix that all four project numbers share (No &amp; "-0" to No &amp; "-3"), and
    ''' the tests post it as txtProjectNo. Oem is the OEM name that only Alpha is given.
    ''' </summary>
    Public ReadOnly No, Oem As String
    ''' <summary>
    ''' AlphaA and AlphaB are two revisions under one schedule id, BetaA has an id of its own, and
    ''' only Alpha is linked to Folder.
    ''' </summary>
    Public ReadOnly Pm, Pl, Alpha, Beta, AlphaA, AlphaB, BetaA, Folder As ISmObject

    ''' <summary>
    ''' The users are made before the projects, and the projects before their roles and plans,
    ''' because Role and Plan need the ObjectIds of both ends.
    ''' </summary>
    Public Sub New()
        No = Unique("N")
        Oem = Unique("oem")
        Pm = Add("Users", "LOGIN", Unique("pm"), "FIRST_NAME", "Min", "LAST_NAME", "Kim")
        Pl = Add("Users", "LOGIN", Unique("pl"), "FIRST_NAME", "Sun", "LAST_NAME", "Lee")
        Add("Project Group", "CN_PROJECT_NO", No & "-0", "CN_PROJECT_NM", "Group")
        ' The OEM Name record is added inline. Alpha keeps only its ObjectId in CN_OEM_NAME, while
        ' the record's TDM_NAME and DESCRIPTION both hold Oem.
        Alpha = Add("Project", "CN_PROJECT_NO", No & "-1", "CN_PROJECT_NM", "Alpha", "CN_OEM_NAME", Add("OEM Name", "TDM_NAME", Oem, "DESCRIPTION", Oem).ObjectId)
        Beta = Add("Project", "CN_PROJECT_NO", No & "-2", "CN_PROJECT_NM", "Beta")
        ' Template Beta shares the prefix but gets no users and no schedule. The "Template" search
        ' row expects an empty tree.
        Add("Project", "CN_PROJECT_NO", No & "-3", "CN_PROJECT_NM", "Template Beta")
        Role(Alpha, Pm, "Project Manager")
        Role(Alpha, Pl, "Project Leader")
        Role(Beta, Pl, "Project Manager")
        ' The signed-in user, read from the Users class by the session's user id, is also PM of
        ' Beta. This is what the user-mode list without a uid is checked against.
        Role(Beta, Session.ObjectStore.RetrieveObject(ClassId("Users"), Session.UserMetaInfo.UserId), "Project Manager")
        ' One id is used for both of Alpha's plans, so a and b are revisions of the same schedule,
        ' and BetaA gets a separate Unique("S").
        Dim Id = Unique("S")
        AlphaA = Plan(Alpha, Id, "a", "Alpha plan", 100, #6/28/2090#)
        ' Revision b has progress 40 and no CN_RESULT_END, while a is 100 and finished.
        ' ProjectStat expects only Alpha's b row, "delayed:40".
        AlphaB = Plan(Alpha, Id, "b", "Alpha plan", 40, Nothing)
        BetaA = Plan(Beta, Unique("S"), "a", "Beta plan", 100, #6/20/2090#)
        Folder = Add("Document Folder", "TDM_ID", Unique("D"), "TDM_DESCRIPTION", "Specs", "STATE", 3)
        Link("Project Documents Relation", Alpha, Folder)
    End Sub

    ''' <summary>
    ''' The link row is made first and its cn_link_type filled afterwards by name from tn_link_type.
    ''' The update matches object_id1 = project and object_id2 = user, so it only hits links stored
    ''' project-first.
    ''' </summary>
    Private Sub Role(ByVal Project As ISmObject, ByVal User As ISmObject, ByVal LinkType As String)
        Link("Project Users Relation", Project, User)
        Sql("update tn_usr_prj_rel set cn_link_type = (select object_id from tn_link_type where tdm_name = @p2) where object_id1 = @p0 and object_id2 = @p1",
            Project.ObjectId, User.ObjectId, LinkType)
    End Sub

    ''' <summary>
    ''' Every plan gets the same plan dates, WBS code "0", STATE 2 and the five comments that
    ''' ProjectScheduleInfo shows. Only Progress and ResultEnd differ, and they decide the status
    ''' picture.
    ''' </summary>
    Private Function Plan(ByVal Project As ISmObject, ByVal Id As String, ByVal Revision As String, ByVal Name As String, ByVal Progress As Integer, ByVal ResultEnd As Object) As ISmObject
        Dim s = Add("Schedule", "CN_PMS_ID", Id, "REVISION", Revision, "CN_PMS_NAME", Name, "CN_WBS_CODE", "0", "CN_PROJECT_ID", Project.ObjectId, "CN_PROGRESS", Progress,
                    "CN_PLAN_START", #1/2/2090#, "CN_PLAN_END", #6/28/2090#, "CN_RESULT_START", #1/2/2090#, "CN_RESULT_END", ResultEnd, "STATE", 2,
                    "CN_COMMENT_ISSUE", "Late parts", "CN_COMMENT_RND", "Go on", "CN_COMMENT_GM", "Watch cost", "CN_COMMENT_PM", "On track", "CN_COMMENT_PL", "Staff")
        ' CN_PROJECT_ID alone is not the relation. The schedule is also linked to its project, and
        ' it is returned for the tests to read its ObjectId.
        Link("PMS Projects Relation", Project, s)
        Return s
    End Function

    ''' <summary>
    ''' The tree's nodes as "data:text" (P a project, S a schedule), each project with its schedules after it, in name order
    ''' (the pages' SQL gives no order), e.g. "P:Alpha S:Alpha plan a P:Beta".
    ''' </summary>
    Public Shared Function Nodes(ByVal Page As PageResponse) As String
        ' Tree holds one list per project: a "P" node opens a new list, and each "S" goes into the
        ' last one. The first node must therefore be a P, or Tree(-1) throws.
        Dim Tree As New List(Of List(Of String))
        ' Group 1 is the nodedata letter and group 2 the link text. A node is only read when its
        ' nodeid is two comma-separated numbers.
        For Each m As Match In Regex.Matches(Page.Body, "<li nodeid=""\d+,\d+"" nodedata=""(\w)""><img[^>]*><a[^>]*>([^<]*)</a>")
            If m.Groups(1).Value = "P" Then Tree.Add(New List(Of String))
            Tree(Tree.Count - 1).Add(m.Groups(1).Value & ":" & m.Groups(2).Value)
        Next
        ' Each project stays first in its group with its schedules sorted after it, and then the
        ' groups are sorted. For example, [P:Beta, S:Beta plan a] and [P:Alpha, S:Alpha plan b,
        ' S:Alpha plan a] give "P:Alpha S:Alpha plan a S:Alpha plan b P:Beta S:Beta plan a". A
        ' page with no nodes gives "".
        Return String.Join(" ", Tree.Select(Function(p) String.Join(" ", p.Take(1).Concat(p.Skip(1).OrderBy(Function(n) n)))).OrderBy(Function(p) p))
    End Function

    ''' <summary>
    ''' Pairs are read in order, so Fields("a","1","b","2") gives (a,1),(b,2). The integer division
    ''' drops a trailing name that has no value.
    ''' </summary>
    Public Shared Function Fields(ByVal ParamArray NameValues() As String) As List(Of KeyValuePair(Of String, String))
        Return Enumerable.Range(0, NameValues.Length \ 2).Select(Function(i) New KeyValuePair(Of String, String)(NameValues(2 * i), NameValues(2 * i + 1))).ToList()
    End Function
End Class

Public Class ProjectPagesTests

    <Fact>
    Public Sub ProjectListShowsTheFoundProjectsWithTheirSchedulesAndOpensTheFirst()
        Dim p As New ProjectSet

        ' Only the number prefix is posted. The group No-0 and Template Beta must not appear among
        ' the nodes.
        Dim Page = New SiteClient().Post("ProjectList.aspx", "", ProjectSet.Fields("txtProjectNo", p.No), SessionSetup.LicenseCheckPassed())

        Assert.DoesNotContain("alert(", Page.Body)
        Assert.Equal("P:Alpha S:Alpha plan a S:Alpha plan b P:Beta S:Beta plan a", ProjectSet.Nodes(Page))
        Assert.Contains("<li nodeid=""111," & p.AlphaB.ObjectId & """ nodedata=""S"">", Page.Body)
        ' The page's script opens the first found project, Alpha, in the frProjectDetail frame.
        Assert.Contains("parent.frProjectDetail.location.href='ProjectBasicInfo.aspx?coid=102," & p.Alpha.ObjectId & "'", Page.Body)
    End Sub

    ''' <summary>
    ''' Pl leads Alpha but manages Beta. So searching by Pl as PL finds only Alpha, just as the name
    ''' "Alp" and Pm as PM do.
    ''' </summary>
    <Theory>
    <InlineData("Alp", "", "", "P:Alpha S:Alpha plan a S:Alpha plan b")>
    <InlineData("*", "pm", "", "P:Alpha S:Alpha plan a S:Alpha plan b")>
    <InlineData("", "", "pl", "P:Alpha S:Alpha plan a S:Alpha plan b")>
    <InlineData("Template", "", "", "")>
    Public Sub ProjectListFiltersByNameAndByTheLoginsOfThePmAndPl(ByVal Name As String, ByVal PmOf As String, ByVal PlOf As String, ByVal Expected As String)
        Dim p As New ProjectSet
        ' "pm" and "pl" map to the logins of Pm and Pl, and anything else to "", so that field is
        ' posted empty.
        Dim Login = Function(Who As String) If(Who = "pm", p.Pm.Data.ValueAsString("LOGIN"), If(Who = "pl", p.Pl.Data.ValueAsString("LOGIN"), ""))

        Dim Page = New SiteClient().Post("ProjectList.aspx", "", ProjectSet.Fields("txtProjectNo", p.No, "txtProjectName", Name, "txtPM", Login(PmOf), "txtPL", Login(PlOf)),
                                         SessionSetup.LicenseCheckPassed())

        Assert.Equal(Expected, ProjectSet.Nodes(Page))
    End Sub

    <Fact>
    Public Sub ProjectListFindsThePmAndPlOfLinksStoredFromTheUsersSide()
        Dim p As New ProjectSet
        ' This swaps both ends of Alpha's user links, leaving the project stored as object_id2.
        ' SQL reads every right-hand side from the old row, so one statement swaps both class and
        ' object ids.
        Sql("update tn_usr_prj_rel set class_id1 = class_id2, object_id1 = object_id2, class_id2 = class_id1, object_id2 = object_id1 where object_id1 = @p0", p.Alpha.ObjectId)

        Dim ByPm = New SiteClient().Post("ProjectList.aspx", "", ProjectSet.Fields("txtProjectNo", p.No, "txtPM", p.Pm.Data.ValueAsString("LOGIN")), SessionSetup.LicenseCheckPassed())
        Dim ByPl = New SiteClient().Post("ProjectList.aspx", "", ProjectSet.Fields("txtProjectNo", p.No, "txtPL", p.Pl.Data.ValueAsString("LOGIN")), SessionSetup.LicenseCheckPassed())

        Assert.Equal("P:Alpha S:Alpha plan a S:Alpha plan b", ProjectSet.Nodes(ByPm))
        Assert.Equal("P:Alpha S:Alpha plan a S:Alpha plan b", ProjectSet.Nodes(ByPl))
    End Sub

    <Fact>
    Public Sub ProjectListInUserModeListsTheProjectsWhereTheUserOrElseTheSignedInUserIsPm()
        Dim p As New ProjectSet
        Dim Client As New SiteClient

        ' With uid=Pl the list holds the projects that Pl manages, which is Beta only, since Pl is
        ' merely leader of Alpha.
        Dim OfPl = Client.Get("ProjectList.aspx", "mode=U&uid=" & p.Pl.ObjectId, SessionSetup.LicenseCheckPassed())
        ' No set-up is passed. The same Client reuses its cookie, so this request runs in the web
        ' session set up by the first one.
        Dim OfAdmin = Client.Get("ProjectList.aspx", "mode=U")

        Assert.Equal("P:Beta S:Beta plan a", ProjectSet.Nodes(OfPl))
        ' Only these two nodes are checked, because the signed-in user may manage other projects
        ' as well.
        Assert.Contains("<li nodeid=""102," & p.Beta.ObjectId & """ nodedata=""P"">", OfAdmin.Body)
        Assert.DoesNotContain("<li nodeid=""102," & p.Alpha.ObjectId & """", OfAdmin.Body)
    End Sub

    <Fact>
    Public Sub ProjectSearchTopLabelsTheSearchAndPostsItsFieldsToTheListFrame()
        Dim Page = New SiteClient().Get("ProjectSearchTop.aspx", "mode=U", SessionSetup.LicenseCheckPassed())

        Assert.Equal("Smart Project>Project Search", Page.Text("lblPageNav"))
        Assert.Equal("Project PM", Page.Text("lblPM"))
        Assert.Equal("Project Search Result", Page.Text("lblSearchResult"))
        ' The hidden form posts into the frProjectList frame and carries the page's mode in its
        ' action.
        Assert.Matches("<form id=""frmFind"" method=""post"" action=""ProjectList.aspx\?mode=U"" target=""frProjectList"">\s*" &
                       "<input type=""hidden"" name=""txtProjectNo"" /><input type=""hidden"" name=""txtProjectName"" />\s*" &
                       "<input type=""hidden"" name=""txtPM"" /><input type=""hidden"" name=""txtPL"" />", Page.Body)
    End Sub

    <Theory>
    <InlineData("ProjectSearch.aspx", "mode=U&uid=7", "frProjectSearchTop:ProjectSearchTop frProjectList:ProjectList")>
    <InlineData("ProjectSchedule.aspx", "coid=111,7", "frScheduleInfo:ProjectScheduleInfo frScheduleChart:ProjectScheduleChart")>
    <InlineData("User_Search.aspx", "AddMode=1", "frUserSearch:UserSearch")>
    Public Sub FramePagesHandTheirQueryToTheirFrames(ByVal Page As String, ByVal Query As String, ByVal Frames As String)
        Dim Answer = New SiteClient().Get(Page, Query)

        For Each f In Frames.Split(" "c)
            ' Each Frames entry is "frame:page". The query's "&" is written as "&amp;" in the src
            ' attribute, so "mode=U&uid=7" is expected as
            ' "ProjectSearchTop.aspx?mode=U&amp;uid=7".
            Assert.Contains("<frame name=""" & f.Split(":"c)(0) & """ src=""" & f.Split(":"c)(1) & ".aspx?" & Query.Replace("&", "&amp;") & """", Answer.Body)
        Next
    End Sub

    <Fact>
    Public Sub ProjectScheduleChartShowsTheGanttChartOfTheSchedule()
        ' No record or set-up is needed, since only the chart image's URL, built from the coid, is
        ' checked.
        Dim Page = New SiteClient().Get("ProjectScheduleChart.aspx", "coid=111,4321")

        Assert.Contains("src=""GanttBar2.aspx?cid=111&amp;oid=4321""", Page.Body)
    End Sub

    <Theory>
    <InlineData("", True)>
    <InlineData("&MODE=E", False)>
    Public Sub ProjectScheduleInfoShowsTheScheduleReadOnlyUnlessAModeIsGiven(ByVal Mode As String, ByVal ReadOnlyFields As Boolean)
        Dim p As New ProjectSet

        ' Mode is appended as it stands: "" adds nothing, and "&MODE=E" opens the page for
        ' editing.
        Dim Page = New SiteClient().Get("ProjectScheduleInfo.aspx", "coid=111," & p.AlphaB.ObjectId & Mode)

        Assert.DoesNotContain("alert(", Page.Body)
        Assert.Matches("id=""txtRevision""[^>]*value=""b""", Page.Body)
        Assert.Equal("Late parts", Page.Text("txtIssue"))
        Assert.Equal("Go on", Page.Text("txtDirector"))
        Assert.Equal("On track", Page.Text("txtPMComment"))
        Assert.Equal("Staff", Page.Text("txtPLComment"))
        ' STATE 2 from Plan is shown as the selected "Checked In" option.
        Assert.Matches("<option selected=""selected"" value=""2"">Checked In</option>", Page.Body)
        ' The read-only textarea and the onchange that forces option 1 back appear together, and
        ' both must follow ReadOnlyFields.
        Assert.Equal(ReadOnlyFields, Regex.IsMatch(Page.Body, "<textarea[^>]*id=""txtIssue""[^>]*readonly=""readonly"""))
        Assert.Equal(ReadOnlyFields, Page.Body.Contains("onchange=""javascript:this.options[1].selected=true;"""))
    End Sub

    <Fact>
    Public Sub ProjectBasicInfoLabelsItsFieldsAndLeavesThemBlankWithoutAProject()
        ' An empty coid names no project, so the labels and empty inputs are all the page can
        ' render.
        Dim Page = New SiteClient().Get("ProjectBasicInfo.aspx", "coid=")

        Assert.DoesNotContain("alert(", Page.Body)
        Assert.Equal("Project Basic Info", Page.Text("lblPageSubject"))
        Assert.Equal("Start Date", Page.Text("lblStartDate"))
        Assert.Contains("<input name=""txtProjectNo"" id=""txtProjectNo"" type=""text"" />", Page.Body)
    End Sub

    <Fact>
    Public Sub ProjectBasicInfoShowsTheProjectWithItsDates()
        Dim No = Unique("N")
        ' Only a bare project with start, end and remark is needed here, so no ProjectSet is
        ' built.
        Dim Project = Add("Project", "CN_PROJECT_NO", No, "CN_PROJECT_NM", "Gamma", "CN_UNT_SYR", #1/2/2090#, "CN_UNT_END", #6/28/2090#, "CN_COMMENT", "Pilot")

        Dim Page = New SiteClient().Get("ProjectBasicInfo.aspx", "coid=102," & Project.ObjectId)

        Assert.DoesNotContain("alert(", Page.Body)
        ' FormFields keeps page order, so the expected array assumes that the number, name, start
        ' and end inputs come in that order, with dates as M/d/yyyy.
        Assert.Equal({No, "Gamma", "1/2/2090", "6/28/2090"}, (From f In Page.FormFields() Where {"txtProjectNo", "txtProjectName", "txtStartDate", "txtEndDate"}.Contains(f.Key) Select f.Value).ToArray())
        Assert.Equal("Pilot", Page.Text("txtRemark"))
    End Sub

    <Theory>
    <InlineData("All", False, "0 Alpha plan:delayed:40 0 Beta plan:earlyfinished:100")>
    <InlineData("In Progress", False, "0 Alpha plan:delayed:40")>
    <InlineData("Finished", False, "0 Beta plan:earlyfinished:100")>
    <InlineData("All", True, "0 Alpha plan:delayed:40")>
    Public Sub ProjectStatShowsTheLatestSchedulesOfTheFoundProjectsByProgressAndOem(ByVal Finish As String, ByVal MyOem As Boolean, ByVal Expected As String)
        Dim p As New ProjectSet
        Dim Client As New SiteClient
        ' The first GET supplies the form whose fields PostBack copies. Sharing the Client keeps
        ' that request's licence set-up.
        Dim First = Client.Get("ProjectStat.aspx", "", SessionSetup.LicenseCheckPassed())

        ' "btnFind.x" and "btnFind.y" post a click on the btnFind image button. MyOem narrows
        ' ddlType to Alpha's OEM.
        Dim Page = Client.PostBack("ProjectStat.aspx", "", First, "txtProjectNo", p.No, "Finish", Finish, "ddlType", If(MyOem, p.Oem, "All"), "btnFind.x", "1", "btnFind.y", "1")

        ' Each match is a cell's text followed by a cell holding a bar image, joined as
        ' text:picture:width and sorted. Alpha yields only its b revision, not the finished a.
        Assert.Equal(Expected, String.Join(" ", From m In Regex.Matches(Page.Body, ">([^<>]*)</td>\s*<td[^>]*>\s*<IMG height='10' src='./images/(\w+).gif' width='(\d+)%'").Cast(Of Match)()
                                                Select e = m.Groups(1).Value.Trim() & ":" & m.Groups(2).Value & ":" & m.Groups(3).Value Order By e))
    End Sub

    <Fact>
    Public Sub TopCockpitHandsTheYearAndTheDataAddressToItsChart()
        Dim Page = New SiteClient().Get("TopCockpit.aspx", "Year=2091")

        ' The data address is the site's own path, URL-encoded as it is written into the
        ' attribute.
        Assert.Contains("<div id=""divCockpit"" data-year=""2091"" data-url=""%2fWebEditor%2fPMS%2fMycockpitData.aspx"">", Page.Body)
    End Sub

    <Fact>
    Public Sub DocTreeShowsTheDocumentsOfTheProjectOfTheObjectAtEveryLevel()
        Dim p As New ProjectSet
        ' The three STATE values, 3 for Folder, 2 for Drawing and none for Detail, are expected
        ' back as Released, Checked In and empty inside nodedata.
        Dim Drawing = Add("Document", "TDM_ID", Unique("D"), "TDM_DESCRIPTION", "Drawing", "STATE", 2)
        Dim Detail = Add("Document", "TDM_ID", Unique("D"), "TDM_DESCRIPTION", "Detail", "STATE", Nothing)
        Hang(p.Folder, Drawing)
        Hang(Drawing, Detail)

        ' The tree is asked for AlphaB, a schedule, yet it must show Alpha's folder. It is then
        ' checked at the folder, document and sub-document levels.
        Dim Page = New SiteClient().Get("DocTree.aspx", "cid=111&oid=" & p.AlphaB.ObjectId)

        Assert.Matches("<a[^>]*>Documents</a><ul>\s*<li nodeid=""" & p.Folder.ObjectId & ",121"" nodedata=""" & p.Folder.Data.ValueAsString("TDM_ID") &
                       "¤ýa¤ýReleased¤ýSpecs""><img src=""/WebEditor/PMS/images/treeimages/folder_open_16.gif"" /><a[^>]*>[^<]* Specs</a><ul>\s*" &
                       "<li nodeid=""" & Drawing.ObjectId & ",122"" nodedata=""" & Drawing.Data.ValueAsString("TDM_ID") & "¤ýa¤ýChecked In¤ýDrawing"">.*?<ul>\s*" &
                       "<li nodeid=""" & Detail.ObjectId & ",122"" nodedata=""" & Detail.Data.ValueAsString("TDM_ID") & "¤ýa¤ý¤ýDetail"">", Page.Body)
    End Sub
End Class
