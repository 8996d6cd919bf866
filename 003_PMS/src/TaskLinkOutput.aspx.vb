#Region "TaskLinkOutput"
'===============================================================================
'   Description :  Selct Task Output To Link
'===============================================================================
#End Region
#Region " Imports "
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Foundation
Imports System.Text
#End Region
''' <summary>
''' Web page that searches documents by number, revision, state and description and lists the
''' matches in a repeater. Page_Load sets up the session, the labels and the state list on every
''' request, and btnFind_Click then uses the SmSession field that Page_Load stored.
''' </summary>
Public Class TaskLinkOutput
    Inherits System.Web.UI.Page

#Region " Private Members "
    ''' <summary>
    ''' Assigned in Page_Load on every request. btnFind_Click reads it, so the click handler depends
    ''' on Page_Load having reached the session lookup before any exception.
    ''' </summary>
    Private SmSession As SmSession
    ''' <summary>
    ''' Built from scratch on each search and bound at once. It is not kept between requests.
    ''' </summary>
    Private dtDocuments As DataTable
    ''' <summary>
    ''' The object named by the cid and oid query values, retrieved in Page_Load on every request.
    ''' </summary>
    Private TaskObject As ISmObject
    Private MyNlsUtility As NlsUtility
#End Region

#Region " Protected Members "
    ''' <summary>
    ''' Protected, which lets the page class generated from the markup read it. It holds the
    ''' translated "no document selected" text.
    ''' </summary>
    Protected sAlertMsg As String
#End Region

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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            ' Together these headers tell browsers and proxies not to reuse a cached copy, so each
            ' visit reaches the server again.
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")
            ' A non-numeric oid or cid makes the conversion throw; the Catch reports it as an
            ' alert and a first request still renders the page.
            Dim nObjId As Long = CLng(Request.QueryString("oid"))
            Dim nClassId As Integer = CInt(Request.QueryString("cid"))
            Dim sNbPath As String = Request.QueryString("nb")
            MyNlsUtility = New NlsUtility
            Dim oLC As New LC
            SmSession = SessionUtility.SmSession
            ' IsItOK returns a fixed success token. Any other string is taken as the failure
            ' reason and appended to the thrown message, which the Catch shows as an alert.
            Dim sErr As String = oLC.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If sErr <> "iTiSoK" Then
                Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLLICENSE", "It is faild to get license.") & " : " & sErr)
            End If

            lblPageSubject.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKLINKOUTPUT.PAGESUBJECT", "Documents Link Output")
            lblPageNav.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKLINKOUTPUT.PAGESUBJECT", "Documents Link Output")
            ' The breadcrumb from the query string is HTML-encoded before it is prefixed. For
            ' example, nb "Project>Task" renders as "Project&gt;Task>Documents Link Output".
            If sNbPath <> "" Then
                lblPageNav.Text = Server.HtmlEncode(sNbPath) & ">" & lblPageNav.Text
            End If
            lblDocNo.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKLINKOUTPUT.LBLDOCNO", "Doc No.")
            lblRevision.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKLINKOUTPUT.LBLREVISION", "Revision")
            lblState.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKLINKOUTPUT.LBLSTATE", "State")
            lblDescription.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKLINKOUTPUT.LBLDESCRIPTION", "Description")
            lblSearchResult.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKLINKOUTPUT.LBLSEARCHRESULT", "Search Result")
            sAlertMsg = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKLINKOUTPUT.ALERTMSG1", "No document is selected.")

            ' Builds a client script that writes translated headings into the result table. The
            ' whole block is guarded on lblTblHead1 existing, and each translated text sits inside
            ' a single-quoted script string.
            Dim sb As New StringBuilder
            sb = sb.Append("<script language='javascript'>")
            sb = sb.Append(ControlChars.Cr)
            sb = sb.Append("if (getRef('lblTblHead1')) {")
            sb = sb.Append(ControlChars.Cr)
            sb = sb.Append("getRef('lblTblHead1').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKLINKOUTPUT.LBLTABLEHEAD1", "Doc No.") & "';")
            sb = sb.Append(ControlChars.Cr)
            sb = sb.Append("getRef('lblTblHead2').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKLINKOUTPUT.LBLTABLEHEAD2", "Revision") & "';")
            sb = sb.Append(ControlChars.Cr)
            sb = sb.Append("getRef('lblTblHead3').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKLINKOUTPUT.LBLTABLEHEAD3", "State") & "';")
            sb = sb.Append(ControlChars.Cr)
            sb = sb.Append("getRef('lblTblHead4').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKLINKOUTPUT.LBLTABLEHEAD4", "Description") & "';")
            sb = sb.Append("}")
            sb = sb.Append(ControlChars.Cr)
            sb = sb.Append("</script>")
            ' Registering under the fixed key "SmScript" means the block is emitted only once per
            ' page.
            RegisterStartupScript("SmScript", sb.ToString())

            SmSession = SessionUtility.SmSession
            ' Runs on postbacks too, so the task object is loaded again for every search click.
            TaskObject = SmSession.ObjectStore.RetrieveObject(nClassId, nObjId)
            ' The state list is filled only on the first request. On postbacks the control
            ' restores its items from saved state, and refilling here would add duplicates.
            If Not IsPostBack Then
                Dim oQuery As ISmSimpleQuery
                oQuery = SmSession.ObjectStore.NewSimpleQuery

                Dim sSql As String = "SELECT OBJECT_ID, TDM_NAME FROM STATE" & _
                                  " ORDER BY VALUE_ORDER"
                oQuery.SelectStatement = sSql
                oQuery.RunQueryMode = RunQueryModeEnum.QueryDatabase

                oQuery.Run()

                Dim nCount As Integer = oQuery.QueryResult.RecordCount

                ' The blank first item, with an empty value, means "any state". btnFind_Click adds
                ' no state filter when this item is selected.
                Dim oItem As New System.Web.UI.WebControls.ListItem("", "")
                cboState.Items.Add(oItem)
                Dim i As Integer
                For i = 0 To nCount - 1
                    ' The item text is the state name and the value is the state's OBJECT_ID.
                    ' btnFind_Click later converts that value with CLng.
                    oItem = New System.Web.UI.WebControls.ListItem(oQuery.QueryResult.ValueAsString("TDM_NAME", i), oQuery.QueryResult.ValueAsString("OBJECT_ID", i))
                    cboState.Items.Add(oItem)
                Next

                ' The rows have already been copied into the list items, so the query result can
                ' be released.
                oQuery.QueryResult.Clear()
                oQuery = Nothing
            End If

        Catch ex As Exception
            ' The alert is shown first, then EndFailedPostBack is called with the same page.
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
            MyPMSModule.EndFailedPostBack(Me.Page)
        End Try

    End Sub

    ''' <summary>
    ''' Builds one SELECT joining the document table to STATE, caps the result at 1000 rows, adds
    ''' one AND clause for each non-empty filter, and binds the rows to rptOutput.
    ''' </summary>
    Private Sub btnFind_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnFind.Click

        Try
            Dim oQuery As ISmSimpleQuery
            oQuery = SmSession.ObjectStore.NewSimpleQuery
            Dim sSql As String = ""
            ' The table name and the DOC_ID and DOC_NAME columns are logical names mapped through
            ' GetRealName. The same mapped names are used again when reading the results.
            Dim sDocTableName As Object = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "DOC_CLASS")).TableName

            ' The 1000-row cap is written per dialect: TOP for SQL Server, rownum in the WHERE
            ' clause for Oracle. Only these two database types produce a base statement.
            If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
                sSql = "SELECT TOP 1000 d.OBJECT_ID, d.CLASS_ID, d." & PMSModule.GetRealName(SmSession, "DOC_ID") & ", d.REVISION, d." & PMSModule.GetRealName(SmSession, "DOC_NAME") & ", s.TDM_NAME AS STATE" & _
                " from " & sDocTableName & " d ,STATE s"
                sSql = sSql & " where d.state = s.object_id "
            ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
                sSql = "SELECT d.OBJECT_ID, d.CLASS_ID, d." & PMSModule.GetRealName(SmSession, "DOC_ID") & ", d.REVISION, d." & PMSModule.GetRealName(SmSession, "DOC_NAME") & ", s.TDM_NAME AS STATE " & _
                    "from " & sDocTableName & " d ,STATE s"
                sSql = sSql & " where d.state = s.object_id " & _
                " AND rownum <= 1000"
            End If

            ' Each text filter is a contains match with single quotes doubled. For example, O'Neil
            ' becomes LIKE '%O''Neil%'.
            If txtDocNo.Text.Trim() <> "" Then
                sSql = sSql & " AND d." & PMSModule.GetRealName(SmSession, "DOC_ID") & " LIKE '%" & txtDocNo.Text.Trim().Replace("'", "''") & "%'"
            End If

            If txtRevision.Text.Trim() <> "" Then
                sSql = sSql & " AND d.REVISION LIKE '%" & txtRevision.Text.Trim().Replace("'", "''") & "%'"
            End If

            If cboState.SelectedValue <> "" Then
                ' The value is converted to a number before it is concatenated. A non-numeric
                ' value throws and ends in the Catch.
                sSql = sSql & " AND d.STATE = " & CLng(cboState.SelectedValue).ToString()
            End If

            If txtDescription.Text.Trim() <> "" Then
                sSql = sSql & " AND d." & PMSModule.GetRealName(SmSession, "DOC_NAME") & " LIKE '%" & txtDescription.Text.Trim().Replace("'", "''") & "%'"
            End If

            oQuery.SelectStatement = sSql
            oQuery.RunQueryMode = RunQueryModeEnum.QueryDatabase

            oQuery.Run()
            ' The table is created even when no rows match, so binding an empty table clears any
            ' earlier results from the repeater.
            dtDocuments = New DataTable("tblDocuments")
            dtDocuments.Columns.Add("No", GetType(Integer))
            dtDocuments.Columns.Add("ObjectId", GetType(Integer))
            dtDocuments.Columns.Add("ClassId", GetType(Integer))
            dtDocuments.Columns.Add("DocNo", GetType(String))
            dtDocuments.Columns.Add("Revision", GetType(String))
            dtDocuments.Columns.Add("State", GetType(String))
            dtDocuments.Columns.Add("Description", GetType(String))

            Dim nCount As Integer = oQuery.QueryResult.RecordCount
            If nCount > 0 Then
                Dim j As Integer
                Dim dr As DataRow
                For j = 0 To nCount - 1

                    dr = dtDocuments.NewRow()
                    ' No is a 1-based display counter: the first record gets 1 and the tenth gets
                    ' 10.
                    dr("No") = j + 1
                    dr("ObjectId") = oQuery.QueryResult.ValueAsInteger("OBJECT_ID", j)
                    dr("ClassId") = oQuery.QueryResult.ValueAsInteger("CLASS_ID", j)
                    dr("DocNo") = oQuery.QueryResult.ValueAsString(PMSModule.GetRealName(SmSession, "DOC_ID"), j)
                    dr("Revision") = oQuery.QueryResult.ValueAsString("REVISION", j)
                    dr("State") = oQuery.QueryResult.ValueAsString("STATE", j)
                    dr("Description") = oQuery.QueryResult.ValueAsString(PMSModule.GetRealName(SmSession, "DOC_NAME"), j)

                    dtDocuments.Rows.Add(dr)
                Next
            End If

            rptOutput.DataSource = dtDocuments
            rptOutput.DataBind()
        Catch ex As Exception
            ' Unlike Page_Load, this handler does not call EndFailedPostBack. The page simply
            ' returns with the alert.
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
        End Try

    End Sub

End Class
