' Shared helpers for a SmarTeam project-management module: they resolve configured class names and
' tables, roll plan and actual dates, terms and weighted progress up the PMS task tree, compute
' working-day dates, durations and costs through database functions, keep child weights and WBS
' codes in order, and answer revision, link and permission questions. Rollups go through
' Propagation2, which expands the tree for the current session into tn_pms_imp through the
' pms_tree_imp procedure, updates each ancestor in turn, copies the top element's dates into the
' schedule and then calls Remove_Temp_Record. PropagationWeb and Recalculateduration reuse that
' rollup. SQL text is built separately for SQL Server and Oracle, and on SQL Server the database
' functions are qualified with the owner that GetDBOwner returns. SQL writes are committed
' statement by statement through the session's connection.
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic

Friend Module CommonModule2
    ''' <summary>
    ''' Return codes of this module: Setting_WF_LC returns ERR_NONE, and GetProjectSchedule returns
    ''' ERR_NONE when it finds a schedule and ERR_GEN when it finds none.
    ''' </summary>
    Public Const ERR_NONE As Integer = 0
    Public Const ERR_GEN As Integer = 1
    ''' <summary>
    ''' Selectors for GetClassName; in this module the numeric values only pick a case there.
    ''' </summary>
    Enum Classes As Integer
        Projects = 0
        Project = 1
        ProjectFolder = 2
        Users = 3
        Documents = 4
        PMS = 5
        Schedule = 6
        Task = 7
        BOM = 8
        Process = 9
        PrjPMSRel = 10
        PrjUserRel = 11
        PMSDocRel = 12
        PrjDocRel = 13
    End Enum
    ''' <summary>
    ''' Project, Documents and the three relation classes PrjUserRel, PMSDocRel and PrjDocRel come
    ''' from configuration keys, so they follow the site's settings; the other codes map to fixed
    ''' class names. The session is used only for those configured lookups. A value outside the enum
    ''' falls through the Select and returns Nothing.
    ''' </summary>
    Function GetClassName(ByVal SmSession As ISmSession, ByVal ClassCode As Classes) As String
        Select Case ClassCode
            Case Classes.Projects
                Return "Projects"
            Case Classes.ProjectFolder
                Return "Project Group"
            Case Classes.Project
                Return ReadConfig(SmSession, "PRJ_CLASS") ' "Project"
            Case Classes.Users
                Return "Users"
            Case Classes.Documents
                Return ReadConfig(SmSession, "DOC_CLASS") ' "Documents"
            Case Classes.PMS
                Return "PMS"
            Case Classes.Schedule
                Return "Schedule"
            Case Classes.Task
                Return "Task0"
            Case Classes.BOM
                Return "EBOM"
            Case Classes.Process
                Return "Flow Process"
            Case Classes.PrjPMSRel
                Return "PMS Projects Relation"
            Case Classes.PrjUserRel
                Return ReadConfig(SmSession, "USR_PRJ_REL") ' "Project Users Relation"
            Case Classes.PMSDocRel
                Return ReadConfig(SmSession, "PMS_DOC_REL") ' "PMS Documents Relation"
            Case Classes.PrjDocRel
                Return ReadConfig(SmSession, "DOC_PRJ_REL") ' "Project Documents Relation"
        End Select
    End Function
    ''' <summary>
    ''' Roles whose display names GetUserRole returns.
    ''' </summary>
    Enum UserRole
        PM = 0
        PL = 1
        Engineer = 2
    End Enum

    ''' <summary>
    ''' The three role codes map to fixed display names; any other value matches no Case and returns
    ''' Nothing.
    ''' </summary>
    Function GetUserRole(ByVal Code As UserRole) As String
        Select Case Code
            Case UserRole.PM
                Return "Project Manager"
            Case UserRole.PL
                Return "Project Leader"
            Case UserRole.Engineer
                Return "PMS Engineer"
        End Select
    End Function
    ''' <summary>
    ''' Equivalent to the two-argument ReadConfig. Both read Key from the set
    ''' Ds.Bpc.SmartProject.config, and this is how keys such as PMS_CLASS and PMS_PRJ_REL become
    ''' class names elsewhere in this module.
    ''' </summary>
    Function GetRealName(ByVal SmSession As ISmSession, ByVal Key As String) As String
        GetRealName = ReadConfig(SmSession, "Ds.Bpc.SmartProject.config", Key)
    End Function
    Function ReadConfig(ByRef session As ISmSession, ByVal Key As String) As String
        ReadConfig = ReadConfig(session, "Ds.Bpc.SmartProject.config", Key)
    End Function
    ''' <summary>
    ''' A new configuration client is built on every call, with the current user id, site id,
    ''' application name and database as its context, and Key is then read from the set named by
    ''' ConfigurationSetUri.
    ''' </summary>
    Function ReadConfig(ByRef session As ISmSession, ByVal ConfigurationSetUri As String, ByVal Key As String) As String
        Dim ConfigHelper As New SmarTeam.Std.SystemConfiguration.Service.Client.ConfigurationHelper()

        Dim userid As String = session.USID
        Dim Siteid As String = session.Database.SiteId
        Dim appName As String = session.ApplicationName
        Dim Databaseid As String = "smarteam://" & session.Database.Identifier

        Return ConfigHelper.Create(userid, Siteid, appName, Databaseid, [String].Empty)(ConfigurationSetUri, Key)
    End Function

    ''' <summary>
    ''' Deletes this session's rows from pms_expand and tn_pms_imp, matched by session name, so rows
    ''' of other sessions are left in place. Each delete is committed only when ExecSQL3 reports
    ''' Success, and the second delete runs even if the first one fails.
    ''' </summary>
    Sub Remove_Temp_Record(ByRef SmSession As ISmSession)
        Dim SQLStatement As String
        Dim Flag As Boolean

        SQLStatement = "delete from pms_expand where session_name = '" & SmSession.SessionName & "'"
        Flag = (SmSession.DatabaseConnection.ExecSQL3(SQLStatement) = DatabaseOperationResultEnum.Success)
        If Flag Then SmSession.DatabaseConnection.TransactionCommit()

        SQLStatement = "delete from tn_pms_imp where session_name = '" & SmSession.SessionName & "'"
        Flag = (SmSession.DatabaseConnection.ExecSQL3(SQLStatement) = DatabaseOperationResultEnum.Success)
        If Flag Then SmSession.DatabaseConnection.TransactionCommit()
    End Sub

    ''' <summary>
    ''' Rolls CurObject's changes up its ancestors. It returns 1 when the tree expansion yields no
    ''' rows and 0 otherwise. SYSTEM_USER is the owner used to qualify get_duration on SQL Server.
    ''' </summary>
    Public Function Propagation2(ByRef SmSession As ISmSession, ByVal CurObject As ISmObject, ByVal TaskClassId As Integer, ByVal SYSTEM_USER As String) As Integer

        Dim q_sql As String
        Dim q_tab As String
        Dim Result As DatabaseOperationResultEnum

        Dim tableName As String
        ' This is the table of the class configured under PMS_CLASS; every rollup statement below
        ' reads and writes it.
        tableName = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_CLASS")).TableName

        Dim Query As ISmSimpleQuery
        Dim Behavior As ISmBehavior

        Query = SmSession.ObjectStore.NewSimpleQuery()
        Query.RunQueryMode = RunQueryModeEnum.QueryDatabase
        Query.SelectMode = SelectModeEnum.stQueryOnData

        Behavior = SmSession.ObjectStore.DefaultBehavior.Clone()
        Behavior.ConfirmOperations = ConfirmOperationEnum.AnswerNo
        Behavior.CheckAuthorization = False
        Behavior.InvokeScripts = False

        Dim ParentPMSObject As ISmObject
        Dim MultiObject As ISmObjects
        Dim PMSObjectId As Long
        MultiObject = SmSession.ObjectStore.NewObjects()
        MultiObject.Add(CurObject)

        q_sql = Nothing

        Dim ObjectsTypeId As Integer
        Dim ParentObjects As ISmObjects
        Dim QueryDef As ISmQueryDefinition
        Dim CurLevel As Integer

        ' Expands the tree around CurObject through the pms_tree_imp procedure, keyed by object
        ' id, user id and session name. SQL Server runs the procedure with exec and Oracle with
        ' call.
        If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
            q_sql = "exec pms_tree_imp " & CurObject.ObjectId & "," & SmSession.UserMetaInfo.UserId & ",'" & SmSession.SessionName & "'"

        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
            q_sql = "call pms_tree_imp (" & CurObject.ObjectId & "," & SmSession.UserMetaInfo.UserId & ",'" & SmSession.SessionName & "')"

        End If

        Result = SmSession.DatabaseConnection.ExecSQL3(q_sql)
        ' Commits the procedure's work before the ancestor rows are read back below.
        SmSession.DatabaseConnection.TransactionCommit()

        ' Reads this session's and this user's tn_pms_imp rows, joined to the PMS table on
        ' par_object_id to get each ancestor's class, WBS code and project, in ascending lvl
        ' order. Both database branches build the same text.
        If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
            q_sql = "select a.ilevel as lvl,b.class_id as class_id , "
            q_sql = q_sql & " a.par_object_id as par_object_id , b.cn_wbs_code as cn_wbs_code, "
            q_sql = q_sql & " b.cn_project_id as cn_project_id "

            q_sql = q_sql & " from tn_pms_imp a, " & tableName & " b "

            q_sql = q_sql & " where SESSION_NAME = '" & SmSession.SessionName & "'"
            q_sql = q_sql & " and user_id = " & SmSession.UserMetaInfo.UserId
            q_sql = q_sql & " and a.par_object_id = b.object_id "
            q_sql = q_sql & " order by lvl"

        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
            q_sql = "select a.ilevel as lvl,b.class_id as class_id , "
            q_sql = q_sql & " a.par_object_id as par_object_id , b.cn_wbs_code as cn_wbs_code, "
            q_sql = q_sql & " b.cn_project_id as cn_project_id "

            q_sql = q_sql & " from tn_pms_imp a, " & tableName & " b "

            q_sql = q_sql & " where SESSION_NAME = '" & SmSession.SessionName & "'"
            q_sql = q_sql & " and user_id = " & SmSession.UserMetaInfo.UserId
            q_sql = q_sql & " and a.par_object_id = b.object_id "
            q_sql = q_sql & " order by lvl"
        End If

        Query.SelectStatement = q_sql
        Query.Run()

        ' With fewer than two rows there is no schedule step: no rows returns 1 and one row
        ' returns 0. In both cases Remove_Temp_Record is not called here.
        If Query.QueryResult.RecordCount < 1 Then
            Propagation2 = 1
        ElseIf Query.QueryResult.RecordCount < 2 Then
            Propagation2 = 0
        Else
            ' For a task, the parent's cn_actual_req becomes the smallest cn_actual_req among the
            ' tn_task rows of every child of CurObject's parent in pms_tree, that is CurObject and
            ' its siblings. For example, siblings holding 3, 5 and 2 give the parent 2.
            If CurObject.ClassId = TaskClassId Then
                QueryDef = Nothing
                ParentObjects = CurObject.RetrieveParents(QueryDef)

                If ParentObjects.Count <> 0 Then
                    ' The update goes to the table of the first parent's class, which is looked up
                    ' by its class id rather than taken from the PMS table.
                    ObjectsTypeId = ParentObjects(0).ClassId
                    If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
                        ' SQL Server form: an UPDATE with FROM over the derived table y.
                        ' min(CurObject id) only carries CurObject's id out of the aggregate, so
                        ' that y can be joined through pms_tree f to the parent's row.
                        q_sql = "Update " & SmSession.MetaInfo.SmClass(CShort(ObjectsTypeId)).TableName & " Set cn_actual_req = y.cn_actual_req From"
                        q_sql = q_sql & " (select min(cn_actual_req) as cn_actual_req , "
                        q_sql = q_sql & " min( " & CurObject.ObjectId & " ) as son_object_id from"
                        q_sql = q_sql & " (select son_object_id From pms_tree where par_object_id in"
                        q_sql = q_sql & " (select par_object_id from pms_tree"
                        q_sql = q_sql & " where son_object_id  =" & CurObject.ObjectId & ")) x,"
                        q_sql = q_sql & " tn_task b where b.object_id = x.son_object_id) y ,"
                        q_sql = q_sql & " pms_tree f, " & SmSession.MetaInfo.SmClass(CShort(ObjectsTypeId)).TableName
                        q_sql = q_sql & " Where y.son_object_id = f.son_object_id"
                        q_sql = q_sql & " and f.par_object_id = " & SmSession.MetaInfo.SmClass(CShort(ObjectsTypeId)).TableName & ".object_id"
                    ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
                        ' Oracle form: a scalar subquery supplies the value, and the parent is
                        ' found as the par_object_id of CurObject's pms_tree row. The = comparison
                        ' needs that subquery to return one row, so CurObject must appear as a
                        ' child only once.
                        q_sql = "Update " & SmSession.MetaInfo.SmClass(CShort(ObjectsTypeId)).TableName & " Set cn_actual_req ="
                        q_sql = q_sql & " (select min(cn_actual_req) from"
                        q_sql = q_sql & " (select son_object_id From pms_tree where par_object_id in"
                        q_sql = q_sql & " (select par_object_id from pms_tree"
                        q_sql = q_sql & " where son_object_id =" & CurObject.ObjectId & ")) x,"
                        q_sql = q_sql & " tn_task b where b.object_id = x.son_object_id)"
                        q_sql = q_sql & " where object_id=(select par_object_id from pms_tree"
                        q_sql = q_sql & " where son_object_id =" & CurObject.ObjectId & ")"
                    End If
                End If

                Result = SmSession.DatabaseConnection.ExecSQL3(q_sql)
                SmSession.DatabaseConnection.TransactionCommit()

            End If

            ' One UPDATE per ancestor row, in lvl order. Each ancestor is recomputed from its
            ' direct children's current values, so an ancestor has to come after the ones below it
            ' for the totals to include their new values.
            For CurLevel = 0 To Query.QueryResult.RecordCount - 1
                If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
                    ' SQL Server calls scalar user functions only with their schema prefix, so
                    ' get_duration is qualified with the owner passed in; the Oracle branch calls
                    ' it without a prefix.
                    q_tab = SYSTEM_USER & ".get_duration"
                    q_sql = "Update " & tableName
                    q_sql = q_sql & " set " & tableName & ".cn_plan_start = x.cn_plan_start,"
                    q_sql = q_sql & " " & tableName & ".cn_plan_end = x.cn_plan_end,"
                    q_sql = q_sql & " " & tableName & ".cn_result_start = x.cn_result_start,"
                    q_sql = q_sql & " " & tableName & ".cn_result_end = x.cn_result_end,"
                    q_sql = q_sql & " " & tableName & ".cn_term = x.cn_term,"
                    q_sql = q_sql & " " & tableName & ".cn_progress = x.cn_progress"
                    q_sql = q_sql & " from (select min(cn_plan_start) cn_plan_start,"
                    q_sql = q_sql & " max(cn_plan_end) cn_plan_end,"
                    q_sql = q_sql & " min(cn_result_start) cn_result_start,"
                    q_sql = q_sql & " max(cn_result_end) cn_result_end,"
                    ' The term is get_duration over the children's project (the max cn_project_id)
                    ' and the span from the earliest plan start to the latest plan end.
                    q_sql = q_sql & " " & q_tab & " ( max(b.cn_project_id) , min(cn_plan_start), max(cn_plan_end) ) CN_TERM,"
                    ' Progress is a weighted sum. Children with weights 60 and 40 at progress 50
                    ' and 100 give round(30 + 40) = 70. RecalculateWeight is what keeps a parent's
                    ' child weights summing to 100.
                    q_sql = q_sql & " round(Sum(cn_weight * cn_progress / 100), 0) As cn_progress"
                    q_sql = q_sql & " from pms_tree a, " & tableName & " b"
                    q_sql = q_sql & " where a.son_object_id = b.object_id"
                    q_sql = q_sql & " and par_object_id = " & Query.QueryResult.Value("PAR_OBJECT_ID", CurLevel) & ") x"

                    q_sql = q_sql + " Where " + tableName + ".object_id = " & Query.QueryResult.Value("PAR_OBJECT_ID", CurLevel)

                ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
                    q_sql = "Update " & tableName
                    q_sql = q_sql & " set (cn_plan_start, cn_plan_end, cn_result_start, cn_result_end, cn_term, cn_progress) ="
                    q_sql = q_sql & " (select min(cn_plan_start), max(cn_plan_end), min(cn_result_start), max(cn_result_end),"
                    q_sql = q_sql & " get_duration ( max(b.cn_project_id) , min(cn_plan_start), max(cn_plan_end) ),"
                    q_sql = q_sql & " round(Sum(cn_weight * cn_progress / 100), 0)"
                    q_sql = q_sql & " from pms_tree a, " & tableName & " b"
                    q_sql = q_sql & " where a.son_object_id = b.object_id"
                    q_sql = q_sql & " and par_object_id = " & Query.QueryResult.Value("PAR_OBJECT_ID", CurLevel) & ")"

                    q_sql = q_sql + " where " + tableName + ".object_id = " & Query.QueryResult.Value("PAR_OBJECT_ID", CurLevel)
                End If

                Result = SmSession.DatabaseConnection.ExecSQL3(q_sql)
                SmSession.DatabaseConnection.TransactionCommit()

                ' Each ancestor is loaded as an object after its row has been updated and
                ' committed.
                ParentPMSObject = SmSession.ObjectStore.RetrieveObject(CInt(Query.QueryResult.Value("CLASS_ID", CurLevel)), CLng(Query.QueryResult.Value("PAR_OBJECT_ID", CurLevel)))
                MultiObject.Add(ParentPMSObject)

                ' The last row is the schedule, because its id is the tn_schedule target below,
                ' and the row before it is the top WBS element. For example, with 4 rows the
                ' parent at index 2 supplies PMSObjectId.
                If CurLevel = Query.QueryResult.RecordCount - 2 Then
                    PMSObjectId = ParentPMSObject.ObjectId
                End If
            Next CurLevel
            ' The top element's WBS code picks the schedule's column set: code 3 writes
            ' cn_plan_pd_s, cn_plan_pd_e, cn_actual_pd_s and cn_actual_pd_e. A code outside 1 to 6
            ' jumps to ExitLabel, which returns 0 without the schedule update and without
            ' Remove_Temp_Record.
            Select Case CInt(Query.QueryResult.Value("CN_WBS_CODE", Query.QueryResult.RecordCount - 2))
                Case 1
                    q_tab = "pl"
                Case 2
                    q_tab = "cd"
                Case 3
                    q_tab = "pd"
                Case 4
                    q_tab = "pa"
                Case 5
                    q_tab = "pe"
                Case 6
                    q_tab = "pp"
                Case Else
                    GoTo ExitLabel
            End Select
            ' Copies the top element's plan and actual start and end dates, as just recomputed by
            ' the loop, into the chosen columns of the last ancestor's tn_schedule row.
            If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
                q_sql = "update tn_schedule set"
                q_sql = q_sql & " cn_plan_" & q_tab & "_s = x.cn_plan_start,"
                q_sql = q_sql & " cn_plan_" & q_tab & "_e = x.cn_plan_end,"
                q_sql = q_sql & " cn_actual_" & q_tab & "_s = x.cn_result_start,"
                q_sql = q_sql & " cn_actual_" & q_tab & "_e = x.cn_result_end"
                q_sql = q_sql & " from ( select cn_plan_start, cn_plan_end, cn_result_start, cn_result_end"
                q_sql = q_sql & " from " & tableName & " where object_id = " & PMSObjectId & ") x"
                q_sql = q_sql & " where object_id = " & Query.QueryResult.Value("PAR_OBJECT_ID", Query.QueryResult.RecordCount - 1)
            ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
                q_sql = "update tn_schedule set"
                q_sql = q_sql & " (cn_plan_" & q_tab & "_s,"
                q_sql = q_sql & " cn_plan_" & q_tab & "_e,"
                q_sql = q_sql & " cn_actual_" & q_tab & "_s,"
                q_sql = q_sql & " cn_actual_" & q_tab & "_e)"
                q_sql = q_sql & " = ( select cn_plan_start, cn_plan_end, cn_result_start, cn_result_end"
                q_sql = q_sql & " from " & tableName & " where object_id = " & PMSObjectId & ")"
                q_sql = q_sql & " where object_id = " & Query.QueryResult.Value("PAR_OBJECT_ID", Query.QueryResult.RecordCount - 1)
            End If
            Result = SmSession.DatabaseConnection.ExecSQL3(q_sql)
            SmSession.DatabaseConnection.TransactionCommit()

            Query.QueryResult.Clear()
            Query = Nothing
            Propagation2 = 0

            Query = Nothing
            q_sql = ""

            ' Runs last, once every update has been built from the rows already held in the query
            ' result. A later call for the same session and user therefore starts with no
            ' tn_pms_imp rows.
            Remove_Temp_Record(SmSession)
        End If

ExitLabel:
    End Function

    ''' <summary>
    ''' The form the web pages call, without the owner of get_duration: the database's own
    ''' (GetDBOwner) is used.
    ''' </summary>
    Public Function Propagation2(ByRef SmSession As ISmSession, ByVal CurObject As ISmObject, ByVal TaskClassId As Integer) As Integer
        Propagation2 = Propagation2(SmSession, CurObject, TaskClassId, GetDBOwner(SmSession))
    End Function

    ''' <summary>
    ''' Gives the owner that prefixes database functions on SQL Server. The login sa, and an empty
    ''' result, both map to DBO; any other owner text is returned unchanged.
    ''' </summary>
    Function GetDBOwner(ByRef SmSession As ISmSession) As String
        Dim Query As ISmSimpleQuery
        Query = SmSession.ObjectStore.NewSimpleQuery()
        Query.RunQueryMode = RunQueryModeEnum.QueryDatabase
        Query.SelectMode = SelectModeEnum.stQueryOnData

        If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
            ' SYSTEM_USER returns the current SQL Server login name.
            Query.SelectStatement = "SELECT SYSTEM_USER AS OWNER FROM DUAL"
            Query.Run()
        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
            Query = SmSession.ObjectStore.NewSimpleQuery()
            Query.RunQueryMode = RunQueryModeEnum.QueryDatabase
            Query.SelectMode = SelectModeEnum.stQueryOnData

            Query.SelectStatement = "SELECT 'SYSTEM_USER' AS OWNER FROM DUAL"
            Query.Run()
        Else
            GetDBOwner = ""
        End If

        ' Only the spellings sa and SA are checked before mapping to DBO.
        If Query.QueryResult.RecordCount > 0 Then
            If Query.QueryResult.ValueAsString("OWNER", 0) = "sa" Or Query.QueryResult.ValueAsString("OWNER", 0) = "SA" Then
                GetDBOwner = "DBO"
            Else
                GetDBOwner = Query.QueryResult.ValueAsString("OWNER", 0)
            End If
        Else
            GetDBOwner = "DBO"
        End If
    End Function

    ''' <summary>
    ''' Working-day count between two dates, taken from the database function get_duration. On SQL
    ''' Server the function is qualified with SYSTEM_USER.
    ''' </summary>
    Public Function GetDuration(ByRef SmSession As ISmSession, ByVal StartDate As Date, ByVal EndDate As Date, ByVal SYSTEM_USER As String) As Single
        Dim SqlStr As String
        Dim Query As ISmSimpleQuery

        ' Both dates must lie after the OLE Automation origin, that is ToOADate > 0. Date's
        ' default value converts to 0, so an unset date returns 0 without any query.
        If EndDate.ToOADate > 0 And StartDate.ToOADate > 0 Then
            SqlStr = Nothing

            Query = SmSession.ObjectStore.NewSimpleQuery()
            Query.RunQueryMode = RunQueryModeEnum.QueryDatabase
            Dim tmp As String

            If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
                tmp = SYSTEM_USER & ".get_duration"
                ' Dates are sent as year-month-day text without zero padding (month 3 and day 5
                ' give -3-5) and parsed with style 120 on SQL Server or the mask yyyy-MM-dd on
                ' Oracle. The time of day is dropped. The first argument is 1 where the rollups
                ' pass a project id.
                SqlStr = "SELECT " & tmp & "( 1"
                SqlStr = SqlStr & ", convert( datetime, '" & StartDate.Year & "-" & StartDate.Month & "-" & StartDate.Day & "', 120 ) "
                SqlStr = SqlStr & ", convert( datetime, '" & EndDate.Year & "-" & EndDate.Month & "-" & EndDate.Day & "', 120) ) AS DURATION from dual"

            ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
                SqlStr = "SELECT get_duration( 1"
                SqlStr = SqlStr & ", to_date('" & StartDate.Year & "-" & StartDate.Month & "-" & StartDate.Day & "','yyyy-MM-dd')"
                SqlStr = SqlStr & ", to_date('" & EndDate.Year & "-" & EndDate.Month & "-" & EndDate.Day & "','yyyy-MM-dd')) AS DURATION from dual"

            End If

            Query.SelectStatement = SqlStr
            Query.Run()

            If Query.QueryResult.RecordCount > 0 Then
                ' The value is converted to Single by late binding; a query that returns no row
                ' gives 0.
                GetDuration = Query.QueryResult.Value("DURATION", 0)
            Else
                GetDuration = 0
            End If
            Query.QueryResult.Clear()
            Query = Nothing
        Else
            GetDuration = 0
        End If
    End Function

    ''' <summary>
    ''' Splits 100 evenly over SmObject's children into CN_WEIGHT, each share rounded to one
    ''' decimal, and gives the last child the remainder. For example, 3 children get 33.3, 33.3 and
    ''' 33.4. Each child is saved with confirmations answered no and with authorization checks and
    ''' scripts off. The function returns Nothing.
    ''' </summary>
    Function RecalculateWeight(ByRef SmSession As ISmSession, ByRef SmObject As ISmObject, ByRef SYSTEM_USER As String)

        Dim Behavior As ISmBehavior

        Dim CurObject As ISmObject
        Dim Sisters As ISmObjects
        Dim i As Integer
        Dim TotalWeight As Double

        Behavior = SmSession.ObjectStore.DefaultBehavior.Clone()
        Behavior.ConfirmOperations = ConfirmOperationEnum.AnswerNo
        Behavior.CheckAuthorization = False
        Behavior.InvokeScripts = False

        Sisters = SmObject.RetrieveChildren(Nothing)

        TotalWeight = 0

        ' Covers every child but the last. After the loop i equals Count - 1, and the block below
        ' uses that to reach the last child; this holds with one child too, where the body never
        ' runs.
        For i = 0 To Sisters.Count - 2
            CurObject = SmSession.ObjectStore.RetrieveObject(Sisters.Item(i).ClassId, Sisters.Item(i).ObjectId)
            ' A retrieved record without a CN_WEIGHT column gets one before the value is set, so
            ' UpdateEx has a field to save.
            If (Not CurObject.Data.Headers.HeaderExists("CN_WEIGHT")) Then
                CurObject.Data.AddHeader("CN_WEIGHT", 8, SmarTeam.Std.Interop.SmarTeam.SmRecList.SmDataTypesEnum.dtNumeric)
            End If

            ' Format with #0.0 rounds to one decimal, so 100 / 6 gives 16.7. The running total
            ' adds the stored rounded value, not the exact quotient.
            CurObject.Data.ValueAsString("CN_WEIGHT") = Format(100 / Sisters.Count, "#0.0")
            TotalWeight = TotalWeight + CurObject.Data.Value("CN_WEIGHT")
            CurObject.UpdateEx(Behavior)
        Next

        ' With no children nothing is written.
        If Sisters.Count > 0 Then
            CurObject = SmSession.ObjectStore.RetrieveObject(Sisters.Item(i).ClassId, Sisters.Item(i).ObjectId)
            If (Not CurObject.Data.Headers.HeaderExists("CN_WEIGHT")) Then
                CurObject.Data.AddHeader("CN_WEIGHT", 8, SmarTeam.Std.Interop.SmarTeam.SmRecList.SmDataTypesEnum.dtNumeric)
            End If

            ' The last child takes the remainder, so for 6 children it gets 100 - 5 * 16.7 = 16.5.
            CurObject.Data.ValueAsString("CN_WEIGHT") = 100 - TotalWeight
            CurObject.UpdateEx(Behavior)
        End If

        Return Nothing

    End Function
    ''' <summary>
    ''' Recomputes a single PMS element from its direct children in pms_tree, using the statement
    ''' Propagation2 runs for each ancestor: earliest and latest dates, the get_duration term and
    ''' weighted progress. It does not continue to the ancestors. The function returns Nothing.
    ''' </summary>
    Function Recalculateduration(ByRef SmSession As ISmSession, ByRef SmObject As ISmObject, ByRef SYSTEM_USER As String)

        Dim q_sql As String

        q_sql = ""

        Dim tableName As String
        tableName = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_CLASS")).TableName

        Dim Query As ISmSimpleQuery

        Query = SmSession.ObjectStore.NewSimpleQuery()
        Query.RunQueryMode = RunQueryModeEnum.QueryDatabase

        Dim tmp As String
        If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
            ' On SQL Server get_duration is qualified with the owner that the caller passes as
            ' SYSTEM_USER.
            tmp = SYSTEM_USER & ".get_duration"
            q_sql = "Update " & tableName
            q_sql = q_sql & " set " & tableName & ".cn_plan_start = x.cn_plan_start,"
            q_sql = q_sql & " " & tableName & ".cn_plan_end = x.cn_plan_end,"
            q_sql = q_sql & " " & tableName & ".cn_result_start = x.cn_result_start,"
            q_sql = q_sql & " " & tableName & ".cn_result_end = x.cn_result_end,"
            q_sql = q_sql & " " & tableName & ".cn_term = x.cn_term,"
            q_sql = q_sql & " " & tableName & ".cn_progress = x.cn_progress"
            q_sql = q_sql & " from (select min(cn_plan_start) cn_plan_start,"
            q_sql = q_sql & " max(cn_plan_end) cn_plan_end,"
            q_sql = q_sql & " min(cn_result_start) cn_result_start,"
            q_sql = q_sql & " max(cn_result_end) cn_result_end,"
            q_sql = q_sql & " " & tmp & " ( max(b.cn_project_id) , min(cn_plan_start), max(cn_plan_end) ) CN_TERM,"
            q_sql = q_sql & " round(Sum(cn_weight * cn_progress / 100), 0) As cn_progress"
            q_sql = q_sql & " from pms_tree a, " & tableName & " b"
            q_sql = q_sql & " where a.son_object_id = b.object_id"
            q_sql = q_sql & " and par_object_id = " & SmObject.ObjectId & ") x"

            q_sql = q_sql + " Where " + tableName + ".object_id = " & SmObject.ObjectId

        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
            q_sql = "Update " & tableName
            q_sql = q_sql & " set (cn_plan_start, cn_plan_end, cn_result_start, cn_result_end, cn_term, cn_progress) ="
            q_sql = q_sql & " (select min(cn_plan_start), max(cn_plan_end), min(cn_result_start), max(cn_result_end),"
            q_sql = q_sql & " get_duration ( max(b.cn_project_id) , min(cn_plan_start), max(cn_plan_end) ),"
            q_sql = q_sql & " round(Sum(cn_weight * cn_progress / 100), 0)"
            q_sql = q_sql & " from pms_tree a, " & tableName & " b"
            q_sql = q_sql & " where a.son_object_id = b.object_id"
            q_sql = q_sql & " and par_object_id = " & SmObject.ObjectId & ")"

            q_sql = q_sql + " where " + tableName + ".object_id = " & SmObject.ObjectId
        End If

        ' The commit follows whatever ExecSQL3 returns.
        SmSession.DatabaseConnection.ExecSQL3(q_sql)

        SmSession.DatabaseConnection.TransactionCommit()
    End Function

    ''' <summary>
    ''' The table that holds the objects of the class a configuration key names, e.g. tn_pms for
    ''' PMS_CLASS.
    ''' </summary>
    Function GetClassTableName(ByRef SmSession As ISmSession, ByVal Key As String) As String
        GetClassTableName = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, Key)).TableName
    End Function

    ''' <summary>
    ''' Recomputes a task's cost from its assignments in pms_taskuser and saves it with scripts off.
    ''' Each assigned user adds actual working days * progress * participation rate * daily rate /
    ''' 10000: 10 days at progress 50, rate 100 and daily rate 200 add 1000. A task without both
    ''' actual dates has no labour cost. The cost is the labour cost plus the additional cost, which
    ''' counts as 0 when negative.
    ''' </summary>
    Sub Update_Cost(ByRef SmSession As ISmSession, ByVal CurObject As ISmObject)
        Dim Behavior As ISmBehavior
        Dim Assignments As New SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList
        Dim QueryId As Long
        Dim Duration As Single
        Dim LaborCost As Double
        Dim AdditionalCost As Double
        Dim i As Integer

        Behavior = SmSession.ObjectStore.DefaultBehavior.Clone()
        Behavior.ConfirmOperations = ConfirmOperationEnum.AnswerNo
        Behavior.CheckAuthorization = False
        Behavior.InvokeScripts = False

        ' Returns one row per assignment of the task, with the participation rate from
        ' pms_taskuser and the user's daily rate from users. The task id is bound as parameter
        ' @p0.
        SmSession.DatabaseConnection.OpenQuery("select a.cn_prate, b.cn_daily_rate from pms_taskuser a, users b where a.cn_task_id = @p0 and a.cn_reluser_id = b.object_id", New Object() {CurObject.ObjectId}, SelectModeEnum.stQueryOnData, QueryId)
        SmSession.DatabaseConnection.AppendRecordFromDBCursor(QueryId, Assignments)

        ' The working-day count from actual start to actual end is the same for every assignee, so
        ' it is computed once before the loop.
        Duration = GetDuration(SmSession, Date.FromOADate(CurObject.Data.ValueAsDate("CN_RESULT_START")), Date.FromOADate(CurObject.Data.ValueAsDate("CN_RESULT_END")), GetDBOwner(SmSession))
        LaborCost = 0
        For i = 0 To Assignments.RecordCount - 1
            LaborCost = LaborCost + Duration * CurObject.Data.ValueAsDouble("CN_PROGRESS") * Assignments.ValueAsDouble("CN_PRATE", i) * Assignments.ValueAsDouble("CN_DAILY_RATE", i) / 10000
        Next

        AdditionalCost = CurObject.Data.ValueAsDouble("CN_ADDITIONAL_COST")
        If AdditionalCost < 0 Then AdditionalCost = 0

        ' CN_LABOR_COST keeps the labour part alone and CN_COST the total. Both are set in memory
        ' and written by UpdateEx.
        CurObject.Data.Value("CN_LABOR_COST") = LaborCost
        CurObject.Data.Value("CN_COST") = LaborCost + AdditionalCost
        CurObject.UpdateEx(Behavior)
    End Sub

    ''' <summary>
    ''' Rolls the changed task's dates, duration and progress up its ancestors (Propagation2), then
    ''' appends one browser array entry per ancestor, nearest first, in the form PropergationTreeAdd
    ''' writes for the tasks it moves: id, term, plan start and plan end as yyyy-mm-dd. Returns what
    ''' Propagation2 returns.
    ''' </summary>
    Function PropagationWeb(ByRef SmSession As ISmSession, ByVal CurObject As ISmObject, ByVal TaskClassId As Integer, ByRef sb As System.Text.StringBuilder, ByRef UpdateCounter As Integer) As Integer
        Dim ParentObjects As ISmObjects
        Dim ParentObject As ISmObject

        ' Runs before the walk so that the parents read below carry the rolled-up values.
        PropagationWeb = Propagation2(SmSession, CurObject, TaskClassId)

        ParentObjects = CurObject.RetrieveParents(Nothing)
        ' Follows only the first parent at each level until an object has none. UpdateCounter is
        ' ByRef, so the caller's next entry continues the numbering.
        Do While ParentObjects.Count > 0
            ParentObject = SmSession.ObjectStore.RetrieveObject(ParentObjects(0).ClassId, ParentObjects(0).ObjectId)
            ' CN_TERM is written unquoted as a number, and the two plan dates as quoted strings.
            sb = sb.Append("arrPrecInfo[" & UpdateCounter & "] = new Array(" & ParentObject.ObjectId & "," & ParentObject.Data.Value("CN_TERM") & ",'" & Format(Date.FromOADate(ParentObject.Data.ValueAsDate("CN_PLAN_START")), "yyyy-MM-dd") & "','" & Format(Date.FromOADate(ParentObject.Data.ValueAsDate("CN_PLAN_END")), "yyyy-MM-dd") & "');")
            UpdateCounter = UpdateCounter + 1
            ParentObjects = ParentObject.RetrieveParents(Nothing)
        Loop
    End Function

    ''' <summary>
    ''' The end date, as yyyy-mm-dd, of a task that starts on StartDate and lasts Duration working
    ''' days (GetEndDateAsDouble). This form takes both as text.
    ''' </summary>
    Function GetEndDate(ByRef SmSession As ISmSession, ByVal ObjectId As Long, ByVal StartDate As String, ByVal Duration As String) As String
        ' CDate and CSng parse with the current culture and throw InvalidCastException on text
        ' they cannot read.
        GetEndDate = GetEndDate(SmSession, ObjectId, CDate(StartDate), CSng(Duration))
    End Function

    Function GetEndDate(ByRef SmSession As ISmSession, ByVal ObjectId As Long, ByVal StartDate As System.DateTime, ByVal Duration As Single) As String
        ' A 0 from GetEndDateAsDouble, caused by a negative duration or an unset start, formats as
        ' the OLE date origin rather than as an empty string.
        GetEndDate = Format(Date.FromOADate(GetEndDateAsDouble(SmSession, ObjectId, StartDate, Duration)), "yyyy-MM-dd")
    End Function

    ''' <summary>
    ''' The end date, as an OLE Automation date, of a task that starts on StartDate and lasts Duration
    ''' working days on ObjectId's work calendar (the database function GET_END_DATE): days in
    ''' off_day do not count, so a 5-day task starting on a Thursday before a weekend off ends on the
    ''' Wednesday after it. Returns 0 when Duration is negative or StartDate is not after the OLE date
    ''' origin.
    ''' </summary>
    Function GetEndDateAsDouble(ByRef SmSession As ISmSession, ByVal ObjectId As Long, ByVal StartDate As System.DateTime, ByVal Duration As Single) As Double
        GetEndDateAsDouble = WorkCalendarDate(SmSession, "GET_END_DATE", ObjectId, StartDate, Duration)
    End Function

    ''' <summary>
    ''' The start date, as an OLE Automation date, of a task that lasts Duration working days and ends
    ''' on EndDate (the callers pass the end date), the inverse of GetEndDateAsDouble (GET_START_DATE).
    ''' Returns 0 when Duration is negative or EndDate is not after the OLE date origin.
    ''' </summary>
    Function GetStartDateAsDouble(ByRef SmSession As ISmSession, ByVal ObjectId As Long, ByVal EndDate As System.DateTime, ByVal Duration As Single) As Double
        GetStartDateAsDouble = WorkCalendarDate(SmSession, "GET_START_DATE", ObjectId, EndDate, Duration)
    End Function

    ''' <summary>
    ''' Shared body of GetEndDateAsDouble and GetStartDateAsDouble. It calls the database function
    ''' FuncName with the object id, the date and the duration, and returns the resulting date as an
    ''' OLE Automation date, or 0 when the guard fails or no row comes back.
    ''' </summary>
    Private Function WorkCalendarDate(ByRef SmSession As ISmSession, ByVal FuncName As String, ByVal ObjectId As Long, ByVal FromDate As System.DateTime, ByVal Duration As Single) As Double
        Dim Result As New SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList
        Dim QueryId As Long

        WorkCalendarDate = 0
        If Duration >= 0 And FromDate.ToOADate > 0 Then
            If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
                ' SQL Server needs the owner prefix to call a scalar user function, so GetDBOwner
                ' runs on every call here; Oracle uses the bare name.
                FuncName = GetDBOwner(SmSession) & "." & FuncName
            End If
            ' The id and duration are bound as Decimal, so a fractional duration such as 2.5 days
            ' reaches the function unchanged. Only FuncName is concatenated into the text.
            SmSession.DatabaseConnection.OpenQuery("SELECT " & FuncName & "(@p0, @p1, @p2) AS WORKDATE FROM DUAL", New Object() {CDec(ObjectId), FromDate, CDec(Duration)}, SelectModeEnum.stQueryOnData, QueryId)
            SmSession.DatabaseConnection.AppendRecordFromDBCursor(QueryId, Result)
            If Result.RecordCount > 0 Then WorkCalendarDate = Result.ValueAsDate("WORKDATE", 0)
        End If
    End Function

    ''' <summary>
    ''' Returns 0 when rPMSObject is its object's last revision and 1 when a later revision exists,
    ''' which the callers take as a refusal of the operation rFunctionName names.
    ''' </summary>
    Function IsLastRevision(ByRef smSession As ISmSession, ByVal rPMSObject As ISmObject, ByVal rFunctionName As String) As Integer
        If rPMSObject.RetrieveLastRevisionObject(2).ObjectId = rPMSObject.ObjectId Then
            IsLastRevision = 0
        Else
            IsLastRevision = 1
        End If
    End Function

    ''' <summary>
    ''' True when a schedule (an object of PMS_CLASS) is linked to the project through PMS_PRJ_REL,
    ''' in which case the pages refuse to copy another WBS into it.
    ''' </summary>
    Function IsLinkWithSchedule(ByRef SmSession As ISmSession, ByVal ProjectObjectId As Integer) As Boolean
        Dim ProjectObject As ISmObject
        Dim QueryDef As ISmQueryDefinition

        ' The project is loaded from the class named Projects, not from the PRJ_CLASS key that
        ' GetClassName uses for Project.
        ProjectObject = SmSession.ObjectStore.RetrieveObject(SmSession.MetaInfo.SmClassByName("Projects").ClassId, ProjectObjectId)
        QueryDef = SmSession.ObjectStore.NewQueryDefinition()
        QueryDef.Roles.Add(SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_CLASS")).ClassId, "S")
        QueryDef.Roles.Add(SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_PRJ_REL")).ClassId, "L")
        ' Any related object found through that query counts.
        IsLinkWithSchedule = ProjectObject.RetrieveRelations(QueryDef).Count > 0
    End Function

    Function IsLoginUserAdmin(ByRef SmSession As ISmSession) As Boolean
        IsLoginUserAdmin = SmSession.UserMetaInfo.UserAdmin
    End Function

    ''' <summary>
    ''' True when the signed-in user belongs to the group 'Project Creator'.
    ''' </summary>
    Function IsLoginUserProjectCreator(ByRef SmSession As ISmSession) As Boolean
        Dim Users As ISmUsers
        Dim Groups As ISmGroups
        Dim i As Integer

        Users = SmSession.SmSecurity.GetAllUsers
        ' Finds the signed-in user among all users by id and reads only that user's global groups.
        ' A group name must equal Project Creator to match.
        Groups = Users.Item(Users.IndexOfById(SmSession.UserMetaInfo.UserId)).GetGlobalGroups
        IsLoginUserProjectCreator = False
        For i = 0 To Groups.Count - 1
            If Groups.Item(i).Name = "Project Creator" Then IsLoginUserProjectCreator = True
        Next
    End Function

    ''' <summary>
    ''' The next number of the sequence of that name, as text.
    ''' </summary>
    Function CreateSequence(ByVal SmSession As SmSession, ByVal SequenceName As String) As String
        CreateSequence = CStr(SmSession.ObjectStore.Sequences.ItemByName(SequenceName).IncrementGlobal)
    End Function

    ''' <summary>
    ''' After SingleObject has been approved, carries the approval down its WBS: every task under it
    ''' that the user may approve is approved with the same record, level by level. Returns ERR_NONE.
    ''' </summary>
    Function Setting_WF_LC(ByRef SmSession As ISmSession, ByRef SingleObject As ISmObject, ByRef Behavior As ISmBehavior, ByRef SessionUtil As SmarTeam.Std.Interop.SmarTeam.SmUtil.ISmSessionUtil, ByRef TaskRecord As SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecord) As Integer
        Dim Children As ISmObjects
        Dim ChildObject As ISmObject
        Dim Operation As ISmOperation
        Dim i As Integer

        ' Works depth-first: a child is approved before its own subtree is visited, and the
        ' subtree is visited even when the child itself may not be approved.
        Children = SingleObject.RetrieveChildren(Nothing)
        For i = 0 To Children.Count - 1
            ChildObject = Children(i)
            ' APPROVE is looked up for each child's own class.
            Operation = SmSession.MetaInfo.OperationsForClass(ChildObject.ClassId).ItemByName("APPROVE")
            If SessionUtil.OperationAllowedOnObject(ChildObject, Operation) Then
                SessionUtil.Approve(ChildObject, TaskRecord)
            End If
            ' The recursive call's result is not used; it is ERR_NONE whenever the call returns.
            Setting_WF_LC(SmSession, ChildObject, Behavior, SessionUtil, TaskRecord)
        Next
        Setting_WF_LC = ERR_NONE
    End Function

    ''' <summary>
    ''' The message translator the server hooks (002) reach as MyNlsUtility.
    ''' </summary>
    Public MyNlsUtility As New SmarTeam.Std.Foundation.NlsUtility

    ''' <summary>
    ''' Finds the schedule linked to the project through PMS_PRJ_REL: returns ERR_NONE and sets
    ''' ScheduleObject to it, or ERR_GEN when the project has none.
    ''' </summary>
    Function GetProjectSchedule(ByRef SmSession As ISmSession, ByRef ScheduleObject As ISmObject, ByVal ProjectObject As ISmObject) As Integer
        Dim QueryDef As ISmQueryDefinition
        Dim Schedules As ISmObjects

        QueryDef = SmSession.ObjectStore.NewQueryDefinition()
        ' The other side must belong to the class named Schedule, whereas IsLinkWithSchedule uses
        ' PMS_CLASS. When several schedules are linked, the first one returned is used, and on
        ' ERR_GEN ScheduleObject keeps the value the caller passed.
        QueryDef.Roles.Add(SmSession.MetaInfo.SmClassByName("Schedule").ClassId, "S")
        QueryDef.Roles.Add(SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_PRJ_REL")).ClassId, "L")
        Schedules = ProjectObject.RetrieveRelations(QueryDef)
        If Schedules.Count = 0 Then
            GetProjectSchedule = ERR_GEN
        Else
            ScheduleObject = Schedules(0)
            GetProjectSchedule = ERR_NONE
        End If
    End Function

    ''' <summary>
    ''' Gives SonObject the WBS code of ParentObject's newest child: the parent's code followed by
    ''' the two-digit number after the highest of its other children, e.g. 0103 under 01 when 0101
    ''' and 0102 are taken. The caller saves the son.
    ''' </summary>
    Sub SetWbsCode(ByRef SmSession As ISmSession, ByVal ParentObject As ISmObject, ByVal SonObject As ISmObject)
        Dim Children As ISmObjects
        Dim Number As Integer
        Dim i As Integer

        Children = ParentObject.RetrieveChildren(Nothing)
        Number = 0
        For i = 0 To Children.Count - 1
            ' Only the last two characters of each other child's code are read, and Val gives 0
            ' for text that does not start with a digit. Skipping SonObject means that, when it is
            ' already linked as a child, its own code does not raise the number.
            If Children(i).ObjectId <> SonObject.ObjectId AndAlso Val(Right(Children(i).Data.ValueAsString("CN_WBS_CODE"), 2)) > Number Then
                Number = Val(Right(Children(i).Data.ValueAsString("CN_WBS_CODE"), 2))
            End If
        Next
        ' Format 00 pads to two digits, so 9 becomes 09. The code is set only in memory.
        SonObject.Data.Value("CN_WBS_CODE") = ParentObject.Data.ValueAsString("CN_WBS_CODE") & Format(Number + 1, "00")
    End Sub

End Module
