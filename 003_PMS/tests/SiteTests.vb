Imports Xunit

''' <summary>The site's pages as the server runs them: a user's card, and the licence gate of a gated page.</summary>
Public Class SiteTests

    ''' <summary>
    ''' Checks the user card against values stored through the object store; the unique login keeps
    ''' this user apart from users left in the same database by other runs.
    ''' </summary>
    <Fact>
    Public Sub UsersShowsTheCardOfAUserFromTheDatabase()
        Dim Login = Unique("u")
        Dim User = Add("Users", "LOGIN", Login, "FIRST_NAME", "Jin", "LAST_NAME", "Kim", "USER_TITLE", "Engineer", "USER_DIVISION", "Design",
                       "CN_SKILL_CATEGORY1", "Mechanics", "CN_SKILL_CATEGORY2", "CAD", "CN_ADDITIONAL_SKILL", "Welding", "CN_SKILL_SUBCATEGORY1", "Sheet metal")

        ' The page finds the user by object id alone, and nb names the page the user came from,
        ' which the navigation label puts before the page's own title.
        Dim Page = New SiteClient().Get("Users.aspx", "UserObjectId=" & User.ObjectId & "&nb=Portal")

        Assert.Equal(200, Page.Status)
        Assert.Equal(Login, Page.Text("lblLoginValue"))
        ' The name label is the last name, a comma and the first name, with no space between them.
        Assert.Equal("Kim,Jin", Page.Text("lblNameValue"))
        Assert.Equal("Design", Page.Text("lblDivisionValue"))
        Assert.Equal("Mechanics", Page.Text("lblLevel1Skill"))
        Assert.Equal("Welding", Page.Text("lblLevel3Skill"))
        Assert.Equal("Sheet metal", Page.Text("lblSubLevel1Skill"))
        Assert.Equal("Portal>User Infomation", Page.Text("lblPageNav"))
    End Sub

    <Fact>
    Public Sub UsersShowsTheStoredFieldsOfTheCardAsText()
        ' Every stored value holds a character that HTML treats as markup, and the login gets an
        ' ampersand through its prefix, so the raw body must show each value encoded.
        Dim Login = Unique("u&")
        Dim User = Add("Users", "LOGIN", Login, "FIRST_NAME", """A""", "LAST_NAME", "O'Brien", "USER_TITLE", "R&D <Pumps>", "USER_DIVISION", "<Valves>",
                       "CN_SKILL_CATEGORY1", "A&B", "CN_SKILL_CATEGORY2", "<CAD>", "CN_ADDITIONAL_SKILL", "<Welding>", "CN_SKILL_SUBCATEGORY1", "<Sheet>")

        Dim Page = New SiteClient().Get("Users.aspx", "UserObjectId=" & User.ObjectId)

        ' Each entry is a label id, the end of its id attribute and the encoded text; with the
        ' closing span tag after it, each match pins the whole content of one label.
        For Each Cell In {"lblLoginValue"">" & Login.Replace("&", "&amp;"), "lblNameValue"">O&#39;Brien,&quot;A&quot;", "lblTitleValue"">R&amp;D &lt;Pumps&gt;",
                          "lblDivisionValue"">&lt;Valves&gt;", "lblLevel1Skill"">A&amp;B", "lblLevel2Skill"">&lt;CAD&gt;", "lblLevel3Skill"">&lt;Welding&gt;", "lblSubLevel1Skill"">&lt;Sheet&gt;"}
            Assert.Contains("id=""" & Cell & "</span>", Page.Body)
        Next
    End Sub

    <Fact>
    Public Sub TasksAnswersWithTheLicenceAlertWhenNoLicenceIsInstalled()
        ' No session setup goes with this request, so the page meets its licence check without a
        ' passed result and fills nothing after it.
        Dim Page = New SiteClient().Get("Tasks.aspx", "ProjectObjectId=1&uid=1")

        Assert.Contains("alert('License Error : ", Page.Body)
        Assert.Equal("", Page.Text("lblUser"))
    End Sub

    <Fact>
    Public Sub TasksListsTheUsersTasksOfTheProjectBehindThePassedLicenceCheck()
        Dim User = Add("Users", "LOGIN", Unique("u"), "FIRST_NAME", "Ann", "LAST_NAME", "Lee", "USER_DIVISION", "QA")
        Dim Project = Add("Project", "CN_PROJECT_NO", Unique("P"), "CN_PROJECT_NM", "Tasks project")
        Dim Schedule = Add("Schedule", "CN_PMS_NAME", "Plan", "CN_PROJECT_ID", Project.ObjectId)
        Dim Task = Add("Task", "CN_PMS_ID", "T-1", "CN_PMS_NAME", "Draw", "CN_WBS_CODE", "01", "CN_PROJECT_ID", Project.ObjectId,
                       "CN_PLAN_START", #3/2/2090#, "CN_PLAN_END", #3/6/2090#, "CN_TERM", 5, "CN_PROGRESS", 40)
        Hang(Schedule, Task)
        ' The assignment row gives the user a rate of 50, which the task list shows as the third
        ' cell of the row.
        Sql("insert into pms_taskuser (cn_task_id, cn_reluser_id, cn_prate, cn_delegate) values (@p0, @p1, 50, 'N')", Task.ObjectId, User.ObjectId)
        Dim Query = "ProjectObjectId=" & Project.ObjectId & "&uid=" & User.ObjectId

        Dim Page = New SiteClient().Get("Tasks.aspx", Query, SessionSetup.LicenseCheckPassed())

        Assert.DoesNotContain("alert(", Page.Body)
        Assert.Equal("User : Lee,Ann, QA", Page.Text("lblUser"))
        Assert.Equal("Total : 1", Page.Text("lblTotal"))
        ' The row shows the schedule the task hangs under, the task name, the user's rate and the
        ' plan dates with a two-digit year first.
        Assert.Matches("<td>Plan</td>\s*<td>Draw</td>\s*<td>50</td>\s*<td>90/03/02</td>\s*<td>90/03/06</td>", Page.Body)
    End Sub
End Class
