' Logs a user into a SmarTeam session when the form loads, then imports an Excel workbook or MS
' Project file into new project and schedule objects, or exports a chosen project's related object
' into a new Excel workbook or MS Project plan. Each import creates a project numbered from the
' project sequence and a linked schedule numbered from the schedule sequence. It puts the schedule
' on the project's desktop and hands the rows to a ThreadClass worker. Each import and export runs
' its worker on a separate thread, blocks on Join, then copies the worker's message Collection
' into the Console list. Session, engine, Behavior, sequence and Office application objects are
' form fields shared by all handlers. Load must succeed first, since it sets SmSession, the
' translator and the attribute names PMSID, ProjectID and SYSTEM_USER that the handlers read.
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmGUISrv
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Nls
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.MSProject


Public Class ImportExport

    ''' <summary>
    ''' Created afresh on every login attempt in Load; error paths and the Closed handler end it
    ''' with Terminate.
    ''' </summary>
    Dim Engine As SmarTeam.Std.Interop.SmarTeam.SmApplic.SmEngine
    ''' <summary>
    ''' Set only by a login attempt in Load; every button handler reads it, and the Closed handler
    ''' uses it to decide whether to terminate the engine.
    ''' </summary>
    Dim SmSession As ISmSession
    Dim DataBase As SmDatabase
    ''' <summary>
    ''' The project created by the most recent import; it is also handed to the import worker.
    ''' </summary>
    Dim TargetProject As ISmObject
    ''' <summary>
    ''' Reused within an import: first the project sequence, then the schedule sequence, which is
    ''' the one passed to the worker.
    ''' </summary>
    Dim Sequence As ISmSequence
    ''' <summary>
    ''' Cloned again at the start of each import, so settings changed here never touch the session's
    ''' DefaultBehavior.
    ''' </summary>
    Dim Behavior As ISmBehavior
    ''' <summary>
    ''' Real attribute name for the "PMS_ID" key, resolved once in Load; it receives the schedule's
    ''' sequence number.
    ''' </summary>
    Private PMSID As String
    ''' <summary>
    ''' Real attribute name for "PRJ_ID", set in Load and used by the Project import; the Excel
    ''' import resolves the same name again into a local.
    ''' </summary>
    Private ProjectID As String
    ''' <summary>
    ''' Database owner from GetDBOwner, passed to the workers and to both recalculation calls.
    ''' </summary>
    Public SYSTEM_USER As String
    ''' <summary>
    ''' Created and bound to the session's default language in Load, after login; GetMessage needs
    ''' it.
    ''' </summary>
    Private MyTranslator As Translator

    ' The main entry point for the application.
    <STAThread()> Public Shared Sub Main()
        ' Runs the form's default instance, so the login in Load happens before any button can be
        ' clicked.
        System.Windows.Forms.Application.Run(My.Forms.ImportExport)
    End Sub

    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    ''' <summary>
    ''' Looks Key up in the PMS controls message set. VB compares a Nothing string as equal to an
    ''' empty one, so either result falls back to DefaultString. For example, with no translation,
    ''' GetMessage("IMPORT_EXPORT.MSG2.Caption", "Project not selected") returns "Project not
    ''' selected".
    ''' </summary>
    Public Function GetMessage(ByVal Key As String, ByVal DefaultString As String) As String
        Dim CurrMsg As String
        CurrMsg = MyTranslator.GetMessage("smarteam.std.NLS.Controls.PMS", Key, "Controls", "1.0")
        If CurrMsg = Nothing Then
            Return DefaultString
        End If
        Return CurrMsg
    End Function

    'Project Import and Export Components
    Private mp As MSProject.Application
    ''' <summary>
    ''' The MS Project instance in mp and the project it opened or created; mp is set back to
    ''' Nothing after a Project import and after an error close.
    ''' </summary>
    Private MSPjt As MSProject.Project
    'Excel Import and Export Components
    Private ExcelRFE As Excel.Application
    Private ExcelSheet As Excel.Sheets
    'Data for import and export
    Private ScheduleSequenceName As String
    ''' <summary>
    ''' Object id of the schedule inserted by the latest import, read after InsertEx and handed to
    ''' the worker.
    ''' </summary>
    Private RefPmsId As Integer
    'Reference ID of PMS Object
    Private AddObjectsList As Collection

    ''' <summary>
    ''' Imports a chosen .xls workbook. It attaches to a running Excel or starts one, creates the
    ''' project and schedule, runs ThreadExcelImport, shows its messages, recalculates the schedule
    ''' and then closes the workbook.
    ''' </summary>
    Private Sub ExcelImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExcelImport.Click
        Dim MyDialogBox As New OpenFileDialog()
        MyDialogBox.Filter = "Excel Files|*.xls"
        MyDialogBox.Title = "Select a Excel File"
        Dim MyStringSplit() As String
        If MyDialogBox.ShowDialog() = DialogResult.OK Then

            On Error GoTo ErrCatch
            ' Cleared so the handler can tell a failed GetObject (still Nothing) from a later
            ' error. A value left by an earlier import would otherwise turn "no Excel running"
            ' into a reported failure.
            ExcelRFE = Nothing
            ' GetObject with no path attaches to an Excel instance that is already running.
            ExcelRFE = GetObject(, "excel.application")
            GoTo ExcelReady
CreateExcel:
            ExcelRFE = CreateObject("excel.application")
ExcelReady:
            ' From here ExcelRFE is set, so any error reaching the handler is reported and the
            ' form closes instead of Excel being restarted.
            On Error GoTo ErrCatch
            ' Redrawing is turned off before the workbook opens and stays off while it is read.
            ExcelRFE.ScreenUpdating = False
            ExcelRFE.Workbooks.Open(MyDialogBox.FileName)

            ' A clone is changed so the session's DefaultBehavior keeps its own settings. Inserts
            ' made with it run without confirmation dialogs or scripts, within the user's rights.
            Behavior = SmSession.ObjectStore.DefaultBehavior.Clone
            Behavior.ConfirmOperations = ConfirmOperationEnum.AnswerNo
            Behavior.CheckAuthorization = True
            Behavior.InvokeScripts = False

            ' The class is looked up by the real name for "PRJ_LEAF_CLASS". AddAllAttributes and
            ' then FillDefaults give every attribute a slot and a default before the values below
            ' are set.
            TargetProject = SmSession.ObjectStore.NewObject((SmSession.MetaInfo.SmClassByName(SmartProjectImportExport.CommonModule2.GetRealName(SmSession, "PRJ_LEAF_CLASS"))).ClassId)
            TargetProject.AddAllAttributes()
            TargetProject.FillDefaults()
            ' The project name is the last path part minus its last four characters; for example,
            ' C:\Plans\Bridge.xls splits to "Bridge.xls", and Left keeps 10 - 4 = 6 characters,
            ' "Bridge".
            MyStringSplit = Split(MyDialogBox.FileName, IO.Path.DirectorySeparatorChar)
            TargetProject.Data.Value(CommonModule2.GetRealName(SmSession, "PRJ_NAME")) = Strings.Left(MyStringSplit(MyStringSplit.Length - 1), MyStringSplit(MyStringSplit.Length - 1).Length - 4)
            ' If this sequence is missing, nothing has been inserted yet, so the handler only
            ' reports and closes.
            Sequence = SmSession.ObjectStore.Sequences.ItemByName(SmartProjectImportExport.CommonModule2.GetRealName(SmSession, "PRJ_SEQUENCE"))
            If Sequence Is Nothing Then
                Err.Description = "Can't get Project Sequence"
                GoTo ErrCatch
            End If
            Dim TempPrjID As String = CommonModule2.GetRealName(SmSession, "PRJ_ID")
            ' IncrementGlobal supplies the next number in the sequence, stored as a string in the
            ' project-id attribute.
            TargetProject.Data.ValueAsString(TempPrjID) = Sequence.IncrementGlobal()
            TargetProject.Data.Value("CN_UNT_SYR") = Now
            TargetProject.Data.Value("CN_UNT_END") = Now
            ' The project must be inserted before the schedule, because the schedule stores the
            ' project's ObjectId.
            TargetProject.InsertEx(Behavior)
            Sequence = Nothing
            'Schedule Sequence Object
            ScheduleSequenceName = SmartProjectImportExport.CommonModule2.GetRealName(SmSession, "PMS_SEQUENCE")
            ' A missing schedule sequence deletes the project just inserted, so no project is left
            ' without its schedule.
            Sequence = SmSession.ObjectStore.Sequences.ItemByName(ScheduleSequenceName)
            If Sequence Is Nothing Then
                TargetProject.DeleteEx(Behavior)
                Err.Description = "Can't get Schedule Sequence"
                GoTo ErrCatch
            End If
            '*****************Making Shedule object based on TargetProjects Data
            Dim Schedule As ISmObject = SmSession.ObjectStore.NewObject((SmSession.MetaInfo.SmClassByName("Schedule")).ClassId)
            Schedule.AddAllAttributes()
            Schedule.FillDefaults()
            Schedule.Data.Value(CommonModule2.GetRealName(SmSession, "PMS_NAME")) = TargetProject.Data.Value(SmartProjectImportExport.CommonModule2.GetRealName(SmSession, "PRJ_NAME"))
            Schedule.Data.Value("CN_PROJECT_ID") = TargetProject.ObjectId
            ' PMSID holds the real attribute name resolved in Load; its value comes from the
            ' schedule sequence.
            Schedule.Data.ValueAsString(PMSID) = Sequence.IncrementGlobal()
            Schedule.InsertEx(Behavior)
            RefPmsId = Schedule.ObjectId
            ' Cleared so only this run's worker messages are listed.
            Console.Items.Clear()
            Dim CurrProject As ISmObject
            Dim NewProjObj As ISmObject
            ' Places the schedule on the project's desktop; CurrProject and NewProjObj receive the
            ' call's output values.
            Schedule.AddToDesktopEx(TargetProject, 0, Behavior, CurrProject, NewProjObj)
            ' A new local Collection per run gathers the worker's message strings; the form field
            ' of the same name is not touched.
            Dim AddObjectsList As New Collection
            Dim __ThreadExcelImport As ThreadClass.ThreadExcelImport
            ' The worker gets the shared session, the schedule, the schedule sequence, both
            ' attribute names, the new project and SYSTEM_USER.
            __ThreadExcelImport = New ThreadClass.ThreadExcelImport(ExcelRFE, SmSession, Schedule, ExcelRFE, 2, AddObjectsList, ScheduleSequenceName, RefPmsId, Sequence, PMSID, TempPrjID, TargetProject, SYSTEM_USER)
            Dim __ThreadStart As New System.Threading.ThreadStart(AddressOf __ThreadExcelImport.ExcelImportObject)
            Dim __Thread As New System.Threading.Thread(__ThreadStart)
            ' Start followed by Join blocks the UI thread until the worker ends; the single
            ' Refresh paints the form once before that wait.
            __Thread.Start()
            Refresh()
            __Thread.Join()
            ' The messages are read only after Join, so the Collection is never read while the
            ' worker still adds to it.
            For Each TempConsole As String In AddObjectsList
                Console.Items.Add(TempConsole)
            Next
            ' Weight and then duration are recalculated over the whole schedule once every row is
            ' in; the Project import calls them in the reverse order.
            SmartProjectImportExport.CommonModule2.RecalculateWeight(SmSession, Schedule, SYSTEM_USER)
            SmartProjectImportExport.CommonModule2.Recalculateduration(SmSession, Schedule, SYSTEM_USER)
            ' Excel is quit only when the imported workbook's window is its only one; otherwise
            ' that window closes and Excel stays for the user's other workbooks.
            If ExcelRFE.Windows.Count = 1 Then
                ExcelRFE.Quit()
            Else
                ExcelRFE.ActiveWindow.Close()
                ExcelRFE.ActiveWindow.Visible = True
            End If
            ' Keeps the success path out of the error handler below.
            Exit Sub
ErrCatch:
            ' This is the normal path when no Excel is running: GetObject raised an error and left
            ' ExcelRFE Nothing, so control resumes at CreateExcel to start a new instance instead
            ' of reporting a failure; Resume ends the handling, so a later error comes here again.
            If ExcelRFE Is Nothing Then
                Resume CreateExcel
            End If
            ' Any error other than a missing Excel ends here: the engine is terminated, the
            ' workbook closed and the form closed.
            MessageBox.Show("Following Error has occured :" + Err.Description)
            If Not Engine Is Nothing Then
                Engine.Terminate()
            End If
            If Not ExcelRFE Is Nothing Then
                ' A workbook that failed to open leaves none active.
                If Not ExcelRFE.ActiveWorkbook Is Nothing Then
                    ExcelRFE.ActiveWorkbook.Close()
                End If
                ExcelRFE.DDETerminate(0)
                ' As at the end of the import, Excel is quit when no window of another workbook is left.
                If ExcelRFE.Windows.Count = 0 Then
                    ExcelRFE.Quit()
                End If
            End If
            Me.Close()
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Imports a chosen .mpp file in the same steps as the Excel import. It always starts a new MS
    ''' Project instance, passes the opened project to ThreadProjectImport and closes MS Project
    ''' without saving.
    ''' </summary>
    Private Sub ProjectImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ProjectImport.Click
        Dim MyDialogBox As New OpenFileDialog()
        MyDialogBox.Filter = "MSProject Files|*.mpp"
        MyDialogBox.Title = "Select a MSProject File"

        If MyDialogBox.ShowDialog() = DialogResult.OK Then
            On Error GoTo ErrCatch
            ' Unlike the Excel import, there is no attempt to attach to a running instance.
            mp = New MSProject.Application
            mp.FileOpen(MyDialogBox.FileName)
            MSPjt = mp.ActiveProject
            Behavior = SmSession.ObjectStore.DefaultBehavior.Clone
            Behavior.ConfirmOperations = ConfirmOperationEnum.AnswerNo
            Behavior.CheckAuthorization = True
            Behavior.InvokeScripts = False

            TargetProject = SmSession.ObjectStore.NewObject((SmSession.MetaInfo.SmClassByName(SmartProjectImportExport.CommonModule2.GetRealName(SmSession, "PRJ_LEAF_CLASS"))).ClassId)
            TargetProject.AddAllAttributes()
            TargetProject.FillDefaults()
            Dim MyStringSplit() As String
            MyStringSplit = Split(MyDialogBox.FileName, IO.Path.DirectorySeparatorChar)

            ' The same name rule as the Excel import: "Site.mpp" becomes "Site".
            TargetProject.Data.Value(CommonModule2.GetRealName(SmSession, "PRJ_NAME")) = Strings.Left(MyStringSplit(MyStringSplit.Length - 1), MyStringSplit(MyStringSplit.Length - 1).Length - 4)

            Dim ProjectSequenceName As String = SmartProjectImportExport.CommonModule2.GetRealName(SmSession, "PRJ_SEQUENCE")
            Sequence = SmSession.ObjectStore.Sequences.ItemByName(ProjectSequenceName)
            If Sequence Is Nothing Then
                Err.Description = "Can't get Project Sequence"
                GoTo ErrCatch
            End If
            ' Uses the ProjectID field resolved in Load instead of looking the name up again.
            TargetProject.Data.ValueAsString(ProjectID) = Sequence.IncrementGlobal()
            TargetProject.Data.Value("CN_UNT_SYR") = Now
            TargetProject.Data.Value("CN_UNT_END") = Now
            TargetProject.InsertEx(Behavior)
            Sequence = Nothing
            'Schedule Sequence Object


            ScheduleSequenceName = SmartProjectImportExport.CommonModule2.GetRealName(SmSession, "PMS_SEQUENCE")
            Sequence = SmSession.ObjectStore.Sequences.ItemByName(ScheduleSequenceName)
            If Sequence Is Nothing Then
                ' As in the Excel import, the inserted project is removed when the schedule
                ' sequence is missing.
                TargetProject.DeleteEx(Behavior)
                Err.Description = "Can't get Schedule Sequence"
                GoTo ErrCatch
            End If


            '*****************Making Shedule object based on TargetProjects Data
            Dim Schedule As ISmObject = SmSession.ObjectStore.NewObject((SmSession.MetaInfo.SmClassByName("Schedule")).ClassId)
            Schedule.AddAllAttributes()
            Schedule.FillDefaults()
            Schedule.Data.Value(CommonModule2.GetRealName(SmSession, "PMS_NAME")) = TargetProject.Data.Value(SmartProjectImportExport.CommonModule2.GetRealName(SmSession, "PRJ_NAME"))
            Schedule.Data.Value("CN_PROJECT_ID") = TargetProject.ObjectId
            Schedule.Data.ValueAsString(PMSID) = Sequence.IncrementGlobal()
            Schedule.InsertEx(Behavior)
            RefPmsId = Schedule.ObjectId
            Console.Items.Clear()

            Dim CurrProject As ISmObject
            Dim NewProjObj As ISmObject
            Schedule.AddToDesktopEx(TargetProject, 0, Behavior, CurrProject, NewProjObj)
            '*****************Function to import object
            Dim AddObjectsList As New Collection
            Dim __ThreadProjectImport As ThreadClass.ThreadProjectImport
            ' The worker receives MSPjt, the opened project, rather than the application.
            __ThreadProjectImport = New ThreadClass.ThreadProjectImport(MSPjt, SmSession, Schedule, 1, AddObjectsList, ScheduleSequenceName, RefPmsId, Sequence, PMSID, ProjectID, TargetProject, SYSTEM_USER)
            Dim __ThreadStart As New System.Threading.ThreadStart(AddressOf __ThreadProjectImport.ProjectImportObject)
            Dim __Thread As New System.Threading.Thread(__ThreadStart)
            __Thread.Start()
            Refresh()
            __Thread.Join()

            For Each TempConsole As String In AddObjectsList
                Console.Items.Add(TempConsole)
            Next
            ' Paints the copied messages before the recalculation, which can take time.
            Refresh()
            SmartProjectImportExport.CommonModule2.Recalculateduration(SmSession, Schedule, SYSTEM_USER)
            SmartProjectImportExport.CommonModule2.RecalculateWeight(SmSession, Schedule, SYSTEM_USER)

            '*******************************************CLOSING MSPROJECT
            If mp.Windows.Count = 1 Then
                mp.Quit(PjSaveType.pjDoNotSave)
            Else
                mp.ActiveWindow.Visible = True
            End If
            ' Cleared so a later error close does not act on an instance that is already handled.
            mp = Nothing
            '*********************************************************
            Exit Sub
