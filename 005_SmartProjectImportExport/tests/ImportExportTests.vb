' The jobs of the Import/Export form through its worker classes, started as the form starts them, and
' through the form itself, on files the tests write; then the rules they rest on. Needs the stand-in's
' database (db/start).
Imports System.IO
Imports Microsoft.Office.Interop
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ImportExportTests

    ''' <summary>
    ''' Reads the expected duration from the database's get_duration, so expectations never
    ''' hard-code working-day counts; the first column of the first row is the answer.
    ''' </summary>
    Private Shared Function Duration(ByVal Start As String, ByVal Finish As String) As String
        Return Rows("select get_duration(1, @p0, @p1)", Date.Parse(Start), Date.Parse(Finish))(0)
    End Function

    ''' <summary>Two levels with dates, progress, users and predecessors, as ImportExport's Excel import takes them; the
    ''' last row's " 1.1" (a space after the comma) is a code that no row has, which the import skips.</summary>
    Private Shared Function Plan(ByVal User1 As String, ByVal User2 As String) As String()
        ' Fields per row: code, name, term, plan start, plan end, actual start, actual end,
        ' progress, comma-separated users and predecessor codes. A row with only code and name is
        ' a summary; an empty field leaves that value unset.
        Return {"1|Design",
                "1.1|Requirements|5|2024-03-04|2024-03-08|2024-03-04|2024-03-08|100|" & User1 & "|",
                "1.2|Drafts|5|2024-03-11|2024-03-15|2024-03-11||50|" & User1 & "," & User2 & "|1.1",
                "2|Build|1|2024-03-18|2024-03-18|||0|admin|1.2, 1.1"}
    End Function

    <Fact>
    Public Sub ExcelImportMakesTheScheduleOnTheProject()
        ' The import logs one "code-name" line per row.
        Dim Log As New Collection
        Dim User1 As String = Unique("u")
        ' Made(0) is the project and Made(1) its schedule, as the queries below use them.
        Dim Made() As ISmObject = ExcelImport(Log, Plan(User1, Unique("u")))

        ' Dotted codes become two digits per level: 1.1 becomes 0101.
        Assert.Equal({"01-Design", "0101-Requirements", "0102-Drafts", "02-Build"}, Log.Cast(Of String)())
        ' Design's dates span its children, and its progress is their equal-weight mean: (100 +
        ' 50) / 2 = 75.
        Assert.Equal({"01|Design|-|2024-03-04|2024-03-15|" & Duration("2024-03-04", "2024-03-15") & "|75",
                      "0101|Requirements|01|2024-03-04|2024-03-08|5|100",
                      "0102|Drafts|01|2024-03-11|2024-03-15|5|50",
                      "02|Build|-|2024-03-18|2024-03-18|1|0"},
                     Tasks(Made(0), "b.cn_plan_start, b.cn_plan_end, b.cn_term, b.cn_progress"))
        ' The schedule spans all its tasks; Design at 75 and Build at 0 with equal weights give
        ' 37.5, read back as 38.
        Assert.Equal({"2024-03-04|2024-03-18|38"}, Rows("select cn_plan_start, cn_plan_end, cn_progress from tn_schedule where object_id = @p0", Made(1).ObjectId))
        ' A predecessor with no type becomes FS. Build gets only 0102, because the " 1.1" code is
        ' skipped.
        Assert.Equal({"0102|0101|FS", "02|0102|FS"}, Rows("select a.cn_wbs_code, b.cn_wbs_code, r.cn_relation from pms_prectask r join tn_pms a on a.object_id = r.cn_task_id join tn_pms b on b.object_id = r.cn_reltask_id where a.cn_project_id = @p0 order by 1", Made(0).ObjectId))
        Assert.Contains(User1, Rows("select u.login from tn_usr_prj_rel l join users u on u.object_id = l.object_id2 where l.object_id1 = @p0", Made(0).ObjectId))
    End Sub

    <Fact>
    Public Sub ExcelImportRunsTwiceOnTheForm()
        ' The same file is given twice below, once for each click.
        Dim File As String = SheetFile(Plan(Unique("u"), Unique("u")))
        Dim Shown As New List(Of String), Lines As New List(Of String)
        ' OnTheForm hands the form the file or files to pick and records in Shown any message it
        ' shows.
        OnTheForm(Sub(Form)
                      For Time As Integer = 1 To 2
                          Form.ExcelImport.PerformClick()
                          ' Eight lines in all, four per click, means each run starts with a
                          ' cleared console.
                          Lines.AddRange(Form.Console.Items.Cast(Of String)())
                      Next
                  End Sub, Shown, File, File)

        Assert.Empty(Shown)
        Assert.Equal({"01-Design", "0101-Requirements", "0102-Drafts", "02-Build", "01-Design", "0101-Requirements", "0102-Drafts", "02-Build"}, Lines)
        ' Each run makes its own project, named after the file without its extension.
        Assert.Equal({"2"}, Rows("select count(*) from tn_project where cn_project_nm = @p0", Path.GetFileNameWithoutExtension(File)))
    End Sub

    <Fact>
    Public Sub AnUnreadableFileIsReportedOnTheForm()
        For Each Extension As String In {".xls", ".mpp"}
            Dim File As String = Path.Combine(Path.GetTempPath(), Unique("Broken") & Extension)
            IO.File.WriteAllText(File, "not a plan")
            Dim Shown As New List(Of String)
            ' Picks the button that matches the file type, so the broken file goes through both
            ' importers.
            Dim Form As ImportExport = OnTheForm(Sub(Opened) Call If(Extension = ".xls", Opened.ExcelImport, Opened.ProjectImport).PerformClick(), Shown, File)

            Assert.Single(Shown)
            Assert.StartsWith("Following Error has occured :", Shown(0))
            ' The message must carry error text after the prefix.
            Assert.NotEqual("Following Error has occured :", Shown(0))
            ' The form is closed once the error is shown.
            Assert.True(Form.IsDisposed)
        Next
    End Sub

    <Fact>
    Public Sub ProjectImportMakesTheScheduleWithItsLinkTypes()
        Dim Person As String = Unique("r")
        Dim File As String = Path.Combine(Path.GetTempPath(), Unique("Plan") & ".mpp")
        ' {0} fills both UID and ID, {3} is the outline level, and {6} takes extra XML such as
        ' predecessor links.
        Dim Task As String = "<Task><UID>{0}</UID><ID>{0}</ID><Name>{1}</Name><WBS>{2}</WBS><OutlineLevel>{3}</OutlineLevel><Start>{4}T08:00:00</Start><Finish>{5}T17:00:00</Finish>{6}</Task>"
        ' Specification follows Interviews with type 1, and Realisation follows Specification with
        ' type 3; Person works on tasks 2 and 3, and admin on task 3.
        IO.File.WriteAllText(File, "<Project xmlns=""http://schemas.microsoft.com/project""><Tasks>" &
            String.Format(Task, 1, "Analysis", "1", 1, "2024-05-06", "2024-05-17", "") &
            String.Format(Task, 2, "Interviews", "1.1", 2, "2024-05-06", "2024-05-10", "") &
            String.Format(Task, 3, "Specification", "1.2", 2, "2024-05-13", "2024-05-17", "<PredecessorLink><PredecessorUID>2</PredecessorUID><Type>1</Type></PredecessorLink>") &
            String.Format(Task, 4, "Realisation", "2", 1, "2024-05-13", "2024-05-31", "<PredecessorLink><PredecessorUID>3</PredecessorUID><Type>3</Type></PredecessorLink>") &
            "</Tasks><Resources><Resource><UID>1</UID><Name>" & Person & "</Name></Resource><Resource><UID>2</UID><Name>admin</Name></Resource></Resources>" &
            "<Assignments><Assignment><TaskUID>2</TaskUID><ResourceUID>1</ResourceUID></Assignment><Assignment><TaskUID>3</TaskUID><ResourceUID>1</ResourceUID></Assignment><Assignment><TaskUID>3</TaskUID><ResourceUID>2</ResourceUID></Assignment></Assignments></Project>")

        Dim mp As New MSProject.Application
        mp.FileOpen(File)
        Dim Log As New Collection
        Dim Sequence As ISmSequence = Nothing
        ' NewSchedule returns the project and schedule and fills Sequence by reference for the
        ' worker.
        Dim Made() As ISmObject = NewSchedule("Plan", Sequence)
        ' Builds the worker with the same arguments the form passes; the real names come from the
        ' session's class names.
        Dim Worker As New ThreadClass.ThreadProjectImport(mp.ActiveProject, Session, Made(1), 1, Log, CommonModule2.GetRealName(Session, "PMS_SEQUENCE"), Made(1).ObjectId, Sequence, CommonModule2.GetRealName(Session, "PMS_ID"), CommonModule2.GetRealName(Session, "PRJ_ID"), Made(0), SystemUser)
        RunWorker(AddressOf Worker.ProjectImportObject)
        ' Durations and weights are recomputed after the worker, in that order, before any rows
        ' are read.
        CommonModule2.Recalculateduration(Session, Made(1), SystemUser)
        CommonModule2.RecalculateWeight(Session, Made(1), SystemUser)

        Assert.Equal({"1-Analysis", "1.1-Interviews", "1.2-Specification", "2-Realisation"}, Log.Cast(Of String)())
        Assert.Equal({"01|Analysis|-|2024-05-06|" & Duration("2024-05-06", "2024-05-17"),
                      "0101|Interviews|01|2024-05-06|" & Duration("2024-05-06", "2024-05-10"),
                      "0102|Specification|01|2024-05-13|" & Duration("2024-05-13", "2024-05-17"),
                      "02|Realisation|-|2024-05-13|" & Duration("2024-05-13", "2024-05-31")},
                     Tasks(Made(0), "b.cn_plan_start, b.cn_term"))
        Assert.Equal({"2024-05-06|2024-05-31"}, Rows("select cn_plan_start, cn_plan_end from tn_schedule where object_id = @p0", Made(1).ObjectId))
        ' Type 1 is stored as FS and type 3 as SS.
        Assert.Equal({"0102|0101|FS", "02|0102|SS"}, Rows("select a.cn_wbs_code, b.cn_wbs_code, r.cn_relation from pms_prectask r join tn_pms a on a.object_id = r.cn_task_id join tn_pms b on b.object_id = r.cn_reltask_id where a.cn_project_id = @p0 order by 1", Made(0).ObjectId))
        ' A task's share is split evenly among its resources: one resource gets 100, two get 50
        ' each. Rows are ordered by code, then login descending.
        Assert.Equal({"0101|" & Person & "|100", "0102|" & Person & "|50", "0102|admin|50"}, Rows("select t.cn_wbs_code, u.login, a.cn_prate from pms_taskuser a join tn_pms t on t.object_id = a.cn_task_id join users u on u.object_id = a.cn_reluser_id where t.cn_project_id = @p0 order by 1, 2 desc", Made(0).ObjectId))
        ' Every assigned resource is linked to the project once, as PMS Engineer.
        Assert.Equal({Person & "|PMS Engineer", "admin|PMS Engineer"}, Rows("select u.login, k.tdm_name from tn_usr_prj_rel l join users u on u.object_id = l.object_id2 join tn_link_type k on k.object_id = l.cn_link_type where l.object_id1 = @p0 order by 1 desc", Made(0).ObjectId))
    End Sub

    <Fact>
    Public Sub ExcelExportWritesTheScheduleInTheImportLayout()
        Dim User1 As String = Unique("u"), User2 As String = Unique("u")
        Dim Made() As ISmObject = ExcelImport(New Collection, Plan(User1, User2))

        Dim ExcelRFE As Excel.Application = New Excel.ApplicationClass()
        Dim Book As Excel.Workbook = ExcelRFE.Workbooks.Add
        Book.Sheets.Add()
        ' The export writes to the sheet named "Project Info", which must be active.
        Dim Sheet As Excel.Worksheet = Book.Worksheets(1)
        Sheet.Name = "Project Info"
        Sheet.Activate()
        Dim Worker As New ThreadClass.ThreadExcelExport(ExcelRFE, Session, LinkedSchedule(Made(0)), ExcelRFE, 2, New Collection)
        RunWorker(AddressOf Worker.ExcelExportObject)

        ' The worker counts the rows it writes.
        Assert.Equal(6, Worker.__RowCount)
        ' FormulaR1C1 returns dates as short dates in the current culture, so the expected dates
        ' are formatted the same way.
        Dim Day As Func(Of String, String) = Function(Text) Format(Date.Parse(Text), "d")
        ' Top-level names go in column B and second-level names in C. Design's actual end,
        ' 2024-03-08, is the latest actual end among its children, and Build keeps only 1.2 as its
        ' predecessor.
        Dim Expected() As String = {
            "1|Design||" & Duration("2024-03-04", "2024-03-15") & "|" & Day("2024-03-04") & "|" & Day("2024-03-15") & "|" & Day("2024-03-04") & "|" & Day("2024-03-08") & "|75||",
            "1.1||Requirements|5|" & Day("2024-03-04") & "|" & Day("2024-03-08") & "|" & Day("2024-03-04") & "|" & Day("2024-03-08") & "|100|" & User1 & "|",
            "1.2||Drafts|5|" & Day("2024-03-11") & "|" & Day("2024-03-15") & "|" & Day("2024-03-11") & "||50|" & User1 & "," & User2 & "|1.1",
            "2|Build||1|" & Day("2024-03-18") & "|" & Day("2024-03-18") & "|||0|admin|1.2"}
        For Row As Integer = 2 To 5
            Dim Cells As New List(Of String)
            For Each Column As String In {"A", "B", "C", "L", "M", "N", "O", "P", "Q", "R", "S"}
                Cells.Add(CStr(ExcelRFE.Range(Column & Row).FormulaR1C1))
            Next
            Assert.Equal(Expected(Row - 2), String.Join("|", Cells))
        Next
    End Sub

    <Fact>
    Public Sub ProjectExportWritesTheScheduleAsAnIndentedPlan()
        Dim User1 As String = Unique("u"), User2 As String = Unique("u")
        Dim Made() As ISmObject = ExcelImport(New Collection, Plan(User1, User2))

        Dim mp As New MSProject.ApplicationClass()
        Dim MSPjt As MSProject.Project = mp.Projects.Add
        ' The export writes the linked schedule into a new project.
        Dim Worker As New ThreadClass.ThreadProjectExport(MSPjt, Session, LinkedSchedule(Made(0)), 2, New Collection, 1, 1, Made(0).ObjectId)
        RunWorker(AddressOf Worker.ProjectExportObject)

        Dim Got As New List(Of String)
        For i As Integer = 1 To MSPjt.Tasks.Count
            Dim Task As MSProject.Task = MSPjt.Tasks(i)
            Dim Links As New List(Of String)
            For j As Integer = 1 To Task.TaskDependencies.Count
                ' Keeps only the links where this task is the successor, written as the
                ' predecessor's WBS and the link type.
                If Task.TaskDependencies(j).[To] Is Task Then Links.Add(Task.TaskDependencies(j).From.WBS & " " & Task.TaskDependencies(j).Type.ToString())
            Next
            ' Project keeps durations in minutes, so dividing by 480, one eight-hour day, gives
            ' days.
            Got.Add(String.Join("|", Task.WBS, Task.Name, Task.OutlineLevel, Task.PercentComplete, CDbl(Task.Duration) / 480, CDate(Task.Start).ToString("yyyy-MM-dd"), CDate(Task.Finish).ToString("yyyy-MM-dd"), Task.ResourceNames, String.Join(",", Links)))
        Next
        Assert.Equal({"1|Design|1|75|" & Duration("2024-03-04", "2024-03-15") & "|2024-03-04|2024-03-15||",
                      "1.1|Requirements|2|100|5|2024-03-04|2024-03-08|" & User1 & "|",
                      "1.2|Drafts|2|50|5|2024-03-11|2024-03-15|" & User1 & "," & User2 & "|1.1 pjFinishToStart",
                      "2|Build|1|0|1|2024-03-18|2024-03-18|admin|1.2 pjFinishToStart"}, Got)
    End Sub

    <Fact>
    Public Sub WbsDepthGivesCodesAndParents()
        ' 2.10 checks that a level above 9 keeps two digits and does not run into 2.1.
        Dim Made() As ISmObject = ExcelImport(New Collection, "1|A", "1.1|B", "1.1.1|C|1|2024-01-08|2024-01-08", "2|D", "2.1|E|1|2024-01-09|2024-01-09", "2.10|F|1|2024-01-10|2024-01-10")

        ' With no extra columns, each row ends with the parent code and a trailing separator; top
        ' levels show "-" as their parent.
        Assert.Equal({"01|A|-|", "0101|B|01|", "010101|C|0101|", "02|D|-|", "0201|E|02|", "0210|F|02|"}, Tasks(Made(0)))
    End Sub

    <Fact>
    Public Sub LinkTypesMapBothWays()
        ' Built with empty arguments only to call the link-type mappings.
        Dim Import As New ThreadClass.ThreadProjectImport(Nothing, Nothing, Nothing, 1, Nothing, Nothing, 0, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim Export As New ThreadClass.ThreadProjectExport(Nothing, Nothing, Nothing, 2, Nothing, 1, 1, 0)
        Dim Codes As New List(Of String)
        For Each Type As MSProject.PjTaskLinkType In {MSProject.PjTaskLinkType.pjFinishToFinish, MSProject.PjTaskLinkType.pjFinishToStart, MSProject.PjTaskLinkType.pjStartToFinish, MSProject.PjTaskLinkType.pjStartToStart}
            Dim Code As String = Import.ReturnLinkTypeString(Type)
            Codes.Add(Code)
            ' Each type must come back unchanged from its code, so the two mappings are exact
            ' inverses.
            Assert.Equal(Type, Export.ReturnLinkTypeCode(Code))
        Next
        Assert.Equal({"FF", "FS", "SF", "SS"}, Codes)
    End Sub

    <Fact>
    Public Sub UsersAreCreatedOnceSharedAndLinkedAsEngineers()
        Dim UserA As String = Unique("u"), UserB As String = Unique("u")
        ' UserA, UserB and admin share task 1; UserA is alone on task 2.
        Dim Made() As ISmObject = ExcelImport(New Collection, "1|One|1|2024-02-05|2024-02-05|||0|" & UserA & "," & UserB & ",admin|", "2|Two|1|2024-02-06|2024-02-06|||0|" & UserA & "|")

        ' New logins are created once each, with the login as the first name.
        Assert.Equal(2, Rows("select login from users where login in (@p0, @p1) and first_name = login", UserA, UserB).Count)
        ' An existing login such as admin is reused, not added again.
        Assert.Equal({"admin|1"}, Rows("select login, count(*) from users where login = 'admin' group by login"))
        Dim Shares As List(Of String) = Rows("select t.cn_wbs_code, u.login, a.cn_prate from pms_taskuser a join tn_pms t on t.object_id = a.cn_task_id join users u on u.object_id = a.cn_reluser_id where t.cn_project_id = @p0 order by 1", Made(0).ObjectId)
        Assert.Equal(4, Shares.Count)
        ' Three users on one task get 100 / 3 each, stored starting with 33.3.
        Assert.All(Shares.Take(3), Sub(Row) Assert.StartsWith("33.3", Row.Split("|"c)(2)))
        Assert.Equal("02|" & UserA & "|100", Shares(3))
        ' The having clause passes only if no user is linked twice, and three distinct users are
        ' linked as PMS Engineer.
        Assert.Equal({"PMS Engineer|3"}, Rows("select k.tdm_name, count(distinct l.object_id2) from tn_usr_prj_rel l join tn_link_type k on k.object_id = l.cn_link_type where l.object_id1 = @p0 group by k.tdm_name having count(*) = count(distinct l.object_id2)", Made(0).ObjectId))
    End Sub

    <Fact>
    Public Sub SummariesRollUpTheirChildrenByWeight()
        Dim Made() As ISmObject = ExcelImport(New Collection, "1|Phase",
            "1.1|A|2|2024-06-03|2024-06-04|2024-06-03|2024-06-04|100|",
            "1.2|B|2|2024-06-05|2024-06-06|2024-06-05|2024-06-07|100|",
            "1.3|C|3|2024-06-10|2024-06-12|||0|")

        ' Weights 33.3, 33.3 and 33.4 add up to 100; progress is (100 × 33.3 + 100 × 33.3 + 0 ×
        ' 33.4) / 100 = 66.6, shown as 67. The lone summary gets weight 100, and its actual dates
        ' span only the children that have actual dates.
        Assert.Equal({"01|Phase|-|2024-06-03|2024-06-12|2024-06-03|2024-06-07|" & Duration("2024-06-03", "2024-06-12") & "|67|100",
                      "0101|A|01|2024-06-03|2024-06-04|2024-06-03|2024-06-04|2|100|33.3",
                      "0102|B|01|2024-06-05|2024-06-06|2024-06-05|2024-06-07|2|100|33.3",
                      "0103|C|01|2024-06-10|2024-06-12|||3|0|33.4"},
                     Tasks(Made(0), "b.cn_plan_start, b.cn_plan_end, b.cn_result_start, b.cn_result_end, b.cn_term, b.cn_progress, b.cn_weight"))
        ' The schedule takes its one phase's progress, since that phase carries the whole weight.
        Assert.Equal({"67"}, Rows("select cn_progress from tn_schedule where object_id = @p0", Made(1).ObjectId))
    End Sub

End Class
