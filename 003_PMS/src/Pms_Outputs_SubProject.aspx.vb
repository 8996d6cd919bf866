Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Foundation.NlsUtility
Imports SmarTeam.Std.Interop.SmarTeam
Imports PMS.MyPMSModule

''' <summary>
''' Page that lists the objects linked to a task through the "PMS Dependent Of" relation, with each
''' link's weight. On save, it links, reweights or unlinks objects as listed in three hidden fields
''' that the client fills in.
''' </summary>
Public Class SubProject
    Inherits System.Web.UI.Page

    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label
    Protected WithEvents btnSave As System.Web.UI.WebControls.ImageButton
    Protected WithEvents lblLinkOutputs As System.Web.UI.WebControls.Label
    Protected WithEvents rptOutputs As System.Web.UI.WebControls.Repeater
    ''' <summary>
    ''' Comma-separated "objectId|classId" entries for links to remove. The server reads them from
    ''' the second character on, so the client value starts with one leading separator.
    ''' </summary>
    Protected WithEvents DocDelList As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Same "objectId|classId" format as DocDelList, but for objects that should end up linked.
    ''' Entry i is paired with entry i of WeightList.
    ''' </summary>
    Protected WithEvents DocCurList As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Comma-separated weights, read with the same leading-character skip. Indexed in parallel with
    ''' DocCurList.
    ''' </summary>
    Protected WithEvents WeightList As System.Web.UI.HtmlControls.HtmlInputHidden

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private MyNlsUtility As NlsUtility
    ''' <summary>
    ''' SmSession, TaskObjectId, TaskClassId and TaskObject are set in Page_Load on every request,
    ''' postbacks included. Load runs before the click handler, so btnSave_Click and ShowSubProjects
    ''' can rely on them.
    ''' </summary>
    Protected SmSession As SmApplic.SmSession
    Protected dtDocuments As Data.DataTable
    Protected TaskObjectId As Long
    Protected TaskClassId As Integer
    Private TaskObject As SmApplic.ISmObject

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