ErrCatch:
            ' Every error, including a missing sequence, ends through CloseProjectAfterError,
            ' which also closes the form.
            CloseProjectAfterError(Err.Description)
            Exit Sub

        End If

    End Sub

    ''' <summary>
    ''' Exports a selected project's related object to a new workbook. The header goes in row 1, the
    ''' worker fills rows from row 2, and borders and font are applied over the rows it used.
    ''' </summary>
    Private Sub ExcelExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExcelExport.Click
        Dim qRef As ISmQuery
        Dim qRefDef As ISmQueryDefinition
        Dim qRefAttributes As ISmQueryResultAttributes
        Dim qDeskTopObjects As ISmObjects
        Dim qResultRoles As ISmQueryRoles
        Dim CommonGui As SmarTeam.Std.Interop.SmarTeam.SmGUISrv.SmCommonGUI

        Dim SmView As SmarTeam.Std.Interop.SmarTeam.SmGUISrv.ISmView
        Dim SmObject As ISmObject

        CommonGui = SmSession.GetService("SmGUISrv.SmCommonGUI")
        ' A modal project view lets the user pick the object; a cancel or an empty selection ends
        ' the export.
        SmView = CommonGui.Views.NewViewByType(SmarTeam.Std.Interop.SmarTeam.SmGUISrv.ViewTypeEnum.smViewTypeProject)
        SmView.ViewTitle = GetMessage("IMPORT_EXPORT.MSG1.Caption", "Choose project to link")
        SmView.SmViewWindow.ShowModal()

        If SmView.SmViewWindow.ModalResult <> ModalResultEnum.smResultOk Or SmView.Selected.Objects.Count = 0 Then

            MsgBox(GetMessage("IMPORT_EXPORT.MSG2.Caption", "Project not selected"))
            Exit Sub
        End If

        ' Only the first selected object is checked; its class must be exactly the class resolved
        ' from "PRJ_LEAF_CLASS".
        If SmView.Selected.Objects(0).ClassId <> SmSession.MetaInfo.SmClassByName(CommonModule2.GetRealName(SmSession, "PRJ_LEAF_CLASS")).ClassId Then
            MsgBox(GetMessage("IMPORT_EXPORT.MSG3.Caption", "Choose Project object"))
            Exit Sub
        End If

        'get project object
        SmObject = SmView.Selected.Objects(0)

        'dispose all
        SmView = Nothing
        CommonGui = Nothing

        'create query
        qRef = SmSession.ObjectStore.NewQuery
        qRefDef = qRef.QueryDefinition
        qRefAttributes = qRefDef.Select
        qResultRoles = qRefDef.Roles

        'build query
        Dim IdProjectRel, IdPms As Integer

        ' Class ids for the relation and the PMS class, found through GetRealName, define the
        ' query roles.
        IdProjectRel = SmSession.MetaInfo.SmClassByName(CommonModule2.GetRealName(SmSession, "PMS_PRJ_REL")).ClassId
        IdPms = SmSession.MetaInfo.SmClassByName(CommonModule2.GetRealName(SmSession, "PMS_CLASS")).ClassId

        qResultRoles.Add(IdPms, "S")
        'Source is Project  
        qResultRoles.Add(IdProjectRel, "L")
        'Destination is Pms Rel

        'just need to retrieve object id and class id
        qRefAttributes.Add("OBJECT_ID", "S", False)
        ' Only OBJECT_ID and CLASS_ID are selected, enough to identify each related object.
        qRefAttributes.Add("CLASS_ID", "S", False)

        'get object
        qDeskTopObjects = SmObject.RetrieveRelatedDesktopObjects(qRefDef)
        If qDeskTopObjects.Count = 0 Then
            MsgBox(GetMessage("IMPORT_EXPORT.MSG4.Caption", "No related desktop objects found"))
            Exit Sub
        End If

        'if there are mpp desktop objects linked
        'lets export the data
        On Error GoTo ErrCatch
        'create excel object
        ExcelRFE = New Excel.ApplicationClass()
        GoTo ExcelReady
