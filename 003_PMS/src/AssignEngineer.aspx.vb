' Serves a web page where a user picks, from a project's participants, the engineers assigned to
' one task, gives each a participation ratio and marks one person in charge. Page_Load checks the
' license and the user's Update right on the task named by the oid and cid query values,
' translates the labels and resolves the task's project. ShowParticipants and ShowOperators then
' fill two repeaters from direct SQL queries. btnSave_Click compares the posted hidden fields with
' the dtOperators table and NumOfOperator that ShowOperators built earlier in the same request,
' and inserts, updates or deletes pms_taskuser rows. It then reloads the assignments, calls the
' PMSModule cost and propagation routines and closes the browser window.
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Interop.SmarTeam

'**************************************************************************************************************************
'  ASSIGN PARTICIPANT ENGINEER PAGE
'  MAY 2008 - this page is more or less restrictive version of
'             TaskUser page.
'**************************************************************************************************************************
Public Class AssignEngineer
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The task being edited, loaded in Page_Load from the oid and cid query values; its ObjectId
    ''' keys every pms_taskuser row read or written here.
    ''' </summary>
    Protected SmObject As SMApplic.ISmObject
    Protected SmSession As SMApplic.ISmSession
    ''' <summary>
    ''' The project the task references through CN_PROJECT_ID; only its ObjectId is used, to find
    ''' the project's participants.
    ''' </summary>
    Protected ProjectObject As SMApplic.ISmObject
    Protected Engine As SMApplic.SmEngine
    Protected DataBase As SMApplic.SmDatabase
    Private UserClassId As Integer      ' FOR CHECK WHICH USER ARE LOGINED. ( ADMIN? OR NORMAL USER? )
    ''' <summary>
    ''' Row count of dtOperators as set by ShowOperators; btnSave_Click uses it as the loop bound
    ''' over dtOperators.Rows, so the two must always be set together.
    ''' </summary>
    Private NumOfOperator As Integer    ' NUMBER OF PARTICIPANT ENGINEER ASSIGNED TO ITEM
    ''' <summary>
    ''' Rebuilt from the database by ShowParticipants on every request and bound to rptParticipants.
    ''' </summary>
    Protected dtParticipants As DataTable    ' data table for the participants of the project
    Protected WithEvents rptOperators As System.Web.UI.WebControls.Repeater
    Protected WithEvents btnSave As System.Web.UI.WebControls.ImageButton
    Protected WithEvents lblTask As System.Web.UI.WebControls.Label
    Protected WithEvents rptParticipants As System.Web.UI.WebControls.Repeater
    Protected WithEvents lblLeftPaneTitle As System.Web.UI.WebControls.Label
    Protected WithEvents lblRightPaneTitle As System.Web.UI.WebControls.Label
    Protected WithEvents lblComment As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
    Protected WithEvents ltlLogin As System.Web.UI.WebControls.Literal
    Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Holds the task's pms_taskuser rows as they were when the request began; btnSave_Click treats
    ''' it as the baseline against which the posted selection is compared.
    ''' </summary>
    Protected dtOperators As DataTable       ' data table for the operator users who are selected
    Protected MyNlsUtility As NlsUtility

    ''' <summary>
    ''' All three alert texts are filled in Page_Load from translation keys, with the English text
    ''' as fallback.
    ''' </summary>
    Protected sAlertMsg1 As String              'Alert Message(sAlertMsg1 : No body is designated as the person in charge of the task. Please, designate person in charge.
    Protected sAlertMsg2 As String              'Alert Message(sAlertMsg2 : Sum of participation ratio is over 100%. Check input value.)
    Protected sAlertMsg3 As String              'Alert Message(sAlertMsg3 : Sum of participation ratio is less than 100%. Check input value.)

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Runs on every request, postbacks included, so dtOperators and NumOfOperator are rebuilt
    ''' before btnSave_Click runs unless an earlier step throws; any exception skips the remaining
    ''' setup and is reported through MyPMSModule.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Try
            ' These headers tell browsers and proxies not to cache the page, so reopening it shows
            ' the current assignment and not a stale copy.
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")

            MyNlsUtility = New NlsUtility
            SmSession = SessionUtility.SmSession

            Dim mLc As LC = New LC
            Dim License As String

            ' The license check returns a fixed token on success and a message otherwise; that
            ' message is appended to the translated error text.
            License = mLc.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If License <> "iTiSoK" Then
                Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLLICENSE", "It is faild to get license.") & " : " & License)
            End If

            Dim mObjectId As Long
            Dim mClassId As Integer
            Dim navName As String

            ' oid and cid identify the task object, and nb is an optional breadcrumb prefix.
            mObjectId = Request.QueryString("oid")
            mClassId = Request.QueryString("cid")
            navName = Request.QueryString("nb")
            SmObject = SmSession.ObjectStore.RetrieveObject(mClassId, mObjectId)

            ' Editing assignments needs Update permission on the task itself; without it the
            ' exception prevents all rendering below.
            If MyPMSModule.CheckAuthorization(SmSession, SmObject, "Update") = False Then
                Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
            End If

            lblPageSubject.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEASSIGNENGINEER.PAGESUBJECT", "Assign Engineer")
            lblPageNav.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEASSIGNENGINEER.PAGESUBJECT", "Assign Engineer")
            ' The nb value is HTML-encoded before it is prepended, e.g. nb "Tasks" gives
            ' "Tasks>Assign Engineer".
            If navName <> "" Then
                lblPageNav.Text = Server.HtmlEncode(navName) & ">" & lblPageNav.Text
            End If
            lblLeftPaneTitle.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEASSIGNENGINEER.LBLLEFTPANELTITLE", "Project Participants :")
            lblRightPaneTitle.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEASSIGNENGINEER.LBLRIGHTPANELTITLE", "Responsible Engineer :")
            lblComment.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEASSIGNENGINEER.LBLASSIGNCOMMENT", "Person in charge of the task are checked.")

            sAlertMsg1 = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEASSIGNENGINEER.ALERTMSG1", "No body is designated as the person in charge of the task. Please, designate person in charge.")
            sAlertMsg2 = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEASSIGNENGINEER.ALERTMSG2", "Sum of participation ratio is over 100%. Check input value.")
            sAlertMsg3 = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEASSIGNENGINEER.ALERTMSG3", "Sum of participation ratio is less than 100%. Check input value.")

            '------------------------------------------------------------
            '  TRANSLATE : CONTEXT MENU
            Dim mStringBuffer As New Text.StringBuilder
            ' Builds a startup script that sets the text of client labels (context menu entries
            ' and the column headers of both lists) to translated strings; every id passed to
            ' getRef must exist in the page markup, and Chr(13) separates the statements.
            mStringBuffer = mStringBuffer.Append("<script language='javascript'>")
            mStringBuffer = mStringBuffer.Append(Chr(13))
            mStringBuffer = mStringBuffer.Append("getRef('lblCMenuPart1').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEASSIGNENGINEER.CMENUPART1", "Add Participants") & "';")
            mStringBuffer = mStringBuffer.Append(Chr(13))
            mStringBuffer = mStringBuffer.Append("getRef('lblCMenuPart2').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEASSIGNENGINEER.CMENUPART2", "User Infomation") & "';")
            mStringBuffer = mStringBuffer.Append(Chr(13))
            mStringBuffer = mStringBuffer.Append("getRef('lblCMenuEng1').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEASSIGNENGINEER.CMENUENG1", "Change Ratio") & "';")
            mStringBuffer = mStringBuffer.Append(Chr(13))
            mStringBuffer = mStringBuffer.Append("getRef('lblCMenuEng2').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEASSIGNENGINEER.CMENUENG2", "Equalize") & "';")
            mStringBuffer = mStringBuffer.Append(Chr(13))
            mStringBuffer = mStringBuffer.Append("getRef('lblCMenuEng3').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEASSIGNENGINEER.CMENUENG3", "Remove") & "';")
            mStringBuffer = mStringBuffer.Append(Chr(13))


            mStringBuffer = mStringBuffer.Append("getRef('lblLoginP').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLTABLEOPERATORHEAD1", "Login") & "';")
            mStringBuffer = mStringBuffer.Append(Chr(13))
            mStringBuffer = mStringBuffer.Append("getRef('lblNameP').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLTABLEOPERATORHEAD2", "Name") & "';")
            mStringBuffer = mStringBuffer.Append(Chr(13))
            mStringBuffer = mStringBuffer.Append("getRef('lblTitleP').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERS.LBLTITLE", "Title") & "';")
            mStringBuffer = mStringBuffer.Append(Chr(13))
            mStringBuffer = mStringBuffer.Append("getRef('lblDeptP').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLTABLEOPERATORHEAD4", "Dept") & "';")
            mStringBuffer = mStringBuffer.Append(Chr(13))
            mStringBuffer = mStringBuffer.Append("getRef('lblAuthorityP').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEASSIGNENGINEER.CMENUENG3", "Remove") & "';")
            mStringBuffer = mStringBuffer.Append(Chr(13))
            mStringBuffer = mStringBuffer.Append("getRef('lblObjectP').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPORTALINFO.LBLTABLETASKSHEAD12", "Object ID") & "';")
            mStringBuffer = mStringBuffer.Append(Chr(13))

            mStringBuffer = mStringBuffer.Append("getRef('lblLogin').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLTABLEOPERATORHEAD1", "Login") & "';")
            mStringBuffer = mStringBuffer.Append(Chr(13))
            mStringBuffer = mStringBuffer.Append("getRef('lblName').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLTABLEOPERATORHEAD2", "Name") & "';")
            mStringBuffer = mStringBuffer.Append(Chr(13))
            mStringBuffer = mStringBuffer.Append("getRef('lblTitle').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERS.LBLTITLE", "Title") & "';")
            mStringBuffer = mStringBuffer.Append(Chr(13))
            mStringBuffer = mStringBuffer.Append("getRef('lblDept').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLTABLEOPERATORHEAD4", "Dept") & "';")
            mStringBuffer = mStringBuffer.Append(Chr(13))
            mStringBuffer = mStringBuffer.Append("getRef('lblRatio').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLTABLEOPERATORHEAD3", "participation Ratio") & "';")
            mStringBuffer = mStringBuffer.Append(Chr(13))
            mStringBuffer = mStringBuffer.Append("getRef('lblObject').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPORTALINFO.LBLTABLETASKSHEAD12", "Object ID") & "';")
            mStringBuffer = mStringBuffer.Append(Chr(13))

            mStringBuffer = mStringBuffer.Append("</script>")
            ' RegisterStartupScript emits the block at the end of the form, after the elements it
            ' refers to have been rendered.
            RegisterStartupScript("SmScript", mStringBuffer.ToString)
            '-----------------------------------------------------------
            '  ADD JAVASCRIPT ROUTINE TO THE BUTTONs

            btnSave.Attributes.Add("onclick", "return fnSave()")

            SmSession = SessionUtility.SmSession
            ' The project must be resolved and retrieved before ShowParticipants runs, because its
            ' query is keyed on ProjectObject.ObjectId.
            ProjectObject = SmObject.GetReferencedObject("CN_PROJECT_ID")
            ProjectObject.Retrieve()
            UserClassId = SmSession.UserMetaInfo.User.ClassId

            ' Both lists are rebound on every request, including the postback of a save, so
            ' ShowOperators here supplies the baseline that btnSave_Click reads.
            ShowParticipants()
            ShowOperators()

            ' The task name comes from the attribute that GetRealName maps "PMS_NAME" to.
            lblTask.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEASSIGNENGINEER.LBLTASKNAME", "") & " " & SmObject.Data.ValueAsString(PMSModule.GetRealName(SmSession, "PMS_NAME"))

        Catch exp As Exception
            ' Any failure in Page_Load ends up here, so the page shows an alert in place of partly
            ' filled lists.
            MyPMSModule.SmShowAlert(Page, exp, False)
            MyPMSModule.EndFailedPostBack(Page)
        End Try
    End Sub


    '-------------------------------------------------------------------------------------------------
    ' Sub ShowParticipants()
    ' Retrieve the list of Participants of the projects from database
    ' and save it to the Data Table variable for populate the LIST Box.
    ' You don't need to check the logined user. Because the Authorization check is done before
    ' moving to this page.
    ' * 20080505 *
    '-------------------------------------------------------------------------------------------------
    Private Sub ShowParticipants()
        ' VARIBALES FOR THE QUERY STRING
        Dim sQry, sRole As String
        Dim i As Integer
        Dim iClassId As Integer
        Dim iUsr_Prj_Rel_Id As Integer
        Dim UsrPrjRelTableName As String

        '   FOR DATABASE
        Dim NumOfParticipant As Integer
        Dim objReleaseQuery As SMApplic.ISmSimpleQuery
        Dim aSelectStr As String

        ' Retrieving the class id of the Project Participants Relation related class
        ' And the class of the MSProject.
        '---------------------------------------------------------------------------------------------------
        iClassId = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PMS_PRJ_REL")).ClassId
        ' Both the class id and the table name of the user-project relation are looked up through
        ' GetRealName, so the query follows however the relation class is named in this
        ' installation.
        iUsr_Prj_Rel_Id = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "USR_PRJ_REL")).ClassId

        ' The simple query runs a hand-written SELECT directly against the database.
        objReleaseQuery = SmSession.ObjectStore.NewSimpleQuery
        objReleaseQuery.RunQueryMode = SMApplic.RunQueryModeEnum.QueryDatabase
        UsrPrjRelTableName = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "USR_PRJ_REL")).TableName

        '    COLUMN : LOGIN, KOREAN NAME, USER TITLE, USER DIVISION, USER ROLE(FROM TAKUSER TABLE)
        If SmSession.Database.DatabaseType() = SMApplic.DatabaseTypeEnum.dbtMSSQLServer Then
            '** 090504 **
            aSelectStr = "select b.object_id, 'L' + b.login as login,b.cn_korean_name, b.first_name, b.last_name, b.user_title, " & _
                    "b.user_division"
        ElseIf SmSession.Database.DatabaseType() = SMApplic.DatabaseTypeEnum.dbtOracle Then
            ' Oracle joins strings with || where SQL Server uses +; in both branches the login is
            ' prefixed with 'L', which the fill loop strips again with Substring(1), so the prefix
            ' and the Substring call must change together.
            aSelectStr = "select b.object_id, 'L' || b.login as login,b.cn_korean_name, b.first_name, b.last_name, b.user_title, " & _
                    "b.user_division"
        End If

        '    FROM.....
        aSelectStr = aSelectStr & " from " & UsrPrjRelTableName & " a, users b"

        '    WHERE....
        aSelectStr = aSelectStr & " where a.class_id = " & iUsr_Prj_Rel_Id
        ' A relation row may link project and user in either direction, so both orientations are
        ' matched, e.g. object_id1 = project with object_id2 = user, or the reverse; the class id
        ' on the user side must also match the users row.
        aSelectStr = aSelectStr & " and ((a.object_id1 = " & ProjectObject.ObjectId & " and a.object_id2 = b.object_id and a.class_id2 = b.class_id)"
        aSelectStr = aSelectStr & " or (a.object_id2 = " & ProjectObject.ObjectId & " and a.object_id1 = b.object_id and a.class_id1 = b.class_id))"

        objReleaseQuery.QueryResult.Clear()
        objReleaseQuery.MaxSelectedRecords = -1
        objReleaseQuery.SelectStatement = aSelectStr
        objReleaseQuery.Run()
        ' The row count bounds the fill loop below.
        NumOfParticipant = objReleaseQuery.QueryResult.RecordCount

        ' Create new DataTable object
        dtParticipants = New DataTable("tblParticipants")

        '  CREATE COLUMS..
        dtParticipants.Columns.Add("Login", GetType(String))
        dtParticipants.Columns.Add("KoreanName", GetType(String))
        dtParticipants.Columns.Add("UserTitle", GetType(String))
        dtParticipants.Columns.Add("UserDivision", GetType(String))
        dtParticipants.Columns.Add("UserRole", GetType(String))
        dtParticipants.Columns.Add("ObjectId", GetType(Long))

        Dim drNew As DataRow

        ' With no participants the table keeps its columns but has no rows, so the repeater still
        ' binds and renders no items.
        If NumOfParticipant > 0 Then
            For i = 0 To NumOfParticipant - 1
                drNew = dtParticipants.NewRow
                ' Removes the leading 'L' added in the SELECT, e.g. "Labc" becomes "abc".
                drNew("Login") = objReleaseQuery.QueryResult.ValueAsString("LOGIN", i).Substring(1)
                ' The display name is built as last name, comma, space, first name.
                drNew("KoreanName") = objReleaseQuery.QueryResult.ValueAsString("LAST_NAME", i) + ", " + objReleaseQuery.QueryResult.ValueAsString("FIRST_NAME", i)
                drNew("UserTitle") = objReleaseQuery.QueryResult.ValueAsString("USER_TITLE", i)
                drNew("UserDivision") = objReleaseQuery.QueryResult.ValueAsString("USER_DIVISION", i)
                drNew("UserRole") = sRole
                ' ObjectId is taken from the raw value, not the string form, to fill the Long
                ' column.
                drNew("ObjectId") = objReleaseQuery.QueryResult.Value("OBJECT_ID", i)
                dtParticipants.Rows.Add(drNew)
            Next i
        End If
        dtParticipants.AcceptChanges()
        rptParticipants.DataSource = dtParticipants
        rptParticipants.DataBind()

        ' The result set is cleared and the query reference dropped once the data is copied into
        ' dtParticipants.
        objReleaseQuery.QueryResult.Clear()
        objReleaseQuery = Nothing
        aSelectStr = ""
    End Sub


    ''' <summary>
    ''' Reads the task's current assignments from pms_taskuser joined with users and binds them to
    ''' rptOperators; besides being displayed, the resulting dtOperators and NumOfOperator are what
    ''' btnSave_Click compares the posted list against.
    ''' </summary>
    Private Sub ShowOperators()
        Dim aSelectStr As String                'query string
        Dim objReleaseQuery As SMApplic.ISmSimpleQuery
        Dim i As Integer
        Dim drNew As DataRow

        objReleaseQuery = SmSession.ObjectStore.NewSimpleQuery
        objReleaseQuery.RunQueryMode = SMApplic.RunQueryModeEnum.QueryDatabase

        '  1. Make Query String
        '     '-- 090504 --ORACLE, add the string type char 'L' before login
        If SmSession.Database.DatabaseType() = SMApplic.DatabaseTypeEnum.dbtMSSQLServer Then
            ' The two database branches differ only in the string concatenation operator, so any
            ' other change to this query has to be made in both.
            aSelectStr = "select a.cn_reluser_id, 'L' + b.login login ," & _
                         "b.cn_korean_name, b.first_name, b.last_name, b.user_title," & _
                         " b.user_division, a.cn_prate, a.cn_delegate"

            aSelectStr = aSelectStr & " from pms_taskuser a, users b"

            ' Rows are selected by the task's object id; each one carries a user id, a
            ' participation ratio and a delegate flag.
            aSelectStr = aSelectStr & " where cn_task_id = " & SmObject.ObjectId

            aSelectStr = aSelectStr & " and a.cn_reluser_id = b.object_id"

        ElseIf SmSession.Database.DatabaseType() = SMApplic.DatabaseTypeEnum.dbtOracle Then
            aSelectStr = "select a.cn_reluser_id, 'L' || b.login login ," & _
                         "b.cn_korean_name, b.first_name, b.last_name, b.user_title," & _
                         " b.user_division, a.cn_prate, a.cn_delegate"

            aSelectStr = aSelectStr & " from pms_taskuser a, users b"

            aSelectStr = aSelectStr & " where cn_task_id = " & SmObject.ObjectId

            aSelectStr = aSelectStr & " and a.cn_reluser_id = b.object_id"
        End If

        objReleaseQuery.SelectStatement = aSelectStr
        objReleaseQuery.Run()

        ' Create new DataTable object
        dtOperators = New DataTable("tblOperators")

        '  CREATE COLUMS..
        dtOperators.Columns.Add("Login", GetType(String))
        dtOperators.Columns.Add("KoreanName", GetType(String))
        dtOperators.Columns.Add("UserTitle", GetType(String))
        dtOperators.Columns.Add("UserDivision", GetType(String))
        ' PRate, RelUserId and Delegate are kept as strings, so btnSave_Click compares ratios as
        ' text: "50" and "50.0" count as different and lead to an update.
        dtOperators.Columns.Add("PRate", GetType(String))
        dtOperators.Columns.Add("RelUserId", GetType(String))
        dtOperators.Columns.Add("Delegate", GetType(String))

        ' percentage of checking check if task manager
        dtOperators.Columns.Add("BChecked", GetType(String))

        ' NumOfOperator is set only here; the save loops index dtOperators.Rows from 0 to
        ' NumOfOperator - 1.
        NumOfOperator = objReleaseQuery.QueryResult.RecordCount

        If NumOfOperator > 0 Then
            For i = 0 To NumOfOperator - 1
                drNew = dtOperators.NewRow
                drNew("Login") = objReleaseQuery.QueryResult.ValueAsString("LOGIN", i).Substring(1)
                ' Same name format as the participant list, but without a space after the comma.
                drNew("KoreanName") = objReleaseQuery.QueryResult.ValueAsString("LAST_NAME", i) + "," + objReleaseQuery.QueryResult.ValueAsString("FIRST_NAME", i)
                drNew("UserTitle") = objReleaseQuery.QueryResult.ValueAsString("USER_TITLE", i)
                drNew("UserDivision") = objReleaseQuery.QueryResult.ValueAsString("USER_DIVISION", i)
                drNew("PRate") = objReleaseQuery.QueryResult.ValueAsString("CN_PRATE", i)
                drNew("RelUserId") = objReleaseQuery.QueryResult.ValueAsString("CN_RELUSER_ID", i)
                drNew("Delegate") = objReleaseQuery.QueryResult.ValueAsString("CN_DELEGATE", i)

                ' After trimming, only "Y" marks the person in charge; BChecked is then " checked"
                ' with a leading space, so it can follow other attributes inside a tag, and
                ' otherwise it is empty.
                If Trim(objReleaseQuery.QueryResult.ValueAsString("CN_DELEGATE", i)) = "Y" Then
                    drNew("BChecked") = " checked"
                Else
                    drNew("BChecked") = ""
                End If
                dtOperators.Rows.Add(drNew)
            Next
        End If

        dtOperators.AcceptChanges()
        rptOperators.DataSource = dtOperators
        rptOperators.DataBind()

        objReleaseQuery.QueryResult.Clear()
        objReleaseQuery = Nothing
        aSelectStr = ""
    End Sub

    ''' <summary>
    ''' Accepts only an optional sign, digits with an optional decimal point and surrounding white
    ''' space, read in the invariant culture: " -12.5 " passes, while "1,000", "1e3" and an empty
    ''' string fail.
    ''' </summary>
    Private Function IsSqlNumber(ByVal value As String) As Boolean
        Dim number As Double
        Return Double.TryParse(value, Globalization.NumberStyles.AllowDecimalPoint Or Globalization.NumberStyles.AllowLeadingSign Or _
                               Globalization.NumberStyles.AllowLeadingWhite Or Globalization.NumberStyles.AllowTrailingWhite, _
                               Globalization.CultureInfo.InvariantCulture, number)
    End Function

    ''' <summary>
    ''' Turns the posted selection into pms_taskuser changes by diffing it against dtOperators,
    ''' which Page_Load filled earlier in the same request; each entry becomes an insert, an update
    ''' or no change, and each stored assignment missing from the post is deleted.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnSave.Click
        Try
            Dim arrObjectId As String()
            Dim arrRatio As String()

            ' hidObjectID and hidRatio are comma-separated lists read by the same index, so
            ' position i of one belongs to position i of the other; a shorter ratio list makes
            ' arrRatio(i) throw, and the outer Catch reports it.
            arrObjectId = Request.Form("hidObjectID").Split(New Char() {","c})

            arrRatio = Request.Form("hidRatio").Split(New Char() {","c})

            Dim sDelegate As String
            Dim checkBox As String
            Dim iExecResultCount As Integer

            iExecResultCount = 0
            ' hidCheckbox holds a single object id; only the entry that matches it exactly is
            ' saved with delegate "Y".
            checkBox = Request.Form("hidCheckbox")

            Dim sSqlStatement As String
            Dim i, j, k As Integer
            Dim type As Integer
            Dim bFound As Boolean

            ' Splitting an empty string still yields one empty element, so the raw field is tested
            ' to detect an empty selection instead of relying on arrObjectId.Length.
            If Request.Form("hidObjectID").Trim = "" Then
                j = 0
            Else
                j = arrObjectId.Length      ' current participants which are checked by you(on browsing)
            End If

            ' Example: posted ids "101,102", ratios "60,40", checkbox "102", stored rows 101 (60,
            ' N) and 103; 101 is unchanged, 102 is inserted with "Y", and the later loop deletes
            ' 103.
            If j > 0 Then       '  If there's any participants who is now checked on your browsing.
                For i = 0 To j - 1 Step 1
                    ' type 1 means insert (user not yet assigned), 0 means the stored row already
                    ' matches, and 2 means ratio or delegate changed, so the row is updated.
                    type = 1
                    ' just retreive value of checkbox 
                    If arrObjectId(i) = checkBox Then
                        sDelegate = "Y"
                    Else
                        sDelegate = "N"
                    End If

                    If NumOfOperator > 0 Then       ' already executor object id is exist in DB
                        ' Linear search of the baseline rows for the posted user id; the first
                        ' match decides the type.
                        For k = 0 To NumOfOperator - 1
                            ' just retreive data.. only need RelUserId column..
                            ' You can also use the appropriated Method or you can modify the code like that...
                            If Me.dtOperators.Rows(k).Item("RelUserId") = CType(arrObjectId(i), Long) Then
                                ' Data is already saved in database.....
                                '  need to check delegate value.
                                type = 0
                                ' PRate ( Participation Rate )
                                If Me.dtOperators.Rows(k).Item("PRate") <> arrRatio(i) Then
                                    ' Ratios are compared as strings, so a value that is
                                    ' numerically equal but written differently still counts as a
                                    ' change.
                                    type = 2
                                End If

                                '  Delegate value
                                If Me.dtOperators.Rows(k).Item("Delegate") <> sDelegate Then
                                    type = 2
                                End If
                                ' Leaving after the first match keeps a second row for the same
                                ' user from overriding type.
                                Exit For
                            End If
                        Next
                    End If

                    ' Rows are only written when both the id and the ratio parse as plain numbers;
                    ' other entries are skipped without an error.
                    If type = 1 AndAlso IsSqlNumber(arrObjectId(i)) AndAlso IsSqlNumber(arrRatio(i)) Then
                        ' insert to the task table for users
                        sSqlStatement = "insert into pms_taskuser (cn_task_id, cn_reluser_id, cn_prate, cn_delegate) " & _
                                        "values ("

                        sSqlStatement = sSqlStatement & SmObject.ObjectId & ","
                        sSqlStatement = sSqlStatement & arrObjectId(i) & ","
                        sSqlStatement = sSqlStatement & arrRatio(i) & ","
                        sSqlStatement = sSqlStatement & "'" & sDelegate & "')"

                        ' Each statement is committed on its own as soon as it succeeds, so
                        ' earlier writes stay saved even if a later statement fails; only
                        ' successful statements add to iExecResultCount.
                        If SmSession.DatabaseConnection.ExecSQL3(sSqlStatement) = SMApplic.DatabaseOperationResultEnum.Success Then
                            SmSession.DatabaseConnection.TransactionCommit()
                            ' Counting Executed Result Count
                            iExecResultCount += 1
                        End If
                    End If

                    ' The update is keyed on task id and user id together, so only this task's row
                    ' for that user changes.
                    If type = 2 AndAlso IsSqlNumber(arrObjectId(i)) AndAlso IsSqlNumber(arrRatio(i)) Then
                        ' update to the task table for users
                        sSqlStatement = "update pms_taskuser set cn_prate = " & arrRatio(i) & "," & _
                                        "cn_delegate = " & "'" & sDelegate & "' "
                        sSqlStatement = sSqlStatement & " where cn_task_id = " & SmObject.ObjectId
                        sSqlStatement = sSqlStatement & " and cn_reluser_id = " & arrObjectId(i)

                        If SmSession.DatabaseConnection.ExecSQL3(sSqlStatement) = SMApplic.DatabaseOperationResultEnum.Success Then
                            SmSession.DatabaseConnection.TransactionCommit()
                            iExecResultCount += 1
                        End If
                    End If
                Next
            End If

            ' Each stored assignment whose user id is missing from the posted list is deleted, so
            ' an empty posted list removes all assignments of the task.
            If NumOfOperator > 0 Then               '  If there's any participants who is now checked on your browsing.
                For k = 0 To NumOfOperator - 1
                    bFound = False
                    If j > 0 Then
                        For i = 0 To j - 1 Step 1
                            If CType(arrObjectId(i), Long) = Me.dtOperators.Rows(k).Item("RelUserId") Then
                                bFound = True
                                Exit For
                            End If
                        Next
                    End If
                    If bFound = False Then
                        ' The user id for the delete comes from the baseline table, not from
                        ' posted data.
                        sSqlStatement = "delete from pms_taskuser where cn_task_id = " & SmObject.ObjectId
                        sSqlStatement = sSqlStatement & " and cn_reluser_id = " & CStr(Me.dtOperators.Rows(k).Item("RelUserId"))
                        If SmSession.DatabaseConnection.ExecSQL3(sSqlStatement) = SMApplic.DatabaseOperationResultEnum.Success Then
                            SmSession.DatabaseConnection.TransactionCommit()
                            iExecResultCount += 1
                        End If
                    End If
                Next
            End If

            Try

                ' Rebinds rptOperators from the database after the writes; a failure here is shown
                ' but does not stop the cost update and window close below.
                ShowOperators()

            Catch ex As Exception
                MyPMSModule.SmShowAlert(Page, ex, False)
            End Try

            ' In the case of participant Engineer, User Role is fixed as 'participant'.
            ' in the role of Participant, there's no Privileges, however, We can make query
            ' for the cost calculation for participants exclusively.
            PMSModule.Update_Cost(SmSession, SmObject)
            ' Update_Cost and Propagation2 receive the task object only after every pms_taskuser
            ' insert, update and delete above has been attempted.
            PMSModule.Propagation2(SmSession, SmObject, SmObject.ClassId)
            ' The window closes only if nothing above threw.
            RegisterClientScriptBlock("SmScript", "<script language='javascript'>self.close();</script>")
        Catch exp As Exception
            ' On failure the window stays open with the alert, and statements already committed
            ' are not undone.
            MyPMSModule.SmShowAlert(Page, exp, False)
        End Try
        ' updating finished..
    End Sub

End Class
