' Renders a progress report for projects, with filters on project number, name, OEM type and
' completion state. Page_Load runs everything on each request: it checks a license, localises the
' labels and, on the first request only, fills the two drop-down lists. It then queries the
' matching projects and, for each one, the PMS task objects linked to it. Each task becomes an
' HTML row with a coloured progress bar, built in a StringBuilder and written to LiteralResult in
' one step. Any exception along this path goes to one catch block that shows an alert.
Imports SmarTeam.Std.Interop.SmarTeam
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmUtil
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Foundation
Imports System.Text

''' <summary>
''' Code-behind for the project progress page; its whole request logic is in Page_Load, and the only
''' state across requests is the postback state of the form controls.
''' </summary>
Public Class ProjectStat
    Inherits System.Web.UI.Page


#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    ''' <summary>
    ''' Session handle for the object store, taken from SessionUtility at the start of each
    ''' Page_Load and used for every query and object lookup on the page.
    ''' </summary>
    Protected SmSession As ISmSession

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Runs before Load and only calls the designer's empty initializer, so no controls are changed
    ''' here.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Builds the report in order: license check, label text, list filling on first load, project
    ''' query, then a nested task query per project whose rows are appended as HTML. Each step
    ''' depends on the ones before it, since the queries read the drop-down selections filled in
    ''' earlier.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Try
            Dim NLS As Object = New NlsUtility
            SmSession = SessionUtility.SmSession
            Dim Obj As New LC
            Dim strLicense As String
            ' The license object returns a status string; anything other than the expected token
            ' throws, and the catch at the end shows the translated message together with the
            ' returned string.
            strLicense = Obj.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If strLicense <> "iTiSoK" Then
                Throw New Exception(NLS.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLLICENSE", "It is faild to get license.") & " : " & strLicense)
            End If

            ' The PM and PL inputs are hidden on every request, but their values are still read
            ' further down when the query is built.
            lblPM.Visible = False : txtPM.Visible = False
            lblPL.Visible = False : txtPL.Visible = False
            ' Each label takes translated text from the SmartProject resource set; the third
            ' argument is the text used when no translation is found.
            lblPageSubject.Text = NLS.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTSEARCH.PAGESUBJECT", "Project Search")
            lblPageNav.Text = "Smart Project>" & NLS.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTSEARCH.PAGESUBJECT", "Project Search")
            lblProjectNo.Text = NLS.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTSEARCH.LBLPROJECTNO", "Project No")
            lblProjectName.Text = NLS.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTSEARCH.LBLPROJECTNAME", "Project Name")
            lblPM.Text = NLS.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTSEARCH.LBLPROJECTPM", "Project PM")
            lblPL.Text = NLS.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTSEARCH.LBLPROJECTPL", "Project PL")
            lblSearch.Text = NLS.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTSEARCH.LBLSEARCH", "Project Search")
            lblSearchResult.Text = NLS.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTSEARCH.LBLSEARCHRESULT", "Project Search Result")

            lblType.Text = NLS.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTBASICINFO.LBLOEM", "OEM")
            FinishedOrNot.Text = NLS.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTBASICINFO.LBLSTATUS", "Progress Status")
            SmSession = SessionUtility.SmSession
            Dim SimpleQueryObj As ISmSimpleQuery
            SimpleQueryObj = SmSession.ObjectStore.NewSimpleQuery()
            Dim SimpleQueryObjChild As ISmSimpleQuery
            SimpleQueryObjChild = SmSession.ObjectStore.NewSimpleQuery()

            Dim strSelect As String
            ' The lists are filled only on the first request, because their items persist across
            ' postbacks and refilling them would add duplicates and lose the user's selection.
            If Not IsPostBack Then
                ' Item values stay as the fixed English words so that later comparisons work in
                ' any language; only the displayed text is translated.
                Finish.Items.Add(New ListItem(NLS.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTBASICINFO.LBLALL", "All"), "All"))
                Finish.Items.Add(New ListItem(NLS.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTBASICINFO.LBLINPROGRESS", "In Progress"), "In Progress"))
                Finish.Items.Add(New ListItem(NLS.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTBASICINFO.LBLFINISHED", "Finished"), "Finished"))

                Dim intCount As Integer
                strSelect = "SELECT p.DESCRIPTION FROM TN_OEM_NAME p"
                SimpleQueryObj.SelectStatement = strSelect
                SimpleQueryObj.RunQueryMode = SmApplic.RunQueryModeEnum.QueryDatabase
                SimpleQueryObj.Run()
                ddlType.Items.Add(New ListItem(NLS.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTBASICINFO.LBLALL", "All"), "All"))
                ' One item is added per OEM row, with the description as both text and value, so
                ' the description itself is the value matched in the OEM filter below.
                For intCount = 0 To SimpleQueryObj.QueryResult.RecordCount - 1
                    ddlType.Items.Add(New ListItem(SimpleQueryObj.QueryResult.Value("DESCRIPTION", intCount)))
                Next
            End If

            Dim usersClassId As Short
            usersClassId = SmSession.MetaInfo.SmClassByName("Users").ClassId()
            Dim intProjectPM As Integer
            ' With no uid parameter the current user's id is used; a uid that is not a number
            ' makes CType throw, and the catch block reports it.
            If Request.QueryString("uid") = "" Then
                intProjectPM = SmSession.UserMetaInfo.UserId()
            Else
                intProjectPM = CType(Request.QueryString("uid"), Integer)
            End If

            Dim varProject As Object
            Dim varLeaf As Object
            Dim varPMS As Object
            Dim varPMSPrj As Object

            ' Logical class keys are turned into real class names by PMSModule.GetRealName, and
            ' then into table names, so the SQL below uses whatever tables the configuration maps
            ' these classes to.
            varProject = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PRJ_CLASS")).TableName
            varLeaf = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PRJ_LEAF_CLASS")).TableName
            varPMS = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PMS_CLASS")).TableName
            varPMSPrj = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PMS_PRJ_REL")).TableName


            Dim strSelect1 As String
            ' Projects are joined to their leaf table on OBJECT_ID; the name column is also found
            ' through GetRealName, because it is used later to skip template projects.
            strSelect = "SELECT p.OBJECT_ID, p.CLASS_ID, p." + PMSModule.GetRealName(SmSession, "PRJ_NAME")
            strSelect += " FROM " & varProject & " p, " & varLeaf & " pu"

            If txtPM.Value <> "" Then strSelect = strSelect + " , USERS u1"
            If txtPL.Value <> "" Then strSelect = strSelect + " , USERS u2"
            If ddlType.SelectedValue <> "All" Then strSelect = strSelect + " , TN_OEM_NAME OEM_NAME"

            strSelect = strSelect + " WHERE p.OBJECT_ID = pu.OBJECT_ID  "
            ' Text filters use LIKE with % on both sides for a substring match, and single quotes
            ' are doubled inside the literal, so an input of AB'C becomes '%AB''C%'.
            If txtProjectNo.Value <> "" Then strSelect = strSelect + " AND p." + PMSModule.GetRealName(SmSession, "PRJ_CODE") + " LIKE '%" + txtProjectNo.Value.Replace("'", "''") + "%'"
            If txtProjectName.Value <> "" Then strSelect = strSelect + " AND p." + PMSModule.GetRealName(SmSession, "PRJ_NAME") + " LIKE '%" + txtProjectName.Value.Replace("'", "''") + "%'"
            ' The OEM filter joins the leaf's CN_OEM_NAME to the OEM table and matches on the
            ' description chosen in ddlType.
            If ddlType.SelectedValue <> "All" Then strSelect = strSelect + " AND OEM_NAME.OBJECT_ID=PU.CN_OEM_NAME" + " AND OEM_NAME.DESCRIPTION = '" + ddlType.SelectedValue.Replace("'", "''") + "'"

            SimpleQueryObj.SelectStatement = strSelect
            SimpleQueryObj.RunQueryMode = SmApplic.RunQueryModeEnum.QueryDatabase
            SimpleQueryObj.Run()
            Dim intrecord As Integer
            intrecord = SimpleQueryObj.QueryResult.RecordCount

            ' The header is a separate table; each task below gets its own one-row table with the
            ' same column widths, so the rows line up under it.
            Dim Lsresult As New System.Text.StringBuilder(1000)
            Lsresult.Append("<table width='100%' cellSpacing='0' cellPadding='0' border='1' ID='Table3' bgcolor='#D5E0E6' style='FONT-SIZE:8pt;FONT-FAMILY:Arial;border-collapse:collapse;border:none;mso-border-alt:solid'>")
            Lsresult.Append("<tr><td width='30%' >" & NLS.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTSEARCH.LBLTABLEHEAD3", "Project Name") & "</td>")
            Lsresult.Append("<td width='70%' nowrap >" & NLS.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTSCHEDULEINFO.LBLPROGRESS", "Progress") & "</td></tr>")
            Lsresult.Append("</table>")

            Dim index As Integer
            For index = 0 To intrecord - 1
                ' InStr returns 0 when the text is not found, so any project whose name contains
                ' TEMPLATE, in any letter case, is skipped.
                If InStr(1, SimpleQueryObj.QueryResult.Value(PMSModule.GetRealName(SmSession, "PRJ_NAME"), index), "TEMPLATE", CompareMethod.Text) = 0 Then

                    strSelect1 = "SELECT B.OBJECT_ID, B.CLASS_ID, B.CN_WBS_CODE,B." + PMSModule.GetRealName(SmSession, "PMS_NAME") + ", B.CN_PLAN_START, B.CN_PLAN_END, B.CN_RESULT_START, B.CN_RESULT_END , B.CN_PROGRESS "
                    strSelect1 = strSelect1 + " from " & varPMSPrj & " a, " & varPMS & " B"
                    ' The relation row can hold the project on either side, so the two OR branches
                    ' match the task whether it sits in object_id1 or object_id2.
                    strSelect1 = strSelect1 + " where (a.object_id2 = " + SimpleQueryObj.QueryResult.ValueAsString("OBJECT_ID", index) + " and a.class_id1 = B.CLASS_ID and a.object_id1 = B.OBJECT_ID)"
                    strSelect1 = strSelect1 + " or (a.object_id1 = " + SimpleQueryObj.QueryResult.ValueAsString("OBJECT_ID", index) + " and a.class_id2 = B.CLASS_ID and a.object_id2 = b.object_id)"

                    SimpleQueryObjChild.SelectStatement = strSelect1
                    SimpleQueryObjChild.RunQueryMode = SmApplic.RunQueryModeEnum.QueryDatabase
                    SimpleQueryObjChild.Run()

                    Dim indexchild As Integer
                    For indexchild = 0 To SimpleQueryObjChild.QueryResult.RecordCount - 1
                        ' The filter compares against the values "All", "In Progress" and
                        ' "Finished", which the items carry whatever their translated labels.
                        If Finish.SelectedValue = "All" Or (Finish.SelectedValue = "In Progress" And SimpleQueryObjChild.QueryResult.Value("CN_PROGRESS", indexchild) < 100) Or (Finish.SelectedValue = "Finished" And SimpleQueryObjChild.QueryResult.Value("CN_PROGRESS", indexchild) = 100) Then

                            ' Each task row that passes the completion filter is loaded as a full
                            ' object, because PMSModule.IsLastRevision needs the object and not
                            ' just the query row.
                            Dim objPms As SmApplic.ISmObject
                            objPms = SmSession.ObjectStore.RetrieveObject(CType(SimpleQueryObjChild.QueryResult.Value("CLASS_ID", indexchild), Short), CType(SimpleQueryObjChild.QueryResult.Value("OBJECT_ID", indexchild), Integer))
                            ' Only tasks for which IsLastRevision returns 0 are rendered; the
                            ' others are left out.
                            If PMSModule.IsLastRevision(SmSession, objPms, "") = 0 Then

                                Dim dblResultEnd As Double
                                ' End dates are handled as numbers so they can be compared with
                                ' each other and with Today().ToOADate() below.
                                dblResultEnd = SimpleQueryObjChild.QueryResult.ValueAsDate("CN_RESULT_END", indexchild)
                                Dim dblPlanEnd As Double
                                dblPlanEnd = SimpleQueryObjChild.QueryResult.ValueAsDate("CN_PLAN_END", indexchild)

                                Lsresult.Append("<Table cellSpacing='0' cellPadding='0' border='1' style='font-size:8pt;font-family:Arial;border-collapse:collapse;border:none;mso-border-alt:solid' width='100%'>")
                                Lsresult.Append("<tr>")
                                Lsresult.Append("<td width='30%' nowrap style='BORDER-TOP:medium none;'>")
                                Lsresult.Append("<IMG height='1' src='./images/spacer_white.gif' width='10' border='0'>" & Server.HtmlEncode(SimpleQueryObjChild.QueryResult.ValueAsString("CN_WBS_CODE", indexchild)) & " " & Server.HtmlEncode(SimpleQueryObjChild.QueryResult.ValueAsString(PMSModule.GetRealName(SmSession, "PMS_NAME"), indexchild)))
                                Lsresult.Append("</td>")
                                Lsresult.Append("<td width='60%' nowrap vAlign='center'  style='BORDER-TOP:medium none;'>")
                                Lsresult.Append("<IMG height='10' src='./images/")
                                ' At 100 percent the image depends only on actual end versus
                                ' planned end: later gives delayed, equal gives finishedontime,
                                ' earlier gives earlyfinished.
                                If SimpleQueryObjChild.QueryResult.ValueAsString("CN_PROGRESS", indexchild) = 100 Then
                                    If dblResultEnd > dblPlanEnd Then
                                        Lsresult.Append("delayed")
                                    ElseIf dblResultEnd = dblPlanEnd Then
                                        Lsresult.Append("finishedontime")
                                    Else
                                        Lsresult.Append("earlyfinished")
                                    End If
                                Else
                                    ' Below 100 percent, delayed is chosen when the actual end
                                    ' falls before today or after the planned end; otherwise
                                    ' inprogress is shown.
                                    If dblResultEnd < Today().ToOADate() Or dblResultEnd > dblPlanEnd Then
                                        Lsresult.Append("delayed")
                                    Else
                                        Lsresult.Append("inprogress")
                                    End If
                                End If
                                ' The bar image width is the progress value as a percentage of its
                                ' cell, so progress 45 draws a bar 45% wide next to the text 45 %.
                                Lsresult.Append(".gif' width='" & SimpleQueryObjChild.QueryResult.ValueAsString("CN_PROGRESS", indexchild) & "%' border='0'>")
                                Lsresult.Append("</td>")
                                Lsresult.Append("<td width='10%' nowrap align='absmiddle' style='BORDER-TOP:medium none;'>")
                                Lsresult.Append(" " & SimpleQueryObjChild.QueryResult.ValueAsString("CN_PROGRESS", indexchild) & " %")
                                Lsresult.Append("</td>")
                                Lsresult.Append("</tr>")
                                Lsresult.Append("</Table>")
                            End If
                        End If
                    Next

                End If

            Next
            ' The page output is set once, after all projects have been processed, so an exception
            ' partway through leaves no partial table.
            LiteralResult.Text = Lsresult.ToString()
            ' Both result sets are cleared only after rendering, because the loop reads from them
            ' up to that point.
            SimpleQueryObjChild.QueryResult.Clear()
            SimpleQueryObjChild = Nothing
            SimpleQueryObj.QueryResult.Clear()
            SimpleQueryObj = Nothing
        Catch ex As Exception
            ' Every failure in the try block, including the license check, ends here and is shown
            ' as an alert on the page.
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try
    End Sub

End Class