CreateExcel:
        ExcelRFE = CreateObject("excel.application")
ExcelReady:
        ExcelRFE.Visible = True
        Dim excelbk As Excel.Workbook = ExcelRFE.Workbooks.Add
        ' A sheet is added to the new workbook, and whichever sheet is then first is renamed and
        ' receives the header.
        excelbk.Sheets.Add()

        Dim xlSheet As Excel.Worksheet = excelbk.Worksheets(1)
        xlSheet.Name = "Project Info"
        xlSheet.Activate()
        ExcelRFE.Range("A1").FormulaR1C1 = GetMessage("PAGEUSERPORTALINFO.LBLTABLETASKSHEAD14.Caption", "WBS Code")
        ' B1:K1 is merged into one "WBS Items" header cell; L1 to S1 hold one heading each.
        ExcelRFE.Range("B1", "K1").Merge()
        ExcelRFE.Range("B1").FormulaR1C1 = GetMessage("PAGETASKATTRIB.LBLTABLEINFOITEM1.Caption", "WBS Items")
        ExcelRFE.Range("L1").FormulaR1C1 = GetMessage("PAGETASKATTRIB.LBLTABLEINFOITEM4.Caption", "Duration")
        ExcelRFE.Range("M1").FormulaR1C1 = GetMessage("PAGETASKATTRIB.LBLTABLEINFOITEM2.Caption", "Plan Start Date")
        ExcelRFE.Range("N1").FormulaR1C1 = GetMessage("PAGETASKATTRIB.LBLTABLEINFOITEM3.Caption", "Plan End Date")
        ExcelRFE.Range("O1").FormulaR1C1 = GetMessage("PAGETASKATTRIB.LBLTABLEINFOITEM5.Caption", "Actual Start Date")
        ExcelRFE.Range("P1").FormulaR1C1 = GetMessage("PAGETASKATTRIB.LBLTABLEINFOITEM6.Caption", "Actual End Date")
        ExcelRFE.Range("Q1").FormulaR1C1 = GetMessage("PAGETASKATTRIB.LBLTABLEINFOITEM7.Caption", "Progress")
        ExcelRFE.Range("R1").FormulaR1C1 = GetMessage("PAGETASKATTRIB.MENUCHARGER.Caption", "Charger")
        ExcelRFE.Range("S1").FormulaR1C1 = GetMessage("PAGETASKATTRIB.LBLTABLEPRECEDENCEHEAD3.Caption", "PRECEDENCE INFO")

        ' The header row A1:S1 is centred and boxed with medium edges.
        ExcelRFE.Range("A1", "S1").HorizontalAlignment = Excel.Constants.xlCenter
        ExcelRFE.Range("A1", "S1").Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlMedium
        ExcelRFE.Range("A1", "S1").Borders(Excel.XlBordersIndex.xlEdgeLeft).Weight = Excel.XlBorderWeight.xlMedium
        ExcelRFE.Range("A1", "S1").Borders(Excel.XlBordersIndex.xlEdgeRight).Weight = Excel.XlBorderWeight.xlMedium
        ExcelRFE.Range("A1", "S1").Borders(Excel.XlBordersIndex.xlEdgeTop).Weight = Excel.XlBorderWeight.xlMedium

        ExcelRFE.Range("A1").ColumnWidth = 8
        ExcelRFE.Range("B1").ColumnWidth = 5
        ExcelRFE.Range("C1").ColumnWidth = 5
        ExcelRFE.Range("D1").ColumnWidth = 5
        ExcelRFE.Range("E1").ColumnWidth = 30




        Dim NextRow, i As Integer
        ' Row 2 is the first row under the header. The worker reports the next free row in
        ' __RowCount, and the formatting runs to NextRow - 1. For example, a __RowCount of 7
        ' formats rows up to 6.
        NextRow = 2
        Console.Items.Clear()
        Dim AddObjectsList As New Collection
        Dim __ThreadExcelExport As ThreadClass.ThreadExcelExport
        __ThreadExcelExport = New ThreadClass.ThreadExcelExport(ExcelRFE, SmSession, qDeskTopObjects(0), ExcelRFE, NextRow, AddObjectsList)
        Dim __ThreadStart As New System.Threading.ThreadStart(AddressOf __ThreadExcelExport.ExcelExportObject)
        Dim __Thread As New System.Threading.Thread(__ThreadStart)
        __Thread.Start()
        ' Fifteen refreshes 100 ms apart keep the form painted for about 1.5 seconds while the
        ' worker runs; Join then waits for the rest.
        For i = 1 To 15
            Refresh()
            System.Threading.Thread.Sleep(100&)
        Next
        __Thread.Join()

        For Each TempConsole As String In AddObjectsList
            Console.Items.Add(TempConsole)
        Next
        NextRow = __ThreadExcelExport.__RowCount
        ' The data block A2:S(last row) gets a medium outer edge to match the header.
        ExcelRFE.Range("A2", "S" & CStr(NextRow - 1)).Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlMedium
        ExcelRFE.Range("A2", "S" & CStr(NextRow - 1)).Borders(Excel.XlBordersIndex.xlEdgeLeft).Weight = Excel.XlBorderWeight.xlMedium
        ExcelRFE.Range("A2", "S" & CStr(NextRow - 1)).Borders(Excel.XlBordersIndex.xlEdgeRight).Weight = Excel.XlBorderWeight.xlMedium
        ExcelRFE.Range("A2", "S" & CStr(NextRow - 1)).Borders(Excel.XlBordersIndex.xlEdgeTop).Weight = Excel.XlBorderWeight.xlMedium

        ExcelRFE.Range("A1", "S" & CStr(NextRow - 1)).Font.Size = 9

        ExcelRFE.Range("A1", "S" & CStr(NextRow - 1)).VerticalAlignment = Excel.Constants.xlCenter

        ' Thin left edges split column B and columns L to S into visible columns across the header
        ' and data rows.
        ExcelRFE.Range("B1", "B" & CStr(NextRow - 1)).Borders(Excel.XlBordersIndex.xlEdgeLeft).Weight = Excel.XlBorderWeight.xlThin
        ExcelRFE.Range("L1", "L" & CStr(NextRow - 1)).Borders(Excel.XlBordersIndex.xlEdgeLeft).Weight = Excel.XlBorderWeight.xlThin
        ExcelRFE.Range("M1", "M" & CStr(NextRow - 1)).Borders(Excel.XlBordersIndex.xlEdgeLeft).Weight = Excel.XlBorderWeight.xlThin
        ExcelRFE.Range("N1", "N" & CStr(NextRow - 1)).Borders(Excel.XlBordersIndex.xlEdgeLeft).Weight = Excel.XlBorderWeight.xlThin
        ExcelRFE.Range("O1", "O" & CStr(NextRow - 1)).Borders(Excel.XlBordersIndex.xlEdgeLeft).Weight = Excel.XlBorderWeight.xlThin
        ExcelRFE.Range("P1", "P" & CStr(NextRow - 1)).Borders(Excel.XlBordersIndex.xlEdgeLeft).Weight = Excel.XlBorderWeight.xlThin
        ExcelRFE.Range("Q1", "Q" & CStr(NextRow - 1)).Borders(Excel.XlBordersIndex.xlEdgeLeft).Weight = Excel.XlBorderWeight.xlThin
        ExcelRFE.Range("R1", "R" & CStr(NextRow - 1)).Borders(Excel.XlBordersIndex.xlEdgeLeft).Weight = Excel.XlBorderWeight.xlThin
        ExcelRFE.Range("S1", "S" & CStr(NextRow - 1)).Borders(Excel.XlBordersIndex.xlEdgeLeft).Weight = Excel.XlBorderWeight.xlThin

        Exit Sub
