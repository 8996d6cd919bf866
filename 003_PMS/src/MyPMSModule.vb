' Keeps the planned dates of project tasks consistent with their precedence links, and supplies
' page helpers for alerts, permission checks and translated text. Each link in PMS_PRECTASK joins
' a task to a related task with one of four relations: FS, FF, SS or SF. CheckPrecValidation
' refuses proposed dates for a task that break a link to its related tasks. PropergationTreeAdd
' works the other way: it pushes later the dates of tasks linked to a changed task, saves them and
' recurses down the chain, writing each moved task as a JavaScript array entry into a shared
' StringBuilder numbered by a shared counter. SmShowAlert writes an error alert into the response,
' and EndFailedPostBack then stops a postback.
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports SmarTeam.Std.Interop.SmarTeam
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Interop.SmarTeam.SmartFlow
Imports DS.Solution.Common
Imports SmarTeam.Std.SystemConfiguration
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Foundation.Specialized


Module MyPMSModule

    Public Const ERR_NONE As Integer = 0
    Public Const ERR_GEN As Integer = 1
    '********************************************************************************
    'Global Proc name: PropergationTreeAdd
    'Input params: SmSession: main session, SimpleQuery: query, ProjectID: project id, ChangedObject: changed task
    'output params: none
    'Global variables :none
    'Description: Retrieve child object and update the dates
    '********************************************************************************
    Function PropergationTreeAdd(ByRef SmSession As ISmSession, ByVal SimpleQuery As ISmSimpleQuery, ByVal ProjectID As Integer, ByVal ChangedObject As ISmObject, ByRef Behavior As ISmBehavior, ByRef sb As StringBuilder, ByRef UpdateCounter As Integer) As Integer
        Dim i As Integer
        Dim ChildSmObject As ISmObject
        Dim dtStartDate, dtEndDate As Date
        Dim pertNode As PertClass.PertNode
        Dim ParentStartDate, ParentEndDate As Double
        Dim strSql As Object

        ' The changed task's planned dates are read once, before the loop, as OLE Automation date
        ' numbers, and every link below is compared against these two values.
        ParentStartDate = ChangedObject.Data.ValueAsDate("CN_PLAN_START")
        ParentEndDate = ChangedObject.Data.ValueAsDate("CN_PLAN_END")
        ' A new query is assigned to the by-value parameter on every call. A recursive call below
        ' therefore gets its own result set, while the caller's loop keeps reading its own
        ' records.
        SimpleQuery = SmSession.ObjectStore.NewSimpleQuery()
        SimpleQuery.RunQueryMode = RunQueryModeEnum.QueryDatabase
        strSql = "select P.CLASS_ID, P.OBJECT_ID, P.CN_PLAN_START, P.CN_PLAN_END, PT.CN_RELATION "
        strSql &= " from PMS_PRECTASK PT, TN_PMS P "
        ' Selects the tasks whose links name the changed task as their related task, with each
        ' link's relation code and those tasks' current planned dates.
        strSql = strSql & " WHERE P.OBJECT_ID = PT.CN_TASK_ID AND CN_RELTASK_ID = '" & ChangedObject.ObjectId & "'"
        SimpleQuery.SelectStatement = strSql
        SimpleQuery.Run()

        strSql = ""

        For i = 0 To SimpleQuery.QueryResult.RecordCount - 1
            ' The full object is needed so it can be edited and saved. A record that cannot be
            ' retrieved stops the whole propagation with an exception.
            ChildSmObject = SmSession.ObjectStore.RetrieveObject(SimpleQuery.QueryResult.ValueAsInteger("CLASS_ID", i), SimpleQuery.QueryResult.ValueAsInteger("OBJECT_ID", i))

            If ChildSmObject Is Nothing Then Throw New Exception("Can't retrieve object.")

            ' Relation codes are matched exactly, and a link with any other code leaves its task
            ' untouched.
            Select Case SimpleQuery.QueryResult.ValueAsString("CN_RELATION", i)
                Case "FS"
                    ' FS means the task must start at least one day after the changed task ends.
                    ' If the changed task ends on day 10 and this task starts on day 10, then day
                    ' 11 is later, so the start moves to day 11 and the end is recomputed forward
                    ' from it with CN_TERM for the project. A task already starting on day 12 is
                    ' left alone, and its own links are not followed.
                    If DateAdd(DateInterval.Day, 1, Date.FromOADate(ParentEndDate)) > Date.FromOADate(ChildSmObject.Data.ValueAsDate("CN_PLAN_START")) Then
                        ChildSmObject.Data.ValueAsDate("CN_PLAN_START") = DateAdd(DateInterval.Day, 1, Date.FromOADate(ParentEndDate)).ToOADate()
                        ChildSmObject.Data.ValueAsDate("CN_PLAN_END") = PMSModule.GetEndDateAsDouble(SmSession, ProjectID, Date.FromOADate(ChildSmObject.Data.ValueAsDate("CN_PLAN_START")), ChildSmObject.Data.Value("CN_TERM"))
                        ' A term of zero is saved as one, but only after the end date has already
                        ' been derived from the stored term.
                        If ChildSmObject.Data.Value("CN_TERM") = 0 Then ChildSmObject.Data.Value("CN_TERM") = 1

                        ' Saves with the caller's Behavior before the dates are read back for the
                        ' page output, so the entry shows the values as saved.
                        ChildSmObject.UpdateEx(Behavior)

                        dtStartDate = Date.FromOADate(ChildSmObject.Data.ValueAsDate("CN_PLAN_START"))
                        dtEndDate = Date.FromOADate(ChildSmObject.Data.ValueAsDate("CN_PLAN_END"))
                        ' Each entry reads arrPrecInfo[n] = new Array(id, term, 'yyyy-mm-dd',
                        ' 'yyyy-mm-dd'). Right("0" & m, 2) pads month and day, so 3 gives "03" and
                        ' 12 gives "012" trimmed to "12". The counter is raised afterwards so the
                        ' next entry takes the next index.
                        sb = sb.Append("arrPrecInfo[" & UpdateCounter & "] = new Array(" & ChildSmObject.ObjectId & "," & ChildSmObject.Data.Value("CN_TERM") & ",'" & dtStartDate.Year & "-" & Right("0" & dtStartDate.Month, 2) & "-" & Right("0" & dtStartDate.Day, 2) & "','" & dtEndDate.Year & "-" & Right("0" & dtEndDate.Month, 2) & "-" & Right("0" & dtEndDate.Day, 2) & "');") ' insert the changed date to the web for others updating
                        UpdateCounter = UpdateCounter + 1

                        ' PropagationWeb receives the same builder and counter before the
                        ' recursion walks the moved task's own links. Recursion ends on any branch
                        ' where no date has to move.
                        PMSModule.PropagationWeb(SmSession, ChildSmObject, ChildSmObject.ClassId, sb, UpdateCounter)
                        PropergationTreeAdd(SmSession, SimpleQuery, ProjectID, ChildSmObject, Behavior, sb, UpdateCounter)
                    End If

                Case "FF"
                    ' FF means the task must not end before the changed task ends. The end is
                    ' aligned to it and the start is recomputed backwards from the new end and the
                    ' term.
                    If Date.FromOADate(ParentEndDate) > Date.FromOADate(ChildSmObject.Data.ValueAsDate("CN_PLAN_END")) Then
                        ChildSmObject.Data.ValueAsDate("CN_PLAN_END") = Date.FromOADate(ParentEndDate).ToOADate()
                        ChildSmObject.Data.ValueAsDate("CN_PLAN_START") = PMSModule.GetStartDateAsDouble(SmSession, ProjectID, Date.FromOADate(ChildSmObject.Data.ValueAsDate("CN_PLAN_END")), ChildSmObject.Data.Value("CN_TERM"))
                        If ChildSmObject.Data.Value("CN_TERM") = 0 Then ChildSmObject.Data.Value("CN_TERM") = 1

                        ChildSmObject.UpdateEx(Behavior)

                        dtStartDate = Date.FromOADate(ChildSmObject.Data.ValueAsDate("CN_PLAN_START"))
                        dtEndDate = Date.FromOADate(ChildSmObject.Data.ValueAsDate("CN_PLAN_END"))
                        sb = sb.Append("arrPrecInfo[" & UpdateCounter & "] = new Array(" & ChildSmObject.ObjectId & "," & ChildSmObject.Data.Value("CN_TERM") & ",'" & dtStartDate.Year & "-" & Right("0" & dtStartDate.Month, 2) & "-" & Right("0" & dtStartDate.Day, 2) & "','" & dtEndDate.Year & "-" & Right("0" & dtEndDate.Month, 2) & "-" & Right("0" & dtEndDate.Day, 2) & "');") ' insert the changed date to the web for others updating
                        UpdateCounter = UpdateCounter + 1

                        PMSModule.PropagationWeb(SmSession, ChildSmObject, ChildSmObject.ClassId, sb, UpdateCounter)
                        PropergationTreeAdd(SmSession, SimpleQuery, ProjectID, ChildSmObject, Behavior, sb, UpdateCounter)
                    End If

                Case "SS"
                    ' SS means the task must not start before the changed task starts. The start
                    ' is aligned to it and the end is recomputed forward.
                    If Date.FromOADate(ParentStartDate) > Date.FromOADate(ChildSmObject.Data.ValueAsDate("CN_PLAN_START")) Then
                        ChildSmObject.Data.ValueAsDate("CN_PLAN_START") = Date.FromOADate(ParentStartDate).ToOADate()
                        ChildSmObject.Data.ValueAsDate("CN_PLAN_END") = PMSModule.GetEndDateAsDouble(SmSession, ProjectID, Date.FromOADate(ChildSmObject.Data.ValueAsDate("CN_PLAN_START")), ChildSmObject.Data.Value("CN_TERM"))
                        If ChildSmObject.Data.Value("CN_TERM") = 0 Then ChildSmObject.Data.Value("CN_TERM") = 1

                        ChildSmObject.UpdateEx(Behavior)

                        dtStartDate = Date.FromOADate(ChildSmObject.Data.ValueAsDate("CN_PLAN_START"))
                        dtEndDate = Date.FromOADate(ChildSmObject.Data.ValueAsDate("CN_PLAN_END"))
                        sb = sb.Append("arrPrecInfo[" & UpdateCounter & "] = new Array(" & ChildSmObject.ObjectId & "," & ChildSmObject.Data.Value("CN_TERM") & ",'" & dtStartDate.Year & "-" & Right("0" & dtStartDate.Month, 2) & "-" & Right("0" & dtStartDate.Day, 2) & "','" & dtEndDate.Year & "-" & Right("0" & dtEndDate.Month, 2) & "-" & Right("0" & dtEndDate.Day, 2) & "');") ' insert the changed date to the web for others updating
                        UpdateCounter = UpdateCounter + 1

                        PMSModule.PropagationWeb(SmSession, ChildSmObject, ChildSmObject.ClassId, sb, UpdateCounter)
                        PropergationTreeAdd(SmSession, SimpleQuery, ProjectID, ChildSmObject, Behavior, sb, UpdateCounter)
                    End If

                Case "SF"
                    ' SF means the task must not end before the changed task starts. The end is
                    ' moved to that start and the start is recomputed backwards.
                    If Date.FromOADate(ParentStartDate) > Date.FromOADate(ChildSmObject.Data.ValueAsDate("CN_PLAN_END")) Then
                        ChildSmObject.Data.ValueAsDate("CN_PLAN_END") = Date.FromOADate(ParentStartDate).ToOADate()
                        ChildSmObject.Data.ValueAsDate("CN_PLAN_START") = PMSModule.GetStartDateAsDouble(SmSession, ProjectID, Date.FromOADate(ChildSmObject.Data.ValueAsDate("CN_PLAN_END")), ChildSmObject.Data.Value("CN_TERM"))
                        If ChildSmObject.Data.Value("CN_TERM") = 0 Then ChildSmObject.Data.Value("CN_TERM") = 1

                        ChildSmObject.UpdateEx(Behavior)

                        dtStartDate = Date.FromOADate(ChildSmObject.Data.ValueAsDate("CN_PLAN_START"))
                        dtEndDate = Date.FromOADate(ChildSmObject.Data.ValueAsDate("CN_PLAN_END"))
                        sb = sb.Append("arrPrecInfo[" & UpdateCounter & "] = new Array(" & ChildSmObject.ObjectId & "," & ChildSmObject.Data.Value("CN_TERM") & ",'" & dtStartDate.Year & "-" & Right("0" & dtStartDate.Month, 2) & "-" & Right("0" & dtStartDate.Day, 2) & "','" & dtEndDate.Year & "-" & Right("0" & dtEndDate.Month, 2) & "-" & Right("0" & dtEndDate.Day, 2) & "');") ' insert the changed date to the web for others updating
                        UpdateCounter = UpdateCounter + 1

                        PMSModule.PropagationWeb(SmSession, ChildSmObject, ChildSmObject.ClassId, sb, UpdateCounter)
                        PropergationTreeAdd(SmSession, SimpleQuery, ProjectID, ChildSmObject, Behavior, sb, UpdateCounter)
                    End If

            End Select
        Next
    End Function

    '********************************************************************************
    'Global Proc name: CheckPrecValidation
    'Input params: SmSession: session, SmObject: check object, ChengedStartDate, ChengedEndDate
    'output params: return the sErrorMessage in the string if error occur
    'Global variables :none
    'Description: Check the dates of the task against its preceding tasks before update
    '********************************************************************************
    Public Function CheckPrecValidation(ByRef SmSession As ISmSession, ByVal SmObject As ISmObject, ByVal ChengedStartDate As Date, ByVal ChengedEndDate As Date) As String
        ' Returns an empty string when the task has no links, or when the proposed dates satisfy
        ' all of them. Otherwise it returns one sentence per broken link, joined with no
        ' separator, each naming the related task's WBS code.
        Dim SimpleQuery As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        Dim nRecord As Object
        Dim sSql As Object
        Dim dParentEndDate, dTaskStartDate As Date
        Dim sErrorMessage As String
        Dim iRecordCount As Object
        Dim dParentStartDate As Date
        Dim ItemRelation As String
        SimpleQuery.RunQueryMode = RunQueryModeEnum.QueryDatabase
        ' Here the checked task is the CN_TASK_ID side and the joined rows are its related tasks,
        ' the reverse direction of the query in PropergationTreeAdd.
        sSql = "select P.CN_WBS_CODE, P.CN_PLAN_START, P.CN_PLAN_END, PT.CN_RELATION from PMS_PRECTASK PT, TN_PMS P WHERE P.OBJECT_ID = PT.CN_RELTASK_ID "
        sSql = sSql & " AND CN_TASK_ID = '" & SmObject.ObjectId & "'"
        SimpleQuery.SelectStatement = sSql
        SimpleQuery.Run()

        sErrorMessage = ""
        If SimpleQuery.QueryResult.RecordCount > 0 Then
            For nRecord = 0 To SimpleQuery.QueryResult.RecordCount - 1
                dParentStartDate = Date.FromOADate(SimpleQuery.QueryResult.ValueAsDate("CN_PLAN_START", nRecord))
                ' The time of day is dropped from the related task's dates, so that side of each
                ' comparison works on whole days.
                dParentStartDate = New Date(dParentStartDate.Year, dParentStartDate.Month, dParentStartDate.Day)
                dParentEndDate = Date.FromOADate(SimpleQuery.QueryResult.ValueAsDate("CN_PLAN_END", nRecord))
                dParentEndDate = New Date(dParentEndDate.Year, dParentEndDate.Month, dParentEndDate.Day)

                ItemRelation = SimpleQuery.QueryResult.ValueAsString("CN_RELATION", nRecord)

                Select Case ItemRelation
                    Case "FS"
                        ' FS needs a start at least one day after the related task's end. A
                        ' related end on day 10 allows a start from day 11, while a start on day
                        ' 10 adds the message.
                        If DateAdd(DateInterval.Day, 1, dParentEndDate) > ChengedStartDate Then
                            sErrorMessage = sErrorMessage & "Start Date cannot be earlier than End Date(" & dParentEndDate & ") of Releated Task (" & SimpleQuery.QueryResult.ValueAsString("CN_WBS_CODE", nRecord) & ")."
                        End If

                    Case "FF"
                        ' FF needs the proposed end to be on or after the related task's end.
                        If dParentEndDate > ChengedEndDate Then
                            sErrorMessage = sErrorMessage & "End Date of Task cannot be earlier than End Date(" & dParentEndDate & ") of Related Task (" & SimpleQuery.QueryResult.ValueAsString("CN_WBS_CODE", nRecord) & ")."
                        End If
                    Case "SS"
                        ' SS needs the proposed start to be on or after the related task's start.
                        If dParentStartDate > ChengedStartDate Then
                            sErrorMessage = sErrorMessage & "Start Date of Task cannot be earlier than Start Date (" & dParentStartDate & ") of Releated Task (" & SimpleQuery.QueryResult.ValueAsString("CN_WBS_CODE", nRecord) & ")."
                        End If

                    Case "SF"
                        ' SF needs the proposed end to be on or after the related task's start.
                        If dParentStartDate > ChengedEndDate Then
                            sErrorMessage = sErrorMessage & "End Date of Task cannot be earlier than Start Date (" & dParentStartDate & ") of Related Task (" & SimpleQuery.QueryResult.ValueAsString("CN_WBS_CODE", nRecord) & ")."
                        End If
                End Select
            Next
        End If
        CheckPrecValidation = sErrorMessage
    End Function

    ''' <summary>
    ''' Writes a script block into the response that shows the exception's message in a browser
    ''' alert and then leaves the page.
    ''' </summary>
    Public Sub SmShowAlert(ByVal cPage As Page, ByVal ex As Exception, ByVal bIsNewWindow As Boolean)
        Dim strMessage As String
        ' The text is placed inside a JavaScript string literal: a CRLF line break, and a \n that
        ' a message writes as the escape, become one line feed, which the encoding below turns
        ' into the \n escape.
        strMessage = Replace(Replace(ex.Message, vbCrLf, vbLf), "\n", vbLf)
        ' Apostrophes become backticks, as the alerts show them.
        strMessage = Replace(strMessage, "'", "`")
        ' Backslashes, quotes, line breaks and angle brackets are escaped for the single-quoted
        ' literal, so the message can neither end it early nor close the script block.
        strMessage = System.Web.HttpUtility.JavaScriptStringEncode(strMessage)
        ' A page opened as its own window closes after the alert. Otherwise, a page shown as a
        ' modal dialog, where window.dialogArguments is set, closes, and any other page goes back
        ' one step in history.
        If bIsNewWindow Then
            cPage.Response.Write("<script language='javascript'>alert('" & strMessage & "');window.close();</script>")
        Else
            cPage.Response.Write("<script language='javascript'>alert('" & strMessage & "');" + _
                                 "if(window.dialogArguments) {window.close();}" + _
                                 "else{history.back();}</script>")
        End If
    End Sub

    Public Sub EndFailedPostBack(ByVal cPage As Page)
        ' A failed load ends a postback here, after its alert, so that no event handler runs past
        ' a refused check. A first request still renders the page.
        If cPage.IsPostBack Then cPage.Response.End()
    End Sub

    ''' <summary>
    ''' Finds the operation by its name among all operations, then asks the session's security
    ''' whether it is allowed on the given object.
    ''' </summary>
    Public Function CheckAuthorization(ByRef SmSession As ISmSession, ByVal SmObject As ISmObject, ByVal OperationDescription As String) As Boolean
        Dim SmOperation As ISmOperation
        SmOperation = SmSession.MetaInfo.AllOperations(True).ItemByName(OperationDescription)
        Return SmSession.SmSecurity.IsOperationAllowed(SmOperation.Id, SmObject)
    End Function

    ''' <summary>
    ''' Returns False when there is no user-defined operation list at all, but throws when the list
    ''' lacks the named operation. A found operation is checked against the session's current user
    ''' rather than an object.
    ''' </summary>
    Public Function CheckUserDefinedAuthorization(ByRef SmSession As ISmSession, ByVal OperationDescription As String) As Boolean
        Dim SmOperations As ISmOperations
        Dim SmOperation As ISmOperation

        SmOperations = SmSession.MetaInfo.AllUserDefinedOperations

        If SmOperations Is Nothing Then
            Return False
        Else
            SmOperation = SmOperations.ItemByName(OperationDescription)
            If SmOperation Is Nothing Then
                Throw New Exception("Can't find '" & OperationDescription & "' operation.")
            Else
                Return SmSession.SmSecurity.IsOperationAllowed(SmOperation.Id, SmSession.UserMetaInfo.User)
            End If
        End If
    End Function

    ''' <summary>
    ''' The lookup goes through the shared NlsUtility.GetTranslatedMessage with the fixed NLSLoc
    ''' location, passing on the key and the default text.
    ''' </summary>
    Public Function SmartProjectGetTranslatedMessage(ByVal nls As NlsUtility, ByVal key As String, ByVal defaultStr As String) As String
        Return NlsUtility.GetTranslatedMessage(NLSLoc, key, defaultStr)
    End Function

    ''' <summary>
    ''' Location string for the translation lookup above.
    ''' </summary>
    Public Const NLSLoc = "Ds.Bpc.NLS.Controls.SmartProject"
End Module
