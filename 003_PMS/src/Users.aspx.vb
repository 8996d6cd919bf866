Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Foundation
Imports System.Web.UI.WebControls
''' <summary>
''' Shows one user's profile from the SmarTeam session. It sets no-cache headers, reads a user
''' object id and an optional navigation prefix from the query string, fills the caption labels with
''' translated texts, then loads the user object and copies its attribute values into the value
''' labels. Text taken from the query string or the user record passes through Server.HtmlEncode
''' before it is displayed. Any exception in these steps goes to MyPMSModule.SmShowAlert, and labels
''' set before the failure keep their values.
''' </summary>
Public Class Users
    Inherits System.Web.UI.Page


#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    'NOTE: The following procedure is required by the Web Form Designer
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try

            ' These three headers ask browsers and proxies not to cache the page, so each visit
            ' reloads the current user data.
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")
            Dim nvcRequest As System.Collections.Specialized.NameValueCollection
            nvcRequest = Request.QueryString
            ' A missing UserObjectId gives 0, because CInt of Nothing is 0. A non-numeric value
            ' throws, and the handler at the end catches it.
            Dim intUserObjectId As Integer = CInt(nvcRequest.Get("UserObjectId"))
            Dim strNavBar As String = nvcRequest.Get("nb")
            Dim nls As New NlsUtility
            Me.lblPageSubject.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERS.PAGESUBJECT", "User Infomation")
            ' The navigation label starts from the same subject text, so the breadcrumb always
            ' ends in the page title.
            Me.lblPageNav.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERS.PAGESUBJECT", "User Infomation")
            ' In VB a missing "nb" (Nothing) compares equal to "", so only a non-empty prefix is
            ' added. For example, nb=Projects gives "Projects>User Infomation".
            If (strNavBar <> "") Then
                With Me.lblPageNav
                    .Text = Server.HtmlEncode(strNavBar) + ">" + .Text
                End With
            End If

            Me.lblLogonID.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERS.LBLLOGONID", "Logon ID")

            Me.lblName.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERS.LBLNAME", "Name")

            Me.lblTitle.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERS.LBLTITLE", "Title")

            Me.lblDivision.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERS.LBLDIVISION", "Division")

            Me.lblSkillGroup.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERS.LBLSKILLGROUP", "SkillGroup")

            Me.lblSkill.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERS.LBLSKILL", "Skill")

            Me.lblSubSkillGroup.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERS.LBLSUBSKILLGROUP", "Sub SkillGroup")

            Me.lblSubSkill.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERS.LBLSUBSKILL", "Sub Skill")

            Me.lblAdditionalSkill.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERS.LBLADDITIONALSKILL", "Additional Skill")

            Dim smSession As ISmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession
            ' The Users class id is looked up by name and narrowed with CShort for GetUserObject.
            ' An id beyond the Short range would overflow, and the handler would catch it.
            Dim usersClassId As Integer = smSession.MetaInfo.SmClassByName("Users").ClassId
            Dim smUser As ISmObject = smSession.UserMetaInfo.GetUserObject(CShort(usersClassId), intUserObjectId)

            Me.lblLoginValue.Text = Server.HtmlEncode(smUser.Data.Value("LOGIN"))
            ' The name is shown as last name, a comma and first name, with no space between them.
            ' For example, "Smith" and "Ann" give "Smith,Ann".
            If Not IsDBNull((smUser.Data.Value("LAST_NAME") + ",") + smUser.Data.Value("FIRST_NAME")) Then
                Me.lblNameValue.Text = Server.HtmlEncode((smUser.Data.Value("LAST_NAME") + ",") + smUser.Data.Value("FIRST_NAME"))
            Else
                Me.lblNameValue.Text = ""
            End If
            ' Each optional attribute follows the same pattern: a DBNull value blanks the label,
            ' and any other value is shown encoded.
            If Not IsDBNull(smUser.Data.Value("USER_TITLE")) Then
                Me.lblTitleValue.Text = Server.HtmlEncode(smUser.Data.Value("USER_TITLE"))
            Else
                Me.lblTitleValue.Text = ""
            End If
            If Not IsDBNull(smUser.Data.Value("USER_DIVISION")) Then
                Me.lblDivisionValue.Text = Server.HtmlEncode(smUser.Data.Value("USER_DIVISION"))
            Else
                Me.lblDivisionValue.Text = ""
            End If
            ' The label names do not match the attributes they show: CN_SKILL_CATEGORY1 goes to
            ' lblLevel1Skill, CATEGORY2 to lblLevel2Skill, and CN_ADDITIONAL_SKILL to
            ' lblLevel3Skill.
            If Not IsDBNull(smUser.Data.Value("CN_SKILL_CATEGORY1")) Then
                Me.lblLevel1Skill.Text = Server.HtmlEncode(smUser.Data.Value("CN_SKILL_CATEGORY1"))
            Else
                Me.lblLevel1Skill.Text = ""
            End If
            If Not IsDBNull(smUser.Data.Value("CN_SKILL_CATEGORY2")) Then
                Me.lblLevel2Skill.Text = Server.HtmlEncode(smUser.Data.Value("CN_SKILL_CATEGORY2"))
            Else
                Me.lblLevel2Skill.Text = ""
            End If
            If Not IsDBNull(smUser.Data.Value("CN_ADDITIONAL_SKILL")) Then
                Me.lblLevel3Skill.Text = Server.HtmlEncode(smUser.Data.Value("CN_ADDITIONAL_SKILL"))
            Else
                Me.lblLevel3Skill.Text = ""
            End If
            ' The sub-category attributes are read only when the record has those headers. When a
            ' header is absent, the label is left untouched and keeps whatever text the page
            ' markup gave it.
            If smUser.Data.Headers.HeaderExists("CN_SKILL_SUBCATEGORY1") = True Then
                If Not IsDBNull(smUser.Data.Value("CN_SKILL_SUBCATEGORY1")) Then
                    Me.lblSubLevel1Skill.Text = Server.HtmlEncode(smUser.Data.Value("CN_SKILL_SUBCATEGORY1"))
                Else
                    Me.lblSubLevel1Skill.Text = ""
                End If
            End If

            If smUser.Data.Headers.HeaderExists("CN_SKILL_SUBCATEGORY2") = True Then
                If Not IsDBNull(smUser.Data.Value("CN_SKILL_SUBCATEGORY2")) Then
                    Me.lblSubLevel2Skill.Text = Server.HtmlEncode(smUser.Data.Value("CN_SKILL_SUBCATEGORY2"))
                Else
                    Me.lblSubLevel2Skill.Text = ""
                End If
            End If

        Catch ex As Exception
            ' The exception goes to the module's alert helper with the page and False, and the
            ' page then finishes rendering with whatever labels were already set.
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub

End Class
