' Lets the user search records of the Schedule class under a "SubProject Link" heading and list
' them in a repeater. On every request, Page_Load turns off caching and checks the user's license
' through the LC class. It then fills the labels, alert texts and client-side table headers with
' translated strings, and loads the object named by the cid and oid query values. When the find
' button is clicked, btnFind_Click builds a database-specific SQL query from the search boxes,
' copies the results into a DataTable and binds it to rptOutput. Errors in either handler are
' caught and shown as an alert rather than propagated.
Imports System.Text
Imports System.Web.UI.WebControls
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.SystemConfiguration

Imports DS.Solution.Common.Smart
Imports DS.Solution.Common
Partial Public Class TaskLinkSubProject
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Session taken from SessionUtility in Page_Load; btnFind_Click depends on it, which works
    ''' because ASP.NET runs Load before postback event handlers, so a failure in Page_Load before
    ''' the assignment leaves it Nothing for the search.
    ''' </summary>
    Private SmSession As SmSession
    ''' <summary>
    ''' Rebuilt from scratch on every search and bound at once; it is not kept between requests.
    ''' </summary>
    Private dtDocuments As DataTable
    ''' <summary>
    ''' Object named by the cid and oid query values, fetched anew on every request, postbacks
    ''' included.
    ''' </summary>
    Private TaskObject As ISmObject
    Private MyNlsUtility As NlsUtility

    ''' <summary>
    ''' Protected so the page markup can read these translated alert texts; both are set again on
    ''' every load.
    ''' </summary>
    Protected sAlertMsg As String
    Protected sAlertMsg2 As String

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

            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")

            Dim oLC As LC
            Dim strIsItOK As String
            Dim lObjID As Long

            Dim nCid As Integer
            Dim strNbParams As String

            ' A non-numeric oid or cid makes these conversions throw, which the Catch below turns
            ' into an alert.
            lObjID = CLng(Request.QueryString("oid"))
            nCid = CInt(Request.QueryString("cid"))
            strNbParams = Request.QueryString("nb")

            MyNlsUtility = New NlsUtility

            oLC = New LC

            SmSession = SessionUtility.SmSession

            ' The license check passes only when IsItOK returns exactly "iTiSoK"; any other
            ' returned text is appended to the error message so the user sees the reason.
            strIsItOK = oLC.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)

            If strIsItOK <> "iTiSoK" Then
                Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLLICENSE", _
                                                                    "It is faild to get license.") & " : " & strIsItOK)
            End If
            '------------------------------------------------------------------------------------
            lblPageSubject.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", _
                                                                  "PAGETASKLINKSUBPROJECT.PAGESUBJECT", _
                                                                  "SubProject Link")

            lblPageNav.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", _
                                                              "PAGETASKLINKSUBPROJECT.PAGESUBJECT", _
                                                              "SubProject Link")

            ' The nb value is a breadcrumb prefix and is HTML-encoded before going into the label,
            ' so nb=Home gives "Home>SubProject Link".
            If strNbParams <> "" Then
                lblPageNav.Text = Server.HtmlEncode(strNbParams) & ">" & lblPageNav.Text
            End If

            lblDocNo.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKLINKOUTPUT.LBLDOCNO", "Doc No.")
            lblCost.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKLINKOUTPUT.LBLCOST", "Cost")
            lblProgress.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKLINKOUTPUT.LBLPROGRESS", "Progress")
            lblDescription.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKLINKOUTPUT.LBLDESCRIPTION", "Description")

            lblSearchResult.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKLINKOUTPUT.LBLSEARCHRESULT", "Search Result")

            sAlertMsg = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKLINKOUTPUT.ALERTMSG1", "No document is selected.")
            sAlertMsg2 = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKLINKOUTPUT.ALERTMSG2", "You can link sub project only one.")

            ' The result table's column headers are set on the client by a startup script, whose
            ' assignments run only when an element lblTblHead1 is found through the page's getRef
            ' function.
            Dim sbScript As New StringBuilder

            sbScript = sbScript.Append("<script language='javascript'>")
            sbScript = sbScript.Append(ControlChars.Cr)
            sbScript = sbScript.Append("if (getRef('lblTblHead1')) {")
            sbScript = sbScript.Append(ControlChars.Cr)
            sbScript = sbScript.Append("getRef('lblTblHead1').innerText='" & (NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKLINKOUTPUT.LBLTABLEHEAD1", "Doc No.")) & "';")
            sbScript = sbScript.Append(ControlChars.Cr)
            sbScript = sbScript.Append("getRef('lblTblHead5').innerText='" & (NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKLINKOUTPUT.LBLDURATION", "Duration")) & "';")
            sbScript = sbScript.Append(ControlChars.Cr)
            sbScript = sbScript.Append("getRef('lblTblHead2').innerText='" & (NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKLINKOUTPUT.LBLCOST", "Cost")) & "';")
            sbScript = sbScript.Append(ControlChars.Cr)
            sbScript = sbScript.Append("getRef('lblTblHead3').innerText='" & (NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKLINKOUTPUT.LBLPROGRESS", "Progress")) & "';")
            sbScript = sbScript.Append(ControlChars.Cr)
            sbScript = sbScript.Append("getRef('lblTblHead4').innerText='" & (NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKLINKOUTPUT.LBLTABLEHEAD4", "Description")) & "';")
            sbScript = sbScript.Append("}")
            sbScript = sbScript.Append(ControlChars.Cr)
            sbScript = sbScript.Append("</script>")
            RegisterStartupScript("SmScript", sbScript.ToString)

            SmSession = SessionUtility.SmSession

            ' Uses the class id and object id read from the query string at the top of Page_Load.
            TaskObject = SmSession.ObjectStore.RetrieveObject(nCid, lObjID)

            If Not IsPostBack Then

            End If

        Catch ex As Exception
            ' Errors are shown as an alert rather than thrown, so a first request still renders the page.
            MyPMSModule.SmShowAlert(Page, ex, False)
            MyPMSModule.EndFailedPostBack(Page)
        End Try
    End Sub

    ''' <summary>
    ''' Runs after Page_Load on the same postback, so it relies on the session and state set there.
    ''' </summary>
    Private Sub btnFind_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnFind.Click
        Dim ObjStmt As String = ""

        Try
            ' Searches the table behind PMS_CLASS, restricted to rows of the Schedule class;
            ' GetRealName maps the logical PMS_ID and PMS_NAME attributes to their real column
            ' names.
            Dim PMSDocTable = PMSModule.GetClassTableName(SmSession, "PMS_CLASS")
            Dim ClassId As Object = SmSession.MetaInfo.SmClassByName("Schedule").ClassId

            Dim QueryDoc As ISmSimpleQuery

            QueryDoc = SmSession.ObjectStore.NewSimpleQuery

            ' Each database type caps the result at 1000 rows in its own syntax: TOP on SQL Server and
            ' rownum on Oracle.
            If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
                ObjStmt = "SELECT TOP 1000 d.OBJECT_ID, d.CLASS_ID, " & "d." & PMSModule.GetRealName(SmSession, "PMS_ID") & ", d.CN_TERM, d.CN_PROGRESS, d.CN_COST, " _
                                & "d." & PMSModule.GetRealName(SmSession, "PMS_NAME") & ", d.CN_PROGRESS"

                ObjStmt += " FROM " & PMSDocTable & " d "

                ObjStmt += " WHERE d.CLASS_ID = " & ClassId & " AND d.OBJECT_ID IS NOT NULL"
            ElseIf (SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle) Then
                ObjStmt = "SELECT d.OBJECT_ID, d.CLASS_ID, " & "d." & PMSModule.GetRealName(SmSession, "PMS_ID") & ", d.CN_TERM, d.CN_PROGRESS, d.CN_COST, " _
                                & "d." & PMSModule.GetRealName(SmSession, "PMS_NAME") _
                                & " FROM " & PMSDocTable & " d "

                ObjStmt += " WHERE d.CLASS_ID = " & ClassId & " AND rownum <= 1000"


            End If

            ' Each non-blank box adds an AND ... LIKE '%text%' condition with single quotes
            ' doubled, so O'Neil becomes '%O''Neil%'; blank boxes add nothing, so an empty form
            ' returns all Schedule rows up to the 1000-row cap.
            If txtDocNo.Text.Trim <> "" Then
                ObjStmt += " AND d." & PMSModule.GetRealName(SmSession, "PMS_ID") & " LIKE '%" & txtDocNo.Text.Trim.Replace("'", "''") & "%'"
            End If

            If txtCost.Text.Trim <> "" Then
                ' Cost is matched as text, so entering 5 finds any value whose text contains 5,
                ' such as 15 or 50; progress below works the same way.
                ObjStmt += " AND d.CN_COST LIKE '%" & txtCost.Text.Trim.Replace("'", "''") & "%'"
            End If

            If txtProgress.Text.Trim <> "" Then
                ObjStmt += " AND d.CN_PROGRESS LIKE '%" & txtProgress.Text.Trim.Replace("'", "''") & "%'"
            End If

            If txtDescription.Text.Trim <> "" Then
                ObjStmt += " AND d." & PMSModule.GetRealName(SmSession, "PMS_NAME") & " LIKE '%" & txtDescription.Text.Trim.Replace("'", "''") & "%'"
            End If

            QueryDoc.SelectStatement = ObjStmt
            ' QueryDatabase mode runs the hand-built SELECT directly against the database.
            QueryDoc.RunQueryMode = RunQueryModeEnum.QueryDatabase
            QueryDoc.Run()

            dtDocuments = New DataTable("tblDocuments")

            dtDocuments.Columns.Add("No", GetType(Integer))
            dtDocuments.Columns.Add("ObjectId", GetType(Integer))
            dtDocuments.Columns.Add("ClassId", GetType(Integer))
            dtDocuments.Columns.Add("DocNo", GetType(String))
            dtDocuments.Columns.Add("Duration", GetType(String))
            dtDocuments.Columns.Add("Cost", GetType(String))
            dtDocuments.Columns.Add("Progress", GetType(String))
            dtDocuments.Columns.Add("Description", GetType(String))

            ' No is a 1-based running number, so three result rows get 1, 2 and 3; with zero rows
            ' the table keeps its columns but no rows and is still bound below, which clears
            ' earlier results from the repeater.
            Dim nCnt As Integer = QueryDoc.QueryResult.RecordCount
            If nCnt > 0 Then

                For i As Integer = 0 To nCnt - 1

                    Dim dr As DataRow = dtDocuments.NewRow


                    dr("No") = i + 1
                    dr("ObjectId") = QueryDoc.QueryResult.ValueAsInteger("OBJECT_ID", i)
                    dr("ClassId") = QueryDoc.QueryResult.ValueAsInteger("CLASS_ID", i)
                    ' Column names are looked up through GetRealName again so they match the names
                    ' used in the SELECT.
                    dr("DocNo") = (QueryDoc.QueryResult.ValueAsString(PMSModule.GetRealName(SmSession, "PMS_ID"), i))
                    dr("Duration") = QueryDoc.QueryResult.ValueAsString("CN_TERM", i)
                    dr("Cost") = QueryDoc.QueryResult.ValueAsString("CN_COST", i)
                    dr("Progress") = QueryDoc.QueryResult.ValueAsString("CN_PROGRESS", i)
                    dr("Description") = (QueryDoc.QueryResult.ValueAsString(PMSModule.GetRealName(SmSession, "PMS_NAME"), i))


                    dtDocuments.Rows.Add(dr)

                Next

            End If

            rptOutput.DataSource = dtDocuments
            rptOutput.DataBind()


        Catch ex As Exception
            ' Unlike Page_Load, this handler only shows the alert and makes no EndFailedPostBack
            ' call.
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try
    End Sub


End Class
