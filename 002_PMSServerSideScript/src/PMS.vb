' Server-side hook handlers for a project-management hierarchy of schedules and tasks. Each
' handler takes the session and the operation's record lists and returns an ErrorCodeEnum. The add
' hooks write an operation marker and object ids into session GlobalData. Before_Add_PMSTree later
' reads that marker to decide whether to skip its link checks. The update hooks check date ranges
' and work out term, labor cost and total cost before the save. After the save they push changes
' upward through Propagation2, or downward through the pms_expand rows that the get_expand_pms
' procedure writes for the current user and session name. The delete hooks expand a subtree and
' remove it deepest first. Before_Delete_PMSTree and After_Delete_PMSTree hand the old parent's
' ids to each other through GlobalData.
Imports SmarTeam.Std
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmartServerHook
Imports System.Runtime.InteropServices
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.SystemConfiguration
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports System.Math
Module PMS

    ''' <summary>
    ''' Runs before an object is added. Only record 0 of FirstPar is examined, so the add is treated
    ''' as a single object. For a Schedule it fills PMS_NAME, a 21-wide string column whose real
    ''' name comes from GetRealName, with "New Schedule". It then marks the operation as
    ''' ADD_SCHEDULE_ROOT and empties the stored parent ids. Any other class only sets the marker
    ''' ADD_SCHEDULE. Before_Add_PMSTree reads that marker. ADD_SCHEDULE makes it skip its parent
    ''' checks, but ADD_SCHEDULE_ROOT is not one of the values it skips on.
    ''' </summary>
    Function Before_Add_PMS(SmSession As Interop.SmarTeam.SmApplic.ISmSession, ClassId As Integer, Operation As Interop.SmarTeam.SmApplic.ISmOperation, Stage As Interop.SmarTeam.SmartServerHook.HookStageEnum, Str As String, FirstPar As Interop.SmarTeam.SmRecList.SmRecordList, SecondPar As Interop.SmarTeam.SmRecList.SmRecordList, ThirdPar As Interop.SmarTeam.SmRecList.SmRecordList) As Interop.SmarTeam.SmartServerHook.ErrorCodeEnum
        Dim ScheduleClassId As Integer = SmSession.MetaInfo.SmClassByName("Schedule").ClassId
        Dim TaskClassId As Integer = SmSession.MetaInfo.SmClassByName("Task").ClassId

        If (FirstPar.GetRecord(0).Value("CLASS_ID") = ScheduleClassId) Then
            ' The value line below runs whichever way the check goes.
            If Not FirstPar.Headers.HeaderExists(GetRealName(SmSession, "PMS_NAME")) Then
                FirstPar.AddHeader(GetRealName(SmSession, "PMS_NAME"), 21, SmDataTypesEnum.dtString)
            End If
            FirstPar.Value(GetRealName(SmSession, "PMS_NAME"), 0) = "New Schedule"
            SmSession.GlobalData.Value("LAST_OPER_NAME") = "ADD_SCHEDULE_ROOT"
            ' The parent ids are reset to empty strings so that values from an earlier operation
            ' in the same session are not left behind.
            SmSession.GlobalData.Value("LAST_OPER_PAR_CLASSID") = ""
            SmSession.GlobalData.Value("LAST_OPER_PAR_OBJECTID") = ""
        Else
            SmSession.GlobalData.Value("LAST_OPER_NAME") = "ADD_SCHEDULE"
        End If

        ' Before the first save, the total cost starts equal to the additional cost. For example,
        ' CN_ADDITIONAL_COST 500 gives CN_COST 500. The CN_COST column is added first, as an
        ' 8-wide numeric, when the incoming record lacks it.
        If FirstPar.GetRecord(0).Headers.HeaderExists("CN_ADDITIONAL_COST") Then
            If Not FirstPar.GetRecord(0).Headers.HeaderExists("CN_COST") Then
                FirstPar.AddHeader("CN_COST", 8, SmDataTypesEnum.dtNumeric)
            End If
            FirstPar.GetRecord(0).Value("CN_COST") = FirstPar.GetRecord(0).Value("CN_ADDITIONAL_COST")

        End If

        ' ThirdPar receives the edited record, including any headers added above.
        ThirdPar.Copy(FirstPar)

        Before_Add_PMS = ErrorCodeEnum.ssOK

    End Function

    ''' <summary>
    ''' Runs after the add. It stores the new object's class and object id in GlobalData. For a
    ''' Schedule it reloads the saved object and sets CN_REF_PMS_ID to its own object id, so a root
    ''' schedule references itself. After_Add_PMSTree later copies this value down to each son that
    ''' is linked under it.
    ''' </summary>
    Function After_Add_PMS(Session As Interop.SmarTeam.SmApplic.ISmSession, ClassId As Integer, Operation As Interop.SmarTeam.SmApplic.ISmOperation, Stage As Interop.SmarTeam.SmartServerHook.HookStageEnum, Str As String, FirstPar As Interop.SmarTeam.SmRecList.SmRecordList, SecondPar As Interop.SmarTeam.SmRecList.SmRecordList, ThirdPar As Interop.SmarTeam.SmRecList.SmRecordList) As Interop.SmarTeam.SmartServerHook.ErrorCodeEnum
        Dim ScheduleClassId As Integer = Session.MetaInfo.SmClassByName("Schedule").ClassId
        Dim RootObject As Interop.SmarTeam.SmApplic.ISmObject

        Session.GlobalData.Value("LAST_OPER_CLASSID") = FirstPar.Value("CLASS_ID", 0)
        Session.GlobalData.Value("LAST_OPER_OBJECTID") = FirstPar.Value("OBJECT_ID", 0)

        If (FirstPar.GetRecord(0).Value("CLASS_ID") = ScheduleClassId) Then

            ' The cloned behavior answers No to confirmations, Yes to link checks, and skips the
            ' authorization check. It also sets InvokeScripts off, so this internal update does
            ' not run the update scripts again.
            Dim RootB As Interop.SmarTeam.SmApplic.ISmBehavior = Session.ObjectStore.DefaultBehavior.Clone
            RootB.ConfirmOperations = ConfirmOperationEnum.AnswerNo
            RootB.CheckLinksOnDelete = CheckLinksOnDeleteEnum.CheckLinksOnDeleteAnswerYes
            RootB.CheckAuthorization = False
            RootB.InvokeScripts = False

            RootObject = Session.ObjectStore.RetrieveObject(FirstPar.GetRecord(0).Value("CLASS_ID"), FirstPar.GetRecord(0).Value("OBJECT_ID"))
            ' A missing object stops the hook with a translated message, falling back to the
            ' English default text.
            If RootObject Is Nothing Then Throw New Exception(MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "COMMON.MSG1", "Can't retrieve object."))
            ' For example, a new schedule with object id 1200 gets CN_REF_PMS_ID 1200.
            RootObject.Data.Value("CN_REF_PMS_ID") = RootObject.ObjectId
            RootObject.UpdateEx(RootB)
        End If

        After_Add_PMS = ErrorCodeEnum.ssOK

    End Function

    ''' <summary>
    ''' Runs before an update of any class in the hierarchy. For every class it clamps negative
    ''' progress and checks that each start date is not after its end date. For Task objects only,
    ''' it also recomputes CN_TERM, CN_LABOR_COST and CN_COST, and copies the result into ThirdPar.
    ''' FirstPar may carry only some columns. For any column it lacks, the value stored on the
    ''' object loaded here as CurTask is used instead.
    ''' </summary>
    Function Before_Update_PMS(SmSession As Interop.SmarTeam.SmApplic.ISmSession, ClassId As Integer, Operation As Interop.SmarTeam.SmApplic.ISmOperation, Stage As Interop.SmarTeam.SmartServerHook.HookStageEnum, Str As String, FirstPar As Interop.SmarTeam.SmRecList.SmRecordList, SecondPar As Interop.SmarTeam.SmRecList.SmRecordList, ThirdPar As Interop.SmarTeam.SmRecList.SmRecordList) As Interop.SmarTeam.SmartServerHook.ErrorCodeEnum
        Dim CurTask As Interop.SmarTeam.SmApplic.ISmObject
        CurTask = SmSession.ObjectStore.RetrieveObject(FirstPar.GetRecord(0).Value("CLASS_ID"), FirstPar.GetRecord(0).Value("OBJECT_ID"))

        ' Negative progress is clamped only when the update sends CN_PROGRESS. For example, -10
        ' becomes 0.
        If FirstPar.GetRecord(0).Headers.HeaderExists("CN_PROGRESS") AndAlso FirstPar.GetRecord(0).Value("CN_PROGRESS") < 0 Then
            FirstPar.GetRecord(0).Value("CN_PROGRESS") = 0
        End If

        ' Each of the four dates comes from the update when present, otherwise from the stored
        ' object. A change to the end date alone is therefore checked against the stored start
        ' date.
        Dim col_plan_end, col_plan_start, col_result_end, col_result_start As Object

        If FirstPar.GetRecord(0).Headers.HeaderExists("CN_PLAN_START") Then
            col_plan_start = FirstPar.GetRecord(0).Value("CN_PLAN_START")
        Else
            col_plan_start = CurTask.Value("CN_PLAN_START")
        End If

        If FirstPar.GetRecord(0).Headers.HeaderExists("CN_PLAN_END") Then
            col_plan_end = FirstPar.GetRecord(0).Value("CN_PLAN_END")
        Else
            col_plan_end = CurTask.Value("CN_PLAN_END")
        End If

        If FirstPar.GetRecord(0).Headers.HeaderExists("CN_RESULT_START") Then
            col_result_start = FirstPar.GetRecord(0).Value("CN_RESULT_START")
        Else
            col_result_start = CurTask.Value("CN_RESULT_START")
        End If

        If FirstPar.GetRecord(0).Headers.HeaderExists("CN_RESULT_END") Then
            col_result_end = FirstPar.GetRecord(0).Value("CN_RESULT_END")
        Else
            col_result_end = CurTask.Value("CN_RESULT_END")
        End If

        ' A start date later than its end date, for either the plan pair or the result pair,
        ' throws and aborts the update. The translated message is followed by " : ".
        If col_plan_start > col_plan_end Then Throw New Exception(MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "Error", "End date can not be earlier than start date") + " : ")
        If col_result_start > col_result_end Then Throw New Exception(MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "Error", "End date can not be earlier than start date") + " : ")

        ' Everything from here to the end of the block applies only to Task objects.
        If FirstPar.Value("CLASS_ID", 0) = SmSession.MetaInfo.SmClassByName("Task").ClassId Then

            ' CN_TERM is set to the duration GetDuration returns between the resolved plan start
            ' and plan end. The DB owner is passed along.
            If Not FirstPar.GetRecord(0).Headers.HeaderExists("CN_TERM") Then FirstPar.AddHeader("CN_TERM", 8, SmDataTypesEnum.dtNumeric)
            FirstPar.GetRecord(0).Value("CN_TERM") = GetDuration(SmSession, CDate(col_plan_start), CDate(col_plan_end), GetDBOwner(SmSession))

            ' Selects the users assigned to this task, joined to the users table for their daily
            ' rate together with the assignment's CN_PRATE.
            Dim sq As Interop.SmarTeam.SmApplic.ISmSimpleQuery
            sq = SmSession.ObjectStore.NewSimpleQuery
            sq.RunQueryMode = RunQueryModeEnum.QueryDatabase

            Dim str_sel As String
            Dim i As Integer
            ' The two SQL texts differ only in the string concatenation operator used to prefix
            ' the login with 'L': '+' for SQL Server, '||' for Oracle. Any other database type
            ' throws.
            If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
                str_sel = "select a.cn_reluser_id, 'L' + b.login login ,b.cn_korean_name, b.first_name, b.last_name, b.user_title, b.user_division, b.cn_daily_rate, a.cn_prate, a.cn_delegate"
                str_sel = str_sel + " from pms_taskuser a, users b"
                str_sel = str_sel & " where cn_task_id = " & CurTask.ObjectId
                str_sel = str_sel + " and a.cn_reluser_id = b.object_id"

            ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
                str_sel = "select a.cn_reluser_id, 'L' || b.login login ,b.cn_korean_name, b.first_name, b.last_name, b.user_title, b.user_division, b.cn_daily_rate, a.cn_prate, a.cn_delegate"
                str_sel = str_sel + " from pms_taskuser a, users b"
                str_sel = str_sel & " where cn_task_id = " & CurTask.ObjectId
                str_sel = str_sel + " and a.cn_reluser_id = b.object_id"
            Else
                Throw New Exception("SmartProject supports Oracle ans MS SQL Server only")
            End If

            sq.SelectStatement = str_sel
            sq.Run()

            ' Labor cost is rebuilt only when the task has at least one assigned user. With no
            ' users, CN_LABOR_COST is left alone, and the cost step below uses the sent or stored
            ' value.
            If sq.QueryResult.recordcount > 0 Then
                Dim dur As Integer

                ' Four branches choose where the actual dates come from, based on which result
                ' headers the update carries. Both from the update, start from the update with the
                ' stored end, end from the update with the stored start, or both stored. In every
                ' branch the sum is skipped when either date is Nothing.
                If FirstPar.GetRecord(0).Headers.HeaderExists("CN_RESULT_START") And FirstPar.GetRecord(0).Headers.HeaderExists("CN_RESULT_END") Then
                    If Not (FirstPar.GetRecord(0).ValueAsString("CN_RESULT_START") Is Nothing Or FirstPar.GetRecord(0).ValueAsString("CN_RESULT_END") Is Nothing) Then
                        dur = GetDuration(SmSession, FirstPar.GetRecord(0).Value("CN_RESULT_START"), FirstPar.GetRecord(0).Value("CN_RESULT_END"), GetDBOwner(SmSession))
                        If Not FirstPar.GetRecord(0).Headers.HeaderExists("CN_LABOR_COST") Then FirstPar.AddHeader("CN_LABOR_COST", 8, SmDataTypesEnum.dtNumeric)
                        ' The sum is reset to 0 first, so the result is rebuilt from scratch
                        ' rather than added to the previous cost.
                        FirstPar.GetRecord(0).Value("CN_LABOR_COST") = 0

                        ' Each user adds dur × stored task progress × CN_PRATE × CN_DAILY_RATE /
                        ' 10000. For example, dur 10, progress 50, prate 40 and daily rate 300
                        ' give 10·50·40·300/10000 = 600. Two such users give 1200. Progress is
                        ' read from CurTask, the stored task. A progress value sent in this same
                        ' update is therefore not used in this sum.
                        For i = 0 To sq.QueryResult.recordcount - 1
                            ' The test uses the resolved col_result dates, so it gives the same
                            ' answer for every user. Either all users are summed or none are.
                            If col_result_start > Date.MinValue Or col_result_end > Date.MinValue Then
                                FirstPar.GetRecord(0).Value("CN_LABOR_COST") += dur * CurTask.Value("CN_PROGRESS") * sq.QueryResult.ValueAsString("CN_PRATE", i) * sq.QueryResult.ValueAsString("CN_DAILY_RATE", i) / 10000
                            End If
                        Next
                    End If
                ElseIf FirstPar.GetRecord(0).Headers.HeaderExists("CN_RESULT_START") Then
                    ' Actual start from the update, actual end from the stored task. Otherwise the
                    ' same as the branch above.
                    If Not (FirstPar.GetRecord(0).ValueAsString("CN_RESULT_START") Is Nothing Or CurTask.Data.ValueAsString("CN_RESULT_END") Is Nothing) Then
                        dur = GetDuration(SmSession, FirstPar.GetRecord(0).Value("CN_RESULT_START"), CurTask.Data.Value("CN_RESULT_END"), GetDBOwner(SmSession))
                        If Not FirstPar.GetRecord(0).Headers.HeaderExists("CN_LABOR_COST") Then FirstPar.AddHeader("CN_LABOR_COST", 8, SmDataTypesEnum.dtNumeric)
                        FirstPar.GetRecord(0).Value("CN_LABOR_COST") = 0

                        For i = 0 To sq.QueryResult.recordcount - 1
                            If col_result_start > Date.MinValue Or col_result_end > Date.MinValue Then
                                FirstPar.GetRecord(0).Value("CN_LABOR_COST") += dur * CurTask.Value("CN_PROGRESS") * sq.QueryResult.ValueAsString("CN_PRATE", i) * sq.QueryResult.ValueAsString("CN_DAILY_RATE", i) / 10000
                            End If
                        Next
                    End If
                ElseIf FirstPar.GetRecord(0).Headers.HeaderExists("CN_RESULT_END") Then
                    ' Stored actual start, actual end from the update. Otherwise the same as the
                    ' branches above.
                    If Not (CurTask.Data.ValueAsString("CN_RESULT_START") Is Nothing Or FirstPar.GetRecord(0).ValueAsString("CN_RESULT_END") Is Nothing) Then
                        dur = GetDuration(SmSession, CurTask.Data.Value("CN_RESULT_START"), FirstPar.GetRecord(0).Value("CN_RESULT_END"), GetDBOwner(SmSession))
                        If Not FirstPar.GetRecord(0).Headers.HeaderExists("CN_LABOR_COST") Then FirstPar.AddHeader("CN_LABOR_COST", 8, SmDataTypesEnum.dtNumeric)
                        FirstPar.GetRecord(0).Value("CN_LABOR_COST") = 0

                        For i = 0 To sq.QueryResult.recordcount - 1
                            If col_result_start > Date.MinValue Or col_result_end > Date.MinValue Then
                                FirstPar.GetRecord(0).Value("CN_LABOR_COST") += dur * CurTask.Value("CN_PROGRESS") * sq.QueryResult.ValueAsString("CN_PRATE", i) * sq.QueryResult.ValueAsString("CN_DAILY_RATE", i) / 10000
                            End If
                        Next
                    End If
                Else
                    ' Neither actual date is in the update, so both come from the stored task.
                    If Not (CurTask.Data.Value("CN_RESULT_START") Is Nothing Or CurTask.Data.Value("CN_RESULT_END") Is Nothing) Then
                        dur = GetDuration(SmSession, CurTask.Data.Value("CN_RESULT_START"), CurTask.Data.Value("CN_RESULT_END"), GetDBOwner(SmSession))
                        If Not FirstPar.GetRecord(0).Headers.HeaderExists("CN_LABOR_COST") Then FirstPar.AddHeader("CN_LABOR_COST", 8, SmDataTypesEnum.dtNumeric)
                        FirstPar.GetRecord(0).Value("CN_LABOR_COST") = 0

                        For i = 0 To sq.QueryResult.recordcount - 1
                            If col_result_start > Date.MinValue Or col_result_end > Date.MinValue Then
                                FirstPar.GetRecord(0).Value("CN_LABOR_COST") += dur * CurTask.Value("CN_PROGRESS") * sq.QueryResult.ValueAsString("CN_PRATE", i) * sq.QueryResult.ValueAsString("CN_DAILY_RATE", i) / 10000
                            End If
                        Next
                    End If
                End If
            End If

            ' The user query result is cleared and the query released before the total cost is
            ' worked out.
            sq.QueryResult.Clear()
            sq = Nothing

            Dim r As String
            r = ""

            ' CN_COST = labor cost + additional cost. Each part comes from the update when
            ' present, otherwise from the stored task. For example, labor 600 from the sum above
            ' with additional 200 stored gives 800.
            If Not FirstPar.GetRecord(0).Headers.HeaderExists("CN_COST") Then
                FirstPar.AddHeader("CN_COST", 8, SmDataTypesEnum.dtNumeric)
            End If

            If Not FirstPar.GetRecord(0).Headers.HeaderExists("CN_ADDITIONAL_COST") Then
                ' When only the stored additional cost is used, a negative value is set to 0 in
                ' the in-memory copy of CurTask, which this hook never saves. For example, stored
                ' labor 1000 with stored additional -50 gives CN_COST 1000.
                If CurTask.Data.Value("CN_ADDITIONAL_COST") < 0 Then CurTask.Data.Value("CN_ADDITIONAL_COST") = 0
                If Not FirstPar.GetRecord(0).Headers.HeaderExists("CN_LABOR_COST") Then
                    FirstPar.GetRecord(0).Value("CN_COST") = CurTask.Data.Value("CN_LABOR_COST") + CurTask.Data.Value("CN_ADDITIONAL_COST")
                Else
                    FirstPar.GetRecord(0).Value("CN_COST") = FirstPar.GetRecord(0).Value("CN_LABOR_COST") + CurTask.Data.Value("CN_ADDITIONAL_COST")
                End If
            Else
                ' A negative additional cost sent in the update is set to 0 in FirstPar itself, so
                ' the clamped value is saved with the update.
                If FirstPar.GetRecord(0).Value("CN_ADDITIONAL_COST") < 0 Then FirstPar.GetRecord(0).Value("CN_ADDITIONAL_COST") = 0
                If Not FirstPar.GetRecord(0).Headers.HeaderExists("CN_LABOR_COST") Then
                    FirstPar.GetRecord(0).Value("CN_COST") = CurTask.Data.Value("CN_LABOR_COST") + FirstPar.GetRecord(0).Value("CN_ADDITIONAL_COST")
                Else
                    FirstPar.GetRecord(0).Value("CN_COST") = FirstPar.GetRecord(0).Value("CN_LABOR_COST") + FirstPar.GetRecord(0).Value("CN_ADDITIONAL_COST")
                End If
            End If

            ' ThirdPar receives the record with CN_TERM, CN_LABOR_COST and CN_COST. This happens
            ' only for Task objects.
            ThirdPar.Copy(FirstPar)
        End If
        Before_Update_PMS = ErrorCodeEnum.ssOK
    End Function

    ''' <summary>
    ''' Runs after a task update. It reloads the task and passes it to Propagation2, and that call's
    ''' result becomes the hook's result. Remove_Temp_Record runs afterward.
    ''' </summary>
    Function After_Update_Task(SmSession As Interop.SmarTeam.SmApplic.ISmSession, ClassId As Integer, Operation As Interop.SmarTeam.SmApplic.ISmOperation, Stage As Interop.SmarTeam.SmartServerHook.HookStageEnum, Str As String, FirstPar As Interop.SmarTeam.SmRecList.SmRecordList, SecondPar As Interop.SmarTeam.SmRecList.SmRecordList, ThirdPar As Interop.SmarTeam.SmRecList.SmRecordList) As Interop.SmarTeam.SmartServerHook.ErrorCodeEnum
        Dim curObj As Interop.SmarTeam.SmApplic.ISmObject

        curObj = SmSession.ObjectStore.RetrieveObject(FirstPar.Value("CLASS_ID", 0), FirstPar.Value("OBJECT_ID", 0))
        After_Update_Task = Propagation2(SmSession, curObj, curObj.ClassId)
        Remove_Temp_Record(SmSession)
    End Function

    ''' <summary>
    ''' Runs after a schedule update. First get_expand_pms is called with the schedule id, user id
    ''' and session name, which fills the pms_expand rows that the later statements read by
    ''' current_id and session_name. A changed CN_PROJECT_ID or CN_REF_PMS_ID is then written to
    ''' every expanded object by plain SQL on the class table. Last, the session's pms_expand rows
    ''' are deleted. The return value reflects the last guarded statement that ran.
    ''' </summary>
    Function After_Update_Schedule(SmSession As Interop.SmarTeam.SmApplic.ISmSession, ClassId As Integer, Operation As Interop.SmarTeam.SmApplic.ISmOperation, Stage As Interop.SmarTeam.SmartServerHook.HookStageEnum, Str As String, FirstPar As Interop.SmarTeam.SmRecList.SmRecordList, SecondPar As Interop.SmarTeam.SmRecList.SmRecordList, ThirdPar As Interop.SmarTeam.SmRecList.SmRecordList) As Interop.SmarTeam.SmartServerHook.ErrorCodeEnum
        Dim b As Interop.SmarTeam.SmApplic.ISmBehavior = SmSession.ObjectStore.DefaultBehavior.Clone
        b.CheckAuthorization = True
        b.ConfirmOperations = Interop.SmarTeam.SmApplic.ConfirmOperationEnum.AnswerNo

        Dim strSQL As String = Nothing

        If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
            strSQL = "exec get_expand_pms " & FirstPar.GetRecord(0).Value("OBJECT_ID") & ","
            strSQL += SmSession.UserMetaInfo.UserId & ","
            ' Single quotes in the session name are doubled so the name stays one SQL string
            ' literal. For example, a'b becomes 'a''b'.
            strSQL += "'" & Replace(SmSession.SessionName, "'", "''") & "'"

        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
            strSQL = "call get_expand_pms (" & FirstPar.GetRecord(0).Value("OBJECT_ID") & ","
            strSQL += SmSession.UserMetaInfo.UserId & ","
            strSQL += "'" & Replace(SmSession.SessionName, "'", "''") & "')"
        End If

        ' Each successful statement is committed at once. On failure the result becomes
        ' ssGeneralError, but the later statements still run.
        If SmSession.DatabaseConnection.ExecSQL3(strSQL) = DatabaseOperationResultEnum.Success Then
            After_Update_Schedule = ErrorCodeEnum.ssOK
            SmSession.DatabaseConnection.TransactionCommit()
        Else
            After_Update_Schedule = ErrorCodeEnum.ssGeneralError
        End If

        If FirstPar.GetRecord(0).Headers.HeaderExists("CN_PROJECT_ID") Then
            ' The table is that of the class whose name GetRealName returns for "PMS_CLASS". Every
            ' object listed as a son in this session's pms_expand rows gets the schedule's new
            ' project id.
            strSQL = "update " + SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_CLASS")).TableName + " set CN_PROJECT_ID = " + CStr(FirstPar.GetRecord(0).Value("CN_PROJECT_ID"))
            strSQL = strSQL + " where object_id in"
            strSQL = strSQL + " (select son_object_id from pms_expand"
            strSQL = strSQL & " where current_id = " & SmSession.UserMetaInfo.UserId
            strSQL = strSQL & " and session_name = '" & Replace(SmSession.SessionName, "'", "''") & "')"
            If SmSession.DatabaseConnection.ExecSQL3(strSQL) = DatabaseOperationResultEnum.Success Then
                After_Update_Schedule = ErrorCodeEnum.ssOK
                SmSession.DatabaseConnection.TransactionCommit()
            Else
                After_Update_Schedule = ErrorCodeEnum.ssGeneralError
            End If
        End If

        ' The same downward write as above, for the reference id.
        If FirstPar.GetRecord(0).Headers.HeaderExists("CN_REF_PMS_ID") Then
            strSQL = "update " & SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_CLASS")).TableName + " set "
            strSQL = strSQL + "CN_REF_PMS_ID = " + CStr(FirstPar.GetRecord(0).Value("CN_REF_PMS_ID"))
            strSQL = strSQL + " where object_id in"
            strSQL = strSQL + " (select son_object_id from pms_expand"
            strSQL = strSQL & " where current_id = " & SmSession.UserMetaInfo.UserId
            strSQL = strSQL & " and session_name = '" & Replace(SmSession.SessionName, "'", "''") & "')"
            If SmSession.DatabaseConnection.ExecSQL3(strSQL) = DatabaseOperationResultEnum.Success Then
                After_Update_Schedule = ErrorCodeEnum.ssOK
                SmSession.DatabaseConnection.TransactionCommit()
            Else
                After_Update_Schedule = ErrorCodeEnum.ssGeneralError
            End If
        End If

        ' This cleanup runs whatever the earlier outcome was. Its result is not checked and does
        ' not change the return value.
        strSQL = "delete from pms_expand where current_id = " & SmSession.UserMetaInfo.UserId
        strSQL = strSQL & " and session_name = '" & Replace(SmSession.SessionName, "'", "''") & "'"
        SmSession.DatabaseConnection.ExecSQL3(strSQL)

        SmSession.DatabaseConnection.TransactionCommit()

    End Function

    ''' <summary>
    ''' Deletes a whole schedule tree under RootObject. The tree is expanded into pms_expand and the
    ''' rows are read back by descending ilevel. Each retrievable object is deleted with its
    ''' children, and the root goes last after being removed from the desktop. The behavior answers
    ''' No to confirmations and Yes to link checks, and skips authorization and scripts. The
    ''' function always returns 0. It leaves its pms_expand rows in place, and Instead_Delete_PMS
    ''' deletes them after the call.
    ''' </summary>
    Function RemoveSchedule(ByRef SmSession As Interop.SmarTeam.SmApplic.ISmSession, ByRef RootObject As Interop.SmarTeam.SmApplic.ISmObject) As Integer
        Dim ObjToDelB As Interop.SmarTeam.SmApplic.ISmBehavior
        ObjToDelB = SmSession.ObjectStore.DefaultBehavior.Clone
        ObjToDelB.ConfirmOperations = Interop.SmarTeam.SmApplic.ConfirmOperationEnum.AnswerNo
        ObjToDelB.CheckLinksOnDelete = Interop.SmarTeam.SmApplic.CheckLinksOnDeleteEnum.CheckLinksOnDeleteAnswerYes
        ObjToDelB.CheckAuthorization = False
        ObjToDelB.InvokeScripts = False

        Dim SonClassId As Integer
        Dim i As Integer
        Dim ObjToDel As Interop.SmarTeam.SmApplic.ISmObject
        Dim r As Integer
        Dim obj_id As Long
        Dim str_sql As String
        Dim ResID As Integer

        Dim taskClassId As Integer = SmSession.MetaInfo.SmClassByName("Task").ClassId

        Dim sq As Interop.SmarTeam.SmApplic.ISmSimpleQuery
        sq = SmSession.ObjectStore.NewSimpleQuery

        sq.RunQueryMode = Interop.SmarTeam.SmApplic.RunQueryModeEnum.QueryDatabase

        'select linked records in such order: children, last children, root project; this needed to eliminate deletion errors (link check on delete etc.)
        If SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.dbtMSSQLServer Then
            str_sql = "exec get_expand_pms " & RootObject.ObjectId & ","
            str_sql = str_sql & SmSession.UserMetaInfo.UserId & ","
            str_sql = str_sql & "'" & Replace(SmSession.SessionName, "'", "''") & "'"
        ElseIf SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.dbtOracle Then
            str_sql = "call get_expand_pms (" & RootObject.ObjectId & ","
            str_sql = str_sql & SmSession.UserMetaInfo.UserId & ","
            str_sql = str_sql & "'" & Replace(SmSession.SessionName, "'", "''") & "')"
        Else
            Throw New Exception("SmartProject supports Oracle ans MS SQL Server only")
        End If

        ResID = SmSession.DatabaseConnection.ExecSQL3(str_sql)
        ' The commit follows the procedure call before the expanded rows are read back.
        SmSession.DatabaseConnection.TransactionCommit()

        ' Both database types use the same select. Sorting by ilevel descending handles the
        ' highest ilevel first. For example, rows at ilevel 3, 1 and 2 are processed in the order
        ' 3, 2, 1.
        If SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.dbtMSSQLServer Then
            str_sql = "select son_object_id, son_class_id from pms_expand"
            str_sql = str_sql & " where current_id = " & SmSession.UserMetaInfo.UserId
            str_sql = str_sql & " and session_name = '" & Replace(SmSession.SessionName, "'", "''") & "'"
            str_sql = str_sql + " order by ilevel desc"
        ElseIf SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.dbtOracle Then
            str_sql = "select son_object_id, son_class_id from pms_expand"
            str_sql = str_sql & " where current_id = " & SmSession.UserMetaInfo.UserId
            str_sql = str_sql & " and session_name = '" & Replace(SmSession.SessionName, "'", "''") & "'"
            str_sql = str_sql + " order by ilevel desc"
        End If

        sq.SelectStatement = str_sql
        sq.Run()
        r = sq.QueryResult.RecordCount

        If r > 0 Then
            For i = 0 To r - 1
                SonClassId = sq.QueryResult.Value("SON_CLASS_ID", i)
                obj_id = sq.QueryResult.Value("SON_OBJECT_ID", i)
                ObjToDel = SmSession.ObjectStore.RetrieveObject(SonClassId, obj_id)
                ' Rows whose object can no longer be retrieved are skipped. That can happen when
                ' an earlier row's DeleteChildrenEx has already removed the object.
                If ObjToDel Is Nothing Then
                    Continue For
                End If

                ' A task's user-assignment rows and its prectask rows are removed by SQL before
                ' the task object is deleted. Prectask rows are matched when the task appears in
                ' either of their two task columns.
                If SonClassId = taskClassId Then
                    str_sql = "delete from pms_taskuser where cn_task_id = " & obj_id
                    If SmSession.DatabaseConnection.ExecSQL3(str_sql) = DatabaseOperationResultEnum.Success Then
                        SmSession.DatabaseConnection.TransactionCommit()
                    End If

                    str_sql = "delete from pms_prectask where cn_task_id = " & obj_id & " or cn_reltask_id = " & obj_id
                    If SmSession.DatabaseConnection.ExecSQL3(str_sql) = DatabaseOperationResultEnum.Success Then
                        SmSession.DatabaseConnection.TransactionCommit()
                    End If
                End If

                ' Children are deleted first, then the object itself, both with the same behavior.
                ObjToDel.DeleteChildrenEx(0, ObjToDelB)
                ObjToDel.DeleteEx(ObjToDelB)
            Next i
            sq.QueryResult.Clear()
        End If

        ' The root is handled only after every expanded row, matching the deepest-first order.
        RootObject.DeleteChildrenEx(0, ObjToDelB)
        RootObject.RemoveFromDesktopEx(ObjToDelB)

        RootObject.DeleteEx(ObjToDelB)

        RemoveSchedule = 0
    End Function

    ''' <summary>
    ''' Runs in place of the platform's delete. The object is built from the record and refreshed.
    ''' When its class's superclass is PMS, pms_tree is asked how many sons it has. With at least
    ''' one son, RemoveSchedule deletes the tree, but only in server mode, and the session's
    ''' pms_expand rows are then cleared. Outside server mode such an object stays in place. An
    ''' object with no sons is deleted directly, with the authorization check on.
    ''' </summary>
    Function Instead_Delete_PMS(SmSession As Interop.SmarTeam.SmApplic.ISmSession, ClassId As Integer, Operation As Interop.SmarTeam.SmApplic.ISmOperation, Stage As Interop.SmarTeam.SmartServerHook.HookStageEnum, Str As String, FirstPar As Interop.SmarTeam.SmRecList.SmRecordList, SecondPar As Interop.SmarTeam.SmRecList.SmRecordList, ThirdPar As Interop.SmarTeam.SmRecList.SmRecordList) As Interop.SmarTeam.SmartServerHook.ErrorCodeEnum
        Dim b As Interop.SmarTeam.SmApplic.ISmBehavior = SmSession.ObjectStore.DefaultBehavior.Clone
        b.CheckAuthorization = True
        b.CheckLinksOnDelete = CheckLinksOnDeleteEnum.CheckLinksOnDeleteAnswerYes
        b.ConfirmOperations = ConfirmOperationEnum.AnswerNo
        b.InvokeScripts = False

        Dim PMSObj As Interop.SmarTeam.SmApplic.ISmObject
        Dim strSQL As String

        PMSObj = SmSession.ObjectStore.ObjectFromData(FirstPar.GetRecord(0), True)
        If PMSObj Is Nothing Then Throw New Exception("Failed to create object")
        PMSObj.Retrieve()

        Dim sq As Interop.SmarTeam.SmApplic.ISmSimpleQuery
        sq = SmSession.ObjectStore.NewSimpleQuery
        sq.RunQueryMode = Interop.SmarTeam.SmApplic.RunQueryModeEnum.QueryDatabase

        If PMSObj.SmClass.SuperClassId = SmSession.MetaInfo.SmClassByName("PMS").ClassId Then
            strSQL = "select count(son_object_id) as cnt from pms_tree"
            strSQL += " where par_object_id = " & PMSObj.ObjectId
        End If

        sq.SelectStatement = strSQL
        sq.Run()
        If sq.QueryResult.Value("CNT", 0) > 0 Then 'If what we try to delete is PMS, remove its children (schedules etc) and expanded records
            If SmSession.Engine.ServerMode Then
                RemoveSchedule(SmSession, PMSObj)
            End If

            ' This clears the rows that get_expand_pms wrote during RemoveSchedule, since
            ' RemoveSchedule does not delete them itself.
            strSQL = "delete from pms_expand"
            strSQL = strSQL & " where current_id = " & SmSession.UserMetaInfo.UserId
            strSQL = strSQL & " and session_name = '" & Replace(SmSession.SessionName, "'", "''") & "'"
            Dim ResID As Integer = SmSession.DatabaseConnection.ExecSQL3(strSQL)

            SmSession.DatabaseConnection.TransactionCommit()
        Else
            ' The behavior used here keeps CheckAuthorization on, unlike the one in
            ' RemoveSchedule.
            PMSObj.DeleteEx(b)
        End If

        Instead_Delete_PMS = ErrorCodeEnum.ssOK
    End Function

    ''' <summary>
    ''' Runs before a lifecycle operation. The object is built from the record and refreshed. If
    ''' IsLastRevision, called with "Life Cycle", returns 1, the operation is refused. Otherwise
    ''' FirstPar is copied into ThirdPar and the hook returns ssOK.
    ''' </summary>
    Function Before_Lifecycle_PMS(SmSession As Interop.SmarTeam.SmApplic.ISmSession, ClassId As Integer, Operation As Interop.SmarTeam.SmApplic.ISmOperation, Stage As Interop.SmarTeam.SmartServerHook.HookStageEnum, Str As String, FirstPar As Interop.SmarTeam.SmRecList.SmRecordList, SecondPar As Interop.SmarTeam.SmRecList.SmRecordList, ThirdPar As Interop.SmarTeam.SmRecList.SmRecordList) As Interop.SmarTeam.SmartServerHook.ErrorCodeEnum
        Dim sq As Interop.SmarTeam.SmApplic.ISmSimpleQuery
        sq = SmSession.ObjectStore.NewSimpleQuery
        sq.RunQueryMode = Interop.SmarTeam.SmApplic.RunQueryModeEnum.QueryDatabase

        Dim CurObj As Interop.SmarTeam.SmApplic.ISmObject

        CurObj = SmSession.ObjectStore.ObjectFromData(FirstPar.GetRecord(0), True)
        CurObj.Retrieve()

        If IsLastRevision(SmSession, CurObj, "Life Cycle") = 1 Then
            Throw New Exception("Current object is not last revision. Please check revision.")
        End If
        ThirdPar.Copy(FirstPar)
        Before_Lifecycle_PMS = ErrorCodeEnum.ssOK

    End Function

    ''' <summary>
    ''' Runs after a lifecycle operation on a Task. It copies user assignments from the earlier
    ''' revision to the new object. The self join matches the object b whose PMS_ID equals the new
    ''' object a's and whose revision equals a's par_revision. For example, new task 900 with
    ''' par_revision 2 receives the assignments of the task sharing its PMS_ID at revision 2, with
    ''' cn_task_id set to 900.
    ''' </summary>
    Function After_LifeCycle_PMS(SmSession As Interop.SmarTeam.SmApplic.ISmSession, ClassId As Integer, Operation As Interop.SmarTeam.SmApplic.ISmOperation, Stage As Interop.SmarTeam.SmartServerHook.HookStageEnum, Str As String, FirstPar As Interop.SmarTeam.SmRecList.SmRecordList, SecondPar As Interop.SmarTeam.SmRecList.SmRecordList, ThirdPar As Interop.SmarTeam.SmRecList.SmRecordList) As Interop.SmarTeam.SmartServerHook.ErrorCodeEnum
        Dim sq As Interop.SmarTeam.SmApplic.ISmSimpleQuery
        sq = SmSession.ObjectStore.NewSimpleQuery
        sq.RunQueryMode = Interop.SmarTeam.SmApplic.RunQueryModeEnum.QueryDatabase

        Dim sql_select, tableName As String

        Dim b As Interop.SmarTeam.SmApplic.ISmBehavior = SmSession.ObjectStore.DefaultBehavior.Clone
        b.CheckAuthorization = False
        b.ConfirmOperations = Interop.SmarTeam.SmApplic.ConfirmOperationEnum.AnswerNo
        b.InvokeScripts = False

        Dim taskClassId As Short = SmSession.MetaInfo.SmClassByName("Task").ClassId
        Dim schClassId As Short = SmSession.MetaInfo.SmClassByName("Schedule").ClassId
        ' Both sides of the self join use this table, chosen by GetRealName for "PMS_CLASS".
        tableName = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_CLASS")).TableName

        If taskClassId = FirstPar.GetRecord(0).Value("CLASS_ID") Then
            sql_select = "select count(*) user_count from pms_taskuser "
            Dim ResID As DatabaseOperationResultEnum
            sql_select += " where cn_task_id in ( select b.object_id from " + tableName + " a, " + tableName + " b"
            sql_select += " where a.object_id = " & FirstPar.GetRecord(0).Value("OBJECT_ID")
            sql_select += " and a." + GetRealName(SmSession, "PMS_ID") + " = b." + GetRealName(SmSession, "PMS_ID") + " and a.par_revision = b.revision) "

            sq.SelectStatement = sql_select
            sq.Run()
            ' The insert runs only when the earlier revision has at least one assignment. Each
            ' copied row keeps its user, CN_PRATE and CN_DELEGATE.
            If sq.QueryResult.Value("USER_COUNT", 0) > 0 Then

                sql_select = "insert into pms_taskuser (CN_TASK_ID, CN_RELUSER_ID, CN_PRATE, CN_DELEGATE )"
                sql_select += " select " & CStr(FirstPar.GetRecord(0).Value("OBJECT_ID")) & " as cn_task_id , "
                sql_select += " cn_reluser_id, cn_prate, cn_delegate from pms_taskuser"
                sql_select += " where cn_task_id in (select b.object_id from " + tableName + " a, " + tableName + " b"
                sql_select += " where a.object_id = " & FirstPar.GetRecord(0).Value("OBJECT_ID")
                sql_select += " and a." + GetRealName(SmSession, "PMS_ID") + " = b." + GetRealName(SmSession, "PMS_ID") + " and a.par_revision = b.revision) "

                ResID = SmSession.DatabaseConnection.ExecSQL3(sql_select)
                SmSession.DatabaseConnection.TransactionCommit()
            End If
        End If
        ' The query result is cleared for every class, not only for tasks.
        sq.QueryResult.Clear()

        After_LifeCycle_PMS = ErrorCodeEnum.ssOK
        sq = Nothing

    End Function

    ''' <summary>
    ''' Runs before a tree link is added. If the last add in this session was ADD_SCHEDULE or
    ''' ADDASCOPY_SCHEDULE, it returns at once. Otherwise the parent is refused when its STATE is 3
    ''' or 4, or when its CN_PROJECT_ID is negative. LAST_OPER_NAME is not reset here, so the marker
    ''' from the latest add still applies to later link adds in the same session.
    ''' </summary>
    Function Before_Add_PMSTree(SmSession As Interop.SmarTeam.SmApplic.ISmSession, ClassId As Integer, Operation As Interop.SmarTeam.SmApplic.ISmOperation, Stage As Interop.SmarTeam.SmartServerHook.HookStageEnum, Str As String, FirstPar As Interop.SmarTeam.SmRecList.SmRecordList, SecondPar As Interop.SmarTeam.SmRecList.SmRecordList, ThirdPar As Interop.SmarTeam.SmRecList.SmRecordList) As Interop.SmarTeam.SmartServerHook.ErrorCodeEnum
        Dim last_oper As String
        ' An empty marker is kept as an empty string, which matches neither skip value, so the
        ' checks run.
        If SmSession.GlobalData.Value("LAST_OPER_NAME") = "" Then
            last_oper = ""
        Else
            last_oper = SmSession.GlobalData.Value("LAST_OPER_NAME")
        End If
        If last_oper = "ADD_SCHEDULE" Or last_oper = "ADDASCOPY_SCHEDULE" Then
            Before_Add_PMSTree = ErrorCodeEnum.ssOK
            Exit Function
        End If

        Dim PMSParObj As Interop.SmarTeam.SmApplic.ISmObject = SmSession.ObjectStore.RetrieveObject(FirstPar.Value("PAR_CLASS_ID", 0), FirstPar.Value("PAR_OBJECT_ID", 0))
        PMSParObj.Retrieve()

        If CInt(PMSParObj.Data.Value("STATE")) = 3 Then
            Throw New Exception("You cannot change WBS of Released status.")
        End If
        If CInt(PMSParObj.Data.Value("STATE")) = 4 Then
            Throw New Exception("You cannot change WBS of Obsoleted status.")
        End If

        ' A negative project id leads to a message naming the parent by the column GetRealName
        ' returns for "PRJ_NAME".
        If PMSParObj.Data.Value("CN_PROJECT_ID") < 0 Then
            Throw New Exception("No project was retrieved related with " & PMSParObj.Data.ValueAsString(GetRealName(SmSession, "PRJ_NAME")) & ". Please, synchronize project.")
        End If

        Before_Add_PMSTree = ErrorCodeEnum.ssOK
    End Function

    ''' <summary>
    ''' Runs after a tree link is added. The parent is marked as not a leaf and, if it has no
    ''' reference yet, becomes its own reference. SetWbsCode then runs for the pair. The son takes
    ''' the parent's reference and project id. Every other parent link of the son is removed, and
    ''' Propagation2 starts from the son, followed by Remove_Temp_Record.
    ''' </summary>
    Function After_Add_PMSTree(SmSession As Interop.SmarTeam.SmApplic.ISmSession, ClassId As Integer, Operation As Interop.SmarTeam.SmApplic.ISmOperation, Stage As Interop.SmarTeam.SmartServerHook.HookStageEnum, Str As String, FirstPar As Interop.SmarTeam.SmRecList.SmRecordList, SecondPar As Interop.SmarTeam.SmRecList.SmRecordList, ThirdPar As Interop.SmarTeam.SmRecList.SmRecordList) As Interop.SmarTeam.SmartServerHook.ErrorCodeEnum
        Dim b As Interop.SmarTeam.SmApplic.ISmBehavior = SmSession.ObjectStore.DefaultBehavior.Clone
        b.ConfirmOperations = Interop.SmarTeam.SmApplic.ConfirmOperationEnum.AnswerNo
        b.CheckLinksOnDelete = Interop.SmarTeam.SmApplic.CheckLinksOnDeleteEnum.CheckLinksOnDeleteAnswerYes
        b.CheckAuthorization = False
        b.InvokeScripts = False

        Dim strSQL As String

        ' The parent is found from PAR_CLASS_ID with OBJECT_ID1, and the son from SON_CLASS_ID
        ' with OBJECT_ID2, both taken from the link record.
        Dim PMSParObj As Interop.SmarTeam.SmApplic.ISmObject = SmSession.ObjectStore.RetrieveObject(FirstPar.Value("PAR_CLASS_ID", 0), FirstPar.Value("OBJECT_ID1", 0))
        PMSParObj.Retrieve()

        Dim PMSSonObj As Interop.SmarTeam.SmApplic.ISmObject = SmSession.ObjectStore.RetrieveObject(FirstPar.Value("SON_CLASS_ID", 0), FirstPar.Value("OBJECT_ID2", 0))
        PMSSonObj.Retrieve()

        PMSParObj.Data.Value("CN_IS_LEAF") = False

        ' For example, a parent with id 500 and no reference yet gets CN_REF_PMS_ID 500. The son
        ' below then gets 500 as well.
        If PMSParObj.Data.Value("CN_REF_PMS_ID") < 0 Then
            PMSParObj.Data.Value("CN_REF_PMS_ID") = PMSParObj.ObjectId
        End If

        ' The parent is saved before SetWbsCode and the son's update. The son copies the parent's
        ' reference and project from the in-memory parent data.
        PMSParObj.UpdateEx(b)

        SetWbsCode(SmSession, PMSParObj, PMSSonObj)

        PMSSonObj.Data.Value("CN_REF_PMS_ID") = PMSParObj.Data.Value("CN_REF_PMS_ID")
        PMSSonObj.Data.Value("CN_PROJECT_ID") = PMSParObj.Data.Value("CN_PROJECT_ID")
        PMSSonObj.UpdateEx(b)

        Dim tableName As String = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_CLASS")).TableName

        Dim sq As Interop.SmarTeam.SmApplic.ISmSimpleQuery
        sq = SmSession.ObjectStore.NewSimpleQuery
        sq.RunQueryMode = Interop.SmarTeam.SmApplic.RunQueryModeEnum.QueryDatabase

        ' This finds pms_tree rows that link the son to any parent other than the new one. The
        ' join to the class table supplies each old parent's class id, which RetrieveObject needs.
        strSQL = "select a.par_object_id, b.class_id from pms_tree a, " + tableName + " b"
        strSQL = strSQL + " where a.son_object_id = " & PMSSonObj.ObjectId
        strSQL = strSQL + " and a.par_object_id = b.object_id and a.par_object_id <> " & PMSParObj.ObjectId

        sq.SelectStatement = strSQL
        sq.Run()

        Dim i As Integer
        Dim ParObj As Interop.SmarTeam.SmApplic.ISmObject
        Dim RecCount As Integer
        RecCount = sq.QueryResult.RecordCount
        If RecCount > 0 Then
            ' Every parent other than the new one is unlinked from the son.
            For i = 0 To RecCount - 1
                ParObj = SmSession.ObjectStore.RetrieveObject(sq.QueryResult.Value("CLASS_ID", i), sq.QueryResult.Value("PAR_OBJECT_ID", i))
                PMSSonObj.UnlinkParentEx(0, ParObj, b)
            Next
        End If
        sq.QueryResult.Clear()
        sq = Nothing

        ' The son is retrieved again after its update, and this fresh copy is the one passed to
        ' Propagation2.
        Dim CurSonObj As Interop.SmarTeam.SmApplic.ISmObject = SmSession.ObjectStore.RetrieveObject(FirstPar.Value("CLASS_ID2", 0), FirstPar.Value("OBJECT_ID2", 0))

        Propagation2(SmSession, CurSonObj, CurSonObj.ClassId)
        Remove_Temp_Record(SmSession)
    End Function

    ''' <summary>
    ''' Runs before a tree link is deleted. It loads the link row and reads its CLASS_ID1 and
    ''' OBJECT_ID1 to find the parent side. It stores the parent's ids as strings in GlobalData, or
    ''' empty strings when the parent cannot be retrieved. After_Delete_PMSTree needs these ids once
    ''' the link is gone.
    ''' </summary>
    Function Before_Delete_PMSTree(SmSession As Interop.SmarTeam.SmApplic.ISmSession, ClassId As Integer, Operation As Interop.SmarTeam.SmApplic.ISmOperation, Stage As Interop.SmarTeam.SmartServerHook.HookStageEnum, Str As String, FirstPar As Interop.SmarTeam.SmRecList.SmRecordList, SecondPar As Interop.SmarTeam.SmRecList.SmRecordList, ThirdPar As Interop.SmarTeam.SmRecList.SmRecordList) As Interop.SmarTeam.SmartServerHook.ErrorCodeEnum
        Dim CurLink, M1ParObj, LinkObj As Interop.SmarTeam.SmApplic.ISmObject

        CurLink = SmSession.ObjectStore.ObjectFromData(FirstPar.GetRecord(0), True)
        If CurLink Is Nothing Then
            Throw New Exception("Could not retrieve link info. Please, retry or contact the System Admin.")
        End If

        ' The link itself is retrieved by its class and object id so that its parent columns can
        ' be read.
        LinkObj = SmSession.ObjectStore.RetrieveObject(CInt(FirstPar.Value("CLASS_ID", 0)), CLng(FirstPar.Value("OBJECT_ID", 0)))

        M1ParObj = SmSession.ObjectStore.RetrieveObject(CInt(LinkObj.Value("CLASS_ID1")), CLng(LinkObj.Value("OBJECT_ID1")))
        If M1ParObj Is Nothing Then
            SmSession.GlobalData.Value("M1PAR_OBJECT_ID") = ""
        Else
            SmSession.GlobalData.Value("M1PAR_OBJECT_ID") = CStr(M1ParObj.ObjectId)
        End If

        If M1ParObj Is Nothing Then
            SmSession.GlobalData.Value("M1PAR_CLASS_ID") = ""
        Else
            SmSession.GlobalData.Value("M1PAR_CLASS_ID") = CStr(M1ParObj.ClassId)
        End If
    End Function

    Function After_Delete_PMSTree(SmSession As Interop.SmarTeam.SmApplic.ISmSession, ClassId As Integer, Operation As Interop.SmarTeam.SmApplic.ISmOperation, Stage As Interop.SmarTeam.SmartServerHook.HookStageEnum, Str As String, FirstPar As Interop.SmarTeam.SmRecList.SmRecordList, SecondPar As Interop.SmarTeam.SmRecList.SmRecordList, ThirdPar As Interop.SmarTeam.SmRecList.SmRecordList) As Interop.SmarTeam.SmartServerHook.ErrorCodeEnum
        ' This relies on Before_Delete_PMSTree having stored the parent ids in the same
        ' session. An empty id (the parent could not be retrieved) leaves nothing to roll up.
        If SmSession.GlobalData.Value("M1PAR_OBJECT_ID") = "" Then Exit Function
        Dim CurParentObj As Interop.SmarTeam.SmApplic.ISmObject = SmSession.ObjectStore.RetrieveObject(CInt(SmSession.GlobalData.Value("M1PAR_CLASS_ID")), CLng(SmSession.GlobalData.Value("M1PAR_OBJECT_ID")))
        ' The old parent itself is recomputed from the children it keeps, then the levels above it.
        Recalculateduration(SmSession, CurParentObj, GetDBOwner(SmSession))
        Propagation2(SmSession, CurParentObj, CurParentObj.ClassId)
        ' Remove_Temp_Record follows Propagation2 here, as it does in After_Update_Task and
        ' After_Add_PMSTree.
        Remove_Temp_Record(SmSession)
    End Function

End Module
