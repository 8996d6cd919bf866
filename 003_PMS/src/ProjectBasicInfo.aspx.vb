' Shows one project's basic details on an ASP.NET page, read with a single SQL query through the
' SmarTeam session. Page_Load translates the labels, then takes the class id and object id from
' the "coid" query string. It builds a database-specific outer join between the projects table and
' the project leaf class table, and copies the first result row into the HTML inputs. Unless a
' MODE query value is given, the inputs are then marked readonly. Any exception is passed to
' MyPMSModule.SmShowAlert instead of propagating.
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.SystemConfiguration
Imports SmarTeam.Std.Interop.SmarTeam.SmartFlow
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Foundation.Specialized
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Public Class ProjectBasicInfo
    Inherits System.Web.UI.Page

    Protected SmSession As ISmSession
    ''' <summary>
    ''' Class id and object id of the project, parsed from coid; together they pick one row of the
    ''' projects table in the WHERE clause.
    ''' </summary>
    Protected cid As Short, oid As Integer

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents lblProjectID As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
    Protected WithEvents lblProjectNo As System.Web.UI.WebControls.Label
    Protected WithEvents lblProjectName As System.Web.UI.WebControls.Label
    Protected WithEvents lblProductionDate As System.Web.UI.WebControls.Label
    Protected WithEvents lblRemark As System.Web.UI.WebControls.Label
    Protected WithEvents txtProjectID As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtProjectNo As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtProjectName As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtProductionDate As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtRemark As System.Web.UI.HtmlControls.HtmlTextArea
    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Protected WithEvents txtStartDate As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtEndDate As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents lblStartDate As System.Web.UI.WebControls.Label
    Protected WithEvents lblEndDate As System.Web.UI.WebControls.Label

