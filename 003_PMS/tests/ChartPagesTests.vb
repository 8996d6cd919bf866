' The chart pages as the site serves them, behind the passed licence check: the WBS Gantt chart (GanttBar2)
' and its range buttons, the revision Gantt chart (GanttBar4), the PERT report (PertChart) and the resource reports
' (ResourceBar, ResourceByPerson), with the images Images.aspx draws for them, read back pixel by pixel.
Imports System.Drawing
Imports System.IO
Imports System.Text.RegularExpressions
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports Xunit

Public Class ChartPagesTests

    ''' <summary>
    ''' Builds the cid and oid pair that every chart page and Images.aspx read as the schedule's
    ''' class id and object id.
    ''' </summary>
    Private Shared Function ScheduleQuery(ByVal Plan As TaskPlan) As String
        Return "cid=" & Plan.Schedule.ClassId & "&oid=" & Plan.Schedule.ObjectId
    End Function

    ''' <summary>The month numbers of a chart's header.</summary>
    Private Shared Function Months(ByVal Page As PageResponse) As String()
        ' Each header month is a cell whose text is only digits right after "nowrap >", so the
        ' result lists month numbers in page order, such as 3, 4, 5 for a March to May window.
        Return (From m As Match In Regex.Matches(Page.Body, "nowrap >(\d+)</td>") Select m.Groups(1).Value).ToArray()
    End Function

    ''' <summary>The HTML of a Gantt row, from its WBS label to the next row's.</summary>
    Private Shared Function Row(ByVal Page As PageResponse, ByVal Label As String) As String
        ' The lazy group ends at the next "<Table" or at the end of the body. Singleline lets the
        ' dot cross line breaks, so a row's cells spread over several lines still come back as one
        ' string. A label missing from the page yields an empty string, not an exception.
        Return Regex.Match(Page.Body, Regex.Escape(Label) & "(.*?)(<Table|$)", RegexOptions.Singleline).Groups(1).Value
    End Function

    Private Shared Function Image(ByVal Page As PageResponse) As Bitmap
        ' The content type is checked before decoding, so an HTML error page fails here rather
        ' than inside the Bitmap constructor.
        Assert.Equal("image/png", Page.Headers("Content-Type"))
        ' The stream is left open, because a GDI+ Bitmap loaded from a stream needs that stream
        ' for as long as the bitmap is used.
        Return New Bitmap(New MemoryStream(Page.Bytes))
    End Function

    Private Shared Sub AssertColor(ByVal Expected As Color, ByVal Bmp As Bitmap, ByVal X As Integer, ByVal Y As Integer)
        ' Comparing ToArgb values checks only the colour's value. Color.Equals would also compare
        ' whether the colour is named, so a pixel read back would never equal Color.MistyRose.
        Assert.Equal(Expected.ToArgb(), Bmp.GetPixel(X, Y).ToArgb())
    End Sub

    <Fact>
    Public Sub GanttBar2ListsTheWbsWithChargersAndDatesAndLinksEachLeafToItsOwnRange()
        Dim Plan As New TaskPlan

        Dim Page = New SiteClient().Get("GanttBar2.aspx", ScheduleQuery(Plan) & "&Width=1200&Height=800&nb=Plan&sdate=2090-03-01&edate=2090-05-31", SessionSetup.LicenseCheckPassed())

        Assert.Equal({"3", "4", "5"}, Months(Page))
        ' The labels are a WBS code of digits, a space and one word, taken from the text after
        ' "'>". The expected order is the tree's depth-first order, with Spec and Review under
        ' Design.
        Assert.Equal({"01 Design", "0101 Spec", "0102 Review", "02 Manual", "03 Build", "04 Test"}, (From m As Match In Regex.Matches(Page.Body, "'>(\d+ \w+)") Select m.Groups(1).Value).ToArray())
        Assert.Contains(Plan.Ann.Data.ValueAsString("LOGIN"), Row(Page, "0102 Review"))
        Assert.Contains(Plan.Bo.Data.ValueAsString("LOGIN"), Row(Page, "0102 Review"))
        ' Build's row is expected to show the plan start and end, then the actual start and end,
        ' in that order.
        Assert.Matches(">3/21/2090</td>.*>4/30/2090</td>.*>3/21/2090</td>.*>5/5/2090</td>", Row(Page, "03 Build"))
        ' Each leaf's link carries its own plan range as sdate and edate, so opening it shows only
        ' that task's months.
        Assert.Contains("&sdate=3/21/2090&edate=5/5/2090'>03 Build", Page.Body)
    End Sub

    <Fact>
    Public Sub GanttBar2DrawsTheActualBarByProgressAndTheActualEndAgainstThePlan()
        Dim Plan As New TaskPlan

        Dim Page = New SiteClient().Get("GanttBar2.aspx", ScheduleQuery(Plan) & "&Width=1200&Height=800&sdate=2090-03-01&edate=2090-05-31", SessionSetup.LicenseCheckPassed())

        Assert.Contains("finishedontime.gif", Row(Page, "0101 Spec"))
        Assert.Contains("earlyfinished.gif", Row(Page, "0102 Review"))
        Assert.Contains("inprogress.gif", Row(Page, "02 Manual"))
        ' The late task's actual bar is drawn in two pieces, delayed.gif and then delayed2.gif.
        ' The widths may be fractional, hence the [\d.]+ groups.
        Dim Late = Regex.Match(Row(Page, "03 Build"), "delayed.gif' width='([\d.]+)'.*delayed2.gif' width='([\d.]+)'", RegexOptions.Singleline)
        ' The first piece is expected to be 0.4 of the two widths together, compared after
        ' rounding to two decimals.
        Assert.Equal(0.4, CDbl(Late.Groups(1).Value) / (CDbl(Late.Groups(1).Value) + CDbl(Late.Groups(2).Value)), 2)
        ' Test has no actual progress, so its row carries none of the actual-bar images.
        Assert.DoesNotMatch("delayed|finishedontime|earlyfinished|inprogress", Row(Page, "04 Test"))
    End Sub

    <Fact>
    Public Sub GanttBar2MovesAndResizesItsRangeWithTheButtonsAndTheDateBoxes()
        Dim Plan As New TaskPlan
        Dim Client As New SiteClient
        Dim Query = ScheduleQuery(Plan) & "&Width=1200&Height=800"
        Dim Page = Client.Get("GanttBar2.aspx", Query & "&sdate=2090-03-01&edate=2090-05-31", SessionSetup.LicenseCheckPassed())
        Dim Steps As New List(Of String)
        ' Each click is posted back from the page the previous click returned, so every step
        ' starts from the window the step before left.
        For Each Button In {"ibForward", "ibBack", "btMonth", "btWeek", "btAll", "txtStartDate"}
            ' Image buttons post as name.x and name.y coordinates. The date box instead posts its
            ' typed text.
            Page = If(Button = "txtStartDate", Client.PostBack("GanttBar2.aspx", Query, Page, "txtStartDate", "2090-04-01"),
                      Client.PostBack("GanttBar2.aspx", Query, Page, Button & ".x", "1", Button & ".y", "1"))
            Dim Fields = Page.FormFields()
            Steps.Add(Fields.First(Function(f) f.Key = "txtStartDate").Value & "~" & Fields.First(Function(f) f.Key = "txtEndDate").Value & " " & String.Join(",", Months(Page)))
        Next

        ' Forward shifts the three-month window by its own length and Back returns it. Month and
        ' Week narrow the window from its start, and All spans March to May again. The typed start
        ' is echoed exactly as entered, with the months following it.
        Assert.Equal({"6/1/2090~8/31/2090 6,7,8", "3/1/2090~5/31/2090 3,4,5", "3/1/2090~4/1/2090 3,4", "3/1/2090~3/15/2090 3",
                      "3/1/2090~5/31/2090 3,4,5", "2090-04-01~5/31/2090 4,5"}, Steps)
    End Sub

    <Fact>
    Public Sub GanttBar2ShowsStoredCodesNamesAndLoginsAsTextAndKeepsTheBranchHandlersWhole()
        Dim Plan As New TaskPlan
        ' The stored code holds an apostrophe and the name holds an ampersand and angle brackets,
        ' so both JavaScript and HTML encoding are exercised.
        Sql("update tn_pms set cn_wbs_code = @p1, cn_pms_name = @p2 where object_id = @p0", Plan.Design.ObjectId, "01'A", "R&D <Pumps>")
        Sql("update tn_pms set cn_pms_name = @p1 where object_id = @p0", Plan.Spec.ObjectId, "O'Brien ""A""")
        Dim Login = Unique("ann&")
        Sql("update users set login = @p1 where object_id = @p0", Plan.Ann.ObjectId, Login)

        Dim Page = New SiteClient().Get("GanttBar2.aspx", ScheduleQuery(Plan) & "&Width=1200&Height=800&sdate=2090-03-01&edate=2090-05-31", SessionSetup.LicenseCheckPassed())

        Assert.Contains("<div class='trigger' onClick='showBranch(""B01\u0027A"");swapFolder(""folder01\u0027A"")'>", Page.Body)
        ' In HTML text and in id attributes the same characters are expected as entities.
        Assert.Contains("id='folder01&#39;A'>01&#39;A R&amp;D &lt;Pumps&gt;", Page.Body)
        Assert.Contains("<span class='branch' id='B01&#39;A'>", Page.Body)
        Assert.Contains("'>0101 O&#39;Brien &quot;A&quot;", Page.Body)
        ' The row is found by the encoded label, because that is how the name appears in the body.
        Assert.Contains(">" & Login.Replace("&", "&amp;") & "</td>", Row(Page, "0101 O&#39;Brien"))
    End Sub

    <Fact>
    Public Sub GanttBar4SpansTheDatesOfEveryRevisionOfTheScheduleAndDrawsThePlanOfATaskWithFewerRevisions()
        Dim Plan As New TaskPlan
        ' This second revision shares the schedule's CN_PMS_ID and ends in June. The chart is
        ' expected to run from March through June, and the task that exists only in revision b is
        ' expected to show its plan bar.
        Dim Revised = Add("Schedule", "CN_PMS_ID", Plan.Schedule.Data.ValueAsString("CN_PMS_ID"), "REVISION", "b", "CN_PMS_NAME", "Plan", "CN_PLAN_START", #3/1/2090#, "CN_PLAN_END", #6/30/2090#)
        Hang(Revised, Add("Task", "CN_PMS_ID", Unique("T"), "CN_WBS_CODE", "05", "CN_PMS_NAME", "Ship", "CN_PLAN_START", #6/1/2090#, "CN_PLAN_END", #6/30/2090#))

        Dim Page = New SiteClient().Get("GanttBar4.aspx", ScheduleQuery(Plan) & "&Width=1200&Height=800&nb=Plan", SessionSetup.LicenseCheckPassed())

        Assert.Equal("Plan>Project Schedule Report", Page.Text("lblPageNav"))
        Assert.Equal({"3", "4", "5", "6"}, Months(Page))
        Assert.Contains("planned.gif", Row(Page, "05 Ship"))
    End Sub

    <Fact>
    Public Sub GanttBar4ListsTheWbsOfTheScheduleWithItsDates()
        Dim Plan As New TaskPlan

        Dim Page = New SiteClient().Get("GanttBar4.aspx", ScheduleQuery(Plan) & "&Width=1200&Height=800", SessionSetup.LicenseCheckPassed())

        Assert.Equal({"01 Design", "0101 Spec", "0102 Review", "02 Manual", "03 Build", "04 Test"}, (From m As Match In Regex.Matches(Page.Body, "'>(\d+ \w+)") Select m.Groups(1).Value).ToArray())
        Assert.Matches(">3/21/2090</td>.*>4/30/2090</td>.*>3/21/2090</td>.*>5/5/2090</td>", Row(Page, "03 Build"))
    End Sub

    <Fact>
    Public Sub GanttBar4ShowsStoredCodesAsTextAndKeepsTheBranchHandlersWhole()
        Dim Plan As New TaskPlan
        Sql("update tn_pms set cn_wbs_code = @p1, cn_pms_name = @p2 where object_id = @p0", Plan.Design.ObjectId, "01'A", "R&D <Pumps>")

        Dim Page = New SiteClient().Get("GanttBar4.aspx", ScheduleQuery(Plan) & "&Width=1200&Height=800", SessionSetup.LicenseCheckPassed())

        Assert.Contains("<div class='trigger' onClick='showBranch(""B01\u0027A"");swapFolder(""folder01\u0027A"")'>", Page.Body)
        Assert.Contains("id='folder01&#39;A'>01&#39;A R&amp;D &lt;Pumps&gt;", Page.Body)
        Assert.Contains("<span class='branch' id='B01&#39;A'>", Page.Body)
    End Sub

    <Fact>
    Public Sub PertChartShowsTheNetworkImageOfTheSchedule()
        Dim Plan As New TaskPlan

        Dim Page = New SiteClient().Get("PertChart.aspx", ScheduleQuery(Plan) & "&Width=1000&Height=600&nb=Plan", SessionSetup.LicenseCheckPassed())

        Assert.Equal("Project PERT Report", Page.Text("lblPageSubject"))
        ' Only the start of the src is fixed. The du value that follows is left unchecked.
        Assert.Contains("<img src='/WebEditor/PMS/Images.aspx?Type=PERT&" & ScheduleQuery(Plan) & "&Width=994&Height=473&du=", Page.Body)
    End Sub

    <Fact>
    Public Sub PertChartShowsTheNavigationAsText()
        Dim Plan As New TaskPlan

        Dim Page = New SiteClient().Get("PertChart.aspx", ScheduleQuery(Plan) & "&Width=1000&Height=600&nb=" & Uri.EscapeDataString("Home>R&D"), SessionSetup.LicenseCheckPassed())

        Assert.Contains(">Home&gt;R&amp;D&gt;Project PERT Report</span>", Page.Body)
    End Sub

    <Fact>
    Public Sub PertImageMarksTheCriticalPathAndLeavesTheTaskWithSlackPale()
        Dim Plan As New TaskPlan

        ' Start, Spec's event, then Review, Build, Test and End in a row; Manual's event under Review's, with slack.
        Using Bmp = Image(New SiteClient().Get("Images.aspx", "Type=PERT&" & ScheduleQuery(Plan) & "&Width=660&Height=120", SessionSetup.LicenseCheckPassed()))
            ' With 660 by 120 and six columns by two rows, each cell is 110 by 60. A node is 70
            ' wide, starting 20 into its cell, and 34 high, from y 13 to 47. So x = column × 110 +
            ' 26, y = 30 hits inside the ellipse of that column in the first row.
            Assert.Equal(New Size(660, 120), Bmp.Size)
            ' The column 2 event is MistyRose, so its ES equals its LF and it lies on the critical
            ' path.
            AssertColor(Color.MistyRose, Bmp, 2 * 110 + 26, 30)
            ' The same column in the second row holds Manual's event. It is AliceBlue because its
            ' ES and LF differ.
            AssertColor(Color.AliceBlue, Bmp, 2 * 110 + 26, 60 + 30)
            AssertColor(Color.MistyRose, Bmp, 5 * 110 + 26, 30)
            ' x 440 falls between Build's node, whose right edge is at 3 × 110 + 90 = 420, and
            ' Test's node, which starts at 4 × 110 + 20 = 460. At y 30 that is the horizontal
            ' arrow between them, drawn with the red critical pen.
            AssertColor(Color.Red, Bmp, 440, 30)
        End Using
    End Sub

    <Fact>
    Public Sub ResourceBarListsTheProjectsUsersBesideTheirLoadImage()
        Dim Plan As New TaskPlan

        Dim Page = New SiteClient().Get("ResourceBar.aspx", ScheduleQuery(Plan) & "&Width=1024&Height=768&nb=Plan", SessionSetup.LicenseCheckPassed())

        Assert.Equal({"3", "4", "5"}, Months(Page))
        Assert.Matches("Lee,Ann</DIV></td>\s*<td ><DIV[^>]*>" & Plan.Ann.Data.ValueAsString("LOGIN") & "</DIV></td>\s*<td ><DIV[^>]*>Design</DIV></td>\s*<td ><DIV[^>]*>Engineer</DIV>", Page.Body)
        ' Either user may come first, so UserID0 may be either one's id.
        Assert.Matches("Images.aspx\?Type=RSRC&" & ScheduleQuery(Plan) & "&Width=687&Height=60&RowHeight=20&ColumnWidth=209&UserNo=2&UserID0=(" & Plan.Ann.ObjectId & "|" & Plan.Bo.ObjectId & ")&UserID1=", Page.Body)
    End Sub

    <Fact>
    Public Sub ResourceBarShowsTheUsersStoredNamesLoginsDivisionsAndTitlesAsText()
        Dim Plan As New TaskPlan
        For Each User In {Plan.Ann, Plan.Bo}
            ' Both users get the same stored values, so both rows must match one pattern.
            Sql("update users set login = @p1, last_name = @p2, first_name = @p3, user_division = @p4, user_title = @p5 where object_id = @p0",
                User.ObjectId, Unique("a&"), "O'Brien", "A&B", "R&D <Pumps>", "Sales & <Marketing>")
        Next

        Dim Page = New SiteClient().Get("ResourceBar.aspx", ScheduleQuery(Plan) & "&Width=1024&Height=768", SessionSetup.LicenseCheckPassed())

        ' Each user's row, the first one's and the next one's: a text over 13 characters is cut to its first 9 and "..".
        Assert.Equal(2, Regex.Matches(Page.Body, ">O&#39;Brien,A&amp;B</DIV></td>\s*<td ><DIV[^>]*>a&amp;\w{8}</DIV></td>\s*<td ><DIV[^>]*>R&amp;D &lt;Pumps&gt;</DIV></td>\s*" &
                                                 "<td ><DIV[^>]*>Sales &amp; &lt;\.\.</DIV>").Count)
    End Sub

    <Fact>
    Public Sub ResourceImageFillsEachMonthByTheUsersShareOfItsDaysAndMarksOverload()
        Dim Plan As New TaskPlan
        Dim Client As New SiteClient
        Dim Src = Regex.Match(Client.Get("ResourceBar.aspx", ScheduleQuery(Plan) & "&Width=1024&Height=768", SessionSetup.LicenseCheckPassed()).Body, "Images.aspx\?([^']*)'").Groups(1).Value
        ' Images.aspx gives row i to UserID i with RowHeight 20, so Ann's row starts at 0 if she
        ' is UserID0 and at 20 otherwise. Bo takes the other row.
        Dim AnnTop = If(Src.Contains("UserID0=" & Plan.Ann.ObjectId & "&"), 0, 20), BoTop = 20 - AnnTop

        ' Ann: March 0.79, April 0.17, May 1 (Test); Bo: March 0.82, April 1.17 (Build and half of Manual), May nothing.
        Using Bmp = Image(Client.Get("Images.aspx", Src))
            ' Three 209-wide months fit in the image, and a bar spans at most 207 pixels from Left
            ' + 1. y = Top + 16 lies below the figure printed at Top + 2, so the sampled pixel is
            ' bar or background, not text. Ann's May load of 1 fills the cell up to 2 × 209 + 207.
            AssertColor(Color.LightSkyBlue, Bmp, 2 * 209 + 205, AnnTop + 16)
            ' April's 0.17 gives a bar of about 0.17 × 207 ≈ 35 pixels, from 210 to near 245. So
            ' 239 is blue and 249 is white.
            AssertColor(Color.LightSkyBlue, Bmp, 209 + 30, AnnTop + 16)
            AssertColor(Color.White, Bmp, 209 + 40, AnnTop + 16)
            ' Bo's April load is above 1, so the bar is full width and IndianRed.
            AssertColor(Color.IndianRed, Bmp, 209 + 100, BoTop + 16)
            AssertColor(Color.White, Bmp, 2 * 209 + 100, BoTop + 16)
            ' The totals row starts at 2 × 20 = 40 and is always SteelBlue. Its March value is
            ' about 0.79 + 0.82 = 1.61.
            AssertColor(Color.SteelBlue, Bmp, 100, 40 + 16)
        End Using
    End Sub

    ''' <summary>Opens the user's report and finds the window's tasks, as a user does (the first view's window, today's months, has none).</summary>
    Private Shared Function Report(ByVal User As ISmObject, ByVal WindowStart As String, ByVal WindowEnd As String) As PageResponse
        Dim Client As New SiteClient
        Dim Query = "uid=" & User.ObjectId & "&Width=1200&Height=700&nb=Team"
        ' The GET fills the form, and the postback sends the chosen window with btnFind's
        ' image-button coordinates, as a browser click would.
        Return Client.PostBack("ResourceByPerson.aspx", Query, Client.Get("ResourceByPerson.aspx", Query, SessionSetup.LicenseCheckPassed()),
                               "txtStartDate", WindowStart, "txtEndDate", WindowEnd, "btnFind.x", "1", "btnFind.y", "1")
    End Function

    ''' <summary>The plan man-months of each month and their sum, as the report's totals row shows them.</summary>
    Private Shared Function PlanByMonth(ByVal Page As PageResponse) As String()
        ' Each match fills only one group, either a month cell or the 50-wide sum cell, so joining
        ' both groups yields that cell's text in page order.
        Return (From m As Match In Regex.Matches(Page.Body, "<td  width='\d+' nowrap >([^<]*)</td>|<td width='50' >([^<]*)</td>") Select m.Groups(1).Value & m.Groups(2).Value).ToArray()
    End Function

    ''' <summary>The actual man-months of each month and their sum, as the report's totals row shows them.</summary>
    Private Shared Function ResultByMonth(ByVal Page As PageResponse) As String()
        ' This differs from PlanByMonth only in where "nowrap" sits. That placement is what tells
        ' the actual cells from the plan cells.
        Return (From m As Match In Regex.Matches(Page.Body, "<td  width='\d+'>([^<]*)</td>|<td width='50' nowrap >([^<]*)</td>") Select m.Groups(1).Value & m.Groups(2).Value).ToArray()
    End Function

    <Fact>
    Public Sub ResourceByPersonSumsTheUsersTasksInTheWindowInManMonths()
        Dim Plan As New TaskPlan

        Dim Page = Report(Plan.Ann, "2090-02-01", "2090-06-30")

        Assert.Equal("Team>Individual Resource Report", Page.Text("lblPageNav"))
        ' Each task's name is paired with the rowspan-2 sum cell that follows it, whose line break
        ' is replaced with a space. The pairs are sorted by name, so the result does not depend on
        ' the page's row order.
        Dim Sums = (From m As Match In Regex.Matches(Page.Body, ">(\w+)</td>\s*<td width='\d+' nowrap vAlign='bottom'.*?<td width='50' nowrap rowspan='2'[^>]*>([^<]*)</td>", RegexOptions.Singleline)
                    Order By m.Groups(1).Value Select m.Groups(1).Value & " " & m.Groups(2).Value.Replace(vbCr, " ")).ToArray()
        Assert.Equal({"Manual 0.5 0.25", "Review 0.1 0.10", "Spec 0.3 0.32", "Test 1 0.00"}, Sums)
        Assert.Equal({"0.8", "0.2", "1", "2"}, PlanByMonth(Page))
    End Sub

    <Fact>
    Public Sub ResourceByPersonCountsWholeMonthsAtTheRateAndPartMonthsByTheirOwnDays()
        Dim Cy = Add("Users", "LOGIN", Unique("cy"), "FIRST_NAME", "Cy", "LAST_NAME", "Cho")
        Dim Project = Add("Project", "CN_PROJECT_NO", Unique("P"), "CN_PROJECT_NM", "Rates")
        Dim LongTask = Add("Task", "CN_PMS_ID", Unique("T"), "CN_PMS_NAME", "Long", "CN_PROJECT_ID", Project.ObjectId, "CN_PLAN_START", #1/31/2090#, "CN_PLAN_END", #3/1/2090#,
                           "CN_RESULT_START", #1/31/2090#, "CN_RESULT_END", #3/1/2090#, "CN_PROGRESS", 100)
        Dim Edge = Add("Task", "CN_PMS_ID", Unique("T"), "CN_PMS_NAME", "Edge", "CN_PROJECT_ID", Project.ObjectId, "CN_PLAN_START", #4/30/2090#, "CN_PLAN_END", #5/2/2090#)
        ' The two rows assign Cy to Long at 50 percent and to Edge at 100 percent.
        Sql("insert into pms_taskuser values (@p0, @p2, 50, 'Y'), (@p1, @p2, 100, 'Y')", LongTask.ObjectId, Edge.ObjectId, Cy.ObjectId)

        Dim Page = Report(Cy, "2090-01-01", "2090-06-30")

        ' Long at half time: a day of January, all of February (0.5), a day of March; Edge: a day of April, two of May.
        Assert.Equal({"0", "0.5", "0", "0", "0.1", "0.6"}, PlanByMonth(Page))
        ' Long done: its actual months count the same way, at the rate times the progress.
        Assert.Equal({"0", "0.5", "0", "0", "0", "0.5"}, ResultByMonth(Page))
    End Sub

    <Fact>
    Public Sub ResourceByPersonShowsStoredProjectAndTaskNamesAsText()
        Dim Cy = Add("Users", "LOGIN", Unique("cy"), "FIRST_NAME", "Cy", "LAST_NAME", "Cho")
        Dim Project = Add("Project", "CN_PROJECT_NO", Unique("P"), "CN_PROJECT_NM", "R&D <Pumps>")
        Dim Task = Add("Task", "CN_PMS_ID", Unique("T"), "CN_PMS_NAME", "O'Brien ""A""", "CN_PROJECT_ID", Project.ObjectId, "CN_PLAN_START", #3/2/2090#, "CN_PLAN_END", #3/20/2090#)
        Sql("insert into pms_taskuser values (@p0, @p1, 100, 'Y')", Task.ObjectId, Cy.ObjectId)

        Dim Page = Report(Cy, "2090-01-01", "2090-06-30")

        ' The project and task names are expected HTML-encoded, in adjacent cells of the same row.
        Assert.Matches(">R&amp;D &lt;Pumps&gt;</td><td[^>]*>O&#39;Brien &quot;A&quot;</td>", Page.Body)
    End Sub
End Class
