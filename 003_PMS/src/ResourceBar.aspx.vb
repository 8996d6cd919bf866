Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Foundation.Specialized
Imports System.Web.UI.WebControls

''' <summary>
''' Builds a web page that reports, month by month, which users are assigned to a project item. It
''' pairs an HTML table of user details with a chart image fetched from another page. Page_Load does
''' all the work in one pass: it reads the item's class and object ids and the requested screen size
''' from the query string, checks licence and update permission, and derives a month range from the
''' item's plan and result dates. It then writes three HTML fragments into literal controls:
''' LiteralHeader holds the year row, LiteralHeader2 the month row, and LiteralBar the user rows
''' plus one image cell. That cell's URL carries the column width, row height and each user's object
''' id, so the chart lines up with the table, and any exception on the way becomes an alert instead
''' of a partial page.
''' </summary>
Public Class ResourceBar
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Session taken from SessionUtility at the start of each load; every store query, metadata
    ''' lookup and permission check below goes through it.
    ''' </summary>
    Protected SmSession As ISmSession
    Private MyNlsUtility As NlsUtility
    Private NLSString As String
#Region "Web Form Designer Generated Code"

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

    ''' <summary>
    ''' Runs the whole report on each request. The order of steps matters: the month count (EMonth)
    ''' and column width derived from the dates feed both header rows and the image URL, and the
    ''' user query result supplies both the table rows and the image cell's rowspan and height.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try


            ' These headers ask browsers and proxies not to cache the page, so each visit
            ' recomputes the report from current data.
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")

            Dim Stmp As String

            Dim LastDate As Date
            Dim StartDate As Date

            Dim DateDiffCount As Integer

            Dim Height As Integer
            Dim Width As Integer

            Dim i As Integer
            Dim CID As Short

            Dim OID As Integer

            Dim EMonth As Integer


            Dim MCount As Integer
            Dim Mnth As Integer
            Dim MonthCount As Integer
            Dim FirstMonth As Integer

            Dim Pobj As ISmObject

            Dim MonthList As String

            Dim RowLength As Integer
            Dim ChartWidth As Integer
            Dim ColWidth As Integer

            Dim ObjRes As Object
            Dim ClassName As Object

            Dim Years As Integer

            Dim StartYear As Double

            Dim Obj As ISmObject
            Dim Ulist As String
            Dim UserColOffset As Integer
            Dim ChartHeight As Integer
            Dim SqResUser As ISmSimpleQuery
            Dim UserSql As String
            Dim LC As LC
            Dim License As String

            Dim UserClsId As Integer

            Dim Rand As System.Random


            SmSession = SessionUtility.SmSession

            MyNlsUtility = New NlsUtility

            LC = New LC
            ' The licence check runs before any query-string value is used; its returned text is
            ' compared with a fixed value and, on a mismatch, appended to the error message shown
            ' to the user.
            License = LC.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If License <> "iTiSoK" Then
                Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLLICENSE", "It is faild to get license.") & " : " & License)
            End If

            ' cid and oid identify the project item; Width and Height are the client area size
            ' used to fit the month columns, and a missing Width or Height converts to 0 and
            ' triggers the default below.
            CID = CType(Request.QueryString("cid"), Short)
            OID = CType(Request.QueryString("oid"), Integer)
            Width = CType(Request.QueryString("Width"), Integer)
            Height = CType(Request.QueryString("Height"), Integer)
            Dim PrjPath As String = Request.QueryString("nb")
            Pobj = SmSession.ObjectStore.RetrieveObject(CID, OID)

            ' Only users with Update permission on the item get the report; otherwise the
            ' exception goes to the alert handler at the end.
            If Not MyPMSModule.CheckAuthorization(SmSession, Pobj, "Update") Then
                Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
            End If

            ' Either dimension being zero resets both, so a partial size is never mixed with a
            ' default one.
            If Width = 0 Or Height = 0 Then
                Width = 1024
                Height = 768
            End If


            SqResUser = SmSession.ObjectStore.NewSimpleQuery()
            Dim RStr As String
            RStr = "select b.object_id OBJECT_ID, b.class_id CLASS_ID"
            RStr &= " , CN_PLAN_START, b.CN_PLAN_END, b.CN_RESULT_START, b.CN_RESULT_END"
            RStr &= " from pms_tree a, tn_pms b "

            RStr &= " Where b.object_id = a.son_object_id"
            RStr &= " And par_object_id = " & OID

            RStr &= " order by b.cn_wbs_code "


            SqResUser.SelectStatement = RStr
            SqResUser.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.QueryDatabase
            SqResUser.Run()

            'check plan date and result date (start, end) to get most suitable date.
            If Pobj.Data.ValueAsDate("CN_PLAN_START") < Pobj.Data.ValueAsDate("CN_RESULT_START") Then
                If Pobj.Data.ValueAsDouble("CN_PLAN_START") = 0 Then
                    StartDate = CDate(Pobj.Data.Value("CN_RESULT_START"))
                Else
                    StartDate = CDate(Pobj.Data.Value("CN_PLAN_START"))
                End If
            Else
                If Pobj.Data.ValueAsDouble("CN_RESULT_START") = 0 Then
                    StartDate = CDate(Pobj.Data.Value("CN_PLAN_START"))
                Else
                    StartDate = CDate(Pobj.Data.Value("CN_RESULT_START"))
                End If
            End If
            ' For the end date, when the plan end is later than the result end it is used unless
            ' its stored number is 0, in which case the result end is taken.
            If Pobj.Data.ValueAsDate("CN_PLAN_END") > Pobj.Data.ValueAsDate("CN_RESULT_END") Then
                If Pobj.Data.ValueAsDouble("CN_PLAN_END") = 0 Then
                    LastDate = CDate(Pobj.Data.Value("CN_RESULT_END"))
                Else
                    LastDate = CDate(Pobj.Data.Value("CN_PLAN_END"))
                End If
            Else
                If Pobj.Data.ValueAsDouble("CN_RESULT_END") = 0 Then
                    LastDate = CDate(Pobj.Data.Value("CN_RESULT_END"))
                Else
                    LastDate = CDate(Pobj.Data.Value("CN_RESULT_END"))
                End If
            End If


            Dim ColHdrHeight As Integer
            ' Row height in pixels for each user row; it is also passed to the chart image as
            ' RowHeight so its rows match the table.
            ColHdrHeight = 20

            ' DateDiff counts calendar boundaries, not full periods. Example: 2023-03-15 to
            ' 2024-05-10 gives Years = 1 and EMonth = 14, so the chart has EMonth + 1 = 15 month
            ' columns, March 2023 through May 2024.
            Years = DateDiff("yyyy", StartDate, LastDate)
            EMonth = DateDiff("m", StartDate, LastDate)
            ' Both dates are moved to the first of their month, and LastDate then moves one month
            ' on, e.g. 2024-05-10 becomes 2024-06-01, just past the last shown month.
            StartDate = DateAdd("d", -Day(StartDate) + 1, StartDate)

            LastDate = DateAdd("d", -Day(LastDate) + 1, LastDate)
            LastDate = DateAdd("m", 1, LastDate)

            ' The width left after 400 pixels is shared among the month columns, and the Double
            ' result rounds on assignment. With Width 1024 and 15 months, 624 / 15 = 41.6 becomes
            ' 42, and ChartWidth = 43 * 15 = 645, using the same ColWidth + 1 that the image gets
            ' as ColumnWidth. Narrow screens are held at 30 pixels per column.
            ColWidth = ((Width - 400) / (EMonth + 1))
            If ColWidth < 30 Then
                ColWidth = 30
            End If
            ChartWidth = (ColWidth + 1) * (EMonth + 1)

            lblPageSubject.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLRESOURCECHART", "Project Resource Report")
            ' The path from the query string is HTML-encoded before it goes into the navigation
            ' label.
            lblPageNav.Text = Server.HtmlEncode(PrjPath) & "&gt;" & lblPageSubject.Text

            Stmp = Nothing

            ' The four user columns span both header rows (rowspan 2), so the month row below only
            ' needs month cells.
            Stmp = Stmp & "<td width='25%' rowspan='2'   >" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLUSERNAME", "User Name") & "</td>" & _
                "<td width='25%' rowspan='2' >" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLUSERID", "User ID") & "</td>" & _
                "<td width='25%' rowspan='2' >" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERS.LBLDIVISION", "Division") & "</td>" & _
                "<td width='25%' rowspan='2' >" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETPARTICIPANTS.LBLTABLEHEAD3", "Title") & "</td>"

            ' The year cells must together span exactly EMonth + 1 columns. The first year runs
            ' from the start month to December, or over all months if the range ends that year;
            ' the last year takes what is left; any year in between spans 12. Example: March 2023
            ' to May 2024 gives MCount = 13 - 3 = 10, then 15 - 0 - 10 = 5 for 2024. With Years =
            ' 0 only the first branch runs, e.g. March to June gives EMonth = 3 and one cell of
            ' colspan 4.
            For i = 0 To Years
                If i = 0 Then 'first
                    If 13 - Month(StartDate) > EMonth Then
                        MCount = EMonth
                        Stmp = Stmp & "<td colspan='" & MCount + 1 & "' >" & Year(StartDate) & "</td>"
                    Else
                        MCount = 13 - Month(StartDate)
                        Stmp = Stmp & "<td colspan='" & MCount & " '>" & Year(StartDate) & "</td>"
                    End If
                ElseIf i = Years Then 'end
                    Stmp = Stmp & "<td colspan='" & EMonth + 1 - 12 * (Years - 1) - MCount & "' >" & Year(LastDate) & "</td>"
                Else
                    Stmp = Stmp & "<td colspan='12' >" & (i + Year(StartDate)) & "</td>"
                End If
            Next
            ' The Sum column also spans both header rows; its 60-pixel width matches the 60 added
            ' to ChartWidth in the image URL.
            Stmp = Stmp & "<td width='60' rowspan='2' >Sum</td>"

            LiteralHeader.Text = Stmp

            Stmp = Nothing

            ' Month numbers are written from the start month, wrapping from 12 back to 1, one cell
            ' of ColWidth pixels per chart column.
            Mnth = Month(StartDate)

            For MonthCount = 0 To EMonth
                Stmp = Stmp & "<td width='" & ColWidth & "' nowrap >" & Mnth & "</td>"
                If Mnth = 12 Then
                    Mnth = 1
                Else
                    Mnth = Mnth + 1
                End If

            Next
            LiteralHeader2.Text = Stmp
            Stmp = Nothing


            SqResUser = SmSession.ObjectStore.NewSimpleQuery()
            SqResUser.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.QueryDatabase


            ' Class id of the Users class, used in the query to keep only the side of each
            ' relation that is a user.
            UserClsId = SmSession.MetaInfo.SmClassByName("Users").ClassId

            ' The report lists members of the project this item references through CN_PROJECT_ID,
            ' not of the item itself; Retrieve loads that object before its ids are used.
            Obj = Pobj.GetReferencedObject("CN_PROJECT_ID")
            Obj.Retrieve()

            ' The relation may store the user as either its first or its second object, so the
            ' subquery unions both directions, and UNION also drops a user linked both ways. The
            ' relation table name is found through PMSModule.GetRealName and the class metadata.
            ' Users come back sorted by the skill category field, which sets the row order in both
            ' the table and the chart.
            UserSql = " SELECT B.OBJECT_ID, A.CN_KOREAN_NAME, A.FIRST_NAME, A.LAST_NAME, A.LOGIN, A.USER_DIVISION, A.USER_TITLE, A.CN_SKILL_CATEGORY1"
            UserSql = UserSql & " FROM    USERS A,"
            UserSql = UserSql & "     (select object_id1 as object_id "
            UserSql = UserSql & "     from " & SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "USR_PRJ_REL")).TableName
            UserSql = UserSql & "     where class_id2 = " & Obj.ClassId & " and  object_id2 = " & Obj.ObjectId & " and class_id1 = " & UserClsId
            UserSql = UserSql & "     Union  "
            UserSql = UserSql & "     select object_id2 as object_id "
            UserSql = UserSql & "     from " & SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "USR_PRJ_REL")).TableName
            UserSql = UserSql & "     where class_id1 = " & Obj.ClassId & " and object_id1 = " & Obj.ObjectId & " and class_id2 = " & UserClsId

            ClassName = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PRJ_LEAF_CLASS")).TableName
            ObjRes = SmSession.MetaInfo.SmClassByName("Projects").TableName

            UserSql = UserSql & " ) B"
            UserSql = UserSql & " WHERE A.OBJECT_ID = B.OBJECT_ID"
            UserSql = UserSql & " ORDER BY A.CN_SKILL_CATEGORY1"


            SqResUser.SelectStatement = UserSql

            SqResUser.Run()

            ' With no matching users LiteralBar is left without content and no chart image is
            ' requested.
            If SqResUser.QueryResult.RecordCount > 0 Then
                i = 0

                Dim NameList As String

                ' The first user row is built apart from the others because it also holds the
                ' image cell. Any value longer than 13 characters is cut to its first 9 characters
                ' plus "..", so a 20-character value shows as 11 characters; every value is
                ' HTML-encoded.
                NameList = SqResUser.QueryResult.ValueAsString("LAST_NAME", i) & "," & SqResUser.QueryResult.ValueAsString("FIRST_NAME", i)
                If NameList Is Nothing Then
                    Ulist = Ulist & "<td Height='" & ColHdrHeight & "'></td>"
                ElseIf NameList.Length > 13 Then
                    Ulist = Ulist & vbTab & "<td Height='" & ColHdrHeight & "'><DIV style='OVERFLOW: auto; WIDTH: 100%; HEIGHT: 100%' ms_positioning='FlowLayout'>" & Server.HtmlEncode(NameList.Remove(9, NameList.Length - 9).Insert(9, "..")) & "</DIV></td>"
                Else
                    Ulist = Ulist & vbTab & "<td Height='" & ColHdrHeight & "'><DIV style='OVERFLOW: auto; WIDTH: 100%; HEIGHT: 100%' ms_positioning='FlowLayout'>" & Server.HtmlEncode(SqResUser.QueryResult.ValueAsString("LAST_NAME", i) & "," & SqResUser.QueryResult.ValueAsString("FIRST_NAME", i)) & "</DIV></td>"
                End If

                NameList = SqResUser.QueryResult.ValueAsString("LOGIN", i)
                If NameList Is Nothing Then
                    Ulist = Ulist & "<td></td>"
                ElseIf NameList.Length > 13 Then
                    Ulist = Ulist & vbTab & "<td ><DIV style='OVERFLOW: auto; WIDTH: 100%; HEIGHT: 100%' ms_positioning='FlowLayout'>" & Server.HtmlEncode(NameList.Remove(9, NameList.Length - 9).Insert(9, "..")) & "</DIV></td>"
                Else
                    Ulist = Ulist & vbTab & "<td ><DIV style='OVERFLOW: auto; WIDTH: 100%; HEIGHT: 100%' ms_positioning='FlowLayout'>" & Server.HtmlEncode(SqResUser.QueryResult.ValueAsString("LOGIN", i)) & "</DIV></td>"
                End If

                NameList = SqResUser.QueryResult.ValueAsString("USER_DIVISION", i)
                If NameList Is Nothing Then
                    Ulist = Ulist & "<td></td>"
                ElseIf NameList.Length > 13 Then
                    Ulist = Ulist & vbTab & "<td ><DIV style='OVERFLOW: auto; WIDTH: 100%; HEIGHT: 100%' ms_positioning='FlowLayout'>" & Server.HtmlEncode(NameList.Remove(9, NameList.Length - 9).Insert(9, "..")) & "</DIV></td>"
                Else
                    Ulist = Ulist & vbTab & "<td ><DIV style='OVERFLOW: auto; WIDTH: 100%; HEIGHT: 100%' ms_positioning='FlowLayout'>" & Server.HtmlEncode(SqResUser.QueryResult.ValueAsString("USER_DIVISION", i)) & "</DIV></td>"
                End If

                NameList = SqResUser.QueryResult.ValueAsString("USER_TITLE", i)
                If NameList Is Nothing Then
                    Ulist = Ulist & "<td></td>"
                ElseIf NameList.Length > 13 Then
                    Ulist = Ulist & vbTab & "<td ><DIV style='OVERFLOW: auto; WIDTH: 100%; HEIGHT: 100%' ms_positioning='FlowLayout'>" & Server.HtmlEncode(NameList.Remove(9, NameList.Length - 9).Insert(9, "..")) & "</DIV></td>"
                Else
                    Ulist = Ulist & vbTab & "<td ><DIV style='OVERFLOW: auto; WIDTH: 100%; HEIGHT: 100%' ms_positioning='FlowLayout'>" & Server.HtmlEncode(SqResUser.QueryResult.ValueAsString("USER_TITLE", i)) & "</DIV></td>"
                End If

                ' The single image cell sits on the first user row and, with rowspan RecordCount +
                ' 2 and colspan EMonth + 2, covers the rows and the month and Sum columns to its
                ' right.
                Ulist = Ulist & vbTab & "<td width='440' rowspan = '" & SqResUser.QueryResult.RecordCount + 2 & "' colspan='" & EMonth + 2 & "'>"
                ' The image height is one header row plus one row per user, e.g. 5 users at 20
                ' pixels give 120; ColumnWidth and RowHeight let the image draw cells that line up
                ' with the table.
                Ulist = Ulist & vbTab & vbTab & "<img src='/WebEditor/PMS/Images.aspx?Type=RSRC&cid=" & CID & "&oid=" & OID & "&Width=" & ChartWidth + 60 & "&Height=" & CType(ColHdrHeight, Double) * (1 + SqResUser.QueryResult.RecordCount)
                Ulist = Ulist & "&RowHeight=" & ColHdrHeight & "&ColumnWidth=" & ColWidth + 1 & "&UserNo=" & SqResUser.QueryResult.RecordCount
                ' Each user's OBJECT_ID is passed as UserID0, UserID1 and so on, in the same order
                ' as the table rows, with UserNo giving the count.
                For i = 0 To SqResUser.QueryResult.RecordCount - 1
                    Ulist = Ulist & "&UserID" & i & "=" & SqResUser.QueryResult.ValueAsString("OBJECT_ID", i)
                Next
                ' A random rd value from 0 to 9999 changes the image URL on each load, so the
                ' browser requests a fresh chart rather than reusing a cached one.
                Rand = New System.Random()
                Ulist = Ulist & "&rd=" & Rand.Next(10000) & "'></tr>"

                ' The remaining users start at index 1 because row 0 was already written with the
                ' image cell; each gets its own tr with the same four truncated cells.
                For i = 1 To SqResUser.QueryResult.RecordCount - 1

                    Ulist = Ulist & "<tr>"
                    NameList = SqResUser.QueryResult.ValueAsString("LAST_NAME", i) & "," & SqResUser.QueryResult.ValueAsString("FIRST_NAME", i)
                    If NameList Is Nothing Then
                        Ulist = Ulist & "<td></td>"
                    ElseIf NameList.Length > 13 Then
                        Ulist = Ulist & vbTab & "<td Height='" & ColHdrHeight & "'><DIV style='OVERFLOW: auto; WIDTH: 100%; HEIGHT: 100%' ms_positioning='FlowLayout'>" & Server.HtmlEncode(NameList.Remove(9, NameList.Length - 9).Insert(9, "..")) & "</DIV></td>"
                    Else
                        Ulist = Ulist & vbTab & "<td Height='" & ColHdrHeight & "'><DIV style='OVERFLOW: auto; WIDTH: 100%; HEIGHT: 100%' ms_positioning='FlowLayout'>" & Server.HtmlEncode(NameList) & "</DIV></td>"
                    End If

                    NameList = SqResUser.QueryResult.ValueAsString("LOGIN", i)
                    If NameList Is Nothing Then
                        Ulist = Ulist & "<td></td>"
                    ElseIf NameList.Length > 13 Then
                        Ulist = Ulist & vbTab & "<td ><DIV style='OVERFLOW: auto; WIDTH: 100%; HEIGHT: 100%' ms_positioning='FlowLayout'>" & Server.HtmlEncode(NameList.Remove(9, NameList.Length - 9).Insert(9, "..")) & "</DIV></td>"
                    Else
                        Ulist = Ulist & vbTab & "<td ><DIV style='OVERFLOW: auto; WIDTH: 100%; HEIGHT: 100%' ms_positioning='FlowLayout'>" & Server.HtmlEncode(SqResUser.QueryResult.ValueAsString("LOGIN", i)) & "</DIV></td>"
                    End If

                    NameList = SqResUser.QueryResult.ValueAsString("USER_DIVISION", i)
                    If NameList Is Nothing Then
                        Ulist = Ulist & "<td></td>"
                    ElseIf NameList.Length > 13 Then
                        Ulist = Ulist & vbTab & "<td ><DIV style='OVERFLOW: auto; WIDTH: 100%; HEIGHT: 100%' ms_positioning='FlowLayout'>" & Server.HtmlEncode(NameList.Remove(9, NameList.Length - 9).Insert(9, "..")) & "</DIV></td>"
                    Else
                        Ulist = Ulist & vbTab & "<td ><DIV style='OVERFLOW: auto; WIDTH: 100%; HEIGHT: 100%' ms_positioning='FlowLayout'>" & Server.HtmlEncode(SqResUser.QueryResult.ValueAsString("USER_DIVISION", i)) & "</DIV></td>"
                    End If

                    NameList = SqResUser.QueryResult.ValueAsString("USER_TITLE", i)
                    If NameList Is Nothing Then
                        Ulist = Ulist & "<td></td>"
                    ElseIf NameList.Length > 13 Then
                        Ulist = Ulist & vbTab & "<td ><DIV style='OVERFLOW: auto; WIDTH: 100%; HEIGHT: 100%' ms_positioning='FlowLayout'>" & Server.HtmlEncode(NameList.Remove(9, NameList.Length - 9).Insert(9, "..")) & "</DIV></td>"
                    Else
                        Ulist = Ulist & vbTab & "<td ><DIV style='OVERFLOW: auto; WIDTH: 100%; HEIGHT: 100%' ms_positioning='FlowLayout'>" & Server.HtmlEncode(SqResUser.QueryResult.ValueAsString("USER_TITLE", i)) & "</DIV></td>"
                    End If

                    Ulist = Ulist & "</tr>"
                Next

            End If
            LiteralBar.Text = Ulist
        Catch Ex As Exception
            ' Any failure, including the licence and permission checks above, is shown through
            ' SmShowAlert on this page.
            MyPMSModule.SmShowAlert(Me.Page, Ex, False)
        End Try
    End Sub

End Class
