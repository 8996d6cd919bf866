#Region " Imports Statement "
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
#End Region

#Region " Enumerations "
''' <summary>
''' Builds a page that prepares and sends a workflow notification e-mail, plus two shared
''' enumerations of numbered class and role constants. On each load the page checks the license and
''' translates its labels. On the first load only, it reads a workflow event from the session, using
''' the id passed in the query string. From that event and its flow process it fills in the
''' recipients, subject and body. When the image button is clicked, the contents of those fields are
''' sent through the configured SMTP server, and the parent frame is redirected.
''' </summary>
Public Enum Classes
    ''' <summary>
    ''' Only the first two members are numbered explicitly, and the rest count up from 1, so
    ''' ProjectFolder is 2, Users is 3 and PrjDocRel is 13; inserting a member shifts every value
    ''' after it.
    ''' </summary>
    Projects = &H0
    [Project] = &H1
    ProjectFolder
    Users
    Documents
    PMS
    Schedule
    Task
    BOM
    Process
    PrjPMSRel
    PrjUserRel
    PMSDocRel
    PrjDocRel
End Enum

''' <summary>
''' Each value is pinned explicitly, so reordering these members does not change the numbers they
''' map to.
''' </summary>
Public Enum UserRole
    PM = 0
    PL = 1
    Engineer = 2
End Enum

#End Region

#Region " Class SendMail "
''' -----------------------------------------------------------------------------
''' <summary>
''' SendMail sub-class.
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Public Class SendMail
    Inherits System.Web.UI.Page

#Region " Variables "

