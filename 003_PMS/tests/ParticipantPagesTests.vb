' The participant pages as the site serves them: SetParticipants (a project's managers, leaders and
' engineers), DelParticipant (a participant's task assignments in a project) and AssignEngineer (a task's engineers,
' their shares and the cost), behind the passed licence check.
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports Xunit

Public Class ParticipantPagesTests

    Private ReadOnly Source As New SourceProject

    ''' <summary>The project's members with their roles: "login role" of each, by login.</summary>
    Private Function Members() As String()
        ' Each member is read with a left join on the link type, so a member without a role shows
        ' "-". Rows are ordered by first name, which fixes the order of the expected arrays.
        Return Column("select u.login || ' ' || coalesce(l.tdm_name, '-') from tn_usr_prj_rel r join users u on u.object_id = r.object_id2 " &
                      "left join tn_link_type l on l.object_id = r.cn_link_type where r.object_id1 = @p0 order by u.first_name", Source.Project.ObjectId)
    End Function

    Private Function Login(ByVal User As ISmObject) As String
        ' Logins are made unique on every run, so expected strings are built from the stored login
        ' rather than a literal.
        Return User.Data.ValueAsString("LOGIN")
    End Function

    ''' <summary>The task's assignments: "user share in-charge" of each, by user.</summary>
    Private Shared Function Assignments(ByVal Task As ISmObject) As String()
        ' Rows are ordered by user object id. The in-charge flag cn_delegate is 'Y' or 'N'.
        Return Column("select cn_reluser_id || ' ' || cn_prate || ' ' || cn_delegate from pms_taskuser where cn_task_id = @p0 order by cn_reluser_id", Task.ObjectId)
    End Function

    <Fact>
    Public Sub SetParticipantsGivesTheListedUsersTheirRolesAndRemovesTheOnesTakenOff()
        Dim Cy = Add("Users", "LOGIN", Unique("cy"), "FIRST_NAME", "Cy", "LAST_NAME", "Cho")
        Dim Client As New SiteClient
        Dim Query = "cid=" & Source.Project.ClassId & "&oid=" & Source.Project.ObjectId
        Dim Opened = Client.Get("SetParticipants.aspx", Query, SessionSetup.LicenseCheckPassed())
        ' Before saving, the opened page lists Bo in a row keyed by his object id, with a task
        ' count of 1, his login and "Last, First" name.
        Assert.Matches("<tr data-oid='" & Source.Bo.ObjectId & "' data-tasknum='1'>\s*<td><input type=""checkbox"" /></td><td>" & Login(Source.Bo) & "</td><td>Baek, Bo</td>", Opened.Body)

        ' The lists are comma-led strings of user ids: PMCurList makes Ann project manager,
        ' PLCurList makes Cy project leader, and PartDelList takes Ann and Bo off. Ann sits in
        ' both lists, so she is counted once as removed and once as added. Added: Ann and Cy.
        ' Removed: Ann's old role-less membership and Bo. That gives the "2 added, 2 removed"
        ' alert. The btnSave.x/.y pair stands for a click on the save image button.
        Dim Saved = Client.PostBack("SetParticipants.aspx", Query, Opened, "PMCurList", "," & Source.Ann.ObjectId, "PLCurList", "," & Cy.ObjectId,
                                    "PartDelList", "," & Source.Ann.ObjectId & "," & Source.Bo.ObjectId, "btnSave.x", "1", "btnSave.y", "1")

        Assert.Contains("alert('2 members have been added to the project.\n2 members have been removed from the project.')", Saved.Body)
        Assert.Equal({Login(Source.Ann) & " Project Manager", Login(Cy) & " Project Leader"}, Members())
        ' The search starts at the project leader table (tblPL), so Cy's row must appear there and
        ' not merely somewhere on the page.
        Assert.Contains("<td>" & Login(Cy) & "</td><td>Cho, Cy</td>", Saved.Body.Substring(Saved.Body.IndexOf("id=""tblPL""")))
        ' After the save, the PLOriList field on the returned page holds Cy's id wrapped in
        ' commas.
        Assert.Equal("," & Cy.ObjectId & ",", Saved.FormFields().Single(Function(f) f.Key = "PLOriList").Value)
    End Sub

    <Fact>
    Public Sub SetParticipantsTitlesThePageWithTheStoredProjectName()
        ' The name mixes &, <, >, ' and " so the test can check how it is written into a
        ' JavaScript string.
        Dim Project = Add("Project", "CN_PROJECT_NO", Unique("P"), "CN_PROJECT_NM", "R&D <Pumps> O'Brien ""A""")

        Dim Page = New SiteClient().Get("SetParticipants.aspx", "cid=" & Project.ClassId & "&oid=" & Project.ObjectId, SessionSetup.LicenseCheckPassed())

        Assert.Contains("document.title = 'Project Participants Management - Project : R&D \u003cPumps\u003e O\u0027Brien \""A\""'</script>", Page.Body)
    End Sub

    <Fact>
    Public Sub SetParticipantsSavesNothingWhenNoListChanged()
        Dim Client As New SiteClient
        Dim Query = "cid=" & Source.Project.ClassId & "&oid=" & Source.Project.ObjectId

        ' The opened page is posted back unchanged except for the save button, so every current
        ' list equals its original.
        Dim Saved = Client.PostBack("SetParticipants.aspx", Query, Client.Get("SetParticipants.aspx", Query, SessionSetup.LicenseCheckPassed()), "btnSave.x", "1", "btnSave.y", "1")

        Assert.Contains("alert('Not Changed. Save Canceled.')", Saved.Body)
        ' Both members keep their role-less membership ("-").
        Assert.Equal({Login(Source.Ann) & " -", Login(Source.Bo) & " -"}, Members())
    End Sub

    <Fact>
    Public Sub SetParticipantsRefusesAUserWithoutTheRightToUpdateTheProject()
        Dim Guest = Add("Users", "LOGIN", Unique("guest"), "FIRST_NAME", "Gus")
        ' The guest gets an md5-hashed password so SignIn can log in as him. He has no right to
        ' update the project.
        Sql("update users set user_password = md5('pw') where object_id = @p0", Guest.ObjectId)

        Dim Page = New SiteClient().Get("SetParticipants.aspx", "cid=" & Source.Project.ClassId & "&oid=" & Source.Project.ObjectId,
                                        SessionSetup.LicenseCheckPassed().SignIn(Guest.Data.ValueAsString("LOGIN"), "pw"))

        Assert.Contains("alert('You don`t have permission. Contact system administrator.')", Page.Body)
        Assert.DoesNotContain("data-oid=", Page.Body)
    End Sub

    <Fact>
    Public Sub DelParticipantDeletesTheUsersAssignmentsInTheProjectOnly()
        ' This task belongs to a different project. Ann's 100% in-charge assignment on it must
        ' survive the deletion.
        Dim Other = Add("Task", "CN_PMS_NAME", "Elsewhere", "CN_PROJECT_ID", Add("Project", "CN_PROJECT_NO", Unique("O")).ObjectId)
        Sql("insert into pms_taskuser values (@p0, @p1, 100, 'Y')", Other.ObjectId, Source.Ann.ObjectId)
        Sql("update users set user_title = 'Engineer', user_division = 'Design' where object_id = @p0", Source.Ann.ObjectId)
        Dim Client As New SiteClient
        ' uid names the participant and ProjectObjectId scopes the deletion to one project.
        ' tblName and idx are passed on as the page receives them.
        Dim Query = "uid=" & Source.Ann.ObjectId & "&ProjectObjectId=" & Source.Project.ObjectId & "&tblName=tblPM&idx=" & Source.Ann.ObjectId
        Dim Opened = Client.Get("DelParticipant.aspx", Query)
        ' The label reads "Last,First Title, Division", built from the values set just above.
        Assert.Equal("Charger : Ahn,Ann Engineer, Design", Opened.Text("lblUser"))
        ' The total counts only Ann's assignments in this project. Her assignment in the other
        ' project is left out.
        Assert.Equal("Total : 1", Opened.Text("lblTotal"))

        Client.PostBack("DelParticipant.aspx", Query, Opened, "btnOk.x", "1", "btnOk.y", "1")

        Assert.Equal({Source.Bo.ObjectId & " 40 N"}, Assignments(Source.Design))
        Assert.Equal({Source.Ann.ObjectId & " 100 Y"}, Assignments(Other))
    End Sub

    <Fact>
    Public Sub AssignEngineerAppliesTheEngineersSharesAndPersonInChargeThenCostsTheTask()
        Dim Cy = Add("Users", "LOGIN", Unique("cy"), "FIRST_NAME", "Cy", "LAST_NAME", "Cho", "CN_DAILY_RATE", 200)
        Link("Project Users Relation", Source.Project, Cy)
        Sql("update users set cn_daily_rate = 100 where object_id = @p0", Source.Ann.ObjectId)
        ' Design gets 50% progress and actual dates of 1 to 5 March 2090, the input for the labor
        ' cost checked below.
        Sql("update tn_pms set cn_progress = 50, cn_result_start = @p1, cn_result_end = @p2 where object_id = @p0", Source.Design.ObjectId, #3/1/2090#, #3/5/2090#)
        Dim Client As New SiteClient
        Dim Query = "cid=" & Source.Design.ClassId & "&oid=" & Source.Design.ObjectId
        ' On opening, Cy is offered as a row and Ann is the checked person in charge.
        Dim Opened = Client.Get("AssignEngineer.aspx", Query, SessionSetup.LicenseCheckPassed())
        Assert.Contains("<tr data-oid='" & Cy.ObjectId & "'>", Opened.Body)
        Assert.Contains("name=""rdoCharge"" value='" & Source.Ann.ObjectId & "' checked", Opened.Body)

        ' hidObjectID and hidRatio are parallel comma lists, one share per user, and hidCheckbox
        ' names the person in charge. The expected cost is 5 days * 50 * (50% * 100 + 50% * 200) /
        ' 10000 = 375.
        Dim Saved = Client.PostBack("AssignEngineer.aspx", Query, Opened, "hidObjectID", Source.Ann.ObjectId & "," & Cy.ObjectId, "hidRatio", "50,50",
                                    "hidCheckbox", CStr(Cy.ObjectId), "btnSave.x", "1", "btnSave.y", "1")

        Assert.Contains("self.close();", Saved.Body)
        Assert.Equal({Source.Ann.ObjectId & " 50 N", Cy.ObjectId & " 50 Y"}, Assignments(Source.Design))
        ' 5 working days at 50% progress: Ann's 50% of 100 a day and Cy's 50% of 200 a day.
        Assert.Equal(375.0, Reread(Source.Design).Data.ValueAsDouble("CN_LABOR_COST"))
    End Sub

    <Fact>
    Public Sub AssignEngineerSavesNothingForAUserWithoutTheRightToUpdateTheTask()
        Dim Cy = Add("Users", "LOGIN", Unique("cy"), "FIRST_NAME", "Cy")
        ' The assignments are captured first so the refused save can be shown to change nothing.
        Dim Before = Assignments(Source.Design)
        Dim Client As New SiteClient
        Dim Query = "cid=" & Source.Design.ClassId & "&oid=" & Source.Design.ObjectId

        Dim Saved = Client.PostBack("AssignEngineer.aspx", Query, Client.Get("AssignEngineer.aspx", Query, SignedInUser()),
                                    "hidObjectID", CStr(Cy.ObjectId), "hidRatio", "100", "hidCheckbox", CStr(Cy.ObjectId), "btnSave.x", "1", "btnSave.y", "1")

        Assert.Contains("alert('You don`t have permission. Contact system administrator.')", Saved.Body)
        Assert.Equal(Before, Assignments(Source.Design))
    End Sub

    <Fact>
    Public Sub AssignEngineerSkipsARowWhoseShareIsNoNumber()
        Dim Client As New SiteClient
        Dim Query = "cid=" & Source.Design.ClassId & "&oid=" & Source.Design.ObjectId

        ' Bo's share "2*10" is not a number, so his row is skipped while Ann's 60% and her
        ' in-charge flag are applied.
        Client.PostBack("AssignEngineer.aspx", Query, Client.Get("AssignEngineer.aspx", Query, SessionSetup.LicenseCheckPassed()),
                        "hidObjectID", Source.Ann.ObjectId & "," & Source.Bo.ObjectId, "hidRatio", "60,2*10", "hidCheckbox", CStr(Source.Ann.ObjectId), "btnSave.x", "1", "btnSave.y", "1")

        ' Bo keeps his stored 40 N. The skipped row is neither zeroed nor removed.
        Assert.Equal({Source.Ann.ObjectId & " 60 Y", Source.Bo.ObjectId & " 40 N"}, Assignments(Source.Design))
    End Sub
End Class
