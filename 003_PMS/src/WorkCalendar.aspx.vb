' Shows one month of a work calendar. Each day can have an off_day row marking it fully off, half
' off or on, and administrators can edit single days or fill in the month's weekends. Page_Load
' checks the license and admin rights, restores the displayed month from view state into curDate,
' loads that month's rows into DayAttrib through MakeMonthCalendar, and saves any edit posted from
' the selected day. PWCalendar_DayRender then reads DayAttrib to colour each cell and, for an
' admin's selected day, builds the editor whose posted fields the next Page_Load reads. The
' month-change and button handlers run after Page_Load and use the curDate and DayAttrib it set;
' they write SQL for SQL Server or Oracle and call MakeMonthCalendar again so rendering sees the
' new rows.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList

Public Class WorkCalendar
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Taken from SessionUtility in Page_Load; every query, statement and commit on this page goes
    ''' through it.
    ''' </summary>
    Public SmSession As ISmSession
    Private SingleObject As ISmObject
    ''' <summary>
    ''' Month shown by the calendar; only its year and month are used. It is Date.Now on first load,
    ''' the new date after a month change, and restored from view state at the start of each
    ''' postback, so the button handlers act on the month the user is looking at.
    ''' </summary>
    Private curDate As Date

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

    ''' <summary>
    ''' One entry per day of curDate's month, indexed by day minus one. Page fields last for one
    ''' request only, so MakeMonthCalendar rebuilds this on every request.
    ''' </summary>
    Protected DayAttrib() As DayInfo
    ''' <summary>
    ''' Translated warning text for clearing the month, filled on every load.
    ''' </summary>
    Protected sConfirmMsg As String

    Private MyNlsUtility As NlsUtility
    ''' <summary>
    ''' Copy of the user's admin flag; DayRender shows the day editor only when it is set.
    ''' </summary>
    Private IsProjectCreator As Boolean

    ''' <summary>
    ''' Created while the selected cell renders, not in markup; Page_Load reads the posted text back
    ''' by its ID through Request.Form.
    ''' </summary>
    Protected txtDesc As System.Web.UI.WebControls.TextBox
    Protected btnSave As System.Web.UI.WebControls.Image

    ''' <summary>
    ''' tOffDay is true only when an off_day row exists for the day. tOff is the off amount as 0,
    ''' 0.5 or 1, matching the editor's list values. tDesc is the row's description, and tDate is
    ''' the row's date, left at its default for days with no row.
    ''' </summary>
    Protected Structure DayInfo
        Public tDate As Date
        Public tOffDay As Boolean
        Public tOff As Single
        Public tDesc As String
    End Structure

    ''' <summary>
    ''' Runs before the calendar and button events of the same postback, so it must leave curDate
    ''' and DayAttrib loaded for them.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            MyNlsUtility = New NlsUtility()

            lblPageSubject.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWORKCALENDAR.PAGESUBJECT", "Project Work Calendar")
            lblPageNav.Text = "Smart Project>" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWORKCALENDAR.PAGESUBJECT", "Project Work Calendar")
            sConfirmMsg = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWORKCALENDAR.ALERTMSG1", "Warning!! The holiday info of this month shall be deleted. \nDelete?")
            SmSession = SessionUtility.SmSession
            Dim licenseCheck As New LC()
            ' The check must return the exact expected token; any other result is thrown with the
            ' returned text appended and ends in the Catch below.
            Dim rtnVal As String = licenseCheck.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If rtnVal <> "iTiSoK" Then
                Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLLICENSE", "It is faild to get license.") & " : " & rtnVal)
            End If

            ' Admins see the three month-wide buttons and get the day editor; each click handler
            ' checks the admin flag again on its own.
            If SmSession.UserMetaInfo.UserAdmin Then
                btnSetDefault.Visible = True
                btnInitCalendar.Visible = True
                btnSet5Days.Visible = True
                IsProjectCreator = True
            Else
                btnSetDefault.Visible = False
                btnInitCalendar.Visible = False
                btnSet5Days.Visible = False
                IsProjectCreator = False
            End If

            Dim SimpleQuery As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery()
            SimpleQuery.RunQueryMode = RunQueryModeEnum.QueryDatabase

            ' Returning the client function's result lets a false answer stop the postback before
            ' btnInitCalendar_Click runs.
            btnInitCalendar.Attributes.Add("onClick", "return confirm_delete()")

            If IsPostBack Then
                ' DayAttrib starts empty on each request, so the month is loaded first; the save
                ' logic below needs to know whether the selected day already has a row.
                curDate = Me.ViewState("curDate")
                MakeMonthCalendar(curDate)

                ' When no day is selected, SelectedDate is the minimum date, whose year and month
                ' never match the displayed month, so nothing below is saved.
                Dim dtSelectedDate As Date = CDate(PWCalendar.SelectedDate.ToShortDateString)
                Dim iDay As Integer = dtSelectedDate.Day
                ' For day 5 of month 3 this gives yyyy0305, the same shape as SQL Server style 112
                ' and Oracle's YYYYMMDD used below.
                Dim offDate As String = dtSelectedDate.ToString("yyyyMMdd")
                ' Both values come straight from the posted form by the IDs DayRender gave the
                ' editor controls; lstOffDay posts 0.5, 1 or 0.
                Dim offDay As Single = CDbl(Request.Form("lstOffDay"))
                Dim offDesc As String = Request.Form("txtDesc")


                ' Saving happens only for a day inside the displayed month, which also keeps iDay
                ' - 1 within DayAttrib.
                If dtSelectedDate.ToString("yyyyMM") = curDate.ToString("yyyyMM") Then
                    ' A positive amount means the day is off, so the existing row is updated or a
                    ' new one inserted; zero means a working day and deletes any row.
                    If offDay > 0 Then
                        Dim sqlStmt As String
                        ' For non-admins the edit is dropped without any write.
                        If SmSession.UserMetaInfo.UserAdmin Then
                            ' An existing row is rewritten in place, matched by date alone. Single
                            ' quotes in the description are doubled so they stay inside the SQL
                            ' literal.
                            If DayAttrib(iDay - 1).tOffDay Then
                                sqlStmt = "update off_day set "
                                sqlStmt = sqlStmt & "yes_no = " & offDay & ","
                                sqlStmt = sqlStmt & " description = '" & Replace(Trim(offDesc), "'", "''") & "'"
                                If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
                                    ' Style 112 renders the stored date as yyyymmdd text, so the
                                    ' match ignores any time part.
                                    sqlStmt = sqlStmt & " where convert(varchar(8), off_day.off_day, 112) = '" & offDate & "'"
                                ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
                                    sqlStmt = sqlStmt & " where off_day.off_day = to_date('" & offDate & "','YYYYMMDD')"
                                End If

                                ' ExecSQL3 returns a result code, and only Success is committed;
                                ' each listed failure shows a translated alert.
                                ' RegisterClientScriptBlock keeps only the first block per key, so
                                ' at most one alert goes out per request.
                                Select Case SmSession.DatabaseConnection.ExecSQL3(sqlStmt)
                                    Case DatabaseOperationResultEnum.Success
                                        SmSession.DatabaseConnection.TransactionCommit()
                                    Case DatabaseOperationResultEnum.DuplicateRecord
                                        RegisterClientScriptBlock("SmScript", "<script language='javascript'>alert('" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWORKCALENDAR.ALERTMSG3", "Error occurred while saving. Failure : Duplicate Record") & "')</script>")
                                    Case DatabaseOperationResultEnum.RecordNotFound
                                        RegisterClientScriptBlock("SmScript", "<script language='javascript'>alert('" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWORKCALENDAR.ALERTMSG4", "Error occurred while saving. Failure : Record Not Found") & "')</script>")
                                    Case DatabaseOperationResultEnum.InvalidReference
                                        RegisterClientScriptBlock("SmScript", "<script language='javascript'>alert('" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWORKCALENDAR.ALERTMSG5", "Error occurred while saving. Failure : Invalid Reference") & "')</script>")
                                    Case DatabaseOperationResultEnum.Cancel
                                        RegisterClientScriptBlock("SmScript", "<script language='javascript'>alert('" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWORKCALENDAR.ALERTMSG6", "Error occurred while saving. Failure : Canceled") & "')</script>")
                                End Select

                            Else

                                ' New rows always store 0 in project_object_id, and no statement
                                ' on this page filters on that column.
                                sqlStmt = "insert into off_day (project_object_id, off_day, yes_no, description) values ("
                                sqlStmt = sqlStmt & "0 , "
                                If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
                                    sqlStmt = sqlStmt & "convert(datetime, '" & offDate & "', 120), "
                                ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
                                    sqlStmt = sqlStmt & "to_date('" & offDate & "', 'YYYYMMDD'), "
                                End If
                                sqlStmt = sqlStmt & offDay & ", "
                                sqlStmt = sqlStmt & "'" & Replace(Trim(offDesc), "'", "''") & "')"

                                Select Case SmSession.DatabaseConnection.ExecSQL3(sqlStmt)
                                    Case DatabaseOperationResultEnum.Success
                                        SmSession.DatabaseConnection.TransactionCommit()

                                        ' The entry mirrors the new row, but MakeMonthCalendar
                                        ' below reloads the whole month from the database anyway.
                                        DayAttrib(iDay - 1).tOffDay = True
                                        DayAttrib(iDay - 1).tOff = offDay
                                        DayAttrib(iDay - 1).tDesc = Trim(offDesc)
                                    Case DatabaseOperationResultEnum.DuplicateRecord
                                        RegisterClientScriptBlock("SmScript", "<script language='javascript'>alert('" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWORKCALENDAR.ALERTMSG3", "Error occurred while saving. Failure : Duplicate Record") & "')</script>")
                                    Case DatabaseOperationResultEnum.RecordNotFound
                                        RegisterClientScriptBlock("SmScript", "<script language='javascript'>alert('" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWORKCALENDAR.ALERTMSG4", "Error occurred while saving. Failure : Record Not Found") & "')</script>")
                                    Case DatabaseOperationResultEnum.InvalidReference
                                        RegisterClientScriptBlock("SmScript", "<script language='javascript'>alert('" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWORKCALENDAR.ALERTMSG5", "Error occurred while saving. Failure : Invalid Reference") & "')</script>")
                                    Case DatabaseOperationResultEnum.Cancel
                                        RegisterClientScriptBlock("SmScript", "<script language='javascript'>alert('" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWORKCALENDAR.ALERTMSG6", "Error occurred while saving. Failure : Canceled") & "')</script>")
                                End Select
                            End If
                        End If
                    Else
                        ' A delete runs only when a row exists; choosing On for a working day
                        ' writes nothing.
                        If SmSession.UserMetaInfo.UserAdmin Then
                            If DayAttrib(iDay - 1).tOffDay Then
                                Dim sqlStmt As String

                                sqlStmt = "delete from off_day "
                                If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
                                    sqlStmt = sqlStmt & " where convert(varchar(8), off_day.off_day, 112) = '" & offDate & "'"
                                ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
                                    ' TO_CHAR with YYYYMMDD drops any time part, just as style 112
                                    ' does on SQL Server.
                                    sqlStmt = sqlStmt & " where TO_CHAR (off_day,'YYYYMMDD')  = '" & offDate & "'"
                                End If

                                Select Case SmSession.DatabaseConnection.ExecSQL3(sqlStmt)
                                    Case DatabaseOperationResultEnum.Success
                                        SmSession.DatabaseConnection.TransactionCommit()

                                        ' Resets the entry to the same defaults a day without a
                                        ' row gets.
                                        DayAttrib(iDay - 1).tOffDay = False
                                        DayAttrib(iDay - 1).tOff = 0
                                        DayAttrib(iDay - 1).tDesc = ""
                                    Case DatabaseOperationResultEnum.DuplicateRecord
                                        RegisterClientScriptBlock("SmScript", "<script language='javascript'>alert('" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWORKCALENDAR.ALERTMSG3", "Error occurred while saving. Failure : Duplicate Record") & "')</script>")
                                    Case DatabaseOperationResultEnum.RecordNotFound
                                        RegisterClientScriptBlock("SmScript", "<script language='javascript'>alert('" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWORKCALENDAR.ALERTMSG4", "Error occurred while saving. Failure : Record Not Found") & "')</script>")
                                    Case DatabaseOperationResultEnum.InvalidReference
                                        RegisterClientScriptBlock("SmScript", "<script language='javascript'>alert('" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWORKCALENDAR.ALERTMSG5", "Error occurred while saving. Failure : Invalid Reference") & "')</script>")
                                    Case DatabaseOperationResultEnum.Cancel
                                        RegisterClientScriptBlock("SmScript", "<script language='javascript'>alert('" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWORKCALENDAR.ALERTMSG6", "Error occurred while saving. Failure : Canceled") & "')</script>")
                                End Select
                            End If
                        End If
                    End If
                End If

                ' Reloads from the database so the calendar renders what is actually stored after
                ' the write, whatever the result code was.
                MakeMonthCalendar(curDate)
                ' Clearing the selection hides the editor, so a later postback does not save the
                ' same day again unless it is picked anew.
                PWCalendar.SelectedDate = Nothing
            Else
                ' First visit shows the current month and stores it in view state for later
                ' postbacks.
                curDate = Date.Now
                Me.ViewState("curDate") = curDate
                MakeMonthCalendar(curDate)
            End If
        Catch ex As Exception
            ' Any exception above, including a failed license check, skips the rest of the load
            ' and is handed to SmShowAlert and then EndFailedPostBack.
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
            MyPMSModule.EndFailedPostBack(Me.Page)
        End Try
    End Sub

    ''' <summary>
    ''' Fills DayAttrib for curDate's month from off_day; each day without a row keeps the structure
    ''' defaults: not off, amount 0, no description.
    ''' </summary>
    Private Sub MakeMonthCalendar(ByVal curDate As Date)
        Dim i, j As Integer
        Dim dt As Date
        ' Bounds are M/D/YYYY text: month 2 of a leap year gives 2/1/yyyy and 2/29/yyyy, which
        ' Oracle parses with MM/DD/YYYY.
        Dim fDay As String = curDate.Month & "/1" & "/" & curDate.Year
        Dim lDay As String = curDate.Month & "/" & DateTime.DaysInMonth(curDate.Year, curDate.Month) & "/" & curDate.Year

        Dim SqlStmt As String = "select off_day, yes_no, description from off_day"
        If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
            SqlStmt = SqlStmt & " where off_day >= convert(datetime, '" & fDay & "', 120)"
            SqlStmt = SqlStmt & " and off_day <= convert(datetime, '" & lDay & "', 120)"
        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
            SqlStmt = SqlStmt & " where off_day >= to_date('" & fDay & "', 'MM/DD/YYYY')"
            SqlStmt = SqlStmt & " and off_day <= to_date('" & lDay & "', 'MM/DD/YYYY')"
        End If
        ' Rows come in date order, so a later row for the same day overwrites an earlier one in
        ' DayAttrib.
        SqlStmt = SqlStmt & " order by off_day"

        Dim SimpleQuery As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery()
        SimpleQuery.RunQueryMode = RunQueryModeEnum.QueryDatabase
        SimpleQuery.SelectStatement = SqlStmt
        SimpleQuery.Run()
        Dim daysInMonth As Integer = DateTime.DaysInMonth(curDate.Year, curDate.Month)
        ' ReDim drops the previous month's entries; an upper bound of daysInMonth gives indexes 0
        ' to daysInMonth, one slot more than there are days.
        ReDim DayAttrib(daysInMonth)
        If SimpleQuery.QueryResult.RecordCount > 0 Then
            For j = 0 To SimpleQuery.QueryResult.RecordCount - 1
                ' The date comes back as text and is turned into a Date by implicit conversion,
                ' which follows the current culture; its day number picks the slot.
                dt = SimpleQuery.QueryResult.ValueAsString("OFF_DAY", j)
                i = dt.Day
                DayAttrib(i - 1).tDate = dt
                DayAttrib(i - 1).tOffDay = True
                ' Rows written by this page hold 0.5 or 1 here.
                DayAttrib(i - 1).tOff = SimpleQuery.QueryResult.ValueAsDouble("YES_NO", j)
                DayAttrib(i - 1).tDesc = SimpleQuery.QueryResult.ValueAsString("DESCRIPTION", j)
            Next
        End If
    End Sub

    ''' <summary>
    ''' The Calendar calls this for each cell it draws, after the load and event handlers, so
    ''' DayAttrib already holds the displayed month.
    ''' </summary>
    Private Sub PWCalendar_DayRender(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DayRenderEventArgs) Handles PWCalendar.DayRender
        ' Cells from the adjacent months are left untouched, since their day numbers would index
        ' the wrong month's entries.
        If Not e.Day.IsOtherMonth Then
            If Not DayAttrib Is Nothing Then
                ' A Date's string form is never empty, so every day of the month enters this
                ' block; days with no row have tOff 0 and take the last colour.
                If DayAttrib(e.Day.Date.Day - 1).tDate.ToString <> "" Then
                    ' Half-off days, full-off days and all other days each get their own
                    ' background.
                    If DayAttrib(e.Day.Date.Day - 1).tOff = 0.5 Then
                        e.Cell.BackColor = System.Drawing.Color.FromName("#C0C0FF")
                    ElseIf DayAttrib(e.Day.Date.Day - 1).tOff = 1 Then
                        e.Cell.BackColor = System.Drawing.Color.FromName("#FFC0C0")
                    Else
                        e.Cell.BackColor = System.Drawing.Color.FromName("#ECF3F9")
                    End If

                    ' Only an admin's selected day gets the editor: a list of off amounts, a save
                    ' image and a description box.
                    If e.Day.IsSelected And IsProjectCreator = True Then
                        lstOffDay = New DropDownList
                        ' The IDs must stay lstOffDay and txtDesc because Page_Load reads
                        ' Request.Form by these names; controls added while a cell renders take no
                        ' part in postback data loading.
                        lstOffDay.ID = "lstOffDay"
                        ' Changing the list posts the form at once, and Page_Load saves the new
                        ' value.
                        lstOffDay.AutoPostBack = True
                        lstOffDay.Items.Add(New ListItem(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWORKCALENDAR.HALFOFF", "half Off"), "0.5"))
                        lstOffDay.Items.Add(New ListItem(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWORKCALENDAR.FULLOFF", "full Off"), "1"))
                        lstOffDay.Items.Add(New ListItem(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWORKCALENDAR.ON", "On"), "0"))
                        ' The current amount as text selects the matching item; for example, a
                        ' half-off day's 0.5 selects the item with value 0.5.
                        lstOffDay.SelectedValue = DayAttrib(e.Day.Date.Day - 1).tOff.ToString

                        btnSave = New System.Web.UI.WebControls.Image
                        btnSave.ImageUrl = "images/btn_save.gif"
                        btnSave.Width = Unit.Pixel(38)
                        btnSave.Height = Unit.Pixel(22)
                        btnSave.Attributes.Add("align", "absmiddle")
                        ' The image is not a button; its click only submits the form, so Page_Load
                        ' saves the posted list value and description.
                        btnSave.Attributes.Add("onclick", "document.forms[0].submit()")
                        btnSave.Style.Add("cursor", "hand")

                        txtDesc = New TextBox
                        txtDesc.ID = "txtDesc"
                        ' Limits the description typed in the browser to 12 characters.
                        txtDesc.MaxLength = 12
                        txtDesc.Width = Unit.Percentage(90)
                        txtDesc.Text = DayAttrib(e.Day.Date.Day - 1).tDesc

                        e.Cell.Controls.Add(New LiteralControl("&nbsp;"))
                        e.Cell.Controls.Add(lstOffDay)
                        e.Cell.Controls.Add(btnSave)
                        e.Cell.Controls.Add(New LiteralControl("<br><br>&nbsp;" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWORKCALENDAR.DESCRIPTIOM", "Description :") & "<br><center>"))
                        e.Cell.Controls.Add(txtDesc)
                        e.Cell.Controls.Add(New LiteralControl("</center>"))
                    Else
                        ' Other days show their description under the day number, HTML-encoded
                        ' because it is stored user text.
                        e.Cell.Controls.Add(New LiteralControl("<br>" & System.Web.HttpUtility.HtmlEncode(DayAttrib(e.Day.Date.Day - 1).tDesc)))
                    End If
                End If
            Else
                ' Without day data the cell shows only its day number.
                e.Cell.Text = e.Day.Date.Day
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs after Page_Load, which loaded the old month. Storing the new date in view state makes
    ''' later postbacks and button clicks use the new month, and the reload lets DayRender draw it.
    ''' </summary>
    Private Sub PWCalendar_VisibleMonthChanged(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.MonthChangedEventArgs) Handles PWCalendar.VisibleMonthChanged
        curDate = e.NewDate
        Me.ViewState("curDate") = curDate
        Try
            MakeMonthCalendar(curDate)
        Catch ex As Exception
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Marks the month's weekends as off days: Sundays and the first- and third-week Saturdays
    ''' fully, other Saturdays by half. Days that already have a row in DayAttrib are left as they
    ''' are.
    ''' </summary>
    Private Sub btnSetDefault_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnSetDefault.Click
        Try
            ' Only administrators, to whom Page_Load shows this button, may use it.
            If Not SmSession.UserMetaInfo.UserAdmin Then Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
            Dim nIndex As Integer
            Dim iDaysInMonth As Integer = DateTime.DaysInMonth(curDate.Year, curDate.Month)
            For nIndex = 1 To iDaysInMonth
                ' Builds each day from yyyy-M-dd text; Right keeps the last two characters, so day
                ' 7 becomes 07 and day 12 stays 12.
                Dim CurrentDay As Date = CDate(curDate.Year & "-" & curDate.Month & "-" & Right("0" & nIndex, 2))
                If CurrentDay.DayOfWeek = DayOfWeek.Sunday Then
                    ' DayAttrib, loaded in Page_Load, says whether a row already exists; the
                    ' insert runs only when it does not.
                    If Not DayAttrib(nIndex - 1).tOffDay Then
                        Dim offDate As String = CurrentDay.ToString("yyyyMMdd")
                        Dim sqlStmt As String = "insert into off_day (project_object_id, off_day, yes_no, description) values ("
                        Dim rtnVal As Integer
                        sqlStmt = sqlStmt & " 0, "
                        If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
                            sqlStmt = sqlStmt & "convert(datetime, '" & offDate & "', 120), "
                        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
                            sqlStmt = sqlStmt & "to_date('" & offDate & "', 'YYYYMMDD'), "
                        End If
                        sqlStmt = sqlStmt & "1, '" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWORKCALENDAR.OFFDAYSUNDAY", "Sunday") & "')"

                        ' A failed insert is not reported; that day is skipped, the loop goes on,
                        ' and each success is committed on its own.
                        rtnVal = SmSession.DatabaseConnection.ExecSQL3(sqlStmt)
                        If rtnVal = DatabaseOperationResultEnum.Success Then
                            SmSession.DatabaseConnection.TransactionCommit()
                        End If
                    End If
                ElseIf CurrentDay.DayOfWeek = DayOfWeek.Saturday Then
                    Dim halfOffDay As Single
                    Dim offDesc As String
                    ' The expression equals (nIndex - 1) \ 7, the week of the month counted from 0
                    ' in blocks of seven days. Day 7 gives 6/7 - 0.49 = 0.37, rounded to 0, and
                    ' day 16 gives 15/7 - 0.49 = 1.65, rounded to 2. So Saturdays on days 1 to 7
                    ' and 15 to 21 count as the first and third.
                    If CInt((nIndex - 1) / 7 - 0.49) = 0 Then
                        halfOffDay = 1
                        offDesc = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWORKCALENDAR.OFFDAYSATURDAY1", "First Week Saturday")
                    ElseIf CInt((nIndex - 1) / 7 - 0.49) = 2 Then
                        halfOffDay = 1
                        offDesc = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWORKCALENDAR.OFFDAYSATURDAY3", "Third Week Saturday")
                    Else
                        halfOffDay = 0.5
                        offDesc = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWORKCALENDAR.OFFDAYSATURDAY", "Saturday")
                    End If
                    If Not DayAttrib(nIndex - 1).tOffDay Then
                        Dim offDate As String = CurrentDay.ToString("yyyyMMdd")
                        Dim sqlStmt As String = "insert into off_day (project_object_id, off_day, yes_no, description) values ("
                        Dim rtnVal As Integer
                        sqlStmt = sqlStmt & " 0, "
                        If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
                            sqlStmt = sqlStmt & "convert(datetime, '" & offDate & "', 120), "
                        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
                            sqlStmt = sqlStmt & "to_date('" & offDate & "', 'YYYYMMDD'), "
                        End If
                        If halfOffDay = 1 Then
                            sqlStmt = sqlStmt & "1, "
                        Else
                            sqlStmt = sqlStmt & "0.5, "
                        End If
                        sqlStmt = sqlStmt & "'" & offDesc & "')"

                        rtnVal = SmSession.DatabaseConnection.ExecSQL3(sqlStmt)
                        If rtnVal = DatabaseOperationResultEnum.Success Then
                            SmSession.DatabaseConnection.TransactionCommit()
                        End If
                    End If
                End If
            Next nIndex

            ' Reloads the month so the new rows show when the calendar renders.
            MakeMonthCalendar(curDate)
        Catch ex As Exception
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes every off_day row in the displayed month, once the browser confirmation attached in
    ''' Page_Load has been accepted.
    ''' </summary>
    Private Sub btnInitCalendar_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnInitCalendar.Click
        Try
            ' Only administrators, to whom Page_Load shows this button, may use it.
            If Not SmSession.UserMetaInfo.UserAdmin Then Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
            Dim sqlStmt As String

            If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
                ' Both forms compare the year and month of each stored date with curDate's yyyyMM
                ' text.
                sqlStmt = "delete from off_day where left(convert(varchar, off_day, 112),6) = '" & Left(curDate.ToString("yyyyMM"), 6) & "'"
            ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
                sqlStmt = "delete from off_day where TO_CHAR (off_day,'YYYYMM') = '" & Left(curDate.ToString("yyyyMM"), 6) & "'"
            End If
            Select Case SmSession.DatabaseConnection.ExecSQL3(sqlStmt)
                Case DatabaseOperationResultEnum.Success
                    SmSession.DatabaseConnection.TransactionCommit()
                    ' DayAttrib is reloaded only after a committed delete; on failure the calendar
                    ' still shows the rows Page_Load loaded.
                    MakeMonthCalendar(curDate)
                Case DatabaseOperationResultEnum.DuplicateRecord
                    RegisterClientScriptBlock("SmScript", "<script language='javascript'>alert('" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWORKCALENDAR.ALERTMSG7", "Error occurred while initiating. Failure : Duplicate Record") & "')</script>")
                Case DatabaseOperationResultEnum.RecordNotFound
                    ' A month with no rows is reported as having nothing to clear.
                    RegisterClientScriptBlock("SmScript", "<script language='javascript'>alert('" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWORKCALENDAR.ALERTMSG8", "There is no data to initiate.") & "')</script>")
                Case DatabaseOperationResultEnum.InvalidReference
                    RegisterClientScriptBlock("SmScript", "<script language='javascript'>alert('" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWORKCALENDAR.ALERTMSG9", "Error occurred while initiating. Failure : Invalid Reference") & "')</script>")
                Case DatabaseOperationResultEnum.Cancel
                    RegisterClientScriptBlock("SmScript", "<script language='javascript'>alert('" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWORKCALENDAR.ALERTMSG10", "Error occurred while initiating. Failure : Canceled") & "')</script>")
            End Select
        Catch ex As Exception
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub


    ''' <summary>
    ''' Marks every Saturday and Sunday of the displayed month as a full off day, skipping days that
    ''' already have a row in DayAttrib, then reloads the month.
    ''' </summary>
    Private Sub btnSet5Days_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnSet5Days.Click
        Try
            ' Only administrators, to whom Page_Load shows this button, may use it.
            If Not SmSession.UserMetaInfo.UserAdmin Then Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
            Dim nIndex As Integer
            Dim iDaysInMonth As Integer = DateTime.DaysInMonth(curDate.Year, curDate.Month)

            For nIndex = 1 To iDaysInMonth
                Dim CurrentDay As Date = CDate(curDate.Year & "-" & curDate.Month & "-" & Right("0" & nIndex, 2))
                If CurrentDay.DayOfWeek = DayOfWeek.Sunday Then
                    If Not DayAttrib(nIndex - 1).tOffDay Then
                        Dim offDate As String = CurrentDay.ToString("yyyyMMdd")
                        Dim sqlStmt As String = "insert into off_day (project_object_id, off_day, yes_no, description) values ("
                        Dim rtnVal As Integer
                        sqlStmt = sqlStmt & " 0, "
                        If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
                            sqlStmt = sqlStmt & "convert(datetime, '" & offDate & "', 120), "
                        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
                            sqlStmt = sqlStmt & "to_date('" & offDate & "', 'YYYYMMDD'), "
                        End If
                        sqlStmt = sqlStmt & "1, '" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWORKCALENDAR.OFFDAYSUNDAY", "Sunday") & "')"

                        rtnVal = SmSession.DatabaseConnection.ExecSQL3(sqlStmt)
                        If rtnVal = DatabaseOperationResultEnum.Success Then
                            SmSession.DatabaseConnection.TransactionCommit()
                        End If
                    End If
                ElseIf CurrentDay.DayOfWeek = DayOfWeek.Saturday Then
                    ' Every Saturday gets 1, which is written into the statement by converting the
                    ' Single to text.
                    Dim halfOffDay As Single = 1
                    Dim offDesc As String = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWORKCALENDAR.OFFDAYSATURDAY", "Saturday")

                    If Not DayAttrib(nIndex - 1).tOffDay Then
                        Dim offDate As String = CurrentDay.ToString("yyyyMMdd")
                        Dim sqlStmt As String = "insert into off_day (project_object_id, off_day, yes_no, description) values ("
                        Dim rtnVal As Integer
                        sqlStmt = sqlStmt & " 0, "
                        If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
                            sqlStmt = sqlStmt & "convert(datetime, '" & offDate & "', 120), "
                        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
                            sqlStmt = sqlStmt & "to_date('" & offDate & "', 'YYYYMMDD'), "
                        End If
                        sqlStmt = sqlStmt & halfOffDay & ", "
                        sqlStmt = sqlStmt & "'" & offDesc & "')"

                        ' As in btnSetDefault_Click, a failed insert is skipped without notice and
                        ' each success is committed on its own.
                        rtnVal = SmSession.DatabaseConnection.ExecSQL3(sqlStmt)
                        If rtnVal = DatabaseOperationResultEnum.Success Then
                            SmSession.DatabaseConnection.TransactionCommit()
                        End If
                    End If
                End If
            Next nIndex

            MakeMonthCalendar(curDate)
        Catch ex As Exception
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub

End Class
