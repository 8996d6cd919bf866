''' <summary>
''' Lets a user confirm a workflow approval and notify the users of that workflow step by e-mail. On
''' the first load, Page_Load checks a licence result and finds the workflow context stored in
''' Session under the GUID passed in the query string. It then approves each object attached to the
''' flow process where the APPROVE operation is allowed, and prefills the recipient, subject and
''' body fields. Those fields round-trip through the form, so the user can edit them before
''' ImageButton1_Click reads them back and sends the message. SmSession is reassigned in Page_Load,
''' which ASP.NET runs before the click handler in the same request.
''' </summary>
Public Class Approve
    Inherits System.Web.UI.Page
    Protected WithEvents btnSend As System.Web.UI.WebControls.ImageButton
    Protected WithEvents btnCancel As System.Web.UI.WebControls.ImageButton
    Protected WithEvents Select1 As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents TEXTAREA1 As System.Web.UI.HtmlControls.HtmlTextArea
    Protected WithEvents Text2 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents Text1 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents TEXTAREA2 As System.Web.UI.HtmlControls.HtmlTextArea
    Protected WithEvents hlSend As System.Web.UI.WebControls.HyperLink
    Protected WithEvents ImageButton1 As System.Web.UI.WebControls.ImageButton
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents Label3 As System.Web.UI.WebControls.Label
    Protected WithEvents Label4 As System.Web.UI.WebControls.Label

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Set in Page_Load and read again by ImageButton1_Click to resolve the SMTP setting; a new
    ''' page instance is created for each request, so it is not kept between requests.
    ''' </summary>
    Protected SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession
    Protected MyNlsUtility As SmarTeam.Std.Foundation.NlsUtility

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim commonLib As LC = Nothing
        Try
            MyNlsUtility = New SmarTeam.Std.Foundation.NlsUtility
            commonLib = New LC
            SmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession
            ' The result must equal the fixed token checked below; any other string is treated as
            ' failure text and is added to the thrown message.
            Dim objResult As String = commonLib.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)

            ' Throwing here skips all label, approval and prefill work and lands in the Catch,
            ' which shows the alert and ends the postback.
            If objResult <> "iTiSoK" Then
                Throw New Exception(SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLLICENSE", "It is faild to get license.") & " : " & objResult)
            End If

            ' Label1 and Label2 use the same message key, so both show the same title.
            Label1.Text = SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "MAIL.LBLTITLE", "Sending E-Mail")
            Label2.Text = SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "MAIL.LBLTITLE", "Sending E-Mail")
            Label3.Text = SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "MAIL.LBLSUBJECT", "Subject")
            Label4.Text = SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "MAIL.LBLIMPORTANCE", "Importance")

            ' Approval and field prefilling happen only on the first request; on postback the
            ' fields keep what the user typed, which ImageButton1_Click then sends.
            If IsPostBack = False Then
                Dim coll As System.Collections.Specialized.NameValueCollection = Request.QueryString
                Dim arr1 As String() = coll.AllKeys
                Dim i, j As Integer
                Dim guidString As String
                Dim ObjectString As String
                ' Scans every query-string key and value and keeps the value whenever the key is
                ' GuiIdForWFEvent. With repeated values such as
                ' GuiIdForWFEvent=a&GuiIdForWFEvent=b, the last one, b, wins.
                For i = 0 To arr1.GetUpperBound(0)
                    Dim arr2 As String()
                    arr2 = coll.GetValues(i)
                    Dim V2 As String
                    For j = 0 To arr2.GetUpperBound(0)
                        ' The key is compared after HTML-encoding, so a key holding characters
                        ' such as < or & would not match the plain literal. The value is also
                        ' HTML-encoded before it is used as the Session key.
                        If Server.HtmlEncode(arr1(i)) = "GuiIdForWFEvent" Then
                            guidString = Server.HtmlEncode(arr2(j))
                        End If
                    Next
                Next
                ' The session entry is late-bound and must expose ProcessClassId, ProcessObjectId
                ' and NodeObjectId, or the calls below fail at run time. When no entry exists for
                ' the GUID, the page renders with the fields empty and nothing is approved.
                Dim sessionObject As Object = Session(guidString)
                If Not sessionObject Is Nothing Then

                    Dim processServices As SmarTeam.Std.Interop.SmarTeam.SmartFlow.SmFlowStore
                    Dim process As Object

                    processServices = SmSession.Services.Item("SmartFlow.SmFlowStore")
                    ' process is declared As Object, so GetWorkingNodes, SmObject, ObjectsData,
                    ' ClassID and ObjectID are resolved late at run time.
                    process = processServices.RetrieveFlowProcess(sessionObject.ProcessClassId, sessionObject.ProcessObjectId)

                    Dim node As SmarTeam.Std.Interop.SmarTeam.SmartFlow.ISmNode
                    node = processServices.OpenNode(sessionObject.NodeObjectId)

                    Dim node1 As SmarTeam.Std.Interop.SmarTeam.SmartFlow.ISmNode
                    Dim notRejectResponse As SmarTeam.Std.Interop.SmarTeam.SmartFlow.ISmResponse
                    Dim nodes As SmarTeam.Std.Interop.SmarTeam.SmartFlow.ISmNodes

                    ' Takes the first working node of the process and its first non-reject
                    ' response; an empty list makes the indexer fail, and the Catch reports the
                    ' error.
                    node1 = process.GetWorkingNodes(0)
                    notRejectResponse = node1.GetNotRejectResponses.Item(0)
                    nodes = node1.GetOutgoingNodes(notRejectResponse)

                    ' Setting Client
                    Dim userCollection As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObjects
                    Dim smObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject

                    ' Recipients come from node1, the working node, not from the node opened by
                    ' NodeObjectId.
                    userCollection = node1.Users.GetUsers()
                    Dim i1 As Integer
                    Dim userList As String
                    ' Each user is cloned and retrieved so that its stored USER_EMAIL is read.
                    ' Addresses are joined with semicolons, so users a@x and b@y give "a@x;b@y".
                    ' With no users the loop does not run and the To field stays empty.
                    For i1 = 0 To userCollection.Count - 1
                        smObject = userCollection(i1).Clone()
                        smObject.Retrieve()
                        If i1 > 0 Then userList = userList & ";"
                        userList = userList & smObject.Data.ValueAsString("USER_EMAIL")
                    Next
                    Text1.Value = userList

                    Dim query As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmQueryDefinition = Nothing
                    query = SmSession.ObjectStore.NewQueryDefinition
                    query = Nothing
                    ' Works on a clone, so these changes leave the store's default behavior
                    ' untouched. It answers No to confirmations, runs no scripts and is handed to
                    ' Setting_WF_LC for each object.
                    Dim behavior As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmBehavior = SmSession.ObjectStore.DefaultBehavior.Clone
                    behavior.ConfirmOperations = SmarTeam.Std.Interop.SmarTeam.SmApplic.ConfirmOperationEnum.AnswerNo
                    behavior.InvokeScripts = False

                    ' Default body text. The project details and link are appended further down
                    ' only when the process has attached objects.
                    TEXTAREA1.Value = SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "WFAPPROK.TEXTAREA1", "Informed these projects' schedule is approved" & ControlChars.CrLf & "It's ready to input actual results." & ControlChars.CrLf)

                    Dim projectName As String
                    projectName = process.SmObject.Value("TDM_NAME")
                    Dim collPRJ_WBS_NAME As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmMultiObjects
                    ' ObjectsData is a collection of object sets. The first object of the first
                    ' set is the schedule whose details fill the mail.
                    collPRJ_WBS_NAME = process.ObjectsData
                    If Not collPRJ_WBS_NAME Is Nothing Then

                        Dim coll11 As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObjects
                        coll11 = collPRJ_WBS_NAME.Item(0)
                        If Not coll11 Is Nothing Then
                            Dim objPRJ_WBS As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
                            Dim objPrjLeaf As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
                            objPRJ_WBS = coll11.Item(0)
                            If Not objPRJ_WBS Is Nothing Then
                                Dim pMSSubSet As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObjects
                                pMSSubSet = SmSession.ObjectStore.NewObjects()
                                query = SmSession.ObjectStore.NewQueryDefinition()
                                query = Nothing
                                Dim objPMS As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
                                ' Re-reading by class and object id gives a loaded copy. Its
                                ' CN_PROJECT_ID then identifies the project leaf object in the
                                ' class that GetRealName returns for "PRJ_LEAF_CLASS".
                                objPMS = SmSession.ObjectStore.RetrieveObject(objPRJ_WBS.ClassId, objPRJ_WBS.ObjectId)
                                objPrjLeaf = SmSession.ObjectStore.RetrieveObject(SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PRJ_LEAF_CLASS")).ClassId, objPMS.Data.Value("CN_PROJECT_ID"))
                                Dim strID, strName, strSubject, strBody As String
                                strID = objPMS.Data.ValueAsString(GetRealName(SmSession, "PMS_ID"))
                                strName = objPMS.Data.ValueAsString(GetRealName(SmSession, "PMS_NAME"))
                                Dim sessionUtility As SmarTeam.Std.Interop.SmarTeam.SmUtil.SmSessionUtil
                                sessionUtility = SmSession.Services.Item("SmUtil.SmSessionUtil")
                                Dim ApprovalRecord As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecord
                                ' A single record is built here and passed to every Approve call
                                ' below. Its one small-int header, CHECKININ_MODE, is set to
                                ' normal update mode.
                                ApprovalRecord = CreateObject("SmRecList.SmRecord", "")
                                ApprovalRecord.AddHeader("CHECKININ_MODE", 2, SmarTeam.Std.Interop.SmarTeam.SmRecList.SmDataTypesEnum.sm_dtSmallInt)
                                ApprovalRecord.ValueAsSmallInt("CHECKININ_MODE") = SmarTeam.Std.Interop.SmarTeam.SmUtil.SmUpdatingTypeEnum.Upd_Normal

                                Dim pMSOneSet As Object
                                Dim p, q As Integer
                                Dim sm As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
                                ' Walks every object in every set, not only the first one used for
                                ' the text. Each object is approved where its class's APPROVE
                                ' operation is allowed. Setting_WF_LC runs for each item whether
                                ' or not the approval happened.
                                For p = 0 To collPRJ_WBS_NAME.Count - 1
                                    pMSOneSet = collPRJ_WBS_NAME.Item(p)
                                    If Not pMSOneSet Is Nothing Then

                                        For q = 0 To pMSOneSet.count - 1
                                            sm = pMSOneSet.item(q)
                                            If Not sm Is Nothing Then
                                                Dim op As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmOperation

                                                ' The operation is looked up by name within the
                                                ' object's own class, so objects of different
                                                ' classes each get their own APPROVE operation.
                                                op = SmSession.MetaInfo.OperationsForClass(sm.ClassId).ItemByName("APPROVE")
                                                If sessionUtility.OperationAllowedOnObject(sm, op) Then
                                                    sessionUtility.Approve(sm, ApprovalRecord)
                                                End If
                                            End If
                                            Setting_WF_LC(SmSession, sm, behavior, sessionUtility, ApprovalRecord)
                                        Next
                                    End If
                                Next

                                ' strName fills the {0} slot, so a schedule named "Phase 1" gives
                                ' "The schedule of Phase 1 is approved." with the default text.
                                strSubject = String.Format(SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "WFAPPROK.SUBJECT", "The schedule of {0} is approved."), strName)

                                ' Appends the project code, name and comments from the leaf
                                ' object, then the revision and duration from the schedule object.
                                ' Each item goes on its own line, with a blank line before the
                                ' link.
                                TEXTAREA1.Value &= ControlChars.CrLf & "Project Code : " & objPrjLeaf.Data.ValueAsString(GetRealName(SmSession, "PRJ_CODE")) & ControlChars.CrLf & _
                                    SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPORTALINFO.LBLTABLEINFOITEM2.Caption", "Project Name") & " : " & objPrjLeaf.Data.ValueAsString(GetRealName(SmSession, "PRJ_NAME")) & ControlChars.CrLf & _
                                    SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLCOMMENTS", "Comments") & " : " & objPrjLeaf.Data.ValueAsString("CN_PROJECT_COMNT") & ControlChars.CrLf & _
                                    SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "WFAPPROK.LBLWBSREVISION", "WBS Revision") & " : " & objPMS.Data.ValueAsString("REVISION") & ControlChars.CrLf & _
                                    SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESCHEDULING.LBLTABLEHEAD3.Caption", "Duration") & " : " & objPMS.Data.ValueAsString("CN_TERM") & ControlChars.CrLf & ControlChars.CrLf

                                ' The link carries the flow process's class and object ids plus
                                ' the database replica identifier.
                                TEXTAREA1.Value &= "http://webserver.example/WebEditor/Views/ProfileCard/ProfileCard.aspx?CID=" & process.ClassID & "&OID=" & process.ObjectID & "&BoxType=Inbox&MODE=so&NNC=TRUE&view=object&RID=" & SmSession.Database.ReplicaIdentifier

                                ' The subject is set only here, so it stays empty when the process
                                ' has no attached objects.
                                Text2.Value = strSubject
                            End If

                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any failure, including one partway through the approval loop, is shown as an alert
            ' after the approvals already made.
            MyPMSModule.SmShowAlert(Page, ex, False)
            MyPMSModule.EndFailedPostBack(Page)
        End Try
    End Sub

    ''' <summary>
    ''' Sends what is currently in the recipient, subject and body fields, so edits the user made
    ''' after the first load are included.
    ''' </summary>
    Private Sub ImageButton1_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ImageButton1.Click
        Try
            Dim smtpServer As String
            Dim objMailMessage As System.Web.Mail.MailMessage = New System.Web.Mail.MailMessage
            objMailMessage.From = "sender@mailer.example"
            objMailMessage.To = Text1.Value
            objMailMessage.Subject = Text2.Value
            objMailMessage.BodyFormat = System.Web.Mail.MailFormat.Text
            objMailMessage.Body = TEXTAREA1.Value

            ' The SMTP host comes from GetRealName. When it is empty, no mail is sent, yet the
            ' redirect below still runs without telling the user.
            smtpServer = GetRealName(SmSession, "SMTP")
            If (smtpServer.Length > 0) Then
                ' SmtpMail.SmtpServer is a shared property, so setting it affects every request in
                ' the process that sends through SmtpMail.
                System.Web.Mail.SmtpMail.SmtpServer = smtpServer
                System.Web.Mail.SmtpMail.Send(objMailMessage)
            End If

            objMailMessage = Nothing

            ' Sends the parent frame to the SmartBox view after sending. If Send throws, this line
            ' is skipped and the Catch shows the alert instead.
            Page.RegisterStartupScript("SmScript", "<script language='javascript'>parent.location.href = ""/WebEditor/Views/SmartBox/""; </script>")
        Catch ex As Exception
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try

    End Sub
End Class