#End Region

    ''' <summary>
    ''' Validates the request, loads the task named by the query string and checks Update
    ''' permission. It then sets the labels and client script, and builds the grid only on the first
    ''' request. Any failure is shown as an alert and the postback is ended.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim MyLc As LC
            Dim Str As String
            Dim PageNavNBVal As Object
            Dim MyNlsUtility As NlsUtility
            Dim sb As System.Text.StringBuilder

            MyLc = New LC
            MyNlsUtility = New NlsUtility

            SmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession

            ' Any return value other than the expected token aborts the page. The returned text is
            ' appended to the translated message.
            Str = MyLc.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If Str <> "iTiSoK" Then
                Throw New Exception(MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLLICENSE", "It is faild to get license.") + " : " & Str)
            End If

            ' CType throws on a missing or non-numeric oid or cid. The Catch below reports it like
            ' any other failure.
            TaskObjectId = CType(Request.QueryString("oid"), Long)
            TaskClassId = CType(Request.QueryString("cid"), Integer)
            PageNavNBVal = Request.QueryString("nb")

            TaskObject = SmSession.ObjectStore.RetrieveObject(TaskClassId, TaskObjectId)
            If TaskObject Is Nothing Then Throw New Exception(MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "COMMON.MSG1", "Can't retrieve object."))

            ' Update rights are required even to view the list, because the same page performs the
            ' save.
            If CheckAuthorization(SmSession, TaskObject, "Update") = False Then
                Throw New Exception(MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
            End If

            ' No-cache headers make a reload fetch the current links instead of a stale list.
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")

            lblPageSubject.Text = MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESUBPROJECT.PAGESUBJECT", "Retrieve Sub Projects")

            lblPageNav.Text = MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESUBPROJECT.PAGESUBJECT", "Retrieve Sub Project")

            ' A missing nb compares equal to "" in VB, so no prefix is added. For example,
            ' nb="Phase 1" gives "Phase 1>Retrieve Sub Project". The value is HTML-encoded because
            ' it comes straight from the URL.
            If PageNavNBVal <> "" Then lblPageNav.Text = Server.HtmlEncode(CStr(PageNavNBVal)) & ">" & lblPageNav.Text

            ' Script that sets the repeater's column headers on the client, guarded so it does
            ' nothing if the header element is absent. Translated texts are placed inside
            ' single-quoted JavaScript strings.
            sb = New System.Text.StringBuilder
            sb = sb.Append("<script language='javascript'>")
            sb = sb.Append(vbCr)
            sb = sb.Append("if (getRef('lblTblHead1')) {")
            sb = sb.Append(vbCr)
            sb = sb.Append("getRef('lblTblHead1').innerText='" & MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGERETRIEVEOUTPUT.LBLTABLEHEAD1", "Doc No.") & "';")  'Doc No., document
            sb = sb.Append(vbCr)
            sb = sb.Append("getRef('lblTblHead2').innerText='" & MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKLINKOUTPUT.LBLDURATION", "Duration") & "';") 'Duration
            sb = sb.Append(vbCr)
            sb = sb.Append("getRef('lblTblHead3').innerText='" & MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKLINKOUTPUT.LBLCOST", "Cost") & "';") 'Cost
            sb = sb.Append(vbCr)
            sb = sb.Append("getRef('lblTblHead4').innerText='" & MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKLINKOUTPUT.LBLPROGRESS", "Progress") & "';") 'Progress
            sb = sb.Append(vbCr)
            sb = sb.Append("getRef('lblTblHead5').innerText='" & MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGERETRIEVEOUTPUT.LBLTABLEHEAD5", "Description") & "';") 'Description
            sb = sb.Append("}")
            sb = sb.Append(vbCr)
            sb = sb.Append("</script>")
            RegisterStartupScript("SmScript", sb.ToString)

            ' The postback happens only if the client function fnSave returns true.
            btnSave.Attributes.Add("onclick", "return fnSave()")

            lblLinkOutputs.Text = MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGERETRIEVEOUTPUT.LBLNAME", "Task :") & " " & TaskObject.Data.ValueAsString(GetRealName(SmSession, "PMS_NAME")) 'Task :

            ' On postback the grid is not rebuilt here. btnSave_Click rebuilds it after applying
            ' changes.
            If Not IsPostBack Then Call ShowSubProjects()

        Catch ex As Exception
            SmShowAlert(Page, ex, False)
            EndFailedPostBack(Page)
        End Try
    End Sub

    ''' <summary>
    ''' Queries every object of the configured class that is related to the task through "PMS
    ''' Dependent Of", fills dtDocuments and binds it to the repeater. It then clears the hidden
    ''' change lists.
    ''' </summary>
    Private Sub ShowSubProjects()
        Dim strSelect As String = ""
        ' Table names come from class metadata, so the SQL follows whatever tables the classes are
        ' mapped to.
        Dim strTblDependent = SmSession.MetaInfo.SmClassByName("PMS Dependent Of").TableName
        Dim strTblDocument = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_CLASS")).TableName
        Dim Qry As SmApplic.ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        Dim drow As DataRow
        Dim TotalCount As Integer

        ' The two database branches build the same column list and join, differing only in
        ' spacing.
        If SmSession.Database.DatabaseType = SmApplic.DatabaseTypeEnum.dbtMSSQLServer Then
            strSelect = "SELECT d.OBJECT_ID, d.CLASS_ID, d." & GetRealName(SmSession, "PMS_ID") & ", dp.CN_WEIGHT, d.CN_TERM, d.CN_COST, d." & GetRealName(SmSession, "PMS_NAME") & ", d.CN_PROGRESS "
            strSelect &= " FROM " & strTblDocument & " d , "
            strSelect &= strTblDependent & " dp "
            strSelect &= " WHERE "
        ElseIf SmSession.Database.DatabaseType = SmApplic.DatabaseTypeEnum.dbtOracle Then
            strSelect = "SELECT d.OBJECT_ID, d.CLASS_ID, d." & GetRealName(SmSession, "PMS_ID") & ", dp.CN_WEIGHT, d.CN_TERM, d.CN_COST, d." & GetRealName(SmSession, "PMS_NAME") & ", d.CN_PROGRESS"
            strSelect &= " FROM " & strTblDocument & " d, " & strTblDependent & " dp"
            strSelect &= " WHERE "
        End If

        ' A link may be stored in either direction: the object as OBJECT_ID1 with the task as
        ' OBJECT_ID2, or the reverse. Both cases are matched. Only the task side is also checked
        ' by class id.
        strSelect &= " ((d.OBJECT_ID = dp.OBJECT_ID1 AND dp.OBJECT_ID2 = " & TaskObjectId & " AND dp.CLASS_ID2 = " & TaskClassId & ")"
        strSelect &= " OR (d.OBJECT_ID = dp.OBJECT_ID2 AND dp.OBJECT_ID1 = " & TaskObjectId & " AND dp.CLASS_ID1 = " & TaskClassId & "))"
        Qry.SelectStatement = strSelect
        Qry.RunQueryMode = SmApplic.RunQueryModeEnum.QueryDatabase
        Qry.Run()

        ' Columns are in the shape the repeater binds to. Weight, Duration, Cost and Progress are
        ' kept as the strings the query returned.
        dtDocuments = New Data.DataTable("tblDocuments")
        dtDocuments.Columns.Add("No", GetType(Integer))
        dtDocuments.Columns.Add("ObjectId", GetType(Integer))
        dtDocuments.Columns.Add("ClassId", GetType(Integer))
        dtDocuments.Columns.Add("DocNo", GetType(String))
        dtDocuments.Columns.Add("Weight", GetType(String))
        dtDocuments.Columns.Add("Duration", GetType(String))
        dtDocuments.Columns.Add("Cost", GetType(String))
        dtDocuments.Columns.Add("Progress", GetType(String))
        dtDocuments.Columns.Add("Description", GetType(String))

        ' With zero records an empty table is still bound, so the repeater renders no rows.
        TotalCount = Qry.QueryResult.RecordCount

        If TotalCount > 0 Then
            For i As Integer = 0 To TotalCount - 1
                drow = dtDocuments.NewRow()
                ' "No" is a 1-based display counter; the third record gets No = 3.
                drow("No") = i + 1
                drow("ObjectId") = Qry.QueryResult.ValueAsInteger("OBJECT_ID", i)
                drow("ClassId") = Qry.QueryResult.ValueAsInteger("CLASS_ID", i)
                drow("DocNo") = Qry.QueryResult.ValueAsString(GetRealName(SmSession, "PMS_ID"), i)
                drow("Weight") = Qry.QueryResult.ValueAsString("CN_WEIGHT", i)
                drow("Duration") = Qry.QueryResult.ValueAsString("CN_TERM", i)
                drow("Cost") = Qry.QueryResult.ValueAsString("CN_COST", i)
                drow("Progress") = Qry.QueryResult.ValueAsString("CN_PROGRESS", i)
                drow("Description") = Qry.QueryResult.ValueAsString(GetRealName(SmSession, "PMS_NAME"), i)
                dtDocuments.Rows.Add(drow)
            Next
        End If

        rptOutputs.DataSource = dtDocuments
        rptOutputs.DataBind()

        ' Clearing the lists means the client starts each edit from an empty change set.
        DocCurList.Value = ""
        DocDelList.Value = ""

    End Sub

    ''' <summary>
    ''' Applies the client's change lists. Listed objects that are not yet linked get linked and
    ''' weighted, linked ones get a new weight only if it differs, and listed deletions are
    ''' unlinked. It then reports counts, rebuilds the grid and closes the window.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnSave.Click
        Try
            Dim TotLinked As Integer
            Dim TotUnlinked As Integer
            Dim TotSelected As Integer
            Dim TotDeleted As Integer
            Dim TotUpdated As Integer
            Dim TotChanged As Integer
            Dim DocDell() As String
            Dim DocToLink() As String
            Dim tmps() As String
            Dim DocId As Integer
            Dim Obj1ClassId As Short
            Dim DocObject As SmApplic.ISmObject
            Dim Obj2ClassId As Short
            Dim b As SmApplic.ISmBehavior
            Dim i As Integer
            Dim Desc As Object = Nothing
            Dim Weight As Short
            Dim CurWeight As Short
            Dim currentweightList() As String
            Dim strTblDependent, vcid As Object
            Dim qrydeps As SmApplic.ISmSimpleQuery
            Dim qHist As String

            ' A clone is used so the session's default behavior is unchanged. Link and unlink
            ' calls run without confirmation prompts, authorization checks or scripts; Update
            ' permission was already checked in Page_Load.
            b = SmSession.ObjectStore.DefaultBehavior.Clone
            b.ConfirmOperations = SmApplic.ConfirmOperationEnum.AnswerNo
            b.CheckAuthorization = False
            b.InvokeScripts = False

            TotUpdated = 0
            TotLinked = 0    'Task and Wk link
            TotUnlinked = 0  'Task and Wk link

            ' Mid(...,2) drops the leading character. For example, ",12|34,56|34" becomes
            ' "12|34,56|34", giving two entries. An empty or one-character value means nothing
            ' selected.
            If Mid(Request.Form("DocCurList"), 2).Trim = "" Then
                TotSelected = 0
            Else
                DocToLink = Mid(Request.Form("DocCurList"), 2).Trim().Split(",")
                TotSelected = DocToLink.Length
            End If

            If Mid(Request.Form("DocDelList"), 2).Trim = "" Then
                TotDeleted = 0
            Else
                DocDell = Mid(Request.Form("DocDelList"), 2).Trim().Split(",")
                TotDeleted = DocDell.Length
            End If

            ' Parsed without an emptiness check, so an empty field yields a single empty entry.
            ' Position i supplies the weight for DocToLink(i).
            currentweightList = Mid(Request.Form("WeightList"), 2).Trim().Split(",")

            'Linking documents
            TotUpdated = 0

            strTblDependent = SmSession.MetaInfo.SmClassByName("PMS Dependent Of").TableName
            ' The relation's class id filters CLASS_ID in the lookups and names the relation to
            ' remove when unlinking.
            vcid = SmSession.MetaInfo.SmClassByName("PMS Dependent Of").ClassId
            Obj2ClassId = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_CLASS")).ClassId

            ' One query object is reused for every item, with its result cleared before each run.
            qrydeps = SmSession.ObjectStore.NewSimpleQuery
            qrydeps.RunQueryMode = SmApplic.RunQueryModeEnum.QueryDatabase

            If TotSelected > 0 Then
                'Link to docs
                For i = 0 To TotSelected - 1
                    ' For example, "1205|87" gives DocId 1205 and class id 87.
                    tmps = DocToLink(i).Split("|")
                    DocId = CInt(tmps(0))
                    Obj1ClassId = tmps(1)
                    ' Looks up an existing link in either direction, to decide between creating it
                    ' and only reweighting it.
                    qHist = "SELECT CN_WEIGHT FROM " & strTblDependent
                    qHist = qHist & " WHERE CLASS_ID = " & vcid
                    qHist += " AND ((OBJECT_ID1 = " & DocId & " AND OBJECT_ID2 = " & TaskObjectId & " AND CLASS_ID2 = " & TaskClassId & ")"
                    qHist += " OR (OBJECT_ID2 = " & DocId & " AND OBJECT_ID1 = " & TaskObjectId & " AND CLASS_ID1 = " & TaskClassId & "))"

                    qrydeps.QueryResult.Clear()
                    qrydeps.SelectStatement = qHist

                    qrydeps.Run()

                    ' A non-numeric weight, such as an empty field, is stored as -32767. A numeric
                    ' value beyond the Short range throws, and the Catch stops processing the
                    ' remaining items.
                    If IsNumeric(currentweightList(i)) = True Then
                        Weight = currentweightList(i)
                    Else
                        Weight = -32767
                    End If

                    ' With no existing link, the link is created first so that the UPDATE below
                    ' has a relation row to set the weight on.
                    If qrydeps.QueryResult.RecordCount = 0 Then

                        DocObject = SmSession.ObjectStore.RetrieveObject(Obj1ClassId, DocId)
                        TaskObject.LinkOneLevelEx(0, DocObject, Desc, b)


                        TotUpdated += 1
                        TotLinked += 1

                        qHist = "UPDATE " & strTblDependent & " SET CN_WEIGHT = " & Weight
                        qHist = qHist & " WHERE CLASS_ID = " & vcid
                        qHist += " AND ((OBJECT_ID1 = " & DocId & " AND OBJECT_ID2 = " & TaskObjectId & " AND CLASS_ID2 = " & TaskClassId & ")"
                        qHist += " OR (OBJECT_ID2 = " & DocId & " AND OBJECT_ID1 = " & TaskObjectId & " AND CLASS_ID1 = " & TaskClassId & "))"

                        SmSession.DatabaseConnection.ExecSQL3(qHist)
                        ' Each item is committed on its own, so items processed before a later
                        ' failure stay saved.
                        SmSession.DatabaseConnection.TransactionCommit()

                        TotChanged += 1

                    Else
                        ' An existing link counts only toward TotChanged, not TotUpdated. A save
                        ' that changes weights alone therefore shows neither alert below.
                        CurWeight = qrydeps.QueryResult.ValueAsInteger("CN_WEIGHT", 0)

                        If CurWeight <> Weight Then

                            qHist = "UPDATE " & strTblDependent & " SET CN_WEIGHT = " & Weight
                            qHist = qHist & " WHERE CLASS_ID = " & vcid
                            qHist += " AND ((OBJECT_ID1 = " & DocId & " AND OBJECT_ID2 = " & TaskObjectId & " AND CLASS_ID2 = " & TaskClassId & ")"
                            qHist += " OR (OBJECT_ID2 = " & DocId & " AND OBJECT_ID1 = " & TaskObjectId & " AND CLASS_ID1 = " & TaskClassId & "))"

                            SmSession.DatabaseConnection.ExecSQL3(qHist)
                            SmSession.DatabaseConnection.TransactionCommit()

                            TotChanged += 1

                        End If

                    End If

                Next
            End If

            'unlink docs
            If TotDeleted > 0 Then
                ' Entries with no existing link are skipped silently and are not counted.
                For i = 0 To TotDeleted - 1
                    tmps = DocDell(i).Split("|")
                    DocId = CInt(tmps(0))
                    Obj1ClassId = tmps(1)

                    qHist = "SELECT OBJECT_ID FROM " & strTblDependent
                    qHist = qHist & " WHERE CLASS_ID = " & vcid
                    qHist += " AND ((OBJECT_ID1 = " & DocId & " AND OBJECT_ID2 = " & TaskObjectId & " AND CLASS_ID2 = " & TaskClassId & ")"
                    qHist += " OR (OBJECT_ID2 = " & DocId & " AND OBJECT_ID1 = " & TaskObjectId & " AND CLASS_ID1 = " & TaskClassId & "))"

                    qrydeps.QueryResult.Clear()
                    qrydeps.SelectStatement = qHist
                    qrydeps.Run()

                    If qrydeps.QueryResult.RecordCount > 0 Then

                        DocObject = SmSession.ObjectStore.RetrieveObject(Obj1ClassId, DocId)
                        ' Removes the relation of class vcid between the task and this object.
                        TaskObject.UnlinkRelationEx(vcid, DocObject, b)

                        TotUpdated += 1
                        TotUnlinked += 1

                    End If
                Next

            End If

            'refresh grid of outputs
            If TotUpdated > 0 Then

                ' For example, 2 links and 1 removal give two lines in one alert: "2 documents
                ' have been added…" and "1 documents have been removed…". fnResize is a
                ' client-side function.
                RegisterStartupScript("SmScript1", "<script language='javascript'>fnResize();alert('" & TotLinked & " " & MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGERETRIEVEOUTPUT.ALERTMSG1", "documents have been added to the task.") & "\n" & TotUnlinked & " " & MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGERETRIEVEOUTPUT.ALERTMSG2", "documents have been removed from the task.") & "')</script>")

            Else
                ' Shown only when nothing was linked, unlinked or reweighted.
                If TotChanged <= 0 Then RegisterStartupScript("SmScript2", "<script language='javascript'>fnResize();alert('" & MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGERETRIEVEOUTPUT.ALERTMSG3", "Not Changed. Save Canceled.") & "')</script>")
            End If


            ' Rebuilds the grid from the database so it reflects the applied links, and clears the
            ' change lists.
            Call ShowSubProjects()

            DocCurList.Value = ""
            DocDelList.Value = ""
            ' The window is closed after the save finishes without an exception.
            RegisterStartupScript("SmScript3", "<script language='javascript'>window.close();</script>")
        Catch ex As Exception
            ' Errors are shown as an alert. Items already committed stay saved.
            SmShowAlert(Page, ex, False)
        End Try
    End Sub

End Class
