' The page shows the documents linked to a project task and lets the user change which documents
' are linked and the weight each one carries. Page_Load reads the task from the query string,
' checks update permission, and sets translated labels, alert texts and a client script. It then
' calls ShowDocumentsPMS, which loads the current links into dtDocuments and binds them to the
' repeater. On save, btnSave_Click compares the posted id, class and weight lists with that
' snapshot, links new documents, updates changed weights, unlinks missing ones, reloads the list
' and closes the window.
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports System.Text

Public Class RetrieveOutputs
    Inherits System.Web.UI.Page
    Private MyNlsUtility As NlsUtility

    Protected SmSession As SmSession
    ''' <summary>
    ''' Holds the snapshot of linked documents for this request. Page_Load rebuilds it on every
    ''' request, including postbacks, before the click handler runs, so btnSave_Click always
    ''' compares against the links as they stood at the start of the request.
    ''' </summary>
    Protected dtDocuments As DataTable
    ''' <summary>
    ''' Comes from the "oid" query value through VB's implicit conversion, so a non-numeric value
    ''' throws inside Page_Load's Try block.
    ''' </summary>
    Protected TaskObjectId As Long
    Protected TaskClassId As Integer
    Private TaskObject As ISmObject
    ''' <summary>
    ''' Row count of dtDocuments; both loops in btnSave_Click use it as their index bound.
    ''' </summary>
    Private NumOfDocuments As Integer
    ''' <summary>
    ''' These are filled in Page_Load and are Protected, so the page markup can reach them: two
    ''' texts for weight sums over or under 100% and one for a duplicate entry.
    ''' </summary>
    Protected sAlertMsg4, sAlertMsg5, sAlertMsg6 As String

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label
    Protected WithEvents btnSave As System.Web.UI.WebControls.ImageButton
    Protected WithEvents hidUserId As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidProjectObjectId As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblTask As System.Web.UI.WebControls.Label
    Protected WithEvents lblLeftPanelTitle As System.Web.UI.WebControls.Label
    Protected WithEvents lblRightPanelTitle As System.Web.UI.WebControls.Label
    Protected WithEvents hidObjectId As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidTaskClassId As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents rptOutputs As System.Web.UI.WebControls.Repeater
    ''' <summary>
    ''' ShowDocumentsPMS resets both of these lists to empty after each bind.
    ''' </summary>
    Protected WithEvents DocDelList As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents DocCurList As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents WeightList As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidFolderClassId As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' These three hidden fields carry comma-separated lists that btnSave_Click reads from
    ''' Request.Form, where entry i of each list describes the same document.
    ''' </summary>
    Protected WithEvents hidObjectIds As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidClassIds As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidWeights As System.Web.UI.HtmlControls.HtmlInputHidden

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Response.AddHeader("Cache-Control", "no-cache")
        Response.AddHeader("Expires", "-1")
        Response.AddHeader("Pragma", "no-cache")

        Try
            SmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession
            MyNlsUtility = New NlsUtility
            ' The optional "nb" value becomes a breadcrumb prefix. For example, "Plan" gives
            ' "Plan>Deliverables", with the prefix HTML-encoded first.
            Dim sNavi As String = Request.QueryString("nb")
            lblPageSubject.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGERETRIEVEOUTPUTS.PAGESUBJECT", "Deliverables")
            lblPageNav.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGERETRIEVEOUTPUTS.PAGESUBJECT", "Deliverables")

            If sNavi <> "" Then lblPageNav.Text = Server.HtmlEncode(sNavi) & ">" & lblPageNav.Text

            TaskObjectId = Request.QueryString("oid")
            TaskClassId = Request.QueryString("cid")
            ' This runs on every request, so a save postback also re-reads the task and passes the
            ' permission check again.
            TaskObject = SmSession.ObjectStore.RetrieveObject(TaskClassId, TaskObjectId)
            ' A failed check throws into the Catch, which shows the alert and ends the postback
            ' before any list is built or saved.
            If Not CheckAuthorization(SmSession, TaskObject, "Update") Then Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))

            sAlertMsg4 = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGERETRIEVEOUTPUTS.ALERTMSG4", "Sum of weight is over 100%. Check input value.")
            sAlertMsg5 = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGERETRIEVEOUTPUTS.ALERTMSG5", "Sum of weight is less than 100%. Check input value.")
            sAlertMsg6 = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETPRECEDENCE.ALERTMSG3", "Aleady included.")

            ' The script fills the five table header texts on the client, and the guard on
            ' lblTblHead1 makes it do nothing when that element is absent.
            Dim sShow As New StringBuilder
            sShow = sShow.Append("<script language='javascript'>")
            sShow = sShow.Append(ControlChars.Cr)
            sShow = sShow.Append("if (getRef('lblTblHead1')) {")
            sShow = sShow.Append(ControlChars.Cr)
            sShow = sShow.Append("getRef('lblTblHead1').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGERETRIEVEOUTPUTS.LBLTABLEHEAD1", "Doc No.") & "';")
            sShow = sShow.Append(ControlChars.Cr)
            sShow = sShow.Append("getRef('lblTblHead2').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGERETRIEVEOUTPUTS.LBLTABLEHEAD2", "Weight") & "';")
            sShow = sShow.Append(ControlChars.Cr)
            sShow = sShow.Append("getRef('lblTblHead3').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGERETRIEVEOUTPUTS.LBLTABLEHEAD3", "Revision") & "';")
            sShow = sShow.Append(ControlChars.Cr)
            sShow = sShow.Append("getRef('lblTblHead4').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGERETRIEVEOUTPUTS.LBLTABLEHEAD4", "State") & "';")
            sShow = sShow.Append(ControlChars.Cr)
            sShow = sShow.Append("getRef('lblTblHead5').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGERETRIEVEOUTPUTS.LBLTABLEHEAD5", "Description") & "';")
            sShow = sShow.Append("}")
            sShow = sShow.Append(ControlChars.Cr)
            sShow = sShow.Append("</script>")
            RegisterStartupScript("SmScript", sShow.ToString)

            ' The click first runs the client fnSave. A false return cancels the postback, so
            ' btnSave_Click only runs when that function allows it.
            btnSave.Attributes.Add("onclick", "return fnSave()")
            ' PMSModule.GetRealName supplies the attribute name used to read the task name.
            lblTask.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGERETRIEVEOUTPUTS.LBLNAME", "Task :") & " " & TaskObject.Data.ValueAsString(PMSModule.GetRealName(SmSession, "PMS_NAME"))
            ' The folder class id is placed in a hidden field for client-side use.
            hidFolderClassId.Value = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "DOC_FOLDER_CLASS")).ClassId

            ' This runs on postbacks too, which is what gives btnSave_Click a fresh dtDocuments.
            ShowDocumentsPMS()

        Catch ex As Exception
            SmShowAlert(Page, ex, False)
            EndFailedPostBack(Page)
        End Try

    End Sub

    ''' <summary>
    ''' Loads the documents linked to the task through the relation table, fills dtDocuments and
    ''' NumOfDocuments, and binds the repeater.
    ''' </summary>
    Private Sub ShowDocumentsPMS()
        Dim sQuery As String = ""
        Dim sTaskLinkTableName As Object = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PMS_DOC_REL")).TableName
        Dim sDocClassTableName As Object = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "DOC_CLASS")).TableName
        Dim sStateTableName As String = SmSession.MetaInfo.SmClassByName("State").TableName

        Dim sq As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery

        ' The two branches build the same result in each dialect's outer-join syntax. The
        ' document's state name stays null when it has no state. Each branch ends with a WHERE
        ' clause, so the shared conditions below can be appended with AND.
        If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
            sQuery = "SELECT d.OBJECT_ID, d.CLASS_ID, d." & PMSModule.GetRealName(SmSession, "DOC_ID") & ", dp.CN_WEIGHT, d.REVISION, d." & PMSModule.GetRealName(SmSession, "DOC_NAME") & ", s.TDM_NAME AS STATE"
            sQuery += " FROM " & sDocClassTableName & " d LEFT OUTER JOIN " & sStateTableName & " s ON d.STATE = s.OBJECT_ID, "
            sQuery += sTaskLinkTableName & " dp"
            sQuery += " WHERE d.OBJECT_ID IS NOT NULL"
        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
            sQuery = "SELECT d.OBJECT_ID, d.CLASS_ID, d." & PMSModule.GetRealName(SmSession, "DOC_ID") & ", dp.CN_WEIGHT, d.REVISION, d." & PMSModule.GetRealName(SmSession, "DOC_NAME") & ", s.TDM_NAME AS STATE"
            sQuery += " FROM " & sDocClassTableName & " d, " & sStateTableName & " s, " & sTaskLinkTableName & " dp"
            sQuery += " WHERE d.STATE = s.OBJECT_ID(+)"
        End If
        ' A link row may hold the task on either side. The task is matched as OBJECT_ID2 with the
        ' document in OBJECT_ID1, or the other way round, and the class id is checked on the
        ' task's side.
        sQuery += " AND ((d.OBJECT_ID = dp.OBJECT_ID1 AND dp.OBJECT_ID2 = " & TaskObjectId & " AND dp.CLASS_ID2 = " & TaskClassId & ")"
        sQuery += " OR (d.OBJECT_ID = dp.OBJECT_ID2 AND dp.OBJECT_ID1 = " & TaskObjectId & " AND dp.CLASS_ID1 = " & TaskClassId & "))"

        sq.SelectStatement = sQuery
        sq.RunQueryMode = RunQueryModeEnum.QueryDatabase
        sq.Run()
        NumOfDocuments = sq.QueryResult.RecordCount

        ' Weight is kept as text. btnSave_Click compares it with the posted text, so "40" and
        ' "40.0" count as different there.
        dtDocuments = New DataTable("tblDocuments")
        dtDocuments.Columns.Add("No", GetType(Integer))
        dtDocuments.Columns.Add("ObjectId", GetType(Integer))
        dtDocuments.Columns.Add("ClassId", GetType(Integer))
        dtDocuments.Columns.Add("DocNo", GetType(String))
        dtDocuments.Columns.Add("Weight", GetType(String))
        dtDocuments.Columns.Add("Revision", GetType(String))
        dtDocuments.Columns.Add("State", GetType(String))
        dtDocuments.Columns.Add("Description", GetType(String))
        dtDocuments.Columns.Add("Icon", GetType(String))
        ' With no rows the table stays empty and the repeater renders no items.
        If NumOfDocuments > 0 Then
            Dim drTemp As DataRow
            Dim i As Integer
            For i = 0 To NumOfDocuments - 1
                drTemp = dtDocuments.NewRow
                ' No is a 1-based display number, for example 1, 2 and 3 for three documents.
                drTemp("No") = i + 1
                drTemp("ObjectId") = sq.QueryResult.ValueAsInteger("OBJECT_ID", i)
                drTemp("ClassId") = sq.QueryResult.ValueAsInteger("CLASS_ID", i)
                drTemp("DocNo") = sq.QueryResult.ValueAsString(PMSModule.GetRealName(SmSession, "DOC_ID"), i)
                drTemp("Weight") = sq.QueryResult.ValueAsString("CN_WEIGHT", i)
                drTemp("Revision") = sq.QueryResult.ValueAsString("REVISION", i)
                drTemp("State") = sq.QueryResult.ValueAsString("STATE", i)
                drTemp("Description") = sq.QueryResult.ValueAsString(PMSModule.GetRealName(SmSession, "DOC_NAME"), i)
                drTemp("Icon") = "images/treeimages/ctxmsc_cls.gif"
                dtDocuments.Rows.Add(drTemp)
            Next
        End If
        rptOutputs.DataSource = dtDocuments
        rptOutputs.DataBind()

        ' Clearing these keeps values from an earlier round trip from carrying into the next save.
        DocCurList.Value = ""
        DocDelList.Value = ""
    End Sub

    ''' <summary>
    ''' Applies the posted list to the task's links. Each insert or update is committed on its own,
    ''' so a failure partway keeps the changes made before it.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnSave.Click
        Try
            Dim sbehavior As ISmBehavior
            ' These behavior settings go to the link and unlink calls below. The per-operation
            ' authorization check is off, so those calls rely on the Update check made in
            ' Page_Load.
            sbehavior = SmSession.ObjectStore.DefaultBehavior.Clone
            sbehavior.ConfirmOperations = ConfirmOperationEnum.ConfirmAll
            sbehavior.CheckAuthorization = False
            sbehavior.InvokeScripts = False

            Dim query As String
            Dim NumOfAdd As Integer
            Dim ck As Boolean
            Dim i, j As Integer
            Dim ChangedCnt, AddCnt, RemoveCnt, ActiveCnt, ReturnCnt As Integer
            ChangedCnt = 0 : AddCnt = 0 : RemoveCnt = 0 : ReturnCnt = 0

            Dim aryObjId, aryClassId, aryWeight As String()
            ' An empty id list leaves NumOfAdd at 0. Every document in the snapshot is then
            ' unlinked by the loop below.
            If Request.Form("hidObjectIds").Trim = "" Then
                NumOfAdd = 0
            Else
                ' The three lists are matched by position, so they must have the same length and
                ' order. A shorter class or weight list makes the index access below throw.
                aryObjId = Request.Form("hidObjectIds").Trim.Split(",")
                NumOfAdd = aryObjId.Length
            End If
            aryClassId = Request.Form("hidClassIds").Trim.Split(",")
            aryWeight = Request.Form("hidWeights").Trim.Split(",")

            ' RetClassId is a Short, so a posted class id above 32767 fails in CShort and the save
            ' stops in the Catch.
            Dim RetObjId, nCount As Integer
            Dim RetClassId As Short
            Dim RetObj As ISmObject
            ChangedCnt = 0

            Dim tableNameDocTask, sTaskLinkTableName As Object
            sTaskLinkTableName = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PMS_DOC_REL")).TableName
            Dim sSelClassId As Object = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PMS_DOC_REL")).ClassId
            Dim sq1 As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
            sq1.RunQueryMode = RunQueryModeEnum.QueryDatabase

            Dim sWeight As Short
            Dim check As Short
            ' Each posted document is classified against the snapshot. nCount 1 means it is not
            ' yet linked, 0 means it is linked with the same weight text, and 2 means it is linked
            ' but its weight text differs. For example, with 101 (weight "40") and 103 linked and
            ' a post of ids "101,102" with weights "60,30", 101 gets nCount 2, 102 gets nCount 1,
            ' and the loop below unlinks 103.
            If NumOfAdd > 0 Then
                For i = 0 To NumOfAdd - 1
                    ' A non-numeric id throws here. Changes already committed for earlier entries
                    ' stay in place.
                    RetObjId = CInt(aryObjId(i))
                    RetClassId = CShort(aryClassId(i))
                    nCount = 1

                    If NumOfDocuments > 0 Then
                        For j = 0 To NumOfDocuments - 1
                            ' A document is matched on both object id and class id, so the same
                            ' object id under a different class counts as new.
                            If dtDocuments.Rows(j).Item("ObjectId") = RetObjId And dtDocuments.Rows(j).Item("ClassId") = RetClassId Then
                                nCount = 0
                                If dtDocuments.Rows(j).Item("Weight") <> aryWeight(i) Then nCount = 2
                                Exit For
                            End If
                        Next
                    End If

                    ' A non-numeric weight is stored as -32767. A numeric one above the Short
                    ' range throws in CShort.
                    If IsNumeric(aryWeight(i)) Then
                        sWeight = CShort(aryWeight(i))
                    Else
                        sWeight = -32767
                    End If

                    ' The link has to exist before the UPDATE, because the UPDATE sets CN_WEIGHT
                    ' on the link row that LinkOneLevelEx has just created.
                    If nCount = 1 Then
                        RetObj = SmSession.ObjectStore.RetrieveObject(RetClassId, RetObjId)
                        TaskObject.LinkOneLevelEx(0, RetObj, Nothing, sbehavior)

                        ChangedCnt = ChangedCnt + 1
                        AddCnt = AddCnt + 1
                        query = "UPDATE " & sTaskLinkTableName & " SET CN_WEIGHT = " & sWeight
                        query = query & " WHERE CLASS_ID = " & sSelClassId
                        query = query & " AND ((OBJECT_ID1 = " & RetObjId & " AND OBJECT_ID2 = " & TaskObjectId & " AND CLASS_ID2 = " & TaskClassId & ")"
                        query = query & " OR (OBJECT_ID2 = " & RetObjId & " AND OBJECT_ID1 = " & TaskObjectId & " AND CLASS_ID1 = " & TaskClassId & "))"
                        SmSession.DatabaseConnection.ExecSQL3(query)
                        SmSession.DatabaseConnection.TransactionCommit()
                        ReturnCnt = ReturnCnt + 1
                    End If
                    ' The stored weight is read again as a number and written only if it differs.
                    ' For example, stored "40" and posted "040" differ as text but both are 40, so
                    ' no update happens.
                    If nCount = 2 Then
                        query = "SELECT CN_WEIGHT FROM " & sTaskLinkTableName
                        query = query & " WHERE CLASS_ID = " & sSelClassId
                        query = query & " AND ((OBJECT_ID1 = " & RetObjId & " AND OBJECT_ID2 = " & TaskObjectId & " AND CLASS_ID2 = " & TaskClassId & ")"
                        query = query & " OR (OBJECT_ID2 = " & RetObjId & " AND OBJECT_ID1 = " & TaskObjectId & " AND CLASS_ID1 = " & TaskClassId & "))"
                        sq1.QueryResult.Clear()
                        sq1.SelectStatement = query
                        sq1.Run()
                        ' If the link row is no longer found, the entry is skipped without an
                        ' error.
                        If sq1.QueryResult.RecordCount > 0 Then
                            check = CShort(sq1.QueryResult.ValueAsInteger("CN_WEIGHT", 0))
                            If check <> sWeight Then
                                query = "UPDATE " & sTaskLinkTableName & " SET CN_WEIGHT = " & sWeight
                                query = query & " WHERE CLASS_ID = " & sSelClassId
                                query = query & " AND ((OBJECT_ID1 = " & RetObjId & " AND OBJECT_ID2 = " & TaskObjectId & " AND CLASS_ID2 = " & TaskClassId & ")"
                                query = query & " OR (OBJECT_ID2 = " & RetObjId & " AND OBJECT_ID1 = " & TaskObjectId & " AND CLASS_ID1 = " & TaskClassId & "))"
                                SmSession.DatabaseConnection.ExecSQL3(query)
                                SmSession.DatabaseConnection.TransactionCommit()
                                ReturnCnt = ReturnCnt + 1
                            End If
                        End If
                    End If
                Next
            End If

            ' Any snapshot document missing from the posted lists is unlinked. When the id list is
            ' empty, that means every snapshot document.
            If NumOfDocuments > 0 Then
                For i = 0 To NumOfDocuments - 1
                    ck = False
                    If NumOfAdd > 0 Then
                        For j = 0 To NumOfAdd - 1
                            ' Both ids must match, which mirrors the match used when classifying
                            ' the posted entries.
                            If CLng(aryObjId(j)) = dtDocuments.Rows(i).Item("ObjectId") And CInt(aryClassId(j)) = dtDocuments.Rows(i).Item("ClassId") Then
                                ck = True
                                Exit For
                            End If
                        Next
                    End If

                    If Not ck Then
                        RetObjId = dtDocuments.Rows(i).Item("ObjectId")
                        RetClassId = dtDocuments.Rows(i).Item("ClassId")
                        ' The link is checked again before unlinking, so a link removed by someone
                        ' else since the page loaded is skipped.
                        query = "SELECT OBJECT_ID FROM " & sTaskLinkTableName
                        query = query & " WHERE CLASS_ID = " & sSelClassId
                        query = query & " AND ((OBJECT_ID1 = " & RetObjId & " AND OBJECT_ID2 = " & TaskObjectId & " AND CLASS_ID2 = " & TaskClassId & ")"
                        query = query & " OR (OBJECT_ID2 = " & RetObjId & " AND OBJECT_ID1 = " & TaskObjectId & " AND CLASS_ID1 = " & TaskClassId & "))"
                        sq1.QueryResult.Clear()
                        sq1.SelectStatement = query
                        sq1.Run()
                        If sq1.QueryResult.RecordCount > 0 Then
                            RetObj = SmSession.ObjectStore.RetrieveObject(RetClassId, RetObjId)
                            ' The relation is removed by its class id using the same cloned
                            ' behavior.
                            TaskObject.UnlinkRelationEx(CShort(sSelClassId), RetObj, sbehavior)
                            ChangedCnt = ChangedCnt + 1
                            RemoveCnt = RemoveCnt + 1
                        End If
                    End If
                Next
            End If

            ' ChangedCnt counts only adds and removes. For example, one add and two removes show
            ' "1 documents have been added..." and "2 documents have been removed...". A
            ' weight-only change raises just ReturnCnt and gets no alert, and no change at all
            ' shows the "Not Changed" alert.
            If ChangedCnt > 0 Then
                RegisterStartupScript("SmScript1", "<script language='javascript'>alert('" & AddCnt & " " & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGERETRIEVEOUTPUTS.ALERTMSG1", "documents have been added to the task.") & "\n" & RemoveCnt & " " & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGERETRIEVEOUTPUTS.ALERTMSG2", "documents have been removed from the task.") & "')</script>")
            ElseIf ReturnCnt > 0 Then
            Else
                RegisterStartupScript("SmScript2", "<script language='javascript'>alert('" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGERETRIEVEOUTPUTS.ALERTMSG3", "Not Changed. Save Canceled.") & "')</script>")
            End If

            ' The list is rebuilt after the changes, so the repeater and NumOfDocuments reflect
            ' the saved state.
            ShowDocumentsPMS()

            ' The posted lists are cleared so the next render starts with empty hidden fields.
            hidObjectIds.Value = ""
            hidClassIds.Value = ""
            hidWeights.Value = ""
            RegisterStartupScript("SmScript3", "<script language='javascript'>window.close();</script>")
        Catch ex As Exception
            ' Unlike Page_Load, this Catch only shows the alert. The window-close script
            ' registered just before is skipped when an error occurs earlier.
            SmShowAlert(Page, ex, False)
        End Try
    End Sub

End Class