#End Region

    ''' <summary>
    ''' Page_Load reassigns this field on every request, including postbacks, before
    ''' ImageButton1_Click reads it for the SMTP lookup.
    ''' </summary>
    Protected SmSession As ISmSession
    Protected MyNlsUtility As SmarTeam.Std.Foundation.NlsUtility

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
#Region " Event Handlers "

    ''' <summary>
    ''' Runs the license check and label translation on every request, but fills the form from the
    ''' workflow event only on the first request.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        Try
            MyNlsUtility = New SmarTeam.Std.Foundation.NlsUtility

            Dim myLicense As LC = New LC

            SmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession
            ' Any status string other than the expected token aborts the load by throwing, which
            ' sends control to the catch block before any field is filled.
            Dim Msg As String = myLicense.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)

            If Msg <> "iTiSoK" Then
                Throw New Exception(SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLLICENSE", "It is faild to get license.") & " : " & Msg)
            End If

            ' The third argument is the English fallback, used when no translation is found for
            ' the key.
            Me.Label1.Text = SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "MAIL.LBLTITLE", "Sending E-Mail")
            Me.Label2.Text = SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "MAIL.LBLTITLE", "Sending E-Mail")
            Me.Label3.Text = SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "MAIL.LBLSUBJECT", "Subject")
            Me.Label4.Text = SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "MAIL.LBLIMPORTANCE", "Importance")

            ' Fields are filled only on the first request, so that a user's edits survive the
            ' postback that sends the mail.
            If Not IsPostBack Then
                Dim qs As String

                Dim allValues As System.Collections.Specialized.NameValueCollection = Request.QueryString
                Dim MyKeys() As String = allValues.AllKeys
                Dim ValueArray() As String
                Dim i, j As Integer
                ' Every query-string value is scanned and the last value under the encoded key
                ' wins, so with ?GuiIdForWFEvent=a&GuiIdForWFEvent=b the session key becomes "b".
                For i = 0 To MyKeys.GetUpperBound(0)
                    ValueArray = allValues.GetValues(i)
                    For j = 0 To ValueArray.GetUpperBound(0)
                        If Server.HtmlEncode(MyKeys(i)) = "GuiIdForWFEvent" Then
                            qs = Server.HtmlEncode(ValueArray(j))
                        End If
                    Next
                Next

                ' The event is stored late-bound as Object, so its members are resolved at run
                ' time; if the session has no entry under that key, the form stays empty.
                Dim WFEvent As Object = Session(qs)
                If Not WFEvent Is Nothing Then
                    Dim fpStore As SmarTeam.Std.Interop.SmarTeam.SmartFlow.SmFlowStore = CType(SmSession.Services("SmartFlow.SmFlowStore"), SmarTeam.Std.Interop.SmarTeam.SmartFlow.SmFlowStore)
                    Dim fpWF1 As SmarTeam.Std.Interop.SmarTeam.SmartFlow.SmFlowProcess = fpStore.RetrieveFlowProcess(CType(WFEvent.ProcessClassId, Short), CType(WFEvent.ProcessObjectId, Integer))

                    Dim Node_ As SmarTeam.Std.Interop.SmarTeam.SmartFlow.ISmNode = fpStore.OpenNode(WFEvent.NodeObjectId)

                    Dim response As SmarTeam.Std.Interop.SmarTeam.SmartFlow.SmResponse = WFEvent.ResponseObject

                    ' The body note is the event's comment followed directly by its SendMail text,
                    ' with no separator between them.
                    TEXTAREA2.Value = WFEvent.Comment & WFEvent.SendMail


                    TEXTAREA1.Value = SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLWORKFLOWNO", "WorkFlow No") & " : "
                    ' Each line ends with vbCrLf and an extra vbLf, which leaves a blank line
                    ' between the entries of the body.
                    TEXTAREA1.Value += fpWF1.SmObject.Value("TDM_NAME") & vbCrLf & vbLf

                    'WorkFlow Key object 

                   
                    Dim myObjects As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmMultiObjects = fpWF1.ObjectsData
                    ' Only the first object of the first object group is used as the schedule; if
                    ' any level of that lookup is missing, the subject and schedule lines are
                    ' skipped.
                    If Not myObjects Is Nothing Then
                        Dim vObj As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObjects = myObjects(0)
                        If Not vObj Is Nothing Then
                            Dim m0 As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject = vObj(0)
                            If Not m0 Is Nothing Then
                                ' The object is retrieved again from the store to get its full
                                ' data, and the attribute names are mapped through GetRealName
                                ' before they are read.
                                Dim myObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject = SmSession.ObjectStore.RetrieveObject(m0.ClassId, m0.ObjectId)
                                Text2.Value = myObject.Data.Value(PMSModule.GetRealName(SmSession, "PMS_NAME"))
                                TEXTAREA1.Value += SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLSCHEDULENO", "Schedule No") & " : " & myObject.Data.Value(PMSModule.GetRealName(SmSession, "PMS_ID")) & vbCrLf & vbLf
                                TEXTAREA1.Value += SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLSCHEDULENAME", "Shedule Name") & " : " & myObject.Data.Value(PMSModule.GetRealName(SmSession, "PMS_NAME")) & vbCrLf & vbLf

                            End If
                        End If
                       
                    End If

                    ' Recipients are taken from the users assigned to the first working node of
                    ' the process.
                    Dim NodeTO As SmarTeam.Std.Interop.SmarTeam.SmartFlow.ISmNode = fpWF1.GetWorkingNodes()(0)
                    Dim respObject As SmarTeam.Std.Interop.SmarTeam.SmartFlow.ISmResponse = NodeTO.GetRejectResponses(0)
                    Dim nodeTOS As SmarTeam.Std.Interop.SmarTeam.SmartFlow.ISmNodes = NodeTO.GetOutgoingNodes(respObject)

                    Dim execsUsers As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObjects = NodeTO.Users.GetUsers
                    Dim impuser As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
                    Dim MailTo As String
                    Dim iExecUsers As Integer
                    ' A separator is added before every entry except the first, so users with
                    ' addresses a, b and c produce "a;b;c".
                    For iExecUsers = 0 To execsUsers.Count - 1

                        ' Each user is cloned and then retrieved, so that its full data, including
                        ' the e-mail attribute, is loaded before it is read.
                        impuser = execsUsers(iExecUsers).Clone
                        impuser.Retrieve()

                        If iExecUsers > 0 Then
                            MailTo += ";"
                        End If

                        MailTo += impuser.Data.ValueAsString("USER_EMAIL")

                    Next

                    Text1.Value = MailTo 'from execsUsers
                    TEXTAREA1.Value &= SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLREQUESTEDBY", "Requested by") & " : "
                    TEXTAREA1.Value += SmSession.UserMetaInfo.User.Data.Value("LOGIN") & vbCrLf & vbLf
                    ' Appends a link to the process's profile card, built from the process class
                    ' id, object id and database replica id.
                    TEXTAREA1.Value &= vbCrLf & vbLf & "http://webserver.example/WebEditor/Views/ProfileCard/ProfileCard.aspx?CID=" & fpWF1.ClassID & "&OID=" & fpWF1.ObjectID & "&BoxType=Inbox&MODE=so&NNC=TRUE&view=object&RID=" & SmSession.Database.ReplicaIdentifier

                End If
            End If

        Catch ex As Exception
            'Display all errors to the user not to the developer of the plugin
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
            ' After the alert is shown, the postback is ended so the page does not go on in a
            ' failed state.
            MyPMSModule.EndFailedPostBack(Me.Page)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Builds a plain-text message from the form fields. A priority of "2" maps to High and "0" to
    ''' Low, and any other value keeps the library's default of Normal.
    ''' </summary>
    Private Sub ImageButton1_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ImageButton1.Click
        Try
            Dim insidemessage As New System.Web.Mail.MailMessage
            insidemessage.From = "sender@mailhost.example"
            insidemessage.To = Text1.Value
            insidemessage.Subject = Text2.Value
            insidemessage.BodyFormat = System.Web.Mail.MailFormat.Text
            insidemessage.Body = TEXTAREA1.Value
            Select Case Select1.Value
                Case "2" : insidemessage.Priority = System.Web.Mail.MailPriority.High
                Case "0" : insidemessage.Priority = System.Web.Mail.MailPriority.Low
            End Select
            Dim SMTPServerName As String = PMSModule.GetRealName(SmSession, "SMTP")
            ' When no SMTP server name is configured, no mail is sent, but the redirect below
            ' still runs.
            If SMTPServerName.Length > 0 Then
                System.Web.Mail.SmtpMail.SmtpServer = SMTPServerName
                System.Web.Mail.SmtpMail.Send(insidemessage)
            End If
            insidemessage = Nothing
            ' The startup script sends the parent frame to the inbox view once the click has been
            ' handled without error.
            Me.RegisterStartupScript("SmScript", "<script language='javascript'>parent.location.href = ""/WebEditor/Views/SmartBox/""; </script>")

        Catch ex As Exception
            'Display all errors to the user not to the developer of the plugin
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub

End Class

#End Region
