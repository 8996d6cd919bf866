Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Foundation

''' <summary>
''' The chart images of the schedule (cid, oid) that other pages show in an img tag, as PNG:
''' Type=PERT (PertChart) the PERT network of the schedule's tasks and precedences, laid out by PertClass;
''' Type=RSRC (ResourceBar) the task load of the users UserID0 .. UserID(UserNo-1) by month, in man-months.
''' Width and Height give the image's size. A failed check or error is drawn as its message.
''' </summary>
Public Class Images
    Inherits System.Web.UI.Page

    Protected SmSession As ISmSession

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim Width As Integer = CInt(Val(Request.QueryString("Width")))
        Dim Height As Integer = CInt(Val(Request.QueryString("Height")))
        If Width < 100 Then Width = 100
        If Height < 40 Then Height = 40
        Dim Bmp As Bitmap
        Try
            SmSession = SessionUtility.SmSession
            Dim MyLC As New LC
            MyLC.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)

            Dim ChartType As String = Request.QueryString("Type")
            Dim Schedule As ISmObject = SmSession.ObjectStore.RetrieveObject(CShort(Request.QueryString("cid")), CInt(Request.QueryString("oid")))
            If Schedule Is Nothing Then Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "COMMON.MSG1", "Can't retrieve object."))
            ' The same permission as the page that shows the image: View for the PERT report, Update for the resource report.
            If Not MyPMSModule.CheckAuthorization(SmSession, Schedule, If(ChartType = "RSRC", "Update", "View")) Then
                Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
            End If

            If ChartType = "PERT" Then
                Bmp = DrawPert(Schedule, Width, Height)
            ElseIf ChartType = "RSRC" Then
                Bmp = DrawResource(Schedule, Width, Height)
            Else
                Throw New Exception("Unknown chart type.")
            End If
        Catch ex As Exception
            Bmp = New Bitmap(Width, Height)
            Using g As Graphics = Graphics.FromImage(Bmp), f As New Font("Arial", 9)
                g.Clear(Color.White)
                g.DrawString(ex.Message, f, Brushes.Red, New RectangleF(4, 4, Width - 8, Height - 8))
            End Using
        End Try

        Response.Clear()
        Response.ContentType = "image/png"
        Response.AddHeader("Cache-Control", "no-cache")
        Using ms As New IO.MemoryStream
            Bmp.Save(ms, ImageFormat.Png)
            ms.WriteTo(Response.OutputStream)
        End Using
        Bmp.Dispose()
        Response.End()
    End Sub

    ''' <summary>The object's descendants through the schedule tree, depth first.</summary>
    Private Sub CollectTasks(ByVal Parent As ISmObject, ByVal Tasks As List(Of ISmObject))
        Dim Children As ISmObjects = Parent.RetrieveChildren(Nothing)
        For i As Integer = 0 To Children.Count - 1
            Tasks.Add(Children(i))
            CollectTasks(Children(i), Tasks)
        Next
    End Sub

    ''' <summary>
    ''' The network: one event node where each task finishes, a start and an end node. Each precedence (taken as
    ''' finish to start) is an arrow from the preceding task's node to the task's node carrying the task as its
    ''' activity; a task with no predecessor hangs from the start node, one with no successor leads to the end node.
    ''' ES/LF come from PertNode's forward and backward passes, the columns and rows from its SetPosition.
    ''' </summary>
    Private Function DrawPert(ByVal Schedule As ISmObject, ByVal Width As Integer, ByVal Height As Integer) As Bitmap
        Dim AllTasks As New List(Of ISmObject)
        CollectTasks(Schedule, AllTasks)
        Dim HasChildren As New HashSet(Of Integer)
        Dim Tree As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery()
        Tree.SelectStatement = "select par_object_id from pms_tree"
        Tree.Run()
        For i As Integer = 0 To Tree.QueryResult.RecordCount - 1
            HasChildren.Add(Tree.QueryResult.ValueAsInteger("PAR_OBJECT_ID", i))
        Next

        ' The work items are the tasks that have no children of their own.
        Dim Nodes As New Dictionary(Of Integer, PertClass.PertNode)
        Dim Activities As New Dictionary(Of Integer, PertClass.PertActivity)
        Dim StartNode As PertClass.PertNode = NewNode("Start")
        Dim EndNode As PertClass.PertNode = NewNode("End")
        For Each Task As ISmObject In AllTasks
            If HasChildren.Contains(Task.ObjectId) Then Continue For
            Dim Activity As New PertClass.PertActivity
            Activity.ClassID = Task.ClassId
            Activity.ObjectID = Task.ObjectId
            Activity.WBSCode = Task.Data.ValueAsString("CN_WBS_CODE")
            Activity.Name = Task.Data.ValueAsString(PMSModule.GetRealName(SmSession, "PMS_NAME"))
            Activity.Duration = CShort(Task.Data.ValueAsInteger("CN_TERM"))
            Activities(Task.ObjectId) = Activity
            Nodes(Task.ObjectId) = NewNode(Activity.WBSCode)
        Next

        Dim Prec As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery()
        Prec.SelectStatement = "select cn_task_id, cn_reltask_id from pms_prectask"
        Prec.Run()
        For i As Integer = 0 To Prec.QueryResult.RecordCount - 1
            Dim TaskId As Integer = Prec.QueryResult.ValueAsInteger("CN_TASK_ID", i)
            Dim PrecId As Integer = Prec.QueryResult.ValueAsInteger("CN_RELTASK_ID", i)
            If Nodes.ContainsKey(TaskId) AndAlso Nodes.ContainsKey(PrecId) Then Connect(Nodes(PrecId), Nodes(TaskId), Activities(TaskId))
        Next
        Dim Done As New PertClass.PertActivity
        Done.Name = ""
        For Each TaskId As Integer In Nodes.Keys
            If Nodes(TaskId).Parents.Count = 0 Then Connect(StartNode, Nodes(TaskId), Activities(TaskId))
            If Nodes(TaskId).Children.Count = 0 Then Connect(Nodes(TaskId), EndNode, Done)
        Next
        If Nodes.Count = 0 Then Connect(StartNode, EndNode, Done)

        StartNode.Forward()
        EndNode.Backward(-1)
        StartNode.SetPosition(0, 0)

        Dim All As New List(Of PertClass.PertNode)(Nodes.Values)
        All.Add(StartNode)
        All.Add(EndNode)
        Dim Columns As Integer = 1, Rows As Integer = 1
        For Each Node As PertClass.PertNode In All
            Columns = Math.Max(Columns, Node.PosX + 1)
            Rows = Math.Max(Rows, Node.PosY + 1)
        Next
        Dim CellW As Integer = Math.Max(Width \ Columns, 110)
        Dim CellH As Integer = Math.Max(Height \ Rows, 60)
        Dim Bmp As New Bitmap(Math.Max(Width, CellW * Columns), Math.Max(Height, CellH * Rows))
        Using g As Graphics = Graphics.FromImage(Bmp), f As New Font("Arial", 8), Arrow As New Pen(Color.DimGray, 1), Critical As New Pen(Color.Red, 2)
            g.Clear(Color.White)
            g.SmoothingMode = SmoothingMode.AntiAlias
            Arrow.CustomEndCap = New AdjustableArrowCap(4, 4)
            Critical.CustomEndCap = New AdjustableArrowCap(3, 3)
            Dim NodeW As Integer = Math.Min(CellW - 40, 80), NodeH As Integer = 34
            ' The arrows first, from the right side of a node to the left side of the next; critical ones in red.
            For Each Node As PertClass.PertNode In All
                For Each Link As PertClass.PertConnector In Node.Children
                    Dim x1 As Single = Node.PosX * CellW + (CellW + NodeW) / 2, y1 As Single = Node.PosY * CellH + CellH / 2
                    Dim x2 As Single = Link.Node.PosX * CellW + (CellW - NodeW) / 2, y2 As Single = Link.Node.PosY * CellH + CellH / 2
                    Dim IsCritical As Boolean = Node.ES = Node.LF AndAlso Link.Node.ES = Link.Node.LF AndAlso Node.ES + Link.Activity.Duration = Link.Node.ES
                    g.DrawLine(If(IsCritical, Critical, Arrow), x1, y1, x2, y2)
                    If Link.Activity.Name <> "" Then g.DrawString(Link.Activity.Name & " (" & Link.Activity.Duration & ")", f, Brushes.Black, (x1 + x2) / 2 - 30, (y1 + y2) / 2 - 14)
                Next
            Next
            ' The events: name, earliest start / latest finish (days from the start).
            For Each Node As PertClass.PertNode In All
                Dim Box As New Rectangle(Node.PosX * CellW + (CellW - NodeW) \ 2, Node.PosY * CellH + (CellH - NodeH) \ 2, NodeW, NodeH)
                g.FillEllipse(If(Node.ES = Node.LF, Brushes.MistyRose, Brushes.AliceBlue), Box)
                g.DrawEllipse(Pens.Black, Box)
                Dim Centered As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                g.DrawString(Node.Name & vbLf & Node.ES & " / " & Node.LF, f, Brushes.Black, Box, Centered)
            Next
        End Using
        Return Bmp
    End Function

    Private Function NewNode(ByVal Name As String) As PertClass.PertNode
        Dim Node As New PertClass.PertNode
        Node.Name = Name
        Node.Children = New ArrayList
        Node.Parents = New ArrayList
        Return Node
    End Function

    Private Sub Connect(ByVal FromNode As PertClass.PertNode, ByVal ToNode As PertClass.PertNode, ByVal Activity As PertClass.PertActivity)
        FromNode.Children.Add(New PertClass.PertConnector(ToNode, Activity))
        ToNode.Parents.Add(New PertClass.PertConnector(FromNode, Activity))
    End Sub

    ''' <summary>
    ''' One row of RowHeight for each user and a last row of the totals; one column of ColumnWidth for each month
    ''' from the month the schedule starts (its earlier plan or actual start, as ResourceBar counts), then the Sum
    ''' column. A user's load in a month is, over the schedule's tasks assigned to him, the participation rate
    ''' times the share of the month's days that the task's plan covers; a bar fills the cell at 1 man-month, in
    ''' red above it.
    ''' </summary>
    Private Function DrawResource(ByVal Schedule As ISmObject, ByVal Width As Integer, ByVal Height As Integer) As Bitmap
        Dim RowHeight As Integer = Math.Max(CInt(Val(Request.QueryString("RowHeight"))), 10)
        Dim ColumnWidth As Integer = Math.Max(CInt(Val(Request.QueryString("ColumnWidth"))), 10)
        Dim UserNo As Integer = CInt(Val(Request.QueryString("UserNo")))
        Dim SumWidth As Integer = 60
        Dim Months As Integer = Math.Max((Width - SumWidth) \ ColumnWidth, 1)
        Dim FirstDay As Date = Date.FromOADate(EarlierDate(Schedule.Data.ValueAsDouble("CN_PLAN_START"), Schedule.Data.ValueAsDouble("CN_RESULT_START")))
        FirstDay = New Date(FirstDay.Year, FirstDay.Month, 1)

        Dim UserRow As New Dictionary(Of Integer, Integer)
        For i As Integer = 0 To UserNo - 1
            UserRow(CInt(Val(Request.QueryString("UserID" & i)))) = i
        Next
        Dim Tasks As New Dictionary(Of Integer, ISmObject)
        Dim AllTasks As New List(Of ISmObject)
        CollectTasks(Schedule, AllTasks)
        For Each Task As ISmObject In AllTasks
            Tasks(Task.ObjectId) = Task
        Next

        Dim Load(UserNo, Months - 1) As Double
        Dim q As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery()
        q.SelectStatement = "select cn_task_id, cn_reluser_id, cn_prate from pms_taskuser"
        q.Run()
        For i As Integer = 0 To q.QueryResult.RecordCount - 1
            Dim Task As ISmObject = Nothing
            Dim Row As Integer
            If Not Tasks.TryGetValue(q.QueryResult.ValueAsInteger("CN_TASK_ID", i), Task) Then Continue For
            If Not UserRow.TryGetValue(q.QueryResult.ValueAsInteger("CN_RELUSER_ID", i), Row) Then Continue For
            If Task.Data.ValueAsDouble("CN_PLAN_START") = 0 Or Task.Data.ValueAsDouble("CN_PLAN_END") = 0 Then Continue For
            Dim TaskStart As Date = Date.FromOADate(Task.Data.ValueAsDouble("CN_PLAN_START")).Date
            Dim TaskEnd As Date = Date.FromOADate(Task.Data.ValueAsDouble("CN_PLAN_END")).Date
            Dim Rate As Double = q.QueryResult.ValueAsDouble("CN_PRATE", i) / 100
            For m As Integer = 0 To Months - 1
                Dim MonthStart As Date = FirstDay.AddMonths(m), MonthEnd As Date = FirstDay.AddMonths(m + 1).AddDays(-1)
                Dim Days As Integer = (If(TaskEnd < MonthEnd, TaskEnd, MonthEnd) - If(TaskStart > MonthStart, TaskStart, MonthStart)).Days + 1
                If Days > 0 Then
                    Dim MM As Double = Rate * Days / Date.DaysInMonth(MonthStart.Year, MonthStart.Month)
                    Load(Row, m) += MM
                    Load(UserNo, m) += MM
                End If
            Next
        Next

        Dim Bmp As New Bitmap(Width, Height)
        Using g As Graphics = Graphics.FromImage(Bmp), f As New Font("Arial", 7)
            g.Clear(Color.White)
            For r As Integer = 0 To UserNo
                Dim Top As Integer = r * RowHeight, Total As Double = 0
                For m As Integer = 0 To Months - 1
                    Total += Load(r, m)
                    DrawLoad(g, f, Load(r, m), m * ColumnWidth, Top, ColumnWidth, RowHeight, r = UserNo)
                Next
                g.DrawRectangle(Pens.Silver, Months * ColumnWidth, Top, SumWidth - 1, RowHeight - 1)
                g.DrawString(Format(Total, "#0.0#"), f, Brushes.Black, Months * ColumnWidth + 2, Top + 2)
            Next
        End Using
        Return Bmp
    End Function

    Private Sub DrawLoad(ByVal g As Graphics, ByVal f As Font, ByVal MM As Double, ByVal Left As Integer, ByVal Top As Integer, ByVal W As Integer, ByVal H As Integer, ByVal IsTotal As Boolean)
        g.DrawRectangle(Pens.Silver, Left, Top, W - 1, H - 1)
        If MM <= 0 Then Return
        Dim BarW As Integer = CInt(Math.Min(MM, 1) * (W - 2))
        g.FillRectangle(If(IsTotal, Brushes.SteelBlue, If(MM > 1, Brushes.IndianRed, Brushes.LightSkyBlue)), Left + 1, Top + 1, BarW, H - 2)
        g.DrawString(Format(MM, "#0.0#"), f, Brushes.Black, Left + 1, Top + 2)
    End Sub

    ''' <summary>The earlier of two OLE dates, either of which may be 0 (empty); today when both are.</summary>
    Private Shared Function EarlierDate(ByVal a As Double, ByVal b As Double) As Double
        If a = 0 Then a = b
        If b = 0 Then b = a
        If a = 0 Then Return Date.Today.ToOADate()
        Return Math.Min(a, b)
    End Function

End Class
