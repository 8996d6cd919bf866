' The user pickers as the site serves them: UserSearch (PM, PL and project users, with a skill filter) and
' UserSearchForResource (the same without a skill filter). Other tests' users share the groups, so the searches name
' this run's logins, names or division.
Imports System.Text.RegularExpressions
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports Xunit

''' <summary>Users of one new division Div: Pm (Project Manager), Pl (Project Leader) and Eng (PMS Engineer, skill Java).</summary>
Friend Class UserSet
    ''' <summary>
    ''' Div is a fresh division shared by the three users; Tag is a unique suffix added to each
    ''' login and last name, so a search by name or division matches only this set's users even
    ''' though other tests put users in the same groups.
    ''' </summary>
    Public ReadOnly Div, Tag As String
    ''' <summary>
    ''' The three users are made in the constructor, each in its own group with two skills; only Eng
    ''' has the skill Java.
    ''' </summary>
    Public ReadOnly Pm, Pl, Eng As ISmObject

    ''' <summary>
    ''' Div and Tag must be set before the Member calls, because Member reads both of them.
    ''' </summary>
    Public Sub New()
        Div = Unique("Div")
        Tag = Unique("x")
        Pm = Member("Project Manager", "Kim", "SW", "CSharp")
        Pl = Member("Project Leader", "Lee", "HW", "PCB")
        Eng = Member("PMS Engineer", "Park", "SW", "Java")
    End Sub

    ''' <summary>
    ''' Adds a user whose login is Unique of the lower-cased last name plus Tag, and whose last name
    ''' is LastName plus Tag; then puts the user in the named group.
    ''' </summary>
    Private Function Member(ByVal Group As String, ByVal LastName As String, ByVal Skill1 As String, ByVal Skill2 As String) As ISmObject
        Dim u = Add("Users", "LOGIN", Unique(LastName.ToLower() & Tag), "FIRST_NAME", "Ann", "LAST_NAME", LastName & Tag, "USER_TITLE", "Engineer",
                    "USER_DIVISION", Div, "CN_SKILL_CATEGORY1", Skill1, "CN_SKILL_CATEGORY2", Skill2)
        ' The insert-select adds one user_group row for each auth_groups row with that name, so a
        ' group name that no row has leaves the user in no group.
        Sql("insert into user_group select @p0, object_id from auth_groups where group_name = @p1", u.ObjectId, Group)
        Return u
    End Function

    ''' <summary>The listed users as "login (name, skill group, skill)" in login order (the search gives no order).</summary>
    Public Shared Function Rows(ByVal Page As PageResponse) As String
        ' Each match is one listed user: the two cells after the checkbox and the fifth and sixth
        ' cells, which the expected rows show as login, name, skill group and skill. Sorting each
        ' whole row sorts by login first. Rows are joined with single spaces, and a page with no
        ' matching row gives an empty string.
        Return String.Join(" ", From m In Regex.Matches(Page.Body, "<td><input type=""checkbox"" name=""chkUser"" value='\d+' /></td>\s*<td>([^<]*)</td>\s*<td>([^<]*)</td>\s*" &
                                                                  "<td>[^<]*</td>\s*<td>[^<]*</td>\s*<td>([^<]*)</td>\s*<td>([^<]*)</td>").Cast(Of Match)()
                                Select r = m.Groups(1).Value & " (" & m.Groups(2).Value & ", " & m.Groups(3).Value & ", " & m.Groups(4).Value & ")" Order By r)
    End Function

    ''' <summary>
    ''' Reads back the stored login, which includes the Unique part added when the user was made.
    ''' </summary>
    Public Function Login(ByVal u As ISmObject) As String
        Return u.Data.ValueAsString("LOGIN")
    End Function
End Class

Public Class UserSearchPagesTests

    ''' <summary>
    ''' AddMode 1 gives the PM group and 2 gives the PL group. UserSearch writes names as "Last,
    ''' First", and UserSearchForResource writes them as "Last First" with no comma.
    ''' </summary>
    <Theory>
    <InlineData("UserSearch.aspx", "1", "Project Manager(PM)", "{pm} (Kim{t}, Ann, SW, CSharp)")>
    <InlineData("UserSearch.aspx", "2", "Project Leader(PL)", "{pl} (Lee{t}, Ann, HW, PCB)")>
    <InlineData("UserSearchForResource.aspx", "1", "Project Manager(PM)", "{pm} (Kim{t} Ann, SW, CSharp)")>
    Public Sub PickersListTheMembersOfThePmOrPlGroupWithTheSearchTurnedOff(ByVal Page As String, ByVal AddMode As String, ByVal Role As String, ByVal Row As String)
        Dim u As New UserSet

        ' A plain GET in a session that passed the licence check; with AddMode set, the page lists
        ' the group at once, with no search.
        Dim Answer = New SiteClient().Get(Page, "AddMode=" & AddMode & "&nb=Project", SessionSetup.LicenseCheckPassed())

        ' The pages report failures as a script alert, so the absence of one shows that the page
        ' rendered normally.
        Assert.DoesNotContain("<script language='javascript'>alert(", Answer.Body)
        ' Contains rather than Equal, because members that other tests added to the same group are
        ' listed too.
        Assert.Contains(Row.Replace("{pm}", u.Login(u.Pm)).Replace("{pl}", u.Login(u.Pl)).Replace("{t}", u.Tag), UserSet.Rows(Answer))
        ' Eng belongs only to the PMS Engineer group, so its login must not show up in a PM or PL
        ' list.
        Assert.DoesNotContain(u.Login(u.Eng), Answer.Body)
        ' The role list must hold exactly one option, selected; Regex.Escape is needed because the
        ' role text has parentheses.
        Assert.Matches("<select name=""cboRole""[^>]*>\s*<option selected=""selected"" value=""" & Regex.Escape(Role) & """>[^<]*</option>\s*</select>", Answer.Body)
        Assert.Contains("<input type=""text"" name=""txtSearchName"" disabled=""disabled""", Answer.Body)
        Assert.Contains("<input name=""hidAddMode"" id=""hidAddMode"" type=""hidden"" value=""" & AddMode & """ />", Answer.Body)
    End Sub

    ''' <summary>
    ''' Each case sets role, And/Or, division filter on or off, login, name and skill, and gives the
    ''' exact rows expected in login order.
    ''' </summary>
    <Theory>
    <InlineData("UserSearch.aspx", "Project Leader", "And", True, "{pl}", "", "", "{pl} (Lee{t}, Ann, HW, PCB)")>
    <InlineData("UserSearch.aspx", "All", "And", True, "", "", "Java", "{eng} (Park{t}, Ann, SW, Java)")>
    <InlineData("UserSearch.aspx", "All", "And", False, "", "Kim{t}", "", "{pm} (Kim{t}, Ann, SW, CSharp)")>
    <InlineData("UserSearch.aspx", "Project Manager", "Or", False, "", "", "", "{pm} (Kim{t}, Ann, SW, CSharp) {pl} (Lee{t}, Ann, HW, PCB) {eng} (Park{t}, Ann, SW, Java)")>
    <InlineData("UserSearch.aspx", "Project Manager", "Or", True, "", "Lee{t}", "", "{pl} (Lee{t}, Ann, HW, PCB)")>
    <InlineData("UserSearchForResource.aspx", "All", "And", True, "", "", "", "{pm} (Kim{t} Ann, SW, CSharp) {pl} (Lee{t} Ann, HW, PCB) {eng} (Park{t} Ann, SW, Java)")>
    <InlineData("UserSearchForResource.aspx", "PMS Engineer", "And", False, "{eng}", "*", "", "{eng} (Park{t} Ann, SW, Java)")>
    <InlineData("UserSearchForResource.aspx", "Project Manager", "Or", True, "", "Lee{t}", "", "{pl} (Lee{t} Ann, HW, PCB)")>
    Public Sub PickersFindProjectUsersByRoleDivisionLoginNameAndSkill(ByVal Page As String, ByVal Role As String, ByVal AndOr As String, ByVal InDivision As Boolean,
                                                                       ByVal Login As String, ByVal Name As String, ByVal Skill As String, ByVal Expected As String)
        Dim u As New UserSet
        ' Replaces the placeholders with this set's logins and Tag, for both the posted fields and
        ' the expected text.
        Dim Fill = Function(s As String) s.Replace("{pm}", u.Login(u.Pm)).Replace("{pl}", u.Login(u.Pl)).Replace("{eng}", u.Login(u.Eng)).Replace("{t}", u.Tag)
        Dim Client As New SiteClient
        ' The opened page is the base that the postback is built on, and its lists are checked
        ' below.
        Dim First = Client.Get(Page, "", SessionSetup.LicenseCheckPassed())

        ' With no name given and the division filter off, Tag is posted as the name so only this
        ' set's users can match; with the filter on, the fresh Div scopes the search. The
        ' btnFind.x and btnFind.y fields act as a click on the image button.
        Dim Found = Client.PostBack(Page, "", First, "cboRole", Role, "cboAndOr", AndOr, "cboDivision", If(InDivision, u.Div, "All"), "txtSearchID", Fill(Login),
                                    "txtSearchName", If(Name = "" AndAlso Not InDivision, u.Tag, Fill(Name)), "txtSearchSkill", Skill, "btnFind.x", "1", "btnFind.y", "1")

        ' The role list offers PMS Engineer among the roles.
        Assert.Matches("<option value=""PMS Engineer"">PMS Engineer</option>", First.Body)
        ' The fresh division is listed, and All follows it as the selected default.
        Assert.Matches("<option value=""" & u.Div & """>" & u.Div & "</option>[\s\S]*<option selected=""selected"" value=""All"">All</option>", First.Body)
        Assert.DoesNotContain("<script language='javascript'>alert(", Found.Body)
        ' Equal, not Contains: the name or division scoping means only this set's users may
        ' appear, in exactly this order.
        Assert.Equal(Fill(Expected), UserSet.Rows(Found))
    End Sub

    <Theory>
    <InlineData("UserSearch.aspx", "{eng} (Park{t}, Ann, SW, Java)")>
    <InlineData("UserSearchForResource.aspx", "{eng} (Park{t} Ann, SW, Java)")>
    Public Sub PickersFindTheUsersWithoutDivisionUnderOthers(ByVal Page As String, ByVal Expected As String)
        Dim u As New UserSet
        ' A single space counts as no division, and the page files such users under Others.
        Sql("update users set user_division = ' ' where object_id = @p0", u.Eng.ObjectId)
        Dim Client As New SiteClient
        Dim First = Client.Get(Page, "", SessionSetup.LicenseCheckPassed())

        ' Searching by Tag under Others finds only Eng, because Pm and Pl still have Div.
        Dim Found = Client.PostBack(Page, "", First, "cboDivision", "Others", "txtSearchName", u.Tag, "btnFind.x", "1", "btnFind.y", "1")

        Assert.Contains("<option value=""Others"">Others</option>", First.Body)
        Assert.Equal(Expected.Replace("{eng}", u.Login(u.Eng)).Replace("{t}", u.Tag), UserSet.Rows(Found))
    End Sub

    <Theory>
    <InlineData("UserSearch.aspx")>
    <InlineData("UserSearchForResource.aspx")>
    Public Sub PickersAlertOnAnAddModeThatIsNoNumber(ByVal Page As String)
        ' AddMode must convert to an integer, and "PM" does not.
        Dim Answer = New SiteClient().Get(Page, "AddMode=PM", SessionSetup.LicenseCheckPassed())
        ' The line break and backslash check how the error text is escaped inside the alert's
        ' JavaScript string.
        Dim TwoLines = New SiteClient().Get(Page, "AddMode=" & Uri.EscapeDataString("PM" & vbLf & "C:\Temp"), SessionSetup.LicenseCheckPassed())

        Assert.Contains("alert('Conversion from string \""PM\"" to type `Integer` is not valid.')", Answer.Body)
        ' The line break comes back as \n and the backslash doubled, so the alert stays one valid
        ' string literal.
        Assert.Contains("alert('Conversion from string \""PM\nC:\\Temp\"" to type `Integer` is not valid.')", TwoLines.Body)
    End Sub
End Class
