' Serves a page for setting the percentage weights of a schedule item's direct children. Page_Load
' checks the license and the user's Update permission on the object named by the oid and cid query
' values. It then reads the children from PMS_TREE and TN_PMS into the schedules table that
' Repeater1 shows, and with exactly one child it writes 100 at once and closes the window. On a
' save postback Page_Load runs first and rebuilds schedules and NumOfChild, which btnSave_Click
' relies on to read the posted weights, check that they total 100, write only the changed ones and
' recalculate the parent.
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.SystemConfiguration
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Foundation.Specialized
Imports System.Text
Imports System.Globalization

Public Class SetWeight
    Inherits System.Web.UI.Page

    Protected SmSession As ISmSession
    ''' <summary>
    ''' The schedule item whose children are weighted, loaded in every Page_Load from the oid and
    ''' cid query values; btnSave_Click passes it to the recalculation calls.
    ''' </summary>
    Protected ScheduleObject As Object
    Protected ProjectObject As Object
    Protected Const ERR_NONE As Integer = 0
    ''' <summary>
    ''' ERR_GEN is the result value from PMSModule.Propagation2 that btnSave_Click treats as a
    ''' failure.
    ''' </summary>
    Protected Const ERR_GEN As Integer = 1

#Region " Web Form Designer Generated Code "

    Protected WithEvents lblParentSchedule As System.Web.UI.WebControls.Label
    Protected WithEvents lblTotal As System.Web.UI.WebControls.Label
    Protected WithEvents Repeater1 As System.Web.UI.WebControls.Repeater
    Protected WithEvents lblMsg As System.Web.UI.WebControls.Label
    Protected WithEvents Table1 As System.Web.UI.WebControls.Table
    Protected WithEvents ltlMsg As New System.Web.UI.WebControls.Literal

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

