' What the tests share (db/start must run): a session logged in as the form logs in, the form's steps
' around each worker (a new project and schedule before an import, the roll-up after it), the form itself
' with its dialogs answered as a user answers them, the files the tests write, and reads of the database
' by SQL with parameters.
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.Office.Interop
Imports Npgsql
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic

Friend Module Schedules
    Private _Session As ISmSession
    Friend SystemUser As String

    ''' <summary>An admin session made as ImportExport_Load makes one.</summary>
    Friend ReadOnly Property Session As ISmSession
        Get
            If _Session Is Nothing Then
                Dim Engine As SmEngine = CreateObject("SmApplic.SmEngine")
                Engine.Init("SmTeam32.ini")
                _Session = Engine.CreateSession("DemoApplic", Engine.ConfigurationName)
                _Session.OpenDatabaseConnection(Engine.Databases(0).Alias, Engine.Databases(0).Password, True)
                If Not _Session.UserLogin("admin", "admin") Then Throw New InvalidOperationException("admin does not log in")
                SystemUser = CommonModule2.GetDBOwner(_Session)
            End If
            Return _Session
        End Get
    End Property

    Friend Function Unique(ByVal Prefix As String) As String
        Return Prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>Runs a worker on its own thread and waits for it, as the form does; its error fails the test.</summary>
    Friend Sub RunWorker(ByVal Work As ThreadStart)
        Dim Failure As Exception = Nothing
        Dim Worker As New Thread(Sub()
                                     Try
                                         Work()
                                     Catch ex As Exception
                                         Failure = ex
                                     End Try
                                 End Sub)
        Worker.Start()
        Worker.Join()
        If Failure IsNot Nothing Then Throw New Exception("worker failed", Failure)
    End Sub

    ''' <summary>
    ''' Opens the form as the program does and answers its dialogs as a user would: the login with admin/admin, each
    ''' file dialog with the next of Files, each message box with OK, its text added to Shown. Press presses the
    ''' buttons; an error that escapes a press fails the test. Returns the form, disposed when it closed itself.
    ''' </summary>
    Friend Function OnTheForm(ByVal Press As Action(Of ImportExport), ByVal Shown As List(Of String), ByVal ParamArray Files() As String) As ImportExport
        Dim Form As New ImportExport
        Dim Picked As Integer = 0
        ' Mono's file dialog opens in the folder that it showed last and refuses a typed path while that folder is gone.
        Type.GetType("System.Windows.Forms.MWFConfig, " & GetType(Form).Assembly.FullName).GetMethod("SetValue").Invoke(Nothing, {"FileDialog", "LastFolder", Path.GetDirectoryName(Files(0))})
        Dim User As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler User.Tick, Sub()
                                  For Each Open As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                      Dim Inside As IEnumerable(Of Control) = AllControls(Open)
                                      If TypeOf Open Is LoginForm Then
                                          CType(Open, LoginForm).tbID.Text = "admin"
                                          CType(Open, LoginForm).tbPassword.Text = "admin"
                                          CType(Open, LoginForm).OK.PerformClick()
                                      ElseIf Open.Text.StartsWith("Select a") Then
                                          Inside.OfType(Of ComboBox)().First(Function(Box) Box.DropDownStyle = ComboBoxStyle.DropDown AndAlso Box.GetType() Is GetType(ComboBox)).Text = Files(Picked)
                                          Picked += 1
                                          Inside.OfType(Of Button)().First(Function(Button) Button.Text = "Open").PerformClick()
                                      ElseIf Open.GetType().Name = "MessageBoxForm" Then
                                          Shown.Add(CStr(Open.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Open)))
                                          Inside.OfType(Of Button)().First().PerformClick()
                                      End If
                                  Next
                              End Sub
        User.Start()
        Try
            Form.Show()
            Press(Form)
        Finally
            User.Dispose()
            If Not Form.IsDisposed Then Form.Close()
        End Try
        Return Form
    End Function

    Private Function AllControls(ByVal Parent As Control) As IEnumerable(Of Control)
        Return Parent.Controls.Cast(Of Control)().SelectMany(Function(Child) {Child}.Concat(AllControls(Child)))
    End Function

    ''' <summary>The project and its schedule that an import fills, made as the import buttons make them: {project, schedule}.</summary>
    Friend Function NewSchedule(ByVal Name As String, ByRef Sequence As ISmSequence) As ISmObject()
        Dim Behavior As ISmBehavior = Session.ObjectStore.DefaultBehavior.Clone
        Behavior.ConfirmOperations = ConfirmOperationEnum.AnswerNo
        Behavior.CheckAuthorization = True
        Behavior.InvokeScripts = False
        Dim Project As ISmObject = Session.ObjectStore.NewObject(Session.MetaInfo.SmClassByName(CommonModule2.GetRealName(Session, "PRJ_LEAF_CLASS")).ClassId)
        Project.AddAllAttributes()
        Project.FillDefaults()
        Project.Data.Value(CommonModule2.GetRealName(Session, "PRJ_NAME")) = Name
        Project.Data.ValueAsString(CommonModule2.GetRealName(Session, "PRJ_ID")) = Session.ObjectStore.Sequences.ItemByName(CommonModule2.GetRealName(Session, "PRJ_SEQUENCE")).IncrementGlobal()
        Project.InsertEx(Behavior)
        Sequence = Session.ObjectStore.Sequences.ItemByName(CommonModule2.GetRealName(Session, "PMS_SEQUENCE"))
        Dim Schedule As ISmObject = Session.ObjectStore.NewObject(Session.MetaInfo.SmClassByName("Schedule").ClassId)
        Schedule.AddAllAttributes()
        Schedule.FillDefaults()
        Schedule.Data.Value(CommonModule2.GetRealName(Session, "PMS_NAME")) = Name
        Schedule.Data.Value("CN_PROJECT_ID") = Project.ObjectId
        Schedule.Data.ValueAsString(CommonModule2.GetRealName(Session, "PMS_ID")) = Sequence.IncrementGlobal()
        Schedule.InsertEx(Behavior)
        Schedule.AddToDesktopEx(Project, 0, Behavior, Nothing, Nothing)
        Return {Project, Schedule}
    End Function

    ''' <summary>
    ''' Writes an .xls laid out as the Excel import reads it and returns its path. A row is "wbs|name|term|plan
    ''' start|plan end|actual start|actual end|progress|logins|predecessors"; dates become date cells.
    ''' </summary>
    Friend Function SheetFile(ByVal ParamArray Rows() As String) As String
        Dim Book As New NPOI.HSSF.UserModel.HSSFWorkbook()
        Dim Sheet = Book.CreateSheet("Plan")
        Dim DateStyle = Book.CreateCellStyle()
        DateStyle.DataFormat = NPOI.HSSF.UserModel.HSSFDataFormat.GetBuiltinFormat("m/d/yy")
        Sheet.CreateRow(0).CreateCell(0).SetCellValue("WBS")
        For r As Integer = 0 To Rows.Length - 1
            Dim Field() As String = Rows(r).Split("|"c)
            Dim Row = Sheet.CreateRow(r + 1)
            Row.CreateCell(0).SetCellValue(Field(0))
            Row.CreateCell(Field(0).Split("."c).Length).SetCellValue(Field(1))
            For c As Integer = 2 To Field.Length - 1
                If Field(c) = "" Then Continue For
                Dim Cell = Row.CreateCell(9 + c)
                If c >= 3 And c <= 6 Then
                    Cell.SetCellValue(Date.Parse(Field(c), Globalization.CultureInfo.InvariantCulture))
                    Cell.CellStyle = DateStyle
                ElseIf c = 2 Or c = 7 Then
                    Cell.SetCellValue(CDbl(Field(c)))
                Else
                    Cell.SetCellValue(Field(c))
                End If
            Next
        Next
        Dim File As String = Path.Combine(Path.GetTempPath(), Unique("Plan") & ".xls")
        Using Output As New FileStream(File, FileMode.Create)
            Book.Write(Output)
        End Using
        Return File
    End Function

    ''' <summary>
    ''' Imports the rows (as SheetFile takes them) as ExcelImport_Click does. Returns {project, schedule}; Log
    ''' gets the worker's lines.
    ''' </summary>
    Friend Function ExcelImport(ByVal Log As Collection, ByVal ParamArray Rows() As String) As ISmObject()
        Dim File As String = SheetFile(Rows)
        Dim ExcelRFE As Excel.Application = CreateObject("excel.application")
        ExcelRFE.ScreenUpdating = False
        ExcelRFE.Workbooks.Open(File)
        Dim Sequence As ISmSequence = Nothing
        Dim Made() As ISmObject = NewSchedule(Path.GetFileNameWithoutExtension(File), Sequence)
        Dim Worker As New ThreadClass.ThreadExcelImport(ExcelRFE, Session, Made(1), ExcelRFE, 2, Log, CommonModule2.GetRealName(Session, "PMS_SEQUENCE"), Made(1).ObjectId, Sequence, CommonModule2.GetRealName(Session, "PMS_ID"), CommonModule2.GetRealName(Session, "PRJ_ID"), Made(0), SystemUser)
        RunWorker(AddressOf Worker.ExcelImportObject)
        CommonModule2.RecalculateWeight(Session, Made(1), SystemUser)
        CommonModule2.Recalculateduration(Session, Made(1), SystemUser)
        ExcelRFE.Quit()
        Return Made
    End Function

    ''' <summary>The schedule linked to the project, found as the export buttons find it.</summary>
    Friend Function LinkedSchedule(ByVal Project As ISmObject) As ISmObject
        Dim Definition As ISmQueryDefinition = Session.ObjectStore.NewQuery.QueryDefinition
        Definition.Roles.Add(Session.MetaInfo.SmClassByName(CommonModule2.GetRealName(Session, "PMS_CLASS")).ClassId, "S")
        Definition.Roles.Add(Session.MetaInfo.SmClassByName(CommonModule2.GetRealName(Session, "PMS_PRJ_REL")).ClassId, "L")
        Definition.Select.Add("OBJECT_ID", "S", False)
        Definition.Select.Add("CLASS_ID", "S", False)
        Return Project.RetrieveRelatedDesktopObjects(Definition)(0)
    End Function

    ''' <summary>The rows of a query, each as its values joined by "|" (dates as yyyy-MM-dd); @p0, @p1 ... are Args.</summary>
    Friend Function Rows(ByVal Sql As String, ByVal ParamArray Args() As Object) As List(Of String)
        Dim Settings As String = File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SmTeam32.ini")).First(Function(Line) Line.StartsWith("ConnectionString=")).Substring(17)
        Dim Result As New List(Of String)
        Using Connection As New NpgsqlConnection(Settings)
            Connection.Open()
            Using Command As New NpgsqlCommand(Sql, Connection)
                For i As Integer = 0 To Args.Length - 1
                    Command.Parameters.AddWithValue("p" & i, Args(i))
                Next
                Using Reader = Command.ExecuteReader()
                    While Reader.Read()
                        Dim Values As New List(Of String)
                        For c As Integer = 0 To Reader.FieldCount - 1
                            Dim Value As Object = Reader.GetValue(c)
                            Values.Add(If(TypeOf Value Is Date, CDate(Value).ToString("yyyy-MM-dd"), Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture)))
                        Next
                        Result.Add(String.Join("|", Values))
                    End While
                End Using
            End Using
        End Using
        Return Result
    End Function

    ''' <summary>The project's tasks as "wbs|name|parent's wbs (- for the schedule)|" & Columns, in WBS order.</summary>
    Friend Function Tasks(ByVal Project As ISmObject, Optional ByVal Columns As String = "''") As List(Of String)
        Return Rows("select b.cn_wbs_code, b.cn_pms_name, coalesce(p.cn_wbs_code, '-'), " & Columns & " from pms_tree t join tn_pms b on b.object_id = t.son_object_id join tn_pms p on p.object_id = t.par_object_id where b.cn_project_id = @p0 order by 1", Project.ObjectId)
    End Function
End Module
