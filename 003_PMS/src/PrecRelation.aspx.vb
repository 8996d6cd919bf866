''' <summary>
''' Page that explains the four precedence types and refuses a new precedence link when it would
''' close a loop. Page_Load must assign SmSession before it calls ChkLooping, because ChkLooping
''' reads the database type and connection from that field. When a loop is found, Page_Load throws,
''' and the catch turns the error into an alert.
''' </summary>
Public Class PrecRelation
    Inherits System.Web.UI.Page
''' <summary>
''' Set only in Page_Load. It is Nothing until then, so ChkLooping must not run earlier.
''' </summary>
Protected SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession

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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Try
            SmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession
            Dim objNLS As New SmarTeam.Std.Foundation.NlsUtility
            ' The query values are converted to Long. A non-numeric value throws here and goes to
            ' the Catch.
            Dim intPrevOID As Long = Request.QueryString("PrevOID")
            Dim intNextOID As Long = Request.QueryString("NextOID")
            Dim NavBar As String = Request.QueryString("nb")
            '* 루핑 체크
            If intPrevOID > 0 And intNextOID > 0 Then
                ' ChkLooping returns True when no loop exists. False raises the translated message
                ' and skips all the label setup below.
                If Not ChkLooping(intPrevOID, intNextOID) Then
                    Throw New Exception(objNLS.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PRECRELATION.ALERTMSG1", "Task makes Endless Loop in Precedence. Cannot add to Preceding Task."))
                End If
            End If

            'Page Subject
            lblPageSubject.Text = objNLS.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PRECRELATION.PAGESUBJECT", "Precedence Relation")
            'Page Nav Bar
            lblPageNav.Text = objNLS.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PRECRELATION.PAGENAV", "All Precedence Task")
            ' NavBar is HTML-encoded before it is joined with ">". Raw query text never reaches
            ' the label.
            If Not NavBar = "" Then lblPageNav.Text = Server.HtmlEncode(NavBar) & ">" & lblPageNav.Text

            lblPrec1.Text = objNLS.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PRECRELATION.LBLPREC1", "FS : After Preceding Task finishes, Subsequent Task can start  (Finish to Start)")
            lblPrec2.Text = objNLS.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PRECRELATION.LBLPREC2", "FF : After Preceding Task finishes, Subsequent Task can finishes  (Finish to Finish)")
            lblPrec3.Text = objNLS.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PRECRELATION.LBLPREC3", "SS : After Preceding Task starts, Subsequent Task can start  (Start to Start)")
            lblPrec4.Text = objNLS.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PRECRELATION.LBLPREC4", "SF : After Preceding Task starts, Subsequent Task can finish  (Start to Finish)")

        Catch ex As Exception
            ' Errors, including the loop message, are shown as an alert instead of failing the
            ' request.
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub

#Region "Relation에서 Looping이 생기는지를 체크한다."
    ''' <summary>
    ''' Returns False when a loop is found. It also returns False for any database type other than
    ''' Oracle or SQL Server, because no branch returns a value then.
    ''' </summary>
    Private Function ChkLooping(ByVal RelTaskID As Long, ByVal orgTaskID As Long) As Boolean

        Dim SQueryR As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery
        Dim RecL As New SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordListClass()
        Dim WhrStr As String
        Dim QueryId As Long

        If SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.dbtOracle Then
            'Respond Ver
            SQueryR = SmSession.ObjectStore.NewSimpleQuery()
            SQueryR.SelectMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.SelectModeEnum.stQueryOnData
            SQueryR.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.QueryDatabase

            ' Walks the chain from RelTaskID through CN_RELTASK_ID links and keeps rows whose
            ' CN_RELTASK_ID is orgTaskID. Example: rows 5→7 and 7→9 with RelTaskID 5 and orgTaskID
            ' 9 match at 7, giving False.
            SQueryR.SelectStatement = "SELECT DISTINCT(CN_TASK_ID) FROM (SELECT LEVEL AS I_LEV, CN_TASK_ID, CN_RELTASK_ID " & _
                                    " FROM PMS_PRECTASK START WITH CN_TASK_ID = " & RelTaskID & _
                                    " CONNECT BY PRIOR CN_RELTASK_ID = CN_TASK_ID) WHERE CN_RELTASK_ID = " & orgTaskID

            SQueryR.Run()

            If SQueryR.QueryResult.RecordCount > 0 Then
                ' Only the first record's task ID is checked. A positive ID means orgTaskID is
                ' reachable.
                If SQueryR.QueryResult.Value("CN_TASK_ID", 0) > 0 Then
                    Return False
                Else
                    Return True
                End If
            Else
                Return True
            End If
        ElseIf SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.dbtMSSQLServer Then

            RecL.AddHeader("CNT", -1, SmarTeam.Std.Interop.SmarTeam.SmRecList.SmDataTypesEnum.sm_dtSmallInt)
            ' The SQL Server path calls the stored procedure instead. Its first record must hold a
            ' count in CNT, which the header on the line above declares as SmallInt.
            SmSession.DatabaseConnection.OpenQuery("EXEC GET_EXPAND_PRC " & RelTaskID & ", " & orgTaskID, Nothing, SmarTeam.Std.Interop.SmarTeam.SmApplic.SelectModeEnum.stQueryOnData, QueryId)
            SmSession.DatabaseConnection.GoFirstQueryRecord(QueryId)
            SmSession.DatabaseConnection.AppendRecordFromDBCursor(QueryId, RecL)

            ' A count above zero means a loop, so it returns False.
            If RecL.Value("CNT", 0) > 0 Then
                Return False
            Else
                Return True
            End If
        End If
    End Function
#End Region

End Class
