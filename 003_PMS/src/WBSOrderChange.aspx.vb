Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports SmarTeam.Std.Foundation
Imports PMS.PMSModule
Imports SmarTeam.Std.Interop.SmarTeam
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Foundation.Specialized

''' <summary>
''' Lists the direct children of one WBS object with their current and proposed codes, and on save
''' renumbers the posted children by their posted position and pushes each new code down as a prefix
''' to all their descendants.
''' </summary>
Public Class WBSOrderChange
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents btnSave As System.Web.UI.WebControls.ImageButton

    Protected sAlertMsg1 As String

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
	''' Set in Page_Load on every request; btnSave_Click uses it and can do so because ASP.NET runs
	''' Load before postback event handlers.
	''' </summary>
	Private SmSession As ISmSession
	''' <summary>
	''' The parent object named by the cid and oid query string; GetList finds its children through
	''' its OBJECT_ID.
	''' </summary>
	Private SmObject As ISmObject

	''' <summary>
	''' Shared scratch reference, reassigned for each row in GetList and for each posted entry in
	''' btnSave_Click.
	''' </summary>
	Private SingleObject As ISmObject
	Private ResultObjects As SmApplic.ISmObjects
    Private AllChildren As SmApplic.ISmObjects

	Private QueryDef As ISmQueryDefinition
	Private Roles As ISmQueryRoles
	Private QueryResultAttributes As ISmQueryResultAttributes
	Private SimpleQuery As ISmSimpleQuery

	Private EntryCount As Integer
	''' <summary>
	''' Loop counter shared by GetList and btnSave_Click; RegenerateWbsCode declares its own so its
	''' recursion cannot disturb a caller's loop.
	''' </summary>
	Private i As Integer

	Private MyNlsUtility As NlsUtility
	Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
	Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label
    Protected WithEvents rptSchedules As System.Web.UI.WebControls.Repeater

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Try
			Response.AddHeader("Cache-Control", "no-cache")
			Response.AddHeader("Expires", "-1")
			Response.AddHeader("Pragma", "no-cache")

			MyNlsUtility = New NlsUtility

            ' The page continues only when the returned string equals the expected literal; any
            ' other text is appended to the error message raised below.
            Dim licenseCheck As New LC
            SmSession = SessionUtility.SmSession
            Dim bOK As String = licenseCheck.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If bOK <> "iTiSoK" Then
                Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLLICENSE", "It is faild to get license.") & " : " & bOK)
            End If
			' The query-string values are converted implicitly, so a missing or non-numeric cid or
			' oid throws and is reported by the Catch block.
			Dim ClassId As Short = Request.QueryString("cid")
			Dim ObjectId As Integer = Request.QueryString("oid")
            Dim NavBar As String = Request.QueryString("nb")

			SmObject = SmSession.ObjectStore.RetrieveObject(ClassId, ObjectId)

			If SmObject Is Nothing Then
				Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "COMMON.MSG1", "Can't retrieve object."))
			End If
			If Not MyPMSModule.CheckAuthorization(SmSession, SmObject, "View") Then
				Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
			End If

            lblPageSubject.Text = SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWBSORDERCHANGE.PAGESUBJECT", "Change WBS Code")
            lblPageNav.Text = SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWBSORDERCHANGE.PAGESUBJECT", "Change WBS Code")

            If NavBar <> "" Then
                ' The navigation text comes from the query string, so it is HTML-encoded before
                ' the ">" separator and the page title are appended.
                lblPageNav.Text = Server.HtmlEncode(NavBar) & ">" & lblPageNav.Text
            End If

            ' Builds a startup script that sets the three grid header captions to translated text,
            ' but only when the lblGridHead1 element exists on the page.
            Dim sGridNames As New System.Text.StringBuilder
            sGridNames = sGridNames.Append("<script language='javascript'>")
            sGridNames = sGridNames.Append(ChrW(13))
            sGridNames = sGridNames.Append("if (getRef('lblGridHead1')) {")
            sGridNames = sGridNames.Append(ChrW(13))
            sGridNames = sGridNames.Append("getRef('lblGridHead1').innerText='" & SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWBSORDERCHANGE.LBLGRIDHEAD1", "New Code") & "';")
            sGridNames = sGridNames.Append(ChrW(13))
            sGridNames = sGridNames.Append("getRef('lblGridHead2').innerText='" & SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWBSORDERCHANGE.LBLGRIDHEAD2", "Old Code") & "';")
            sGridNames = sGridNames.Append(ChrW(13))
            sGridNames = sGridNames.Append("getRef('lblGridHead3').innerText='" & SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWBSORDERCHANGE.LBLGRIDHEAD3", "Name") & "';")
            sGridNames = sGridNames.Append(ChrW(13))
            sGridNames = sGridNames.Append("}")
            sGridNames = sGridNames.Append(ChrW(13))
            sGridNames = sGridNames.Append("</script>")
            Me.RegisterStartupScript("SmScript", sGridNames.ToString)

            ' The button posts back only when the client-side fnSave returns true.
            btnSave.Attributes.Add("onclick", "return fnSave()")

            GetList()

		Catch ex As Exception
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
            ' After the alert is shown, the failed postback is ended, so the page is not rendered
            ' normally.
            MyPMSModule.EndFailedPostBack(Me.Page)
        End Try
    End Sub

	Private Sub GetList()
        SimpleQuery = SmSession.ObjectStore.NewSimpleQuery()
        SimpleQuery.RunQueryMode = RunQueryModeEnum.QueryDatabase
        ' Selects only direct children through the PMS_TREE link, sorted by their current
        ' CN_WBS_CODE, so each row's position is its current order and becomes its proposed new
        ' code.
        SimpleQuery.SelectStatement = " SELECT A.OBJECT_ID, A.CLASS_ID " & _
                                      "FROM TN_PMS A, PMS_TREE B " & _
                                      " WHERE B.PAR_OBJECT_ID = " & SmObject.Data.ValueAsString("OBJECT_ID") & _
                                      " AND A.OBJECT_ID = B.SON_OBJECT_ID " & _
                                      " ORDER BY A.CN_WBS_CODE "

        SimpleQuery.Run()
        ' The query returns only ids; each child is retrieved in full below so its attributes can
        ' be read.
        ResultObjects = SmSession.ObjectStore.ObjectsFromData(SimpleQuery.QueryResult, True)

        Dim dt As New Data.DataTable("tblSchedules")
        dt.Columns.Add("NewCode", GetType(System.String))
        dt.Columns.Add("OldCode", GetType(System.String))
        dt.Columns.Add("Name", GetType(System.String))
        dt.Columns.Add("ClassId", GetType(System.Int16))
        dt.Columns.Add("ObjectId", GetType(System.Int32))

        EntryCount = ResultObjects.Count

        If EntryCount > 0 Then
            For i = 0 To EntryCount - 1

                SingleObject = SmSession.ObjectStore.RetrieveObject(ResultObjects(i).ClassId, ResultObjects(i).ObjectId)
                Dim dr As Data.DataRow = dt.NewRow

                ' The first nine positions are padded to two digits and later ones are not, e.g.
                ' i=0 gives "01", i=8 gives "09" and i=9 gives 10.
                If i < 9 Then
                    dr("NewCode") = Right("0" & i + 1, 2)
                Else
                    dr("NewCode") = i + 1
                End If

                dr("OldCode") = SingleObject.Data.ValueAsString("CN_WBS_CODE")
                ' The name attribute is resolved through GetRealName instead of a fixed column
                ' name.
                dr("Name") = SingleObject.Data.ValueAsString(PMSModule.GetRealName(SmSession, "PMS_NAME"))
                dr("ClassId") = SingleObject.Data.ValueAsInteger("CLASS_ID")
                dr("ObjectId") = SingleObject.Data.ValueAsInteger("OBJECT_ID")

                dt.Rows.Add(dr)

            Next
        Else
            ' When there are no children, an alert is shown, and the empty table is still bound
            ' below so the repeater renders no rows.
            RegisterClientScriptBlock("SmScript", "<script language='javascript'>" & _
                "alert('" & SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESATDFMEAREPORT.ALERTMSG1", "There are no children linked to the selected object.\nPlease, select the parent of those the order of which you want to change.") & "');" & _
            "</script>")
        End If

        rptSchedules.DataSource = dt
        rptSchedules.DataBind()

        ' Releases the query result once the table has been bound.
        SimpleQuery.QueryResult.Clear()
        SimpleQuery = Nothing
    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnSave.Click
        Try
            Dim mySmBehavior As ISmBehavior
            ' Works on a clone so that the session default behavior is unchanged; updates run
            ' without confirmation prompts or scripts.
            mySmBehavior = SmSession.ObjectStore.DefaultBehavior.Clone
            mySmBehavior.ConfirmOperations = ConfirmOperationEnum.AnswerNo
            mySmBehavior.InvokeScripts = False

            ' The client posts comma-separated ClassIds and ObjectIds in the new display order;
            ' entries at the same index must describe the same object.
            Dim ClassIds() As String = Request.Form("ClassIds").Split(","c)
            Dim ObjectIds() As String = Request.Form("ObjectIds").Split(","c)

            Dim EntryCount As Integer
            ' Splitting an empty string still yields one empty element, so an empty ObjectIds
            ' field is treated as zero entries.
            If Request.Form("ObjectIds").Trim = "" Then
                EntryCount = 0
            Else
                EntryCount = ObjectIds.Length
            End If

            Dim sCode As String

            If EntryCount > 0 Then
                For i = 0 To EntryCount - 1
                    ' The same numbering as GetList, so the position in the posted list alone
                    ' decides the new code.
                    If i < 9 Then
                        sCode = Right("0" & i + 1, 2)
                    Else
                        sCode = i + 1
                    End If

                    SingleObject = SmSession.ObjectStore.RetrieveObject(ClassIds(i), ObjectIds(i))
                    ' A posted object is renumbered only for a user allowed to update it.
                    If Not MyPMSModule.CheckAuthorization(SmSession, SingleObject, "Update") Then
                        Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
                    End If
                    ' A child without a code simply receives the new position code.
                    If SingleObject.Data.ValueAsString("CN_WBS_CODE") = "" Then
                        SingleObject.Data.ValueAsString("CN_WBS_CODE") = sCode
                    Else
                        ' Keeps the parent prefix and replaces only the last sCode.Length
                        ' characters. For example, an old code of "0302" with sCode "01" becomes
                        ' "0301".
                        SingleObject.Data.ValueAsString("CN_WBS_CODE") = Left(SingleObject.Data.ValueAsString("CN_WBS_CODE"), Len(SingleObject.Data.ValueAsString("CN_WBS_CODE")) - sCode.Length) & sCode
                    End If
                    ' Each object is saved at once. If an exception occurs later in the loop,
                    ' objects already saved keep their new codes and the window stays open with an
                    ' alert.
                    SingleObject.UpdateEx(mySmBehavior)
                    ' Runs after the update so that the descendants are rebuilt from the code just
                    ' saved.
                    RegenerateWbsCode(SingleObject)
                Next
            End If

            ' The window closes only after every posted entry has been processed without an
            ' exception.
            RegisterClientScriptBlock("SmScript", "<script language='javascript'>" & _
                 "self.close();" & _
            "</script>")
        Catch ex As Exception
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites the codes of all descendants of SmObj, depth first, so that each begins with its
    ''' parent's current code.
    ''' </summary>
    Private Sub RegenerateWbsCode(ByVal SmObj As SmApplic.ISmObject)
        Dim mySmBehavior As ISmBehavior
        mySmBehavior = SmSession.ObjectStore.DefaultBehavior.Clone
        mySmBehavior.ConfirmOperations = ConfirmOperationEnum.AnswerNo
        mySmBehavior.InvokeScripts = False

        Dim sCode2 As String
        ' Read after the caller's update, so it holds the parent's new code.
        Dim sCode As String = SmObj.Data.ValueAsString("CN_WBS_CODE")

        Dim SimpleQuery2 As ISmSimpleQuery
        SimpleQuery2 = SmSession.ObjectStore.NewSimpleQuery()
        SimpleQuery2.RunQueryMode = RunQueryModeEnum.QueryDatabase

        SimpleQuery2.SelectStatement = "SELECT A.OBJECT_ID, A.CLASS_ID " & _
                "FROM TN_PMS A, PMS_TREE B " & _
                " WHERE B.PAR_OBJECT_ID = " & SmObj.Data.ValueAsString("OBJECT_ID") & _
                " AND A.OBJECT_ID = B.SON_OBJECT_ID " & _
                " ORDER BY A.CN_WBS_CODE"

        SimpleQuery2.Run()
        Dim ResultObjects As ISmObjects = SmSession.ObjectStore.ObjectsFromData(SimpleQuery2.QueryResult, True)
        Dim EntryCount As Integer = ResultObjects.Count
        Dim SingleObject2 As ISmObject

        If EntryCount > 0 Then
            For i As Integer = 0 To EntryCount - 1
                SingleObject2 = SmSession.ObjectStore.RetrieveObject(ResultObjects(i).ClassId, ResultObjects(i).ObjectId)
                sCode2 = SingleObject2.Data.ValueAsString("CN_WBS_CODE")
                ' Replaces the first Len(sCode) characters of the child's code with the parent's
                ' code. For example, parent "0301" and child "030203" give "0301" & "03" =
                ' "030103". The parent's old code is assumed to have the same length.
                SingleObject2.Data.ValueAsString("CN_WBS_CODE") = sCode & Mid(sCode2, Len(sCode) + 1)
                SingleObject2.UpdateEx(mySmBehavior)
                ' Recurses so grandchildren take the child's new code; the recursion ends at
                ' objects that have no children.
                RegenerateWbsCode(SingleObject2)
            Next
        End If

        ' Clears this level's query result after all of its children have been processed.
        SimpleQuery2.QueryResult.Clear()
        SimpleQuery2 = Nothing
    End Sub
End Class
