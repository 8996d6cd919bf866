' Fills a project schedule form from the SmarTeam database, using the "coid" query string value as
' "classId,objectId". Page_Load sets the translated captions and then gets the shared session. It
' loads every lifecycle state into the status list, and then reads one joined record from the PMS
' class table and the Schedule table to fill the text fields and select the matching state. Unless
' a non-empty MODE parameter is present, it then locks the fields in the browser, and any
' exception ends in a single alert.
Imports System.Web.UI.WebControls
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList

Public Class ProjectScheduleInfo
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Taken from SessionUtility on each load, and used for both queries and for the GetRealName
    ''' lookups.
    ''' </summary>
    Protected SmSession As ISmSession
    ''' <summary>
    ''' Class id and object id parsed from "coid"; both go straight into the WHERE clause of the
    ''' record query.
    ''' </summary>
    Protected cid As Int16
    Protected oid As Integer

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            Dim nlsUtilObj As New NlsUtility

            ' Each caption comes from a key in the SmartProject message group, with the third
            ' argument giving the English wording.
            lblPageSubject.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTSCHEDULEINFO.PAGESUBJECT", "Project Schedule")
            lblScheduleID.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTSCHEDULEINFO.LBLSCHEDULEID", "Schedule ID")
            lblRevision.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTSCHEDULEINFO.LBLREVISION", "Revision")
            lblScheduleName.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTSCHEDULEINFO.LBLSCHEDULENAME", "Schedule Name")
            lblIssue.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTSCHEDULEINFO.LBLISSUE", "Issue and solution")
            lblDirector.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTSCHEDULEINFO.LBLDIRECTOR", "RD_Director")
            lblManager.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTSCHEDULEINFO.LBLMANAGER", "Group Manager")
            lblPMComment.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTSCHEDULEINFO.LBLPMCOMMENT", "PM comment")
            lblPLComment.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTSCHEDULEINFO.LBLPLCOMMENT", "PL comment")
            lblLCStatus.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTSCHEDULEINFO.LBLLCSTATUS", "L/C Status")

            SmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession

            Dim queryParams As String = Request.QueryString("coid").Trim

            Dim mode As String

            ' A VB string compared with Nothing is also equal when it is empty, so a missing or
            ' empty MODE gives read-only and any other value leaves the fields editable.
            If Request.QueryString("MODE") = Nothing Then
                mode = "ReadOnly"
            Else
                mode = ""
            End If

            ' With an empty coid the page keeps its captions but runs no query, so the status list
            ' and fields stay empty.
            If (queryParams = "") Then Exit Sub
            ' For "101,2345", cid becomes 101 and oid becomes 2345. A value with no comma, or
            ' parts that don't convert to Int16/Integer, throws here and reaches the Catch.
            cid = queryParams.Split(",")(0)
            oid = queryParams.Split(",")(1)


            Dim smSimpleQuery = SmSession.ObjectStore.NewSimpleQuery()

            ' The list order follows VALUE_ORDER. Each item shows TDM_NAME and holds OBJECT_ID as
            ' its value, which is what p.STATE is matched against later.
            Dim selectStatment As String = "SELECT OBJECT_ID, TDM_NAME FROM STATE ORDER BY VALUE_ORDER"

            smSimpleQuery.SelectStatement = selectStatment
            smSimpleQuery.RunQueryMode = RunQueryModeEnum.QueryDatabase

            smSimpleQuery.Run()

            Dim count = smSimpleQuery.QueryResult.RecordCount

            Dim listItem As ListItem

            Me.cboLCStatus.Items.Clear()

            For i As Integer = 0 To count - 1
                listItem = New ListItem(smSimpleQuery.QueryResult.ValueAsString("TDM_NAME", i), smSimpleQuery.QueryResult.ValueAsString("OBJECT_ID", i))
                Me.cboLCStatus.Items.Add(listItem)
            Next

            ' The first result is cleared before the variable is reused for the record query.
            smSimpleQuery.QueryResult.Clear()
            smSimpleQuery = Nothing

            ' The PMS class name and its id and name columns are resolved through GetRealName, so
            ' the same resolved names must be used when reading the values back.
            Dim pmsClsTable = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PMS_CLASS")).TableName

            Dim pmsScheduleTable = SmSession.MetaInfo.SmClassByName("Schedule").TableName

            smSimpleQuery = SmSession.ObjectStore.NewSimpleQuery


            selectStatment = "SELECT p." & PMSModule.GetRealName(SmSession, "PMS_ID") & _
                                                  ",  p.REVISION, p." & PMSModule.GetRealName(SmSession, "PMS_NAME") & _
                                                  ", p.CN_PROGRESS, p.CN_TERM, CN_COMMENT_ISSUE, s.CN_COMMENT_RND, "

            selectStatment += "p.CN_COMMENT_GM, s.CN_COMMENT_PM, p.CN_COMMENT_PL, p.STATE "

            selectStatment += "FROM " & pmsClsTable & " p, " & pmsScheduleTable & " s "

            ' Joins the schedule row to the PMS row with the same OBJECT_ID, limited to the
            ' requested class and object.
            selectStatment += "WHERE p.CLASS_ID = " & cid & _
                                " AND p.OBJECT_ID = " & oid & _
                                " AND p.OBJECT_ID = s.OBJECT_ID"

            smSimpleQuery.SelectStatement = selectStatment

            smSimpleQuery.RunQueryMode = RunQueryModeEnum.QueryDatabase
            smSimpleQuery.Run()


            ' Only row 0 is read. With no match, the text fields stay blank while the status list
            ' keeps its default selection.
            If smSimpleQuery.QueryResult.RecordCount > 0 Then
                Me.txtScheduleID.Value = smSimpleQuery.QueryResult.ValueAsString(PMSModule.GetRealName(SmSession, "PMS_ID"), 0)
                Me.txtRevision.Value = smSimpleQuery.QueryResult.ValueAsString("REVISION", 0)
                Me.txtScheduleName.Value = smSimpleQuery.QueryResult.ValueAsString(PMSModule.GetRealName(SmSession, "PMS_NAME"), 0)
                Me.txtIssue.Value = smSimpleQuery.QueryResult.ValueAsString("CN_COMMENT_ISSUE", 0)
                Me.txtDirector.Value = smSimpleQuery.QueryResult.ValueAsString("CN_COMMENT_RND", 0)
                Me.txtManager.Value = smSimpleQuery.QueryResult.ValueAsString("CN_COMMENT_GM", 0)
                Me.txtPMComment.Value = smSimpleQuery.QueryResult.ValueAsString("CN_COMMENT_PM", 0)
                Me.txtPLComment.Value = smSimpleQuery.QueryResult.ValueAsString("CN_COMMENT_PL", 0)
                ' The loop does not stop on a match, so if several items share the state id, the
                ' last one ends up selected.
                For i As Integer = 0 To Me.cboLCStatus.Items.Count - 1
                    If Me.cboLCStatus.Items(i).Value = smSimpleQuery.QueryResult.ValueAsString("STATE", 0) Then
                        Me.cboLCStatus.SelectedIndex = i
                    End If
                Next
            End If

            smSimpleQuery.QueryResult.Clear()
            smSimpleQuery = Nothing


            If mode = "ReadOnly" Then
                Me.txtScheduleID.Attributes.Add("readonly", "readonly")
                Me.txtRevision.Attributes.Add("readonly", "readonly")
                Me.txtScheduleName.Attributes.Add("readonly", "readonly")
                Me.txtIssue.Attributes.Add("readonly", "readonly")
                Me.txtDirector.Attributes.Add("readonly", "readonly")
                Me.txtManager.Attributes.Add("readonly", "readonly")
                Me.txtPMComment.Attributes.Add("readonly", "readonly")
                Me.txtPLComment.Attributes.Add("readonly", "readonly")
                ' A select element has no readonly attribute, so this script puts the selection
                ' back to the index that was current when the page was rendered.
                Me.cboLCStatus.Attributes.Add("onchange", "javascript:this.options[" & Me.cboLCStatus.SelectedIndex & "].selected=true;")
            End If

        Catch ex As Exception
            ' Every failure in loading, parsing or querying is reported through this one alert,
            ' and the page keeps whatever was filled before the error.
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub

End Class