' A New ApplicationClass failure leaves ExcelRFE Nothing and retries through CreateObject; any
' other error is reported, and the engine, workbook and form are closed.
ErrCatch:
        If ExcelRFE Is Nothing Then
            GoTo CreateExcel
        End If
        MessageBox.Show("Following Error has occured :" + Err.Description)
        If Not Engine Is Nothing Then
            Engine.Terminate()
        End If
        If Not ExcelRFE Is Nothing Then
            ExcelRFE.ActiveWorkbook.Close()
            ExcelRFE.DDETerminate(0)
        End If
        Me.Close()

    End Sub

    ''' <summary>
    ''' Exports the selected project's related object into a new MS Project plan. The selection and
    ''' query match the Excel export, and ThreadProjectExport fills a project added to a hidden MS
    ''' Project.
    ''' </summary>
    Private Sub ProjectExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ProjectExport.Click
        Dim qRef As ISmQuery
        Dim qRefDef As ISmQueryDefinition
        Dim qRefAttributes As ISmQueryResultAttributes
        Dim qDeskTopObjects As ISmObjects
        Dim qResultRoles As ISmQueryRoles
        Dim CommonGui As SmarTeam.Std.Interop.SmarTeam.SmGUISrv.SmCommonGUI

        Dim SmView As SmarTeam.Std.Interop.SmarTeam.SmGUISrv.ISmView
        Dim SmObject As ISmObject

        CommonGui = SmSession.GetService("SmGUISrv.SmCommonGUI")
        SmView = CommonGui.Views.NewViewByType(SmarTeam.Std.Interop.SmarTeam.SmGUISrv.ViewTypeEnum.smViewTypeProject)
        SmView.ViewTitle = GetMessage("IMPORT_EXPORT.MSG1.Caption", "Choose project to link")
        SmView.SmViewWindow.ShowModal()

        If SmView.SmViewWindow.ModalResult <> ModalResultEnum.smResultOk Or SmView.Selected.Objects.Count = 0 Then

            MsgBox(GetMessage("IMPORT_EXPORT.MSG2.Caption", "Project not selected"))
            Exit Sub
        End If

        ' The same class check as the Excel export: only the first selected object, and only of
        ' the leaf project class.
        If SmView.Selected.Objects(0).ClassId <> SmSession.MetaInfo.SmClassByName(CommonModule2.GetRealName(SmSession, "PRJ_LEAF_CLASS")).ClassId Then
            MsgBox(GetMessage("IMPORT_EXPORT.MSG3.Caption", "Choose Project object"))
            Exit Sub
        End If

        'get project object
        SmObject = SmView.Selected.Objects(0)

        'create query
        qRef = SmSession.ObjectStore.NewQuery
        qRefDef = qRef.QueryDefinition
        qRefAttributes = qRefDef.Select
        qResultRoles = qRefDef.Roles

        'build query
        Dim IdProjectRel, IdPms As Integer

        IdProjectRel = SmSession.MetaInfo.SmClassByName(CommonModule2.GetRealName(SmSession, "PMS_PRJ_REL")).ClassId
        IdPms = SmSession.MetaInfo.SmClassByName(CommonModule2.GetRealName(SmSession, "PMS_CLASS")).ClassId

        qResultRoles.Add(IdPms, "S")
        'Source is Project  
        qResultRoles.Add(IdProjectRel, "L")
        'Destination is Pms Rel

        'just need to retrieve object id and class id
        qRefAttributes.Add("OBJECT_ID", "S", False)
        qRefAttributes.Add("CLASS_ID", "S", False)

        'get object
        qDeskTopObjects = SmObject.RetrieveRelatedDesktopObjects(qRefDef)
        If qDeskTopObjects.Count = 0 Then
            ' The message key is the same one used for "Project not selected", so a translation
            ' shows that text instead of this default.
            MsgBox(GetMessage("IMPORT_EXPORT.MSG2.Caption", "No related desktop objects found"))
            Exit Sub
        End If

        'if there are mpp desktop objects linked
        'lets export the data
        On Error GoTo ErrCatch
        mp = New MSProject.ApplicationClass()
        ' MS Project stays hidden while the worker fills the plan and is shown only once Join
        ' returns.
        mp.Visible = False
        MSPjt = mp.Projects.Add

        Dim i As Integer
        Console.Items.Clear()
        Dim AddObjectsList As New Collection
        Dim __ThreadProjectExport As ThreadClass.ThreadProjectExport
        ' Besides the related object, the worker receives the selected project's ObjectId.
        __ThreadProjectExport = New ThreadClass.ThreadProjectExport(MSPjt, SmSession, qDeskTopObjects(0), 2, AddObjectsList, 1, 1, SmObject.ObjectId)
        Dim __ThreadStart As New System.Threading.ThreadStart(AddressOf __ThreadProjectExport.ProjectExportObject)
        Dim __Thread As New System.Threading.Thread(__ThreadStart)
        __Thread.Start()
        For i = 1 To 15
            Refresh()
            System.Threading.Thread.Sleep(100&)
        Next
        __Thread.Join()
        For Each TempConsole As String In AddObjectsList
            Console.Items.Add(TempConsole)
        Next

        mp.Visible = True
        ' Once the plan is visible, the split bar is positioned and the new project activated for
        ' the user.
        MSPjt.Application.SetSplitBar(5)
        MSPjt.Activate()
        Exit Sub
ErrCatch:
        ' Unlike the Excel export, errors here also close the MS Project instance, with a save
        ' prompt.
        CloseProjectAfterError(Err.Description)

    End Sub

    ''' <summary>
    ''' The end of a failed Project import or export: the error is shown, the session ended and MS
    ''' Project's open files closed with a save prompt, so the user decides whether to keep them,
    ''' then the program closes.
    ''' </summary>
    Private Sub CloseProjectAfterError(ByVal Description As String)
        MessageBox.Show("Following Error has occured :" + Description)
        If Not Engine Is Nothing Then
            Engine.Terminate()
        End If
        If Not mp Is Nothing Then
            mp.DDETerminate()
            mp.Application.FileCloseAll(PjSaveType.pjPromptSave)
            mp.Quit(PjSaveType.pjPromptSave)
            mp = Nothing
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Terminates the engine whenever a session was created, even if the login itself failed.
    ''' </summary>
    Private Sub ImportExport_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        If Not SmSession Is Nothing Then
            Engine.Terminate()
        End If
    End Sub

    ''' <summary>
    ''' Repeats the login dialog until a login succeeds. Each attempt creates a new engine and
    ''' session and opens the first configured database before checking the user. Cancel closes the
    ''' form, and any error is shown before the form closes.
    ''' </summary>
    Private Sub ImportExport_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim LoginForm As LoginForm = New LoginForm
        While True
            On Error GoTo ErrCatchX
            If LoginForm.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then

                Engine = CreateObject("SmApplic.SmEngine")
                ' The engine is configured from SmTeam32.ini; Databases(0) is the first database
                ' it lists.
                Engine.Init("SmTeam32.ini")
                SmSession = Engine.CreateSession("DemoApplic", Engine.ConfigurationName)
                DataBase = Engine.Databases(0)
                'Open connection
                SmSession.OpenDatabaseConnection(DataBase.Alias, DataBase.Password, True)
                If SmSession.UserLogin(LoginForm.tbID.Text, LoginForm.tbPassword.Text) = True Then
                    Exit While
                Else
                    MessageBox.Show("Log in failed")
                End If
            Else
                GoTo ErrCatchX1
            End If
        End While
        ' Reached only after a successful login: the translator takes the session language, and
        ' the attribute names and database owner are resolved once for all handlers.
        MyTranslator = New Translator
        MyTranslator.Init(SmSession.DefaultLanguage)
        ProjectID = CommonModule2.GetRealName(SmSession, "PRJ_ID")
        PMSID = CommonModule2.GetRealName(SmSession, "PMS_ID")
        SYSTEM_USER = CommonModule2.GetDBOwner(SmSession)
        GoTo EndLoad
ErrCatchX1:
        LoginForm.Dispose()
        Me.Close()
EndLoad:
        LoginForm.Dispose()
        Exit Sub
ErrCatchX:
        MessageBox.Show("Following Error has occured :" + Err.Description)
        LoginForm.Dispose()
        Me.Close()

    End Sub

End Class
