''' <summary>
''' Copies the schedules linked to a source project into a target project, along with their task
''' trees, precedence links and task users, using the SmarTeam object store and direct SQL. The
''' constructor only stores the session and both projects. AddAsCopySchedule drives the work and
''' calls Sub_Schedule_Create, which recurses down each task tree. Shared fields carry state between
''' them: Difference and ShiftingSchedule are set per schedule before any child is copied, RefPmsId
''' holds the new root's id, and ObjectCollection gathers every copy keyed by its source id. The
''' pms_expand table is a per-user, per-session work list that a stored procedure fills.
''' </summary>
Public Class WBSClass
    Private SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession
    Private TargetProject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
    Private SourceProject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
    Private RefPmsId As Integer

    ''' <summary>
    ''' One more than the pms_expand row count for the current schedule; the value 1 means the
    ''' schedule has no expanded tasks.
    ''' </summary>
    Private MaxNum As Integer
    ''' <summary>
    ''' Reset to zero for each schedule and increased once per child object that Sub_Schedule_Create
    ''' copies.
    ''' </summary>
    Private CurIdx As Integer
    ''' <summary>
    ''' Grows across every schedule of one AddAsCopySchedule call, mapping each source object id (as
    ''' the string key) to an STObject built from the copy's class id, the copy's object id and the
    ''' source id. Adding a key that is already present makes Collection.Add throw.
    ''' </summary>
    Public ObjectCollection As New Collection

    ''' <summary>
    ''' Whole days from the schedule's plan start to the target project's CN_UNT_SYR, as set by
    ''' GetDifference; it is positive when the project starts later.
    ''' </summary>
    Private Difference As Double
    Private ShiftingSchedule As Boolean

    ''' <summary>
    ''' Only stores the references; no object-store or database work happens until AddAsCopySchedule
    ''' is called.
    ''' </summary>
    Public Sub New(ByRef _SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, _
        ByRef _SourceProject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject, _
        ByRef _TargetProject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject)
        SmSession = _SmSession
        SourceProject = _SourceProject
        TargetProject = _TargetProject
    End Sub

    ''' <summary>
    ''' Always returns 0 when it finishes. It reports failures by throwing, as when no schedule is
    ''' linked or a schedule row cannot be retrieved.
    ''' </summary>
    Public Function AddAsCopySchedule() As Integer
        Dim iBase As Integer
        Dim strWbsCode As String, lngOid As Integer

        Dim strSQL As String = ""

        Dim smBehavior As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmBehavior
        ' The clone keeps the session default untouched, while this copy answers confirmations
        ' with No, skips link checks on delete and bypasses authorization and scripts for every
        ' write below.
        smBehavior = SmSession.ObjectStore.DefaultBehavior.Clone
        smBehavior.ConfirmOperations = SmarTeam.Std.Interop.SmarTeam.SmApplic.ConfirmOperationEnum.AnswerNo
        smBehavior.CheckLinksOnDelete = SmarTeam.Std.Interop.SmarTeam.SmApplic.CheckLinksOnDeleteEnum.cldNO
        smBehavior.CheckAuthorization = False
        smBehavior.InvokeScripts = False

        Dim i As Integer
        Dim smLookUpObj As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmLookUpObject
        Dim prjClsId As Integer
        Dim resultCode As Integer
        Dim addMode As Integer

        Dim smObj As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
        Dim otherSmObj As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject

        Dim simpleQuery, simpleQuery2 As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery
        simpleQuery = SmSession.ObjectStore.NewSimpleQuery
        simpleQuery.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.QueryDatabase



        simpleQuery2 = SmSession.ObjectStore.NewSimpleQuery
        simpleQuery2.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.QueryDatabase
        simpleQuery2.SelectMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.SelectModeEnum.stQueryOnData

        Dim sequence As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSequence

        Dim rePmsClsId As Integer

        addMode = 0

        Dim UsrPrjRelClsId As Object = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "USR_PRJ_REL")).ClassId

        'copy related project
        Dim QueryDefinitionInRelation As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmQueryDefinition
        Dim RoleInRelation As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmQueryRoles
        Dim QueryResultInRelation As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmQueryResultAttributes
        Dim RelationObjects As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObjects
        Dim newrelprjObj As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject

        Dim pClsId As Object = SmSession.MetaInfo.SmClassByName("Users").ClassId

        ' Finds the Users objects that the source project reaches through the USR_PRJ_REL link
        ' class, also reading the link's CN_LINK_TYPE.
        QueryDefinitionInRelation = SourceProject.ObjectStore.NewQueryDefinition
        QueryResultInRelation = QueryDefinitionInRelation.Select
        RoleInRelation = QueryDefinitionInRelation.Roles
        RoleInRelation.Add(SmSession.MetaInfo.SmClassByName("Users").ClassId, "S")
        RoleInRelation.Add(UsrPrjRelClsId, "L")
        QueryResultInRelation.Add("CN_LINK_TYPE", "S", False)

        RelationObjects = SourceProject.RetrieveRelations(QueryDefinitionInRelation)
        For i = 0 To RelationObjects.Count - 1

            Try
                ' Each user is linked to the target project in turn, and any exception is
                ' swallowed, so one user that cannot be linked does not stop the rest. The new
                ' link's type is always set to the Engineer role lookup and is not copied from the
                ' source link.
                newrelprjObj = TargetProject.LinkOneLevelEx(CShort(UsrPrjRelClsId), RelationObjects.Item(i), Nothing, smBehavior)
                If Not IsNothing(newrelprjObj) Then
                    smLookUpObj = SmSession.ObjectStore.GetSmLookUpByUniqueName(newrelprjObj.Attributes("CN_LINK_TYPE").ReferencedClassId, GetUserRole(UserRole.Engineer))
                    newrelprjObj.Data.Value("CN_LINK_TYPE") = smLookUpObj.Id

                    newrelprjObj.UpdateEx(smBehavior)
                End If

            Catch ex As Exception

            End Try

        Next

        rePmsClsId = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PRJ_LEAF_CLASS")).ClassId

        prjClsId = SmSession.MetaInfo.SmClassByName("Schedule").ClassId

        Dim pmsRelTableName As String
        pmsRelTableName = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_PRJ_REL")).TableName
        ' Selects the PMS objects related to the source project through the PMS_PRJ_REL table,
        ' whichever side of the relation row the project is on.
        strSQL = "SELECT B.CLASS_ID, B.OBJECT_ID, B." & GetRealName(SmSession, "PMS_NAME") & ", b.revision"
        strSQL = strSQL & " from " & pmsRelTableName & " a, tn_pms b"
        strSQL = strSQL & " where (a.class_id1 = b.class_id and a.object_id1 = b.object_id and a.object_id2 = " & SourceProject.ObjectId
        strSQL = strSQL & ") or (a.class_id2 = b.class_id and a.object_id2 = b.object_id and a.object_id1 = " & SourceProject.ObjectId & ")"
        ' Newest revision first, so copies are created in that order. Every row returned gets its
        ' own copy, each revision included.
        strSQL = strSQL + " order by b.revision desc"

        simpleQuery2.SelectStatement = strSQL
        simpleQuery2.Run()

        If simpleQuery2.QueryResult.RecordCount = 0 Then
            Throw New Exception("Can't get source schedule object.")
        End If

        Dim source_schedule As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject



        For iBase = 0 To simpleQuery2.QueryResult.RecordCount - 1
            source_schedule = SmSession.ObjectStore.RetrieveObject(simpleQuery2.QueryResult.Value("CLASS_ID", iBase), simpleQuery2.QueryResult.Value("OBJECT_ID", iBase))

            If source_schedule Is Nothing Then
                Throw New Exception("Failed to create schedule info!")
            End If


            ' Only SQL Server and Oracle get a call built. The procedure is given the schedule id,
            ' the user id and the session name, so its pms_expand rows can be told apart from
            ' those of other users and sessions.
            If SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.dbtMSSQLServer Then
                strSQL = "exec get_expand_pms " & source_schedule.ObjectId & ","
                strSQL = strSQL & SmSession.UserMetaInfo.UserId & ","
                strSQL = strSQL & "'" + SmSession.SessionName + "'"
            ElseIf SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.dbtOracle Then
                strSQL = "call get_expand_pms (" & source_schedule.ObjectId & ","
                strSQL = strSQL & SmSession.UserMetaInfo.UserId & ","
                strSQL = strSQL & "'" + SmSession.SessionName + "')"
            End If
            resultCode = SmSession.DatabaseConnection.ExecSQL3(strSQL)
            SmSession.DatabaseConnection.TransactionCommit()


            ' The count is limited to this user's and session's rows, because pms_expand is shared
            ' by all of them.
            strSQL = "select count(*) from pms_expand"
            strSQL = strSQL & " where current_id = " & SmSession.UserMetaInfo.UserId
            strSQL = strSQL & " and session_name = '" & SmSession.SessionName & "'"

            simpleQuery.QueryResult.Clear()
            simpleQuery.SelectStatement = strSQL
            simpleQuery.Run()

            ' One more than the expanded row count. A count of 0 gives 1, and the check below then
            ' goes on to the next schedule row after copying only the schedule root.
            MaxNum = CInt(simpleQuery.QueryResult.ValueByIndex(0, 0)) + 1

            simpleQuery.QueryResult.Clear()

            CurIdx = 0
            i = 0

            Dim new_schedule As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject

            sequence = SmSession.ObjectStore.Sequences.ItemByName(GetRealName(SmSession, "PMS_SEQUENCE"))


            ' The copy has the source's class. Attributes are added and defaults filled before the
            ' listed values are copied over them.
            new_schedule = SmSession.ObjectStore.NewObject(source_schedule.ClassId)
            new_schedule.AddAllAttributes()
            new_schedule.FillDefaults()

            new_schedule.Data.Value(GetRealName(SmSession, "PMS_NAME")) = source_schedule.Data.Value(GetRealName(SmSession, "PMS_NAME"))


            new_schedule.Data.Value("CN_PROJECT_ID") = TargetProject.ObjectId

            ' Each copy takes a fresh global number from the PMS sequence rather than the source's
            ' PMS_ID.
            new_schedule.Data.ValueAsString(GetRealName(SmSession, "PMS_ID")) = sequence.IncrementGlobal

            new_schedule.Data.Value("CN_TERM") = source_schedule.Data.Value("CN_TERM")
            new_schedule.Data.Value("CN_PLAN_START") = source_schedule.Data.Value("CN_PLAN_START")
            new_schedule.Data.Value("CN_PLAN_END") = source_schedule.Data.Value("CN_PLAN_END")

            ' This order is needed: GetDifference reads CN_PLAN_START before ShiftSchedule
            ' overwrites it with the project start. ShiftSchedule also reads the Difference just
            ' set.
            Difference = GetDifference(new_schedule, TargetProject)
            ShiftingSchedule = ShiftSchedule(TargetProject, new_schedule)

            new_schedule.InsertEx(smBehavior)

            ' The collection entry is added after the insert, because only then does the copy have
            ' an object id.
            ObjectCollection.Add(New STObject(new_schedule.ClassId, new_schedule.ObjectId, source_schedule.ObjectId), source_schedule.ObjectId)
            new_schedule.Retrieve()

            ' The root schedule refers to itself. Its id exists only after the insert, which is
            ' why a second update follows.
            new_schedule.Data.Value("CN_REF_PMS_ID") = new_schedule.ObjectId
            new_schedule.UpdateEx(smBehavior)
            ' Sub_Schedule_Create writes this value into CN_REF_PMS_ID of every task under this
            ' schedule, so it must be set before that call.
            RefPmsId = new_schedule.ObjectId

            new_schedule.AddToDesktopEx(TargetProject, CShort(addMode), smBehavior, smObj, otherSmObj)

            ' A schedule without tasks leaves nothing in pms_expand to copy or clear, so the next
            ' schedule row follows.
            If MaxNum = 1 Then
                Continue For
            End If

            ' Copies the source schedule's whole child tree under the new schedule. The two extra
            ' arguments are passed down unchanged.
            resultCode = Sub_Schedule_Create(source_schedule, new_schedule, strWbsCode, lngOid)

            'pre next task
            strSQL = "select c.cn_wbs_code as task_wbs_code, "
            strSQL = strSQL & " d.cn_wbs_code as reltask_wbs_code, b.cn_relation"
            strSQL = strSQL & " from pms_expand a, pms_prectask b, tn_pms c, tn_pms d"
            strSQL = strSQL & " where session_name = '" & SmSession.SessionName & "'"
            strSQL = strSQL & " and a.son_object_id = b.cn_task_id"
            strSQL = strSQL & " and b.cn_task_id = c.object_id"
            strSQL = strSQL & " and b.cn_reltask_id = d.object_id"

            simpleQuery.SelectStatement = strSQL
            simpleQuery.Run()

            If simpleQuery.QueryResult.RecordCount > 0 Then

                ' Expands the new schedule into pms_expand as well, so its copied tasks can be
                ' found by WBS code.
                If SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.dbtMSSQLServer Then
                    strSQL = "exec get_expand_pms " & new_schedule.ObjectId & ","
                    strSQL = strSQL & SmSession.UserMetaInfo.UserId & ","
                    strSQL = strSQL & "'" + SmSession.SessionName + "'"
                ElseIf SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.dbtOracle Then
                    strSQL = "call get_expand_pms (" & new_schedule.ObjectId & ","
                    strSQL = strSQL & SmSession.UserMetaInfo.UserId & ","
                    strSQL = strSQL & "'" + SmSession.SessionName + "')"
                End If
                resultCode = SmSession.DatabaseConnection.ExecSQL3(strSQL)
                SmSession.DatabaseConnection.TransactionCommit()
                Dim iIdx As Integer
                ' The code lookups run on a query of their own: simpleQuery2 holds the schedule rows
                ' that later turns of the schedule loop read.
                Dim simpleQuery3 As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
                simpleQuery3.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.QueryDatabase
                simpleQuery3.SelectMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.SelectModeEnum.stQueryOnData
                For iIdx = 0 To simpleQuery.QueryResult.RecordCount - 1

                    strSQL = "select object_id from pms_expand a, tn_pms b"
                    strSQL = strSQL & " where session_name = '" & SmSession.SessionName & "'"
                    strSQL = strSQL & " and a.son_object_id = b.object_id"
                    strSQL = strSQL + " and b.cn_wbs_code = '" + Replace(Convert.ToString(simpleQuery.QueryResult.Value("TASK_WBS_CODE", iIdx)), "'", "''") + "'"
                    strSQL = strSQL + " union all"
                    strSQL = strSQL & " select object_id from pms_expand c, tn_pms d"
                    strSQL = strSQL & " where session_name = '" & SmSession.SessionName & "'"
                    strSQL = strSQL & " and c.son_object_id = d.object_id"
                    strSQL = strSQL + " and d.cn_wbs_code = '" + Replace(Convert.ToString(simpleQuery.QueryResult.Value("RELTASK_WBS_CODE", iIdx)), "'", "''") + "'"

                    simpleQuery3.SelectStatement = strSQL

                    simpleQuery3.Run()
                    ' Each WBS code must match exactly one expanded row. The rows are read as task
                    ' first, then related task. Any other count skips this link alone.
                    If simpleQuery3.QueryResult.RecordCount <> 2 Then Continue For

                    ' Recreates the link between the two copied tasks, with the relation text
                    ' quote-escaped as in the lookups.
                    strSQL = "insert into pms_prectask ( CN_TASK_ID, CN_RELTASK_ID, CN_RELATION) values ( "

                    strSQL = strSQL & " " & CStr(simpleQuery3.QueryResult.Value("object_id", 0)) & ","
                    strSQL = strSQL & " " & CStr(simpleQuery3.QueryResult.Value("OBJECT_ID", 1)) & ","
                    strSQL = strSQL + " '" + Replace(Convert.ToString(simpleQuery.QueryResult.Value("CN_RELATION", iIdx)), "'", "''") + "')"

                    resultCode = SmSession.DatabaseConnection.ExecSQL3(strSQL)
                    SmSession.DatabaseConnection.TransactionCommit()
                    simpleQuery3.QueryResult.Clear()
                Next
            End If

            ' Clears this user's and session's work rows before the next schedule row is expanded.
            strSQL = "delete from pms_expand"
            strSQL = strSQL & " where current_id = " & SmSession.UserMetaInfo.UserId
            strSQL = strSQL & " and session_name = '" & SmSession.SessionName & "'"
            resultCode = SmSession.DatabaseConnection.ExecSQL3(strSQL)
            SmSession.DatabaseConnection.TransactionCommit()

        Next

        Return 0
    End Function

    ''' <summary>
    ''' Both arguments are untyped, so Data.Value is resolved late. TimeSpan.Days truncates toward
    ''' zero: a gap of 36 hours gives 1, and a schedule that starts 36 hours after the project gives
    ''' -1.
    ''' </summary>
    Function GetDifference(ByVal TargetProjectSchObject, ByVal TargetProjectObject) As Double
        Dim projectStart As Date, scheduleStart As Date
        Dim span As TimeSpan
        projectStart = CDate(TargetProjectObject.Data.Value("CN_UNT_SYR"))
        scheduleStart = CDate(TargetProjectSchObject.Data.Value("CN_PLAN_START"))
        span = projectStart.Subtract(scheduleStart)
        Return span.Days
    End Function

    ''' <summary>
    ''' Moves the schedule so that it starts on the project's CN_UNT_SYR and returns True. It
    ''' returns False and changes nothing when the two starts already match. Difference must be set
    ''' first.
    ''' </summary>
    Function ShiftSchedule(ByRef TargetProjectObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject, _
        ByRef TargetProjectSchObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject) As Boolean

        Dim newEndDate As Date
        ' The new end is worked out before the start changes. With Difference 10, the end moves 10
        ' days later while the start takes the project's exact value, so any part-day gap moves
        ' only the start.
        newEndDate = CDate(TargetProjectSchObject.Data.Value("CN_PLAN_END")).AddDays(Difference)

        If TargetProjectObject.Data.Value("CN_UNT_SYR") <> TargetProjectSchObject.Data.Value("CN_PLAN_START") Then
            TargetProjectSchObject.Data.Value("CN_PLAN_START") = TargetProjectObject.Data.Value("CN_UNT_SYR")
            TargetProjectSchObject.Data.Value("CN_PLAN_END") = newEndDate
            Return True
        End If


        Return False

    End Function

    ''' <summary>
    ''' Recursively copies every child of srcObject that is reached through link class 0 under
    ''' desObject, depth first. For each copy it also copies the task users and then recurses into
    ''' that child. The return value is the Integer default of zero, because diReturnCode is never
    ''' assigned.
    ''' </summary>
    Public Function Sub_Schedule_Create(ByVal srcObject As Object, ByVal desObject As Object, ByVal equ_no As String, ByVal dpLinkId As Integer) As Integer
        Dim diReturnCode As Integer
        Dim linkrec As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecord = Nothing
        Dim tempObj As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
        Dim i As Integer, linkCls As Integer
        Dim step_ As Double
        Dim smBehavior As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmBehavior

        Dim qryResultCode As Integer

        i = 0

        Dim iTaskClsId As Integer = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "TASK_CLASS")).ClassId

        ' Link class 0 is used both to find children here and to link each copy to its parent
        ' further down.
        linkCls = 0

        smBehavior = SmSession.ObjectStore.DefaultBehavior.Clone
        smBehavior.ConfirmOperations = SmarTeam.Std.Interop.SmarTeam.SmApplic.ConfirmOperationEnum.AnswerNo
        smBehavior.CheckLinksOnDelete = SmarTeam.Std.Interop.SmarTeam.SmApplic.CheckLinksOnDeleteEnum.cldNO
        smBehavior.CheckAuthorization = False
        smBehavior.InvokeScripts = False

        Dim tempObjectQueryDefinition As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmQueryDefinition
        Dim queryResultAttributes As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmQueryResultAttributes
        Dim queryRoles As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmQueryRoles
        Dim linkObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObjects
        Dim newNumberSequence As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSequence

        tempObjectQueryDefinition = SmSession.ObjectStore.NewQueryDefinition
        queryResultAttributes = tempObjectQueryDefinition.Select
        queryRoles = tempObjectQueryDefinition.Roles

        linkCls = 0
        queryRoles.Add(iTaskClsId, "S")
        queryRoles.Add(linkCls, "L")
        queryResultAttributes.Add("OBJECT_ID", "S", False)
        queryResultAttributes.Add("CLASS_ID", "S", False)
        ' Only OBJECT_ID and CLASS_ID are selected, which is why each child is retrieved again in
        ' full before its values are copied.
        linkObject = srcObject.RetrieveChildren(tempObjectQueryDefinition)

        If linkObject.Count > 0 Then

            ' The parent becomes a non-leaf once it has children. Every copy starts as a leaf, and
            ' its own recursive call clears the flag if it has children.
            desObject.Data.Value("CN_IS_LEAF") = False
            desObject.UpdateEx(smBehavior)
            'Set new object
            For i = 0 To linkObject.Count - 1
                CurIdx += 1

                tempObj = SmSession.ObjectStore.RetrieveObject(linkObject.Item(i).ClassId, linkObject.Item(i).ObjectId)
                Dim newObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject = SmSession.ObjectStore.NewObject(tempObj.ClassId)

                newObject.AddAllAttributes()
                newObject.FillDefaults()
                newNumberSequence = SmSession.ObjectStore.Sequences.ItemByName(GetRealName(SmSession, "PMS_SEQUENCE"))

                newObject.Data.Value(GetRealName(SmSession, "PMS_NAME")) = tempObj.Data.Value(GetRealName(SmSession, "PMS_NAME"))
                newObject.Data.Value("CN_WBS_CODE") = tempObj.Data.Value("CN_WBS_CODE")
                newObject.Data.Value("CN_WEIGHT") = tempObj.Data.Value("CN_WEIGHT")

                newObject.Data.Value("CN_TERM") = tempObj.Data.Value("CN_TERM")


                ' The term is treated as a length in days and sets the end date when the schedule
                ' is shifted.
                step_ = newObject.Data.Value("CN_TERM")

                If ShiftingSchedule = True Then

                    Dim tempStartTime = tempObj.Data.Value("CN_PLAN_START")
                    Dim tempEndTime = tempObj.Data.Value("CN_PLAN_END")

                    Dim temp_start_time, temp_end_time As Date
                    Dim newStartTime As Date
                    Dim newEndTime As Date

                    temp_start_time = CDate(tempStartTime)
                    temp_end_time = CDate(tempEndTime)


                    ' The start moves by the same whole-day Difference as the root. The end is
                    ' then counted inclusively from it: a term of 5 starting on day S ends on day
                    ' S+4.
                    newStartTime = temp_start_time.AddDays(Difference)

                    newEndTime = newStartTime.AddDays(step_ - 1)


                    Dim befSTime = newStartTime
                    Dim befETime = newEndTime
                    Dim dayCnt As Integer = 0

                    Dim sSmsql As String = ""
                    Dim smQueryOffDay As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery
                    Dim smQueryOffDay2 As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery
                    Dim smRecordList As SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecordList
                    Dim smRecount As Integer
                    Dim idx As Double
                    Dim befDate As Date
                    Dim recCnt2 As Integer

                    smQueryOffDay = SmSession.ObjectStore.NewSimpleQuery
                    smQueryOffDay.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.QueryDatabase
                    ' Counts the off days that fall between the shifted start and end, inclusive.
                    sSmsql = " select DESCRIPTION from off_day where ("
                    ' The date text is yyyy-mm-dd hh:mi:ss, whatever the culture's: style 120 reads it on
                    ' SQL Server, and the format given to to_date on Oracle.
                    If SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.dbtMSSQLServer Then
                        sSmsql += " off_day > ="
                        sSmsql = sSmsql & "( convert(datetime, '" & befSTime.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "', 120) ) "
                        sSmsql = sSmsql & " and ( off_day < = convert(datetime, '" & befETime.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "', 120) ))"
                    ElseIf SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.dbtOracle Then
                        sSmsql = sSmsql & " off_day >= to_date('" & befSTime.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "', 'YYYY-MM-DD HH24:MI:SS') "
                        sSmsql = sSmsql & " and off_day <= to_date('" & befETime.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "', 'YYYY-MM-DD HH24:MI:SS'))"
                    End If
                    smQueryOffDay.SelectStatement = sSmsql
                    smQueryOffDay.Run()
                    smRecordList = smQueryOffDay.QueryResult
                    smRecount = smQueryOffDay.QueryResult.RecordCount

                    ' For each of the N off days found, the day N places past the original end is
                    ' checked, giving befETime+1 up to befETime+N. Each of those that is itself an
                    ' off day adds one to dayCnt. newEndTime is put back at the end of each turn.
                    For idx = 1 To smRecount
                        befDate = newEndTime
                        newEndTime = befETime.AddDays(idx)
                        smQueryOffDay2 = SmSession.ObjectStore.NewSimpleQuery
                        smQueryOffDay2.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.QueryDatabase
                        sSmsql = " select DESCRIPTION from off_day where ("
                        sSmsql += " off_day ="
                        If SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.dbtMSSQLServer Then
                            sSmsql = sSmsql & "( convert(datetime, '" & newEndTime.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "', 120) ) )"
                        ElseIf SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.dbtOracle Then
                            sSmsql = sSmsql & " to_date('" & newEndTime.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "', 'YYYY-MM-DD HH24:MI:SS'))"
                        End If
                        smQueryOffDay2.SelectStatement = sSmsql
                        smQueryOffDay2.Run()
                        recCnt2 = smQueryOffDay2.QueryResult.RecordCount
                        dayCnt = dayCnt + recCnt2
                        newEndTime = befDate
                    Next
                    ' For example, with an end of S+4, two off days inside the range, and S+6 also
                    ' an off day, the end becomes S+4+2+1 = S+7.
                    newEndTime = befETime.AddDays(smRecount + dayCnt)

                    ' A Sunday end moves one day later. That day is not checked against off_day.
                    If newEndTime.DayOfWeek = DayOfWeek.Sunday Then
                        newEndTime = newEndTime.AddDays(1)
                    End If
                    newObject.Data.Value("CN_PLAN_START") = newStartTime
                    newObject.Data.Value("CN_PLAN_END") = newEndTime

                Else
                    ' When the root was not shifted, each child keeps its source dates unchanged.
                    newObject.Data.Value("CN_PLAN_START") = tempObj.Data.Value("CN_PLAN_START")
                    newObject.Data.Value("CN_PLAN_END") = tempObj.Data.Value("CN_PLAN_END")
                End If




                newObject.Data.Value("CN_COST") = tempObj.Data.Value("CN_COST")
                newObject.Data.Value("CN_BUDGET") = tempObj.Data.Value("CN_BUDGET")
                newObject.Data.Value("CN_LABOR_COST") = tempObj.Data.Value("CN_LABOR_COST")
                ' Only the task class gets the additional cost and cost type fields.
                If newObject.ClassId = iTaskClsId Then
                    newObject.Data.Value("CN_ADDITIONAL_COST") = tempObj.Data.Value("CN_ADDITIONAL_COST")
                    newObject.Data.Value("CN_COST_TYPE") = tempObj.Data.Value("CN_COST_TYPE")
                End If

                newObject.Data.Value("CN_PROJECT_ID") = TargetProject.ObjectId

                ' Every task in the tree points to the new root schedule through RefPmsId, which
                ' AddAsCopySchedule set before the recursion began.
                newObject.Data.Value("CN_REF_PMS_ID") = RefPmsId

                newObject.Data.Value("CN_IS_LEAF") = True

                newObject.Data.ValueAsString(GetRealName(SmSession, "PMS_ID")) = newNumberSequence.IncrementGlobal
                newObject.InsertEx(smBehavior)

                ObjectCollection.Add(New STObject(newObject.ClassId, newObject.ObjectId, tempObj.ObjectId), tempObj.ObjectId)

                ' The link is made after the insert, because the copy needs its object id to be
                ' linked to desObject.
                newObject.LinkToParentEx(CShort(linkCls), desObject, linkrec, smBehavior)


                Dim smTaskUserSql As String = ""
                Dim smTaskUserQuery As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery
                smTaskUserQuery = SmSession.ObjectStore.NewSimpleQuery
                smTaskUserQuery.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.QueryDatabase
                ' Task users are copied with a single INSERT ... SELECT that reuses the source
                ' rows under the new task id. It runs only when the source task has at least one
                ' row.
                smTaskUserSql = "SELECT CN_RELUSER_ID FROM PMS_TASKUSER A WHERE A.CN_TASK_ID = " + tempObj.ObjectId.ToString()
                smTaskUserQuery.SelectStatement = smTaskUserSql
                smTaskUserQuery.Run()
                If smTaskUserQuery.QueryResult.RecordCount > 0 Then
                    SmSession.DatabaseConnection.ExecSQL("INSERT INTO PMS_TASKUSER SELECT " + newObject.ObjectId.ToString() + " as CN_TASK_ID, CN_RELUSER_ID, CN_PRATE, CN_DELEGATE FROM PMS_TASKUSER WHERE CN_TASK_ID = " + tempObj.ObjectId.ToString())
                End If

                ' Recursing after the insert and link means that grandchildren are linked under a
                ' parent that already exists, and that the parent's CN_IS_LEAF is cleared if it
                ' has children.
                qryResultCode = Sub_Schedule_Create(tempObj, newObject, equ_no, dpLinkId)

            Next
        End If

        Return diReturnCode

    End Function

End Class