#Region " Page Vars "

    ''' <summary>
    ''' One row per child, rebuilt on every request, including postbacks, because Page_Load runs
    ''' before btnSave_Click; the save handler finds each posted field and each original weight by
    ''' row index here.
    ''' </summary>
    Protected schedules As DataTable
    ''' <summary>
    ''' Count of children from the ordered child query; it sizes both the schedules loop and the
    ''' sWeight array.
    ''' </summary>
    Protected NumOfChild As Integer

#End Region

    Protected WithEvents Literal1 As System.Web.UI.WebControls.Literal
    ''' <summary>
    ''' Class id of the task class, whose real name comes from PMSModule.GetRealName; it is set in
    ''' Page_Load and passed to Propagation2 when saving.
    ''' </summary>
    Dim TaskClassId As Short
    Protected WithEvents btnSave As System.Web.UI.WebControls.ImageButton
    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label
    Protected WithEvents lblAvailabeRate As System.Web.UI.WebControls.Label

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            '-- Prevent Page Caching --
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")
            MyNlsUtility = New NlsUtility


            'Get License 
            Dim LC As New LC
            SmSession = SessionUtility.SmSession
            ' LC.IsItOK returns a status string; anything other than the expected token aborts the
            ' page, and the returned text is appended to the message so the reason is shown.
            Dim sRes As String = LC.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If sRes <> "iTiSoK" Then
                Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLLICENSE", "It is faild to get license.") & " : " & sRes)
            End If

            Dim oid As Long
            Dim cid As Integer
            Dim nb As String
            oid = CLng(Request.QueryString("oid"))
            cid = Request.QueryString("cid")
            nb = Request.QueryString("nb")
            ' The cid value is narrowed with CShort and oid with CInt for RetrieveObject, so
            ' values outside those ranges fail here and are reported by the Catch.
            ScheduleObject = SmSession.ObjectStore.RetrieveObject(CShort(cid), CInt(oid))

            If (ScheduleObject Is Nothing) Then
                'Alert msg
                Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "COMMON.MSG1", "Can't retrieve object."))
            End If

            'Check weather you can access this page through url
            If MyPMSModule.CheckAuthorization(SmSession, ScheduleObject, "Update") = False Then
                Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
            End If

            'Set labels
            lblPageSubject.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETWEIGHT.PAGESUBJECT", "Set Weight")
            lblPageNav.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETWEIGHT.PAGESUBJECT", "Set Weight")
            If nb <> "" Then
                ' nb is an optional breadcrumb prefix. It is HTML-encoded because it comes
                ' straight from the query string, so "Project A" gives "Project A>Set Weight".
                lblPageNav.Text = Server.HtmlEncode(nb) & ">" & lblPageNav.Text
            End If

            lblAvailabeRate.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETWEIGHT.LBLAVAILABLERATE", "Available Rate :")
            ' Kept in a field because btnSave_Click uses this text as the error when the rounded
            ' total is above 100.
            sAlertMsg = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETWEIGHT.ALERTMSG", "assignable weight is not available.")

            Dim sbtmp As New StringBuilder
            sbtmp = sbtmp.Append("<script language='javascript'>")
            sbtmp = sbtmp.Append(ControlChars.Cr)
            sbtmp = sbtmp.Append("if (getRef('lblTblHead1')) {")
            sbtmp = sbtmp.Append(ControlChars.Cr)
            sbtmp = sbtmp.Append("getRef('lblTblHead1').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETWEIGHT.LBLTABLEHEAD1", "SN") & "';")
            sbtmp = sbtmp.Append(ControlChars.Cr)
            sbtmp = sbtmp.Append("getRef('lblTblHead2').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETWEIGHT.LBLTABLEHEAD2", "WBS Code : Name") & "';")
            sbtmp = sbtmp.Append(ControlChars.Cr)
            sbtmp = sbtmp.Append("getRef('lblTblHead3').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETWEIGHT.LBLTABLEHEAD3", "Duration") & "';")
            sbtmp = sbtmp.Append(ControlChars.Cr)
            sbtmp = sbtmp.Append("getRef('lblTblHead4').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETWEIGHT.LBLTABLEHEAD4", "Weight(%)") & "';")
            sbtmp = sbtmp.Append("}")
            sbtmp = sbtmp.Append(ControlChars.Cr)
            sbtmp = sbtmp.Append("</script>")
            ' Startup script that, once the page loads, sets the four translated column headings
            ' on the repeater's header elements; the lblTblHead1 check skips it when the header is
            ' not rendered.
            RegisterStartupScript("SmScript", sbtmp.ToString)

            SmSession = SessionUtility.SmSession
            Dim sq As ISmSimpleQuery
            sq = SmSession.ObjectStore.NewSimpleQuery()
            ProjectObject = ScheduleObject.GetReferencedObject("CN_PROJECT_ID")
            ProjectObject.Retrieve()
            Dim U As Object = SmSession.UserMetaInfo.User
            ' First pass only counts the direct children of the schedule, so the zero-child and
            ' one-child cases can be handled before the full query.
            sq.SelectStatement = "SELECT SON_OBJECT_ID FROM PMS_TREE WHERE PAR_OBJECT_ID = " & ScheduleObject.Data.ValueAsString("OBJECT_ID")
            sq.Run()
            If sq.QueryResult.RecordCount = 0 Then
                sq.QueryResult.Clear()
                sq = Nothing
                Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETWEIGHT.ALERTMSG1", "There are no children of the selected one."))
            End If

            ' With a single child there is nothing to distribute: its weight is written as 100 and
            ' committed only on Success, and the alert closes the window. Exit Sub skips building
            ' the repeater.
            If sq.QueryResult.RecordCount = 1 Then
                RegisterClientScriptBlock("SmScript", "<script language='javascript'>alert('" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETWEIGHT.ALERTMSG2", "There is a child. Its weight shall be set as 100.") & "');window.close();</script>")

                Dim sSQL As String
                sSQL = "update tn_pms set cn_weight = 100"
                sSQL &= " where object_id = " & sq.QueryResult.ValueAsString("SON_OBJECT_ID", 0)
                If SmSession.DatabaseConnection.ExecSQL3(sSQL) = DatabaseOperationResultEnum.Success Then
                    SmSession.DatabaseConnection.TransactionCommit()
                End If

                sq.QueryResult.Clear()
                sq = Nothing

                Exit Sub
            End If

            'Get Task Class Id
            Dim SchClassId As Short
            SchClassId = SmSession.MetaInfo.SmClassByName("Schedule").ClassId

            TaskClassId = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "TASK_CLASS")).ClassId

            sq = SmSession.ObjectStore.NewSimpleQuery()
            sq.RunQueryMode = RunQueryModeEnum.QueryDatabase
            sq.SelectMode = SelectModeEnum.stQueryOnData
            'Created sql statement query
            Dim sql As String
            ' The name column's physical name is resolved through GetRealName, so the same logical
            ' PMS_NAME field is read here, in row(2) and in the parent label.
            sql = "select a.son_object_id, b.class_id, b.cn_wbs_code, b.cn_term, b.cn_weight, b." & PMSModule.GetRealName(SmSession, "PMS_NAME") & ""
            sql = sql & " from pms_tree a, tn_pms b"
            sql = sql & " where a.son_object_id = b.object_id and a.par_object_id = " & CStr(ScheduleObject.ObjectId)
            ' Ordering by WBS code fixes the row order, and with it the running number in row(1)
            ' and the index that btnSave_Click uses to pair posted values with rows.
            sql = sql & " order by b.cn_wbs_code"
            sq.SelectStatement = sql
            sq.Run()

            NumOfChild = sq.QueryResult.RecordCount
            lblParentSchedule.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETWEIGHT.LBLPARENT", "Parent :") & " " & Server.HtmlEncode(ScheduleObject.Data.ValueAsString(PMSModule.GetRealName(SmSession, "PMS_NAME")))
            lblTotal.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETWEIGHT.LBLTOTAL", "Number of Children :") & " " & NumOfChild

            schedules = New DataTable("schedules")
            schedules.Columns.Add(New DataColumn("ObjectId", GetType(Double)))
            schedules.Columns.Add(New DataColumn("Number", GetType(Integer)))
            schedules.Columns.Add(New DataColumn("ScheduleName", GetType(String)))
            schedules.Columns.Add(New DataColumn("Duration", GetType(Double)))
            schedules.Columns.Add(New DataColumn("Weight", GetType(String)))
            schedules.Columns.Add(New DataColumn("PreWeight", GetType(String)))
            Dim ds As New DataSet
            ds.Tables.Add(schedules)

            Dim row As DataRow
            Dim i As Integer
            For i = 0 To NumOfChild - 1 Step 1
                row = schedules.NewRow
                ' Column 0 is the child's object id. It later forms the posted field name
                ' txtWeight_<id> and the target of the UPDATE.
                row(0) = sq.QueryResult.Value("SON_OBJECT_ID", i)
                row(1) = i + 1
                row(2) = sq.QueryResult.ValueAsString("CN_WBS_CODE", i) & " : " & sq.QueryResult.ValueAsString(PMSModule.GetRealName(SmSession, "PMS_NAME"), i)
                row(3) = sq.QueryResult.ValueAsDouble("CN_TERM", i)
                row(4) = sq.QueryResult.ValueAsString("CN_WEIGHT", i)
                ' PreWeight keeps the stored weight as loaded, so saving can skip children whose
                ' value did not change.
                row(5) = row(4)
                schedules.Rows.Add(row)
            Next
            Repeater1.DataSource = ds
            Repeater1.DataMember = ds.Tables(0).TableName
            Repeater1.DataBind()

            sq.QueryResult.Clear()
            sq = Nothing
        Catch ex As Exception
            MyPMSModule.SmShowAlert(Page, ex, False)
            MyPMSModule.EndFailedPostBack(Page)
        End Try
    End Sub

#Region "Vars to save weight"

    ''' <summary>
    ''' Parsed weights from the form, filled by btnSave_Click in the same order as the schedules
    ''' rows and summed by WeightSum.
    ''' </summary>
    Private sWeight() As Double

#End Region

    Protected sAlertMsg As String
    Private MyNlsUtility As NlsUtility
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnSave.Click
        Try


            ' Sized from NumOfChild, which Page_Load has just recomputed in this same postback.
            ReDim sWeight(NumOfChild - 1)
            Dim nfi As New System.Globalization.NumberFormatInfo()
            ' A fixed "." decimal separator makes parsing independent of the server culture, so
            ' "33.5" reads as 33.5 on every server; the same format is used when writing the SQL
            ' literal.
            nfi.NumberDecimalSeparator = "."

            Dim i As Integer
            For i = 0 To NumOfChild - 1
                Try
                    ' Reads the posted text box for row i by its object id; a missing field or
                    ' non-numeric text ends up in the Catch and becomes the "numbers only"
                    ' message.
                    sWeight(i) = Double.Parse(Request.Form.Get("txtWeight_" & schedules.Rows(i).Item("ObjectId")).ToString, nfi)
                Catch
                    Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETWEIGHT.ALERTMSG3", "Error occurred while saving. Failure : Weight only number input is possible."))
                End Try
            Next

            ' CInt rounds to the nearest whole number, ties to even, so 33.3 + 33.3 + 33.3 = 99.9
            ' becomes 100 and passes. Totals below or above 100 are rejected.
            Dim iSum As Integer = CInt(WeightSum())
            ' Besides the case in the comment above, 50.4 + 50 = 100.4 rounds to 100 and is
            ' accepted, while 40 + 40 = 80 is rejected here.
            If iSum < 100 Then
                Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETWEIGHT.ALERTMSG4", "The sum of weights are less than 100. Please, make the sum be 100."))
            ElseIf iSum > 100 Then
                Throw New Exception(sAlertMsg)
            End If

            Dim iu As Integer = 0

            For i = 0 To NumOfChild - 1
                ' Only rows whose new weight differs from PreWeight are written. iu counts them,
                ' so re-saving unchanged values, for example 50 and 50 again, leaves iu at 0.
                If sWeight(i) <> Double.Parse(CType(schedules.Rows(i).Item("PreWeight"), String), nfi) Then
                    iu = iu + 1
                    Dim sSQL As String
                    sSQL = "update tn_pms set cn_weight = " & sWeight(i).ToString(nfi)
                    sSQL = sSQL & " where object_id = " & CStr(schedules.Rows(i).Item("ObjectId"))

                    ' Each changed row gets its own update and commit, so a failure result on a
                    ' later row throws after the earlier rows are already committed. Results not
                    ' listed here do not stop the loop.
                    Select Case SmSession.DatabaseConnection.ExecSQL3(sSQL)
                        Case DatabaseOperationResultEnum.Success
                            SmSession.DatabaseConnection.TransactionCommit()
                            ' On success both Weight and PreWeight take the saved value, so the
                            ' rebind below shows it and later comparisons treat it as stored.
                            schedules.Rows(i).Item("Weight") = sWeight(i)
                            schedules.Rows(i).Item("PreWeight") = sWeight(i)
                        Case DatabaseOperationResultEnum.DuplicateRecord
                            Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETWEIGHT.ALERTMSG5", "Error occurred while saving. Failure : Duplicate Record"))
                        Case DatabaseOperationResultEnum.RecordNotFound
                            Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETWEIGHT.ALERTMSG6", "Error occurred while saving. Failure : Record Not Found"))
                        Case DatabaseOperationResultEnum.InvalidReference
                            Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETWEIGHT.ALERTMSG7", "Error occurred while saving. Failure : Invalid Reference"))
                        Case DatabaseOperationResultEnum.Cancel
                            ' The Cancel case registers its own alert before throwing, and the
                            ' Catch then reports the same exception through SmShowAlert.
                            RegisterClientScriptBlock("SmScript", "<script language='javascript'>alert('" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETWEIGHT.ALERTMSG8", "Error occurred while saving. Failure : Canceled") & "')</script>")
                            Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETWEIGHT.ALERTMSG8", "Error occurred while saving. Failure : Canceled"))
                    End Select
                End If
            Next

            ' Get the behavior.
            Dim Behavior As ISmBehavior
            Behavior = SmSession.ObjectStore.DefaultBehavior.Clone()
            ' Set ConfirmOperations to prevent a confirmation of this update operation
            Behavior.ConfirmOperations = ConfirmOperationEnum.Yes
            ' Disable the authorization verification.
            Behavior.CheckAuthorization = False
            Behavior.InvokeScripts = False

            Dim sq As ISmSimpleQuery
            sq = SmSession.ObjectStore.NewSimpleQuery()
            sq.RunQueryMode = RunQueryModeEnum.QueryDatabase
            sq.SelectMode = SelectModeEnum.stQueryOnData


            ' The parent itself is recomputed from its children's new weights, then the levels above it.
            PMSModule.Recalculateduration(SmSession, ScheduleObject, PMSModule.GetDBOwner(SmSession))
            ' If Propagation2 reports ERR_GEN and the item is not of the Schedule class, the
            ' handler returns without rebinding the repeater or showing the save result.
            If PMSModule.Propagation2(SmSession, CType(ScheduleObject, ISmObject), TaskClassId) = ERR_GEN Then
                If ScheduleObject.ClassId <> SmSession.MetaInfo.SmClassByName("Schedule").ClassId Then
                    Exit Sub
                End If
            End If

            Dim soc As ISmObjects
            soc = SmSession.ObjectStore.NewObjects()
            soc.Add(ScheduleObject)

            sq.QueryResult.Clear()
            sq = Nothing
            ' Rebinds the repeater to the schedules table, which now holds the saved weights.
            Repeater1.DataBind()

            ' Chooses between the saved and nothing-changed alerts from iu; both close the window
            ' after the message.
            If iu > 0 Then
                iu = 0
                RegisterClientScriptBlock("SmScript", "<script language='javascript'>alert('" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETWEIGHT.ALERTMSG9", "Successfully Saved.") & "');window.close();</script>")
            Else
                RegisterClientScriptBlock("SmScript", "<script language='javascript'>alert('" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETWEIGHT.ALERTMSG10", "Nothing has been modified since last save. Save has been canceled.") & "');window.close();</script>")
            End If

        Catch ex As Exception
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the first NumOfChild entries of sWeight, so it is only meaningful after btnSave_Click
    ''' has filled that array. For example, 33.3, 33.3 and 33.4 give 100.
    ''' </summary>
    Function WeightSum() As Double
        WeightSum = 0
        Dim i As Integer
        For i = 0 To NumOfChild - 1
            WeightSum = WeightSum + sWeight(i)
        Next i
    End Function

End Class