#End Region

    ''' <summary>
    ''' Steps run in a fixed order: labels, parameter parsing, query, filling the inputs, then
    ''' read-only marking. Read-only marking is last, so an early exit also skips it.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim nls As New NlsUtility
            Me.lblPageSubject.Text = NlsUtility.GetTranslatedMessage("Ds.Belrelio.NLS.Controls.SmartProject", "PAGEPROJECTBASICINFO.PAGESUBJECT", "Project Basic Info")
            Me.lblProjectID.Text = NlsUtility.GetTranslatedMessage("Ds.Belrelio.NLS.Controls.SmartProject", "PAGEPROJECTBASICINFO.LBLPROJECTID", "Project ID")
            Me.lblProjectNo.Text = NlsUtility.GetTranslatedMessage("Ds.Belrelio.NLS.Controls.SmartProject", "PAGEPROJECTBASICINFO.LBLPROJECTNO", "Project No")
            Me.lblProjectName.Text = NlsUtility.GetTranslatedMessage("Ds.Belrelio.NLS.Controls.SmartProject", "PAGEPROJECTBASICINFO.LBLPROJECTNAME", "Project Name")
            Me.lblStartDate.Text = NlsUtility.GetTranslatedMessage("Ds.Belrelio.NLS.Controls.SmartProject", "PAGEPROJECTBASICINFO.LBLSTARTDATE", "Start Date")
            Me.lblEndDate.Text = NlsUtility.GetTranslatedMessage("Ds.Belrelio.NLS.Controls.SmartProject", "PAGEPROJECTBASICINFO.LBLENDDATE", "End Date")
            Me.lblRemark.Text = NlsUtility.GetTranslatedMessage("Ds.Belrelio.NLS.Controls.SmartProject", "PAGEPROJECTBASICINFO.LBLREMARK", "Remark")

            ' The session must already exist here, because table names, column names and the query
            ' object all come from it.
            SmSession = SessionUtility.SmSession
            Dim coid As String = Request.QueryString("coid").Trim()
            Dim SQL As String
            Dim findRO As String = Request.QueryString("MODE")
            Dim ro As String
            ' In Visual Basic, comparing a String to Nothing with = is also true for an empty
            ' string. So a missing MODE and "MODE=" both give read-only, and any other value
            ' leaves the fields editable.
            If findRO = Nothing Then
                ro = "ReadOnly"
            Else : ro = ""
            End If

            ' The labels are already translated at this point. An empty coid leaves the inputs
            ' blank and also skips the readonly step, so they stay editable.
            If coid = "" Then Exit Sub
            Dim tabProject, tabPrjLeaf As Object
            ' coid is expected as "classId,objectId": for example, "312,1045" gives cid 312 and
            ' oid 1045. A non-numeric part fails the implicit conversion and lands in the Catch
            ' block.
            cid = coid.Split(",")(0)
            oid = coid.Split(",")(1)
            ' Table names come from class metadata, not fixed strings. The leaf class name itself
            ' is mapped through PMSModule.GetRealName.
            tabProject = SmSession.MetaInfo.SmClassByName("Projects").TableName
            tabPrjLeaf = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PRJ_LEAF_CLASS")).TableName
            Dim SimpleQuery As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery()
            If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
                ' Each column name is mapped through GetRealName but aliased to a fixed name, so
                ' the ValueAsString reads below work whatever the real column is called.
                SQL = "SELECT p." + PMSModule.GetRealName(SmSession, "PRJ_ID") + " prj_id, "
                SQL = SQL + "p." + PMSModule.GetRealName(SmSession, "PRJ_CODE") + " prj_code, "
                SQL = SQL + "p." + PMSModule.GetRealName(SmSession, "PRJ_NAME") + " prj_name, "
                SQL = SQL + "p.OBJECT_ID, p.CLASS_ID, p.CN_COMMENT, "
                SQL = SQL + "pu." + PMSModule.GetRealName(SmSession, "PRJ_START") + " prj_start, "
                SQL = SQL + "pu." + PMSModule.GetRealName(SmSession, "PRJ_END") + " prj_end "
                ' The LEFT OUTER JOIN keeps the project even when it has no leaf row; prj_start
                ' and prj_end are then null.
                SQL = SQL + ("FROM " & tabProject & " p LEFT OUTER JOIN " & tabPrjLeaf & " pu ON p.OBJECT_ID = pu.OBJECT_ID ")
                SQL = SQL + "WHERE p.CLASS_ID = " + CStr(cid) + " AND p.OBJECT_ID = " + CStr(oid)
            ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
                SQL = "SELECT p." + PMSModule.GetRealName(SmSession, "PRJ_ID") + " prj_id, "
                SQL = SQL + "p." + PMSModule.GetRealName(SmSession, "PRJ_CODE") + " prj_code, "
                SQL = SQL + "p." + PMSModule.GetRealName(SmSession, "PRJ_NAME") + " prj_name, "
                SQL = SQL + "p.OBJECT_ID, p.CLASS_ID, p.CN_COMMENT, "
                SQL = SQL + "pu." + PMSModule.GetRealName(SmSession, "PRJ_START") + " prj_start, "
                SQL = SQL + "pu." + PMSModule.GetRealName(SmSession, "PRJ_END") + " prj_end "
                SQL = SQL + ("FROM " & tabProject & " p, " & tabPrjLeaf & " pu ")
                ' Oracle's (+) on the pu side is the same outer join as in the SQL Server branch,
                ' so both branches return identical aliased columns.
                SQL = SQL + "WHERE p.CLASS_ID = " + CStr(cid) + " AND p.OBJECT_ID = " + CStr(oid) + " AND p.OBJECT_ID = pu.OBJECT_ID(+)"
            End If
            SimpleQuery.SelectStatement = SQL
            SimpleQuery.RunQueryMode = RunQueryModeEnum.QueryDatabase
            SimpleQuery.Run()
            ' Only row 0 is read, since class id plus object id should match at most one project.
            ' With no rows the inputs keep their markup values.
            If SimpleQuery.QueryResult.RecordCount > 0 Then
                txtProjectID.Value = SimpleQuery.QueryResult.ValueAsString("prj_id", 0)
                txtProjectNo.Value = SimpleQuery.QueryResult.ValueAsString("prj_code", 0)
                txtProjectName.Value = SimpleQuery.QueryResult.ValueAsString("prj_name", 0)
                txtStartDate.Value = SimpleQuery.QueryResult.ValueAsString("prj_start", 0)
                txtEndDate.Value = SimpleQuery.QueryResult.ValueAsString("prj_end", 0)
                txtRemark.Value = SimpleQuery.QueryResult.ValueAsString("CN_COMMENT", 0)
            End If
            ' The values are already copied into the inputs, so the result set can be cleared and
            ' the query reference dropped.
            SimpleQuery.QueryResult.Clear()
            SimpleQuery = Nothing
            If ro = "ReadOnly" Then
                ' The HTML readonly attribute only stops editing in the browser.
                txtProjectID.Attributes.Add("readonly", "readonly")
                txtProjectNo.Attributes.Add("readonly", "readonly")
                txtProjectName.Attributes.Add("readonly", "readonly")
                txtStartDate.Attributes.Add("readonly", "readonly")
                txtEndDate.Attributes.Add("readonly", "readonly")
                txtRemark.Attributes.Add("readonly", "readonly")
            End If
        Catch ex As Exception
            ' Any failure from parsing, metadata lookup or the query is reported on this page
            ' rather than thrown further.
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try
    End Sub

End Class
