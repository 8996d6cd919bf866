' Moves a schedule tree between SmarTeam and either a worksheet or an MS Project plan, in both
' directions. The two import classes read rows or tasks in outline order and create linked PMS
' objects, and the two export classes walk the pms_tree children of a parent object depth first
' and write rows or tasks. Nesting comes from WBS codes: a dotted code such as 1.2.10 is stored as
' two digits per level (010210), and the depth of the next row decides whether the recursion goes
' down, stays at the same level, or returns to its caller. Each worker owns a Collection keyed "A"
' plus a WBS code or object id. The recursive pass fills it and the link pass afterwards reads it,
' so each public entry method runs the recursion before writing any predecessor links. Imports
' make their object inserts, links and updates through a cloned behaviour that answers No to
' confirmations and runs no scripts, and every imported or exported task is appended as a text
' line to the caller's Console collection.
Option Strict Off
Option Explicit On

Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam


Module ThreadClass

    ''' <summary>
    ''' One PMS_PRECTASK row held in memory during a Project export: CN_TASK_ID is the successor's
    ''' object id, CN_RELTASK_ID the predecessor's, and CN_RELATION a two-letter code such as FS.
    ''' </summary>
    Public Class TaskTaskLink
        Public CN_TASK_ID As String
        Public CN_RELTASK_ID As String
        Public CN_RELATION As String

        Public Sub New(ByVal _CN_TASK_ID As String, ByVal _CN_RELTASK_ID As String, ByVal _CN_RELATION As String)
            Me.CN_TASK_ID = _CN_TASK_ID
            Me.CN_RELTASK_ID = _CN_RELTASK_ID
            Me.CN_RELATION = _CN_RELATION
        End Sub

    End Class


    ''' <summary>
    ''' Builds PMS objects from a worksheet in the layout the Excel export writes: WBS in column A,
    ''' the name in the column after the depth, term in L, plan and result dates in M to P, progress
    ''' in Q, comma-separated logins in R and comma-separated predecessor WBS codes in S.
    ''' </summary>
    Public Class ThreadExcelImport

        ''' <summary>
        ''' Column A, which holds the WBS code, is read through ExcelObject and the other columns
        ''' through ExcelRFE, so the data for one row comes from both objects.
        ''' </summary>
        Private ExcelRFE As Excel.Application
        Private SmSession As ISmSession
        Private ParentObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
        ''' <summary>
        ''' TargetProject supplies CN_PROJECT_ID for every imported object and is the project that
        ''' users are linked to, while ParentObject only decides where the first level is attached.
        ''' </summary>
        Private TargetProject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
        Private ExcelObject As Excel.Application
        ''' <summary>
        ''' First row to import. The public method passes it ByRef into the recursion, so afterwards
        ''' it holds the first row whose column A is empty.
        ''' </summary>
        Private __RowCount As Integer
        ''' <summary>
        ''' Caller-owned trace: one "WBS-name" string is appended for each imported row.
        ''' </summary>
        Private Console As Collection
        Private ScheduleSequenceName As String
        Private RefPmsId As Integer
        ''' <summary>
        ''' The constructor value is replaced on every row by a fresh lookup of ScheduleSequenceName
        ''' before it is used.
        ''' </summary>
        Private Sequence As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSequence
        ''' <summary>
        ''' Name of the attribute that receives the sequence's next global number. It is an
        ''' attribute name, not an id.
        ''' </summary>
        Private PMSID As String
        Private ProjectID As String
        Private SYSTEM_USER As String
        ''' <summary>
        ''' Object id of each created PMS object, keyed "A" plus the WBS text exactly as typed in
        ''' column A, for example A1.2. A WBS code repeated in the sheet makes Collection.Add throw.
        ''' </summary>
        Private AddObjectsList As New Collection
        ''' <summary>
        ''' Object id of every user named in column R, with one entry per task assignment, so the
        ''' same user can appear many times.
        ''' </summary>
        Private AddUsersList As New Collection

        ''' <summary>
        ''' Each ByRef argument is copied into a field here, so the row advance and sequence lookups
        ''' during the import change these fields, not the caller's variables.
        ''' </summary>
        Public Sub New(ByRef _ExcelRFE As Excel.Application, ByRef _SmSession As SmSession, ByRef _ParentObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject, ByRef _ExcelObject As Excel.Application, ByRef _RowCount As Integer, ByRef _Console As Collection, ByRef _ScheduleSequenceName As String, ByRef _RefPmsId As Integer, ByRef _Sequence As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSequence, ByRef _PMSID As String, ByRef _ProjectID As String, ByRef _TargetProject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject, ByRef _SYSTEM_USER As String)
            Me.ExcelRFE = _ExcelRFE
            Me.SmSession = _SmSession
            Me.ParentObject = _ParentObject
            Me.ExcelObject = _ExcelObject
            Me.__RowCount = _RowCount
            Me.Console = _Console
            Me.ScheduleSequenceName = _ScheduleSequenceName
            Me.RefPmsId = _RefPmsId

            Me.Sequence = _Sequence
            Me.PMSID = _PMSID
            Me.ProjectID = _ProjectID
            Me.TargetProject = _TargetProject
            Me.SYSTEM_USER = _SYSTEM_USER

        End Sub

        ''' <summary>
        ''' Runs three passes over state that the first pass fills: the recursive row import, then
        ''' predecessor rows from column S, then project membership links for every collected user.
        ''' </summary>
        Public Sub ExcelImportObject()

            Dim Link1 As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
            Dim SmBehavior As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmBehavior
            Dim LinkAtrList As SmarTeam.Std.Interop.SmarTeam.SmApplic.SmLinkAttributes
            Dim CellText As String
            Dim I, J As Integer
            Dim PredTasks() As String
            Dim Obj1 As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
            Dim LinkTypeID As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmLookUpObject
            Dim TypeID As Short
            Dim AddObjectLocal As ISmObject
            Dim LinkClass As ISmClass
            Dim simQ As ISmSimpleQuery
            Dim SQLStr As String
            Dim UserClass As ISmClass
            Dim UserObject As ISmObject
            Dim PredIndex As Integer
            Dim SysData As System.Object

            '//--- RELATION TO TASK
            Call ExcelImportObject(Me.ParentObject, Me.__RowCount)

            ' The recursive pass has advanced Me.__RowCount to the first empty column-A row, so
            ' this loop covers row 2 through the last imported row.
            For I = 2 To Me.__RowCount - 1
                CellText = Me.ExcelRFE.Range("S" & I).FormulaR1C1
                If CellText.Length > 0 Then
                    ' Entries are used exactly as written, so "1.2, 1.3" produces the key "A 1.3"
                    ' with a leading space, which finds nothing and is skipped.
                    PredTasks = Split(CellText, ",")
                    CellText = Me.ExcelRFE.Range("A" & I).FormulaR1C1
                    For J = 0 To PredTasks.Length - 1
                        ' Both the row and the listed predecessor must have been imported in this
                        ' run, or the entry is skipped without a message. Every link is written as
                        ' finish-to-start (FS), whatever the sheet contains.
                        If Me.AddObjectsList.Contains("A" & PredTasks(J)) And Me.AddObjectsList.Contains("A" & CellText) Then
                            ' CN_TASK_ID is this row's object and CN_RELTASK_ID the listed
                            ' predecessor, the same orientation the Project import uses.
                            Me.SmSession.DatabaseConnection.ExecSQL("INSERT INTO PMS_PRECTASK (CN_TASK_ID, CN_RELTASK_ID, CN_RELATION) VALUES (" & CType(Me.AddObjectsList("A" & CellText), String) & ", " & CType(Me.AddObjectsList("A" & PredTasks(J)), String) & ",'FS')")
                        End If
                    Next J
                End If
            Next I

            '-- 20
            SmBehavior = Me.SmSession.ObjectStore.DefaultBehavior.Clone

            ' The cloned behaviour turns off confirmations and scripts for these writes only, which
            ' stay within the user's rights. The session's default behaviour is left as it was.
            SmBehavior.ConfirmOperations = SmarTeam.Std.Interop.SmarTeam.SmApplic.ConfirmOperationEnum.AnswerNo
            SmBehavior.CheckAuthorization = True
            SmBehavior.InvokeScripts = False

            ' The project-user link class and the user class are resolved through GetClassName;
            ' their class ids and the link table name feed the existence query below.
            LinkClass = Me.SmSession.MetaInfo.SmClassByName(GetClassName(Me.SmSession, Classes.PrjUserRel))
            UserClass = Me.SmSession.MetaInfo.SmClassByName(GetClassName(Me.SmSession, Classes.Users))
            ' One query object serves every user; its QueryResult is cleared before each run.
            simQ = Me.SmSession.ObjectStore.NewSimpleQuery

            ' The Collection is 1-based. A user assigned to several tasks appears several times,
            ' but once the first link exists the existence query finds it, so the later entries
            ' add nothing.
            For I = 1 To Me.AddUsersList.Count

                UserObject = Me.SmSession.ObjectStore.RetrieveObject(UserClass.ClassId, Me.AddUsersList.Item(I))

                If Not UserObject Is Nothing Then

                    ' Looks for an existing link between this user and TargetProject in either
                    ' direction, project as object 1 with user as object 2 or the reverse, so a
                    ' user already on the project is not linked a second time.
                    SQLStr = "select object_id from " & LinkClass.TableName
                    SQLStr = SQLStr & " where class_id = " & LinkClass.ClassId
                    SQLStr = SQLStr & " and ( (class_id2 = " & UserClass.ClassId
                    SQLStr = SQLStr & " and object_id1 = " & Me.TargetProject.ObjectId
                    SQLStr = SQLStr & " and object_id2 = " & UserObject.ObjectId & ")"
                    SQLStr = SQLStr & " or (class_id1 = " & UserClass.ClassId
                    SQLStr = SQLStr & " and object_id1 = " & UserObject.ObjectId
                    SQLStr = SQLStr & " and object_id2 = " & Me.TargetProject.ObjectId & "))"

                    simQ.QueryResult.Clear()
                    simQ.SelectStatement = SQLStr
                    simQ.Run()

                    If simQ.QueryResult.RecordCount = 0 Then

                        ' The user is linked one level under TargetProject. The link object's
                        ' CN_LINK_TYPE is then set to the engineer role's lookup entry and saved,
                        ' which can only happen once the link object exists.
                        Link1 = Me.TargetProject.LinkOneLevelEx(LinkClass.ClassId, UserObject, SysData, SmBehavior)

                        If Not Link1 Is Nothing Then

                            ' CN_LINK_TYPE refers to a lookup class. The entry is found from that
                            ' attribute's ReferencedClassId together with the role's unique name.
                            LinkTypeID = Me.SmSession.ObjectStore.GetSmLookUpByUniqueName(Link1.Attributes.Item("CN_LINK_TYPE").ReferencedClassId, GetUserRole(UserRole.Engineer))
                            Link1.Data.Value("CN_LINK_TYPE") = LinkTypeID.Id
                            Link1.UpdateEx(SmBehavior)

                        End If

                    End If

                End If

            Next I

        End Sub

        ''' <summary>
        ''' Imports one outline level. Starting at RowCount, it creates one object per row under
        ''' ParentObject while rows keep the same depth, recurses when the next row is deeper, and
        ''' stops when the next row is shallower. RowCount is ByRef, so the caller resumes at the
        ''' first row not consumed here.
        ''' </summary>
        Private Sub ExcelImportObject(ByRef ParentObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject, ByRef RowCount As Integer)

            Dim j As Integer
            Dim SmBehavior As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmBehavior
            Dim _SmClasses As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmClasses
            Dim CurrentSubLevel As Short
            Dim Levels(5) As Short
            Dim topLevel As Short
            Dim i, k, m As Integer
            Dim ParentObject2 As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
            Dim PrvLavel() As String
            Dim NewPmsObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
            Dim Name As String
            Dim PMSWBScode As String

            Dim SelectCell As String

            Dim Link1 As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject

            Dim LinkAtrList As SmarTeam.Std.Interop.SmarTeam.SmApplic.SmLinkAttributes
            Dim PredTasks() As String
            Dim NextLevel() As String
            Dim Obj1 As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
            Dim LinkTypeID As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmLookUpObject

            Dim UserClass As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmClass
            Dim UserObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
            Dim UserClas As Integer
            Dim UserObjId As Integer
            Dim simQ As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery
            Dim Users() As String
            Dim L As Integer
            Dim NewUserObject As ISmObject

            ' Each recursion level clones its own behaviour object with the same settings.
            SmBehavior = Me.SmSession.ObjectStore.DefaultBehavior.Clone

            SmBehavior.ConfirmOperations = SmarTeam.Std.Interop.SmarTeam.SmApplic.ConfirmOperationEnum.AnswerNo
            SmBehavior.CheckAuthorization = True
            SmBehavior.InvokeScripts = False

            '-- Level Utils
            '-- Level Utils
            _SmClasses = ParentObject.SmClass.ObjectTree.GetChildClasses(ParentObject.SmClass.DefaultHierachicalClassId)

            If Not _SmClasses Is Nothing Then

                ' ReDim gives Count + 1 slots, one more than the loop fills. Only Levels(0) is
                ' read later.
                ReDim Levels(_SmClasses.Count)
                For i = 0 To _SmClasses.Count - 1
                    Levels(i) = _SmClasses(i).ClassId
                Next i

            End If
            '-- End Level Utils
            '-- End Level Utils

            Do
                '-- 06
                SelectCell = "A" & RowCount

                Me.ExcelObject.Range(SelectCell).Select()

                ' The number of dotted parts is this row's depth, for example 3 for 1.2.10.
                PMSWBScode = Me.ExcelObject.Range(SelectCell).FormulaR1C1
                PrvLavel = Split(PMSWBScode, ".") '  --- For Checking Level only

                ' An empty column A ends the import. This level returns at once, before the
                ' recalculation calls at the end, and leaves RowCount on the empty row for its
                ' callers to read.
                If PMSWBScode = "" Then
                    Exit Sub
                End If

                '-- Checking Next Row if Relation

                SelectCell = "A" & RowCount + 1

                Me.ExcelObject.Range(SelectCell).Select()

                ' At this point Name holds the next row's WBS code. It only decides the current
                ' row's class and is reused for the name afterwards.
                Name = Me.ExcelObject.Range(SelectCell).FormulaR1C1

                If Name Is Nothing Then

                    topLevel = Levels(0)

                Else

                    '-- 08
                    NextLevel = Split(Name, ".")

                    '-- Level Utils
                    '-- Level Utils
                    _SmClasses = ParentObject.SmClass.ObjectTree.GetChildClasses(ParentObject.SmClass.DefaultHierachicalClassId)

                    If Not _SmClasses Is Nothing Then

                        ' A row followed by a deeper row has children, so it gets the last child
                        ' class not named Task. Any other row gets the only child class, or else
                        ' the last one named Task. Example with two child classes, one named Task:
                        ' 1.2 followed by 1.2.1 takes the other class, and 1.2.1 followed by 1.3
                        ' takes Task.
                        If PrvLavel.Length < NextLevel.Length Then


                            For i = 0 To _SmClasses.Count - 1
                                If _SmClasses(i).Name <> "Task" Then
                                    topLevel = _SmClasses(i).ClassId
                                End If
                            Next i

                            ' topLevel keeps the previous row's choice between iterations, so this
                            ' fallback to the first child class applies only while it is still 0.
                            If topLevel = 0 Then
                                topLevel = _SmClasses(0).ClassId
                            End If

                        Else
                            If _SmClasses.Count = 1 Then
                                topLevel = _SmClasses(0).ClassId
                            Else
                                For i = 0 To _SmClasses.Count - 1
                                    If _SmClasses(i).Name = "Task" Then
                                        topLevel = _SmClasses(i).ClassId
                                    End If
                                Next i

                                If topLevel = 0 Then
                                    topLevel = _SmClasses(0).ClassId
                                End If

                            End If

                        End If

                    End If

                End If

                ' Creates an unsaved object of the chosen class and fills its defaults before the
                ' sheet values are written over them.
                NewPmsObject = Me.SmSession.ObjectStore.NewObject(topLevel)
                NewPmsObject.AddAllAttributes()
                NewPmsObject.FillDefaults()
                ' The sequence is looked up again by name on every row; the PMSID number below is
                ' drawn from it.
                Me.Sequence = Me.SmSession.ObjectStore.Sequences.ItemByName(Me.ScheduleSequenceName)

                'New Project Name set
                SelectCell = Chr(65 + (PrvLavel.Length)) & RowCount
                ' The name sits in the column after the depth: depth 1 reads B and depth 2 reads
                ' C, since Chr(65) is A. This is the indented layout the Excel export writes.
                Me.ExcelObject.Range(SelectCell).Select()
                Name = Me.ExcelRFE.Range(SelectCell).FormulaR1C1
                NewPmsObject.Data.Value(GetRealName(Me.SmSession, "PMS_NAME")) = Name

                '-- 06
                Name = ""
                ' Each dotted part is padded to two digits and the parts are joined, so 1.2.10
                ' becomes 010210. Parts must be whole numbers from 0 to 99 to keep two digits per
                ' level, which is how both exports split the code back into levels.
                For j = 0 To PrvLavel.Length - 1
                    Name = Name & Format(CInt(PrvLavel(j)), "00")
                Next j

                'New Project WBS code
                NewPmsObject.Data.Value("CN_WBS_CODE") = Name

                SelectCell = "L" & (RowCount)
                ' Term is copied as text. Each of the four dates below is set only when its cell
                ' is non-empty, so a blank cell leaves the FillDefaults value.
                NewPmsObject.Data.Value("CN_TERM") = Me.ExcelRFE.Range(SelectCell).FormulaR1C1

                SelectCell = "M" & (RowCount)
                If Me.ExcelRFE.Range(SelectCell).FormulaR1C1 <> "" Then
                    NewPmsObject.Data.ValueAsDate("CN_PLAN_START") = Me.ExcelRFE.Range(SelectCell).FormulaR1C1
                End If

                SelectCell = "N" & (RowCount)
                If Me.ExcelRFE.Range(SelectCell).FormulaR1C1 <> "" Then
                    NewPmsObject.Data.ValueAsDate("CN_PLAN_END") = Me.ExcelRFE.Range(SelectCell).FormulaR1C1
                End If

                SelectCell = "O" & (RowCount)
                If Me.ExcelRFE.Range(SelectCell).FormulaR1C1 <> "" Then
                    NewPmsObject.Data.ValueAsDate("CN_RESULT_START") = Me.ExcelRFE.Range(SelectCell).FormulaR1C1
                End If

                SelectCell = "P" & (RowCount)
                If Me.ExcelRFE.Range(SelectCell).FormulaR1C1 <> "" Then
                    NewPmsObject.Data.ValueAsDate("CN_RESULT_END") = Me.ExcelRFE.Range(SelectCell).FormulaR1C1
                End If

                SelectCell = "Q" & (RowCount)
                NewPmsObject.Data.Value("CN_PROGRESS") = Me.ExcelRFE.Range(SelectCell).FormulaR1C1

                ' Every imported object gets weight 1; the recalculation calls at the end of the
                ' level run after all rows of the level are in.
                NewPmsObject.Data.Value("CN_WEIGHT") = 1

                ' Every object records TargetProject's id and RefPmsId, at whatever level it sits.
                NewPmsObject.Data.Value("CN_PROJECT_ID") = Me.TargetProject.ObjectId
                NewPmsObject.Data.Value("CN_REF_PMS_ID") = Me.RefPmsId

                ' Me.PMSID names the attribute that receives the sequence's next global number.
                ' One number is drawn per imported row.
                NewPmsObject.Data.ValueAsString(Me.PMSID) = Me.Sequence.IncrementGlobal

                ' The object is inserted before it is linked, so it has an ObjectId to link under
                ' ParentObject and to store in AddObjectsList.
                NewPmsObject.InsertEx(SmBehavior)
                NewPmsObject.LinkToParentEx(0, ParentObject, Nothing, SmBehavior)

                SelectCell = "A" & (RowCount)

                ' Keyed by the column-A text as typed, the same form column S uses for
                ' predecessors.
                Me.AddObjectsList.Add(NewPmsObject.ObjectId, "A" + Me.ExcelObject.Range(SelectCell).FormulaR1C1)

                '-- AddUsers

                SelectCell = "R" & (RowCount)
                Name = Me.ExcelRFE.Range(SelectCell).FormulaR1C1

                If Name.Length > 0 Then


                    ' Logins are split on commas and used as written. A login with no matching
                    ' user gets a new user object whose LOGIN and FIRST_NAME are both the login.
                    Users = Split(Name, ",")
                    ' Class id of the class named Users, used when a new user object must be
                    ' created.
                    UserClas = SmSession.MetaInfo.SmClassByName("Users").ClassId

                    For L = 0 To Users.Length - 1

                        simQ = Me.SmSession.ObjectStore.NewSimpleQuery

                        simQ.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.QueryDatabase
                        simQ.QueryResult.Clear()
                        ' Single quotes are doubled so that a login such as ab'c stays a single
                        ' SQL string literal.
                        simQ.SelectStatement = "select object_id from users WHERE LOGIN = '" & Replace(Users(L), "'", "''") & "'"
                        simQ.Run()

                        ' With no matching row a user is created; otherwise OBJECT_ID of the first
                        ' match is used.
                        If simQ.QueryResult.RecordCount < 1 Then

                            NewUserObject = Me.SmSession.ObjectStore.NewObject(UserClas)
                            NewUserObject.AddAllAttributes()
                            NewUserObject.FillDefaults()
                            NewUserObject.Data.Value("LOGIN") = Users(L)
                            NewUserObject.Data.Value("FIRST_NAME") = Users(L)
                            NewUserObject.InsertEx(SmBehavior)

                            UserObjId = NewUserObject.ObjectId

                        Else
                            UserObjId = simQ.QueryResult.Value("OBJECT_ID", 0)
                        End If

                        ' Recorded for the membership pass in the public method, where duplicates
                        ' across tasks add no extra links.
                        Me.AddUsersList.Add(UserObjId)

                        ' The values go in by position: task id, user id, share, and 'N' for the
                        ' delegate flag, matching CN_TASK_ID, CN_RELUSER_ID, CN_PRATE and
                        ' CN_DELEGATE. The share splits 100 evenly, so 3 users give
                        ' 33.3333333333333 each, written with a decimal point whatever the culture.
                        Me.SmSession.DatabaseConnection.ExecSQL("INSERT INTO PMS_TASKUSER VALUES (" & NewPmsObject.ObjectId.ToString & ", " & UserObjId & " , " & (100 / Users.Length).ToString(Globalization.CultureInfo.InvariantCulture) & " , 'N')")

                    Next L

                End If
                '-- AddUsers

                '---- For Check
                Me.Console.Add(NewPmsObject.Data.Value("CN_WBS_CODE") & "-" & NewPmsObject.Data.Value(GetRealName(Me.SmSession, "PMS_NAME")))
                ' k is never assigned, so with its default of 0 this reads column A of the next
                ' row. RowCount still points at the current row here.
                SelectCell = Chr(65 + (k)) & (RowCount + 1)
                Me.ExcelObject.Range(SelectCell).Select()
                PMSWBScode = Me.ExcelObject.Range(SelectCell).FormulaR1C1
                NextLevel = Split(PMSWBScode, ".")

                ' RowCount now points at the next row. Its depth decides what follows: deeper
                ' recurses, equal continues this loop as a sibling, shallower ends this level.
                RowCount = RowCount + 1

                If PrvLavel.Length < NextLevel.Length Then

                    ' The child call advances RowCount ByRef past its whole subtree. Example with
                    ' rows 2=1, 3=1.1, 4=1.2, 5=2: the call at row 2 recurses at row 3; that call
                    ' imports 1.1 and 1.2, sees 2 is shallower and returns with RowCount 5; this
                    ' loop then imports row 5 as a sibling of 1.
                    ExcelImportObject(NewPmsObject, RowCount)

                    SelectCell = Chr(65 + (k)) & (RowCount)
                    Me.ExcelObject.Range(SelectCell).Select()
                    PMSWBScode = Me.ExcelObject.Range(SelectCell).FormulaR1C1
                    NextLevel = Split(PMSWBScode, ".")

                    ' The row after the subtree may belong to an ancestor, as when 1.2.3 is
                    ' followed by 2, and then this level ends as well.
                    If PrvLavel.Length > NextLevel.Length Then
                        Exit Do
                    End If

                ElseIf PrvLavel.Length > NextLevel.Length Then

                    Exit Do

                End If


                '-- 09 *** This is syncronize checking

                System.Threading.Thread.Sleep(1)

            Loop


            ' Runs once per level, after all its rows have been imported and linked under
            ' ParentObject. Child levels return first, so deeper levels are recalculated before
            ' their parents.
            Call RecalculateWeight(Me.SmSession, ParentObject, Me.SYSTEM_USER)
            Call Recalculateduration(Me.SmSession, ParentObject, Me.SYSTEM_USER)
        End Sub

    End Class


    ''' <summary>
    ''' Imports an MS Project plan under ParentObject in three steps: resources become users and
    ''' project members, then tasks are imported in outline order by WBS, then task dependencies
    ''' become PMS_PRECTASK rows.
    ''' </summary>
    Public Class ThreadProjectImport

        Private MSPjt As Microsoft.Office.Interop.MSProject.Project
        Private SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession
        Private ParentObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
        Private TargetProject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
        ''' <summary>
        ''' First task index to read. The Tasks collection is 1-based.
        ''' </summary>
        Private __RowCount As Integer
        Private Console As Collection
        Private ScheduleSequenceName As String
        Private RefPmsId As Integer
        Private Sequence As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSequence
        Private PMSID As String
        Private ProjectID As String
        Private SYSTEM_USER As String
        ''' <summary>
        ''' Object id of each created object, keyed "A" plus the task's dotted WBS as Project
        ''' reports it. The dependency pass looks tasks up with this same text.
        ''' </summary>
        Private AddObjectsList As New Collection

        Public Sub New(ByRef _MSPjt As Microsoft.Office.Interop.MSProject.Project, ByRef _SmSession As SmSession, ByRef _ParentObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject, ByRef _RowCount As Integer, ByRef _Console As Collection, ByRef _ScheduleSequenceName As String, ByRef _RefPmsId As Integer, ByRef _Sequence As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSequence, ByRef _PMSID As String, ByRef _ProjectID As String, ByRef _TargetProject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject, ByRef _SYSTEM_USER As String)
            Me.MSPjt = _MSPjt
            Me.SmSession = _SmSession
            Me.ParentObject = _ParentObject
            Me.__RowCount = _RowCount
            Me.Console = _Console
            Me.ScheduleSequenceName = _ScheduleSequenceName
            Me.RefPmsId = _RefPmsId

            Me.Sequence = _Sequence
            Me.PMSID = _PMSID
            Me.ProjectID = _ProjectID
            Me.SYSTEM_USER = _SYSTEM_USER
            Me.TargetProject = _TargetProject

        End Sub

        ''' <summary>
        ''' Maps a Project dependency type to the two-letter code stored in CN_RELATION. Any other
        ''' value leaves the result Nothing, which concatenates as an empty code.
        ''' </summary>
        Public Function ReturnLinkTypeString(ByRef Type As Microsoft.Office.Interop.MSProject.PjTaskLinkType) As String
            If Type = Microsoft.Office.Interop.MSProject.PjTaskLinkType.pjFinishToFinish Then
                ReturnLinkTypeString = "FF"
            End If

            If Type = Microsoft.Office.Interop.MSProject.PjTaskLinkType.pjFinishToStart Then
                ReturnLinkTypeString = "FS"
            End If

            If Type = Microsoft.Office.Interop.MSProject.PjTaskLinkType.pjStartToFinish Then
                ReturnLinkTypeString = "SF"
            End If

            If Type = Microsoft.Office.Interop.MSProject.PjTaskLinkType.pjStartToStart Then
                ReturnLinkTypeString = "SS"
            End If

        End Function

        ''' <summary>
        ''' The first row from Row on that holds a task, or Count + 1 when none does: a blank row of
        ''' the plan has no task (Tasks gives Nothing for it) and is passed over.
        ''' </summary>
        Private Function TaskRow(ByVal Row As Integer) As Integer
            Do While Row <= Me.MSPjt.Tasks.Count AndAlso Me.MSPjt.Tasks(Row) Is Nothing
                Row = Row + 1
            Loop
            Return Row
        End Function

        ''' <summary>
        ''' Users are created for every project resource before any task is imported, because the
        ''' task-user insert inside the recursion finds users by login through SQL and creates none
        ''' itself.
        ''' </summary>
        Public Sub ProjectImportObject()

            Dim Link1 As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
            Dim SmBehavior As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmBehavior
            Dim LinkAtrList As SmarTeam.Std.Interop.SmarTeam.SmApplic.SmLinkAttributes
            Dim QueryStr As String
            Dim I, J As Integer
            Dim PredTasks() As String
            Dim Obj1 As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
            Dim LinkTypeID As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmLookUpObject
            Dim TypeID As Short
            Dim AddObjectLocal As ISmObject
            Dim LinkClass As ISmClass
            Dim simQ As ISmSimpleQuery
            Dim SQLStr As String
            Dim UserClass As ISmClass
            Dim UserObject As ISmObject
            Dim PredIndex As Integer
            Dim SysData As System.Object = Nothing

            SmBehavior = Me.SmSession.ObjectStore.DefaultBehavior.Clone

            SmBehavior.ConfirmOperations = SmarTeam.Std.Interop.SmarTeam.SmApplic.ConfirmOperationEnum.AnswerNo
            SmBehavior.CheckAuthorization = True
            SmBehavior.InvokeScripts = False

            '-- AddUsers
            LinkClass = Me.SmSession.MetaInfo.SmClassByName(GetRealName(Me.SmSession, "USR_PRJ_REL"))
            UserClass = Me.SmSession.MetaInfo.SmClassByName("Users")
            Dim UserObject2 As ISmObject

            ' Resources is 1-based, hence Item(i + 1). Each resource name is matched exactly
            ' against LOGIN.
            For i = 0 To Me.MSPjt.Resources.Count - 1
                ' Reset on every pass so that a user found or created for the previous resource is
                ' not carried over.
                UserObject2 = Nothing
                ' A blank row of the resource sheet has no resource.
                If Me.MSPjt.Resources.Item(i + 1) Is Nothing Then Continue For

                simQ = Me.SmSession.ObjectStore.NewSimpleQuery
                simQ.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.QueryDatabase
                SQLStr = "select object_id from users WHERE LOGIN = '" & Replace(Me.MSPjt.Resources.Item(i + 1).Name, "'", "''") & "'"
                simQ.QueryResult.Clear()
                simQ.SelectStatement = SQLStr
                simQ.Run()

                If simQ.QueryResult.RecordCount > 0 Then
                    ' Loads the matching user. When no user is found, one is created below with
                    ' LOGIN and FIRST_NAME set to the resource name.
                    UserObject2 = Me.SmSession.UserMetaInfo.GetUserObject(UserClass.ClassId, simQ.QueryResult.Value("OBJECT_ID", 0))
                End If

                If UserObject2 Is Nothing Then
                    UserObject2 = Me.SmSession.ObjectStore.NewObject(UserClass.ClassId)
                    UserObject2.AddAllAttributes()
                    UserObject2.FillDefaults()
                    UserObject2.Data.Value("LOGIN") = Me.MSPjt.Resources(i + 1).Name
                    UserObject2.Data.Value("FIRST_NAME") = Me.MSPjt.Resources(i + 1).Name
                    UserObject2.InsertEx(SmBehavior)
                End If


                ' Uses the same either-direction existence check as the Excel import, so running
                ' again against a project that already has this user adds no second link.
                If Not UserObject2 Is Nothing Then


                    SQLStr = "select object_id from " & Me.SmSession.MetaInfo.SmClassByName(GetRealName(Me.SmSession, "USR_PRJ_REL")).TableName
                    SQLStr = SQLStr & " where class_id = " & LinkClass.ClassId
                    SQLStr = SQLStr & " and ( (class_id2 = " & UserClass.ClassId
                    SQLStr = SQLStr & " and object_id1 = " & Me.TargetProject.ObjectId
                    SQLStr = SQLStr & " and object_id2 = " & UserObject2.ObjectId & ")"
                    SQLStr = SQLStr & " or (class_id1 = " & UserClass.ClassId
                    SQLStr = SQLStr & " and object_id1 = " & UserObject2.ObjectId
                    SQLStr = SQLStr & " and object_id2 = " & Me.TargetProject.ObjectId & "))"

                    simQ.QueryResult.Clear()
                    simQ.SelectStatement = SQLStr
                    simQ.Run()

                    If simQ.QueryResult.RecordCount = 0 Then


                        Link1 = Me.TargetProject.LinkOneLevelEx(LinkClass.ClassId, UserObject2, SysData, SmBehavior)

                        If Not Link1 Is Nothing Then

                            LinkTypeID = Me.SmSession.ObjectStore.GetSmLookUpByUniqueName(Link1.Attributes.Item("CN_LINK_TYPE").ReferencedClassId, GetUserRole(UserRole.Engineer))
                            Link1.Data.Value("CN_LINK_TYPE") = LinkTypeID.Id
                            Link1.UpdateEx(SmBehavior)

                        End If

                    End If
                End If

            Next
            '-- End

            '-- 06
            Me.__RowCount = TaskRow(Me.__RowCount)
            ' TaskRow has skipped any blank rows at the start. The recursion then advances
            ' Me.__RowCount ByRef past the last task it read.
            Call ProjectImportObject(Me.ParentObject, Me.__RowCount)

            '-- CREATE LINKS
            For i = 0 To Me.MSPjt.Tasks.Count - 1
                ' By this point the recursive import has filled AddObjectsList for every task it
                ' created. Tasks collections are 1-based; a blank row has no task.
                If Me.MSPjt.Tasks(i + 1) Is Nothing Then Continue For
                ' TaskDependencies lists a task's links in both directions. Keeping only those
                ' whose To is this task writes each link once, from the successor's side.
                For j = 0 To Me.MSPjt.Tasks(i + 1).TaskDependencies.Count - 1
                    If Me.MSPjt.Tasks(i + 1).TaskDependencies.Item(j + 1).[To].ID = Me.MSPjt.Tasks(i + 1).ID Then
                        ' Traces the list size and both WBS codes to the debugger output only.
                        System.Diagnostics.Debug.Write(String.Format("{0},{1},{2}", AddObjectsList.Count, Me.MSPjt.Tasks(i + 1).WBS, Me.MSPjt.Tasks(i + 1).TaskDependencies.Item(j + 1).From.WBS))
                        ' CN_TASK_ID is this task (the successor) and CN_RELTASK_ID the From task
                        ' (the predecessor), both looked up by dotted WBS. Both must have been
                        ' imported, or the Collection lookup throws.
                        Me.SmSession.DatabaseConnection.ExecSQL("INSERT INTO PMS_PRECTASK (CN_TASK_ID, CN_RELTASK_ID, CN_RELATION) VALUES (" & CType(Me.AddObjectsList("A" & Me.MSPjt.Tasks(i + 1).WBS), String) & ", " & CType(Me.AddObjectsList("A" & Me.MSPjt.Tasks(i + 1).TaskDependencies.Item(j + 1).From.WBS), String) & ",'" & ReturnLinkTypeString(Me.MSPjt.Tasks(i + 1).TaskDependencies.Item(j + 1).Type) & "')")
                    End If

                Next j

            Next i

        End Sub

        ''' <summary>
        ''' Imports one outline level of the plan starting at task RowCount, using the same
        ''' depth-driven recursion as the Excel import. RowCount is ByRef, so the caller resumes at
        ''' the first task not consumed here.
        ''' </summary>
        Private Sub ProjectImportObject(ByRef ParentObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject, ByRef RowCount As Integer)

            Dim j As Integer
            Dim SmBehavior As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmBehavior
            Dim _SmClasses As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmClasses
            Dim CurrentSubLevel As Short
            Dim Levels(5) As Short
            Dim topLevel As Short
            Dim i, k, m As Integer
            Dim ParentObject2 As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
            Dim PrvLavel() As String
            Dim NewPmsObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
            Dim Name As String
            Dim PMSWBScode As String
            Dim MSPjtTask As Microsoft.Office.Interop.MSProject.Task
            Dim MSPjtResource As Microsoft.Office.Interop.MSProject.Resource
            Dim SelectCell As String
            Dim SMData As SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecord
            Dim SMList As SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecordList
            Dim Link1 As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
            Dim LinkAtrList As SmarTeam.Std.Interop.SmarTeam.SmApplic.SmLinkAttributes
            Dim PredTasks() As String
            Dim NextLevel() As String
            Dim kk As Integer
            Dim CN_TASK_ID As ISmObject
            Dim UserClass As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmClass
            Dim UserObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
            Dim UserClas As Integer
            Dim UserObjId As Integer
            Dim simQ As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery
            Dim Users() As String
            Dim L As Integer

            SmBehavior = Me.SmSession.ObjectStore.DefaultBehavior.Clone

            SmBehavior.ConfirmOperations = SmarTeam.Std.Interop.SmarTeam.SmApplic.ConfirmOperationEnum.AnswerNo
            SmBehavior.CheckAuthorization = True
            SmBehavior.InvokeScripts = False

            '-- Level Utils
            '-- Level Utils
            _SmClasses = ParentObject.SmClass.ObjectTree.GetChildClasses(ParentObject.SmClass.DefaultHierachicalClassId)

            If Not _SmClasses Is Nothing Then

                ' Only Levels(0) is read later, as the starting class for the plan's last task.
                ReDim Levels(_SmClasses.Count)
                For i = 0 To _SmClasses.Count - 1
                    Levels(i) = _SmClasses(i).ClassId
                Next i

            End If
            '-- End Level Utils
            '-- End Level Utils
            Do

                '-- 06
                If Me.MSPjt.Tasks(RowCount).WBS Is Nothing Then
                    Exit Do
                ElseIf Me.MSPjt.Tasks(RowCount).WBS = "" Then
                    Exit Do
                End If

                PMSWBScode = Me.MSPjt.Tasks(RowCount).WBS
                PrvLavel = Split(PMSWBScode, ".")

                ' Concatenating onto Nothing starts from an empty string, so the loop below builds
                ' the code from scratch.
                PMSWBScode = Nothing

                ' Uses the same two-digit encoding as the Excel import: WBS 1.2.10 gives 010210,
                ' and each part must be a number from 0 to 99.
                For j = 0 To PrvLavel.Length - 1
                    PMSWBScode = PMSWBScode & Format(CInt(PrvLavel(j)), "00")
                Next j

                '-- End 06

                '-- Checking Next Row if Relation

                If RowCount > Me.MSPjt.Tasks.Count Then
                    Exit Do
                ElseIf TaskRow(RowCount + 1) > Me.MSPjt.Tasks.Count Then
                    'Top Level Class
                    topLevel = Levels(0)

                    ' The plan's last task has no next task to compare with. It starts from
                    ' Levels(0), the first child class, and takes the last child class named Task
                    ' when one exists.
                    _SmClasses = ParentObject.SmClass.ObjectTree.GetChildClasses(ParentObject.SmClass.DefaultHierachicalClassId)

                    If Not _SmClasses Is Nothing Then

                        For i = 0 To _SmClasses.Count - 1
                            If _SmClasses(i).Name = "Task" Then
                                topLevel = _SmClasses(i).ClassId
                            End If
                        Next i

                        If topLevel = 0 Then
                            topLevel = _SmClasses(0).ClassId
                        End If

                    End If

                Else

                    '-- 08
                    Name = Me.MSPjt.Tasks(TaskRow(RowCount + 1)).WBS
                    ' The next real task, with blank rows skipped by TaskRow, decides the class as
                    ' in the Excel import: a deeper next task gives a class not named Task,
                    ' otherwise Task or the only child class.
                    NextLevel = Split(Name, ".")

                    '-- Level Utils
                    '-- Level Utils
                    _SmClasses = ParentObject.SmClass.ObjectTree.GetChildClasses(ParentObject.SmClass.DefaultHierachicalClassId)

                    If Not _SmClasses Is Nothing Then

                        If PrvLavel.Length < NextLevel.Length Then

                            For i = 0 To _SmClasses.Count - 1
                                If _SmClasses(i).Name <> "Task" Then
                                    topLevel = _SmClasses(i).ClassId
                                End If
                            Next i

                            If topLevel = 0 Then
                                topLevel = _SmClasses(0).ClassId
                            End If

                        Else
                            If _SmClasses.Count = 1 Then
                                topLevel = _SmClasses(0).ClassId
                            Else
                                For i = 0 To _SmClasses.Count - 1
                                    If _SmClasses(i).Name = "Task" Then
                                        topLevel = _SmClasses(i).ClassId
                                    End If
                                Next i

                                If topLevel = 0 Then
                                    topLevel = _SmClasses(0).ClassId
                                End If

                            End If

                        End If

                    End If

                End If

                NewPmsObject = Me.SmSession.ObjectStore.NewObject(topLevel)
                NewPmsObject.AddAllAttributes()
                NewPmsObject.FillDefaults()
                Me.Sequence = Me.SmSession.ObjectStore.Sequences.ItemByName(Me.ScheduleSequenceName)

                '-- 14 Mandatory Attributes Value
                'Program Name Mandatory Field

                NewPmsObject.Data.Value(GetRealName(Me.SmSession, "PMS_NAME")) = Me.MSPjt.Tasks(RowCount).Name

                'New Project WBS Level
                NewPmsObject.Data.Value("CN_WBS_CODE") = PMSWBScode


                'New Project Progress
                NewPmsObject.Data.Value("CN_PROGRESS") = 0


                ' Term and progress start at 0. CN_TERM is replaced below when both planned dates
                ' come back as dates.
                NewPmsObject.Data.Value("CN_TERM") = 0
                NewPmsObject.Data.Value("CN_WEIGHT") = 1
                '-- End 14

                '-- 15 Plan And Result Date (Datum Assignment)
                If Me.MSPjt.Tasks(RowCount).Start.GetType() Is Today.GetType() Then
                    ' Each date is copied only when Project returns it as a Date (the type of
                    ' Today). Any other value leaves the default in place.
                    NewPmsObject.Data.Value("CN_PLAN_START") = Me.MSPjt.Tasks(RowCount).Start
                End If

                If Me.MSPjt.Tasks(RowCount).Finish.GetType() Is Today.GetType() Then
                    NewPmsObject.Data.Value("CN_PLAN_END") = Me.MSPjt.Tasks(RowCount).Finish
                End If


                ' CN_TERM becomes the value GetDuration computes from planned start and finish for
                ' SYSTEM_USER, and only when both are dates.
                If Me.MSPjt.Tasks(RowCount).Start.GetType() Is Today.GetType() And Me.MSPjt.Tasks(RowCount).Finish.GetType() Is Today.GetType() Then
                    NewPmsObject.Data.Value("CN_TERM") = GetDuration(Me.SmSession, Me.MSPjt.Tasks(RowCount).Start, Me.MSPjt.Tasks(RowCount).Finish, Me.SYSTEM_USER)
                End If

                If Me.MSPjt.Tasks(RowCount).ActualStart.GetType() Is Today.GetType() Then
                    NewPmsObject.Data.Value("CN_RESULT_START") = Me.MSPjt.Tasks(RowCount).ActualStart
                End If

                If Me.MSPjt.Tasks(RowCount).ActualFinish.GetType() Is Today.GetType() Then
                    NewPmsObject.Data.Value("CN_RESULT_END") = Me.MSPjt.Tasks(RowCount).ActualFinish
                End If

                NewPmsObject.Data.Value("CN_PROJECT_ID") = Me.TargetProject.ObjectId
                NewPmsObject.Data.Value("CN_REF_PMS_ID") = Me.RefPmsId

                NewPmsObject.Data.ValueAsString(Me.PMSID) = Me.Sequence.IncrementGlobal


                NewPmsObject.InsertEx(SmBehavior)

                NewPmsObject.LinkToParentEx(0, ParentObject, Nothing, SmBehavior)

                ' Keyed by the dotted WBS as Project shows it, for example A1.2.10, not the
                ' two-digit code. A repeated WBS makes Add throw.
                Me.AddObjectsList.Add(NewPmsObject.ObjectId, "A" & Me.MSPjt.Tasks(RowCount).WBS)

                '-- AddUsers
                For L = 0 To Me.MSPjt.Tasks.Item(RowCount).Resources.Count - 1



                    ' The SELECT joins USERS by login, so a resource without a matching user
                    ' inserts no row. The share still divides 100 by the task's full resource
                    ' count, written with a decimal point whatever the culture.
                    Me.SmSession.DatabaseConnection.ExecSQL("INSERT INTO PMS_TASKUSER SELECT " & NewPmsObject.ObjectId.ToString & " as CN_TASK_ID, B.OBJECT_ID AS CN_RELUSER_ID, " & (100 / Me.MSPjt.Tasks(RowCount).Resources.Count).ToString(Globalization.CultureInfo.InvariantCulture) & " AS CN_PRATE, 'N' AS CN_DELEGATE FROM USERS B WHERE B.LOGIN = '" & Replace(Me.MSPjt.Tasks(RowCount).Resources.Item(L + 1).Name, "'", "''") & "'")

                Next



                '-- AddUsers


                '-- For Check
                Me.Console.Add(Me.MSPjt.Tasks(RowCount).WBS & "-" & Me.MSPjt.Tasks(RowCount).Name)

                ' The counter moves past the last task (and any blank rows) before the next WBS is
                ' read, so Tasks is never indexed beyond Count.
                RowCount = TaskRow(RowCount + 1)

                '-- I added For Check Last Row
                If RowCount > Me.MSPjt.Tasks.Count Then
                    Exit Do
                End If
                ' The depth of the next real task decides what follows: deeper recurses with this
                ' object as parent, equal stays in this loop as a sibling, shallower returns to
                ' the caller.
                NextLevel = Split(Me.MSPjt.Tasks(RowCount).WBS, ".")

                If PrvLavel.Length < NextLevel.Length Then

                    ' The child level advances RowCount ByRef. It can stop past the end of the
                    ' plan, which is checked next, or at a task that belongs to an ancestor.
                    ProjectImportObject(NewPmsObject, RowCount)

                    If RowCount > Me.MSPjt.Tasks.Count Then
                        Exit Do
                    End If
                    NextLevel = Split(Me.MSPjt.Tasks(RowCount).WBS, ".")

                    If PrvLavel.Length > NextLevel.Length Then
                        Exit Do
                    End If

                ElseIf PrvLavel.Length > NextLevel.Length Then

                    Exit Do

                End If

                '-- 09 *** This is syncronize checking

            Loop

        End Sub

    End Class

    ''' <summary>
    ''' Writes the PMS subtree under ParentObject to a worksheet, one row per object in depth-first
    ''' order, in the column layout that ThreadExcelImport reads back.
    ''' </summary>
    Public Class ThreadExcelExport

        Private ExcelRFE As Excel.Application
        Private SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.SmSession
        Private ParentObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
        Private ExcelObject As Excel.Application
        ''' <summary>
        ''' Public and advanced ByRef by the recursion, so after ExcelExportObject it holds the row
        ''' just after the last one written.
        ''' </summary>
        Public __RowCount As Integer
        Private Console As Collection

        Public Sub New(ByRef _ExcelRFE As Excel.Application, ByRef _SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.SmSession, ByRef _ParentObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject, ByRef _ExcelObject As Excel.Application, ByRef _RowCount As Integer, ByRef _Console As Collection)
            Me.ExcelRFE = _ExcelRFE
            Me.SmSession = _SmSession
            Me.ParentObject = _ParentObject
            Me.ExcelObject = _ExcelObject
            Me.__RowCount = _RowCount
            Me.Console = _Console
        End Sub

        Public Sub ExcelExportObject()

            Call ExcelExportObject(Me.ParentObject, Me.__RowCount)

        End Sub

        ''' <summary>
        ''' Writes every child of ParentObject, each followed at once by its own subtree, so a
        ''' parent's row always comes directly before its children's rows.
        ''' </summary>
        Private Sub ExcelExportObject(ByRef ParentObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject, ByRef RowCount As Integer)

            Dim j, i, k As Integer
            Dim PMSWBScode As String
            Dim PrvLavel() As String
            Dim NewPmsObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
            Dim SelectCell As String
            Dim SmQuery As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery

            Dim SqlStr, PMSUserList As String
            Dim SimpleQuery As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery

            Dim TaskTaskList As String

            Dim PmsTableName As String

            '20110527----------------------------------------------
            PmsTableName = Me.SmSession.MetaInfo.SmClassByName(GetRealName(Me.SmSession, "PMS_CLASS")).TableName

            ' Joining pms_tree with the PMS class table gives the direct children of ParentObject
            ' along with their class ids and codes.
            SmQuery = Me.SmSession.ObjectStore.NewSimpleQuery()
            SmQuery.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.QueryDatabase

            SqlStr = "select b.class_id as CLASS_ID, a.son_object_id as OBJECT_ID, b.cn_wbs_code as CN_WBS_CODE "
            SqlStr = SqlStr & " from pms_tree a, " & PmsTableName & " b "
            SqlStr = SqlStr & " Where a.par_object_id = " & ParentObject.ObjectId
            ' Sorting by the zero-padded code puts siblings in numeric order: 0102 (1.2) sorts
            ' before 0110 (1.10).
            SqlStr = SqlStr & " and b.object_id = a.son_object_id order by CN_WBS_CODE"
            SmQuery.SelectStatement = SqlStr
            SmQuery.Run()

            '------------------------------------------------------

            For j = 0 To SmQuery.QueryResult.RecordCount - 1

                Dim PmsObject As ISmObject = Me.SmSession.ObjectStore.RetrieveObject(SmQuery.QueryResult.Value("CLASS_ID", j), SmQuery.QueryResult.Value("OBJECT_ID", j))

                PMSWBScode = ""
                ' Decodes two characters per level back to dotted form, so 010210 gives 1.2.10 and
                ' the padding is dropped.
                For i = 0 To CInt(PmsObject.Data.ValueAsString("CN_WBS_CODE").Length / 2) - 1
                    If i > 0 Then
                        PMSWBScode = PMSWBScode & "."
                    End If
                    PMSWBScode = PMSWBScode & CType(Mid(PmsObject.Data.Value("CN_WBS_CODE"), i * 2 + 1, 2), Integer)
                Next i

                SelectCell = "A" & RowCount
                Me.ExcelObject.Range(SelectCell).Select()
                Me.ExcelObject.Range(SelectCell).HorizontalAlignment = Excel.Constants.xlLeft
                Me.ExcelObject.Range(SelectCell).FormulaR1C1 = PMSWBScode

                PrvLavel = Split(PMSWBScode, ".")

                ' The name goes in the column after the depth (B for depth 1, C for depth 2) and
                ' is merged through K, which is where the import reads it.
                SelectCell = Chr(65 + (PrvLavel.Length)) & RowCount
                Me.ExcelRFE.Range(SelectCell).FormulaR1C1 = PmsObject.Data.Value(GetRealName(Me.SmSession, "PMS_NAME"))
                Me.ExcelRFE.Range(Chr(65 + (PrvLavel.Length)) & RowCount, "K" & RowCount).Merge()

                SelectCell = "L" & (RowCount)
                Me.ExcelRFE.Range(SelectCell).FormulaR1C1 = PmsObject.Data.Value("CN_TERM")

                ' A date is written only when it is set (ValueAsDate not 0), using the short date
                ' format "d" of the current culture.
                If PmsObject.Data.ValueAsDate("CN_PLAN_START") <> 0 Then
                    SelectCell = "M" & (RowCount)
                    Me.ExcelRFE.Range(SelectCell).FormulaR1C1 = Format(PmsObject.Data.Value("CN_PLAN_START"), "d")
                End If

                If PmsObject.Data.ValueAsDate("CN_PLAN_END") <> 0 Then
                    SelectCell = "N" & (RowCount)
                    Me.ExcelRFE.Range(SelectCell).FormulaR1C1 = Format(PmsObject.Data.Value("CN_PLAN_END"), "d")
                End If

                If PmsObject.Data.ValueAsDate("CN_RESULT_START") <> 0 Then
                    SelectCell = "O" & (RowCount)
                    Me.ExcelRFE.Range(SelectCell).FormulaR1C1 = Format(PmsObject.Data.Value("CN_RESULT_START"), "d")
                End If

                If PmsObject.Data.ValueAsDate("CN_RESULT_END") <> 0 Then
                    SelectCell = "P" & (RowCount)
                    Me.ExcelRFE.Range(SelectCell).FormulaR1C1 = Format(PmsObject.Data.Value("CN_RESULT_END"), "d")
                End If

                SelectCell = "Q" & (RowCount)
                Me.ExcelRFE.Range(SelectCell).FormulaR1C1 = PmsObject.Data.Value("CN_PROGRESS")

                '--------------------------------------------------------------------------------------
                SimpleQuery = Me.SmSession.ObjectStore.NewSimpleQuery()
                SimpleQuery.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.QueryDatabase

                ' Assigned logins are joined with commas into column R, the form the import splits
                ' again.
                SqlStr = "SELECT A.CN_TASK_ID, B.LOGIN FROM PMS_TASKUSER A, USERS B WHERE B.OBJECT_ID = A.CN_RELUSER_ID and A.CN_TASK_ID = " & PmsObject.ObjectId

                SimpleQuery.SelectStatement = SqlStr
                SimpleQuery.Run()

                '------------------

                PMSUserList = ""
                For i = 0 To SimpleQuery.QueryResult.RecordCount - 1
                    If i = 0 Then
                        PMSUserList = SimpleQuery.QueryResult.Value("LOGIN", i)
                    Else
                        PMSUserList = PMSUserList + "," + SimpleQuery.QueryResult.Value("LOGIN", i)
                    End If
                Next i

                SelectCell = "R" & (RowCount)
                Me.ExcelRFE.Range(SelectCell).FormulaR1C1 = PMSUserList

                SimpleQuery.QueryResult.Clear()
                ' Collects this object's predecessors (the rows where it is CN_TASK_ID), decodes
                ' each to dotted WBS and joins them with commas into column S. The relation code
                ' is not written, so after a round trip through the sheet every link comes back as
                ' FS.
                SqlStr = "SELECT A.CN_TASK_ID, A.CN_RELATION, B.CN_WBS_CODE FROM PMS_PRECTASK A, " & PmsTableName & " B WHERE A.CN_RELTASK_ID = B.OBJECT_ID AND A.CN_TASK_ID = " & PmsObject.ObjectId
                SimpleQuery.SelectStatement = SqlStr
                SimpleQuery.Run()

                TaskTaskList = ""
                For k = 0 To SimpleQuery.QueryResult.RecordCount - 1

                    PMSWBScode = ""
                    For i = 0 To CInt(SimpleQuery.QueryResult.ValueAsString("CN_WBS_CODE", k).Length / 2) - 1
                        If i > 0 Then
                            PMSWBScode = PMSWBScode & "."
                        End If
                        PMSWBScode = PMSWBScode & CType(Mid(SimpleQuery.QueryResult.ValueAsString("CN_WBS_CODE", k), i * 2 + 1, 2), Integer)
                    Next i

                    If k = 0 Then
                        TaskTaskList = PMSWBScode
                    Else
                        TaskTaskList = TaskTaskList & "," & PMSWBScode
                    End If

                Next k

                SelectCell = "S" & (RowCount)
                Me.ExcelRFE.Range(SelectCell).FormulaR1C1 = TaskTaskList

                SimpleQuery.QueryResult.Clear()

                '-- For RFE EXCEL

                SimpleQuery = Nothing

                '-- For RFE EXCEL

                RowCount = RowCount + 1

                ' One trace line per exported object.
                Me.Console.Add(PmsObject.Data.Value("CN_WBS_CODE") & "-" & PmsObject.Data.Value(GetRealName(Me.SmSession, "PMS_NAME")))

                ' Recursing after RowCount has been advanced puts the children on the rows right
                ' below this one, and the ByRef counter then carries past them for the next
                ' sibling.
                Call ExcelExportObject(PmsObject, RowCount)

                System.Threading.Thread.Sleep(1)

            Next j

        End Sub

    End Class

    ''' <summary>
    ''' Writes the PMS subtree under ParentObject as MS Project tasks, rebuilds the hierarchy from
    ''' WBS depth with outline indent and outdent, and links dependencies once every task exists.
    ''' </summary>
    Public Class ThreadProjectExport

        Private MSPjt As Microsoft.Office.Interop.MSProject.Project
        Private SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession
        Private ParentObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
        Private ExcelObject As Excel.Application
        Private __RowCount As Integer
        Private Console As Collection
        ''' <summary>
        ''' PrevLevel and CurLevel are instance fields shared by every recursion level. They track
        ''' the depth of the last task written, not the depth of the current call.
        ''' </summary>
        Private PrevLevel As Integer
        Private CurLevel As Integer
        Private ProjectObjectID As Integer

        ''' <summary>
        ''' Project task ID of each exported object, keyed "A" plus the SmarTeam object id.
        ''' </summary>
        Private AddObjectsList As New Collection
        Private AddUsersList As New Collection
        ''' <summary>
        ''' Every PMS_PRECTASK row met during the walk, kept until all tasks have been created.
        ''' </summary>
        Private AddTaskTaskList As New Collection

        Public Sub New(ByRef _MSPjt As Microsoft.Office.Interop.MSProject.Project, ByRef _SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.SmSession, ByRef _ParentObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject, ByVal _RowCount As Integer, ByRef _Console As Collection, ByVal _CurLevel As Integer, ByVal _PrevLevel As Integer, ByVal _ProjectObjectID As Integer)
            Me.MSPjt = _MSPjt
            Me.SmSession = _SmSession
            Me.ParentObject = _ParentObject
            Me.__RowCount = _RowCount
            Me.Console = _Console
            Me.CurLevel = CurLevel
            Me.PrevLevel = _PrevLevel
            Me.ProjectObjectID = _ProjectObjectID

        End Sub

        ''' <summary>
        ''' Reverse of ReturnLinkTypeString. An unknown code returns the enum's default value.
        ''' </summary>
        Public Function ReturnLinkTypeCode(ByRef Type As String) As Microsoft.Office.Interop.MSProject.PjTaskLinkType

            If Type = "FF" Then
                ReturnLinkTypeCode = Microsoft.Office.Interop.MSProject.PjTaskLinkType.pjFinishToFinish
            End If

            If Type = "FS" Then
                ReturnLinkTypeCode = Microsoft.Office.Interop.MSProject.PjTaskLinkType.pjFinishToStart
            End If

            If Type = "SF" Then
                ReturnLinkTypeCode = Microsoft.Office.Interop.MSProject.PjTaskLinkType.pjStartToFinish
            End If

            If Type = "SS" Then
                ReturnLinkTypeCode = Microsoft.Office.Interop.MSProject.PjTaskLinkType.pjStartToStart
            End If

        End Function

        ''' <summary>
        ''' Links are made only after the whole tree has been written, because a predecessor may be
        ''' exported after its successor and has no task ID until then.
        ''' </summary>
        Public Sub ProjectExportObject()

            Call ProjectExportObject(Me.ParentObject, Me.__RowCount)

            Dim I As Integer
            Dim TaskTaskLocal As TaskTaskLink
            For I = 1 To Me.AddTaskTaskList.Count

                TaskTaskLocal = Me.AddTaskTaskList.Item(I)
                ' LinkPredecessors is called on the successor (CN_TASK_ID) with the predecessor
                ' (CN_RELTASK_ID); a predecessor outside the exported tree (or deleted) has no task
                ' and its link is skipped.
                If Me.AddObjectsList.Contains("A" & TaskTaskLocal.CN_RELTASK_ID) Then
                    Me.MSPjt.Tasks.Item(Me.AddObjectsList("A" & TaskTaskLocal.CN_TASK_ID)).LinkPredecessors(Me.MSPjt.Tasks.Item(Me.AddObjectsList("A" & TaskTaskLocal.CN_RELTASK_ID)), ReturnLinkTypeCode(TaskTaskLocal.CN_RELATION))
                End If
            Next I

        End Sub

        ''' <summary>
        ''' Writes one task per child of ParentObject in CN_WBS_CODE order, each followed by its
        ''' subtree.
        ''' </summary>
        Private Sub ProjectExportObject(ByRef ParentObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject, ByRef RowCount As Integer)

            Dim i, j, k As Integer
            Dim NewMSPjTask As Microsoft.Office.Interop.MSProject.Task
            Dim NewMSPjResource As Microsoft.Office.Interop.MSProject.Resource
            Dim PMSWBScode As String
            Dim PrvLavel() As String
            Dim PMSobject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
            Dim SelectCell As String
            Dim SmQuery As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery

            Dim SqlStr, PMSUserList As String
            Dim SimpleQuery As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery

            Dim TaskTaskList As String

            Dim PmsTableName As String

            PmsTableName = Me.SmSession.MetaInfo.SmClassByName(GetRealName(Me.SmSession, "PMS_CLASS")).TableName

            SmQuery = Me.SmSession.ObjectStore.NewSimpleQuery()
            SmQuery.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.QueryDatabase

            SqlStr = "select b.class_id as CLASS_ID, a.son_object_id as OBJECT_ID, b.cn_wbs_code as CN_WBS_CODE "
            SqlStr = SqlStr & " from pms_tree a, " & PmsTableName & " b "
            SqlStr = SqlStr & " Where a.par_object_id = " & ParentObject.ObjectId
            ' Uses the same child query and ordering as the Excel export.
            SqlStr = SqlStr & " and b.object_id = a.son_object_id order by CN_WBS_CODE"
            SmQuery.SelectStatement = SqlStr
            SmQuery.Run()

            For j = 0 To SmQuery.QueryResult.RecordCount - 1

                PmsObject = Me.SmSession.ObjectStore.RetrieveObject(SmQuery.QueryResult.Value("CLASS_ID", j), SmQuery.QueryResult.Value("OBJECT_ID", j))


                ' Tasks.Add appends the task at the end of the plan, before the WBS check below.
                NewMSPjTask = Me.MSPjt.Tasks.Add("")

                ' An empty code shows a message and returns from this level only. The remaining
                ' siblings at this level are not written, but the callers carry on with theirs.
                If PmsObject.Data.ValueAsString("CN_WBS_CODE").Length = 0 Then
                    System.Windows.Forms.MessageBox.Show("WBS Code is Empty. Check database first.")
                    Exit Sub
                End If

                ' The depth is half the code length, so 010210 gives 3.
                Me.CurLevel = PmsObject.Data.ValueAsString("CN_WBS_CODE").Length / 2

                ' Outline changes are relative to the last task written: after a depth-3 task, a
                ' depth-1 task is outdented twice and a depth-4 task is indented once.
                If Me.PrevLevel < Me.CurLevel Then

                    For k = 1 To Me.CurLevel - Me.PrevLevel
                        NewMSPjTask.OutlineIndent()
                    Next k

                ElseIf Me.PrevLevel > Me.CurLevel Then

                    For k = 1 To Me.PrevLevel - Me.CurLevel
                        NewMSPjTask.OutlineOutdent()
                    Next k

                End If

                Me.PrevLevel = Me.CurLevel
                NewMSPjTask.Milestone = False

                PMSWBScode = ""
                For i = 0 To CInt(PmsObject.Data.ValueAsString("CN_WBS_CODE").Length / 2) - 1
                    If i > 0 Then
                        PMSWBScode = PMSWBScode & "."
                    End If
                    PMSWBScode = PMSWBScode & CType(Mid(PmsObject.Data.Value("CN_WBS_CODE"), i * 2 + 1, 2), Integer)
                Next i

                NewMSPjTask.WBS = PMSWBScode
                NewMSPjTask.Name = PmsObject.Data.Value(GetRealName(Me.SmSession, "PMS_NAME"))

                NewMSPjTask.PercentComplete = PmsObject.Data.Value("CN_PROGRESS")
                ' Project's Duration is in minutes, so a CN_TERM of 3 is set as 1440.
                NewMSPjTask.Duration = PmsObject.Data.Value("CN_TERM") * 480

                ' Each date is set from its string form only when the stored date is not 0. The
                ' empty Then branches leave unset dates alone.
                If PmsObject.Data.ValueAsDate("CN_PLAN_START") = 0 Then
                Else
                    NewMSPjTask.Start = PmsObject.Data.ValueAsString("CN_PLAN_START")
                End If

                If 0 = PmsObject.Data.ValueAsDate("CN_PLAN_END") Then
                Else
                    NewMSPjTask.Finish = PmsObject.Data.ValueAsString("CN_PLAN_END")
                End If

                If 0 = PmsObject.Data.ValueAsDate("CN_RESULT_START") Then
                Else
                    NewMSPjTask.ActualStart = PmsObject.Data.ValueAsString("CN_RESULT_START")
                End If

                If 0 = PmsObject.Data.ValueAsDate("CN_RESULT_END") Then
                Else
                    NewMSPjTask.ActualFinish = PmsObject.Data.ValueAsString("CN_RESULT_END")
                End If

                '--------------------------------------------------------------------------------------
                Me.AddObjectsList.Add(NewMSPjTask.ID, "A" & PmsObject.ObjectId)
                '--------------------------------------------------------------------------------------
                SimpleQuery = Me.SmSession.ObjectStore.NewSimpleQuery
                SimpleQuery.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.QueryDatabase

                ' Only rows where this object is the successor are kept, so each link is collected
                ' once, when its successor is exported.
                SqlStr = "SELECT CN_TASK_ID, CN_RELTASK_ID, CN_RELATION FROM PMS_PRECTASK WHERE CN_TASK_ID = " & PmsObject.ObjectId
                SimpleQuery.SelectStatement = SqlStr
                SimpleQuery.Run()

                For i = 0 To SimpleQuery.QueryResult.RecordCount - 1
                    Dim temptaskTask As New TaskTaskLink(SimpleQuery.QueryResult.Value("CN_TASK_ID", i), SimpleQuery.QueryResult.Value("CN_RELTASK_ID", i), SimpleQuery.QueryResult.Value("CN_RELATION", i))
                    Me.AddTaskTaskList.Add(temptaskTask)
                Next i

                '--------------------------------------------------------------------------------------

                SimpleQuery.QueryResult.Clear()

                ' Each assigned login is added by name to the task's Resources, one call per
                ' PMS_TASKUSER row.
                SqlStr = "SELECT A.CN_TASK_ID, B.LOGIN FROM PMS_TASKUSER A, USERS B WHERE B.OBJECT_ID = A.CN_RELUSER_ID and A.CN_TASK_ID = " & PmsObject.ObjectId
                SimpleQuery.SelectStatement = SqlStr
                SimpleQuery.Run()

                '--------------------------------------------------------------------------------------
                For i = 0 To SimpleQuery.QueryResult.RecordCount - 1
                    NewMSPjResource = NewMSPjTask.Resources.Add(SimpleQuery.QueryResult.Value("LOGIN", i))
                Next i

                SimpleQuery.QueryResult.Clear()
                SimpleQuery = Nothing

                ' The counter is advanced, but a task's position in the plan comes from Tasks.Add,
                ' not from this counter.
                RowCount = RowCount + 1

                '---- For Check
                Me.Console.Add(PmsObject.Data.Value("CN_WBS_CODE") & "-" & PmsObject.Data.Value(GetRealName(Me.SmSession, "PMS_NAME")))

                ' Recursing right after the task is written keeps children directly below their
                ' parent in the plan, which the relative indent above depends on.
                Call ProjectExportObject(PmsObject, RowCount)

                System.Threading.Thread.Sleep(1)

            Next j

        End Sub

    End Class


End Module
