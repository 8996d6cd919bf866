' Stand-in for Microsoft Project (the host program) and its automation library
' Microsoft.Office.Interop.MSProject, with only the members SmartProjectImportExport calls. A plan is
' read from MS Project's XML form (MSPDI) with System.Xml, whatever the file's extension. Making the
' application visible shows its plans the only way a stand-in can: each is written in that form to a
' file in the temp folder and its path is printed.
Imports System.IO
Imports System.Xml

Namespace Microsoft.Office.Interop.MSProject

    Public Enum PjTaskLinkType
        pjFinishToFinish = 0
        pjFinishToStart = 1
        pjStartToFinish = 2
        pjStartToStart = 3
    End Enum

    Public Enum PjSaveType
        pjDoNotSave = 0
        pjSave = 1
        pjPromptSave = 2
    End Enum

    Public Class Application
        Friend ReadOnly Plans As New List(Of Project)
        Private _Visible As Boolean

        Public ReadOnly Property Projects As New Projects(Me)

        ''' <summary>
        ''' This property is settable here, and FileOpen and Projects.Add set it directly. In
        ''' Project it is read-only, and the active project changes through Activate or by opening
        ''' or adding a plan.
        ''' </summary>
        Public Property ActiveProject As Project

        Public ReadOnly Property Application As Application
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Windows As Windows
            Get
                Return New Windows(Me)
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As Window
            Get
                ' Each call gives a new Window, so setting its Visible changes nothing. In Project
                ' this is the active window, and hiding it hides that window.
                Return New Window()
            End Get
        End Property

        Public Property Visible As Boolean
            Get
                Return _Visible
            End Get
            Set(ByVal value As Boolean)
                _Visible = value
                If value Then
                    For Each Plan As Project In Plans
                        Plan.Show()
                    Next
                End If
            End Set
        End Property

        ''' <summary>Opens a plan saved in MS Project's XML form and makes it the active project.</summary>
        Public Function FileOpen(ByVal Name As String) As Boolean
            Dim Plan As New Project(Me)
            Plan.Read(Name)
            Plans.Add(Plan)
            ActiveProject = Plan
            Return True
        End Function

        ''' <summary>
        ''' Save is ignored and the plans are dropped unsaved. Project saves them with pjSave and
        ''' asks first with pjPromptSave, the default.
        ''' </summary>
        Public Sub FileCloseAll(Optional ByVal Save As PjSaveType = PjSaveType.pjPromptSave)
            Plans.Clear()
            ActiveProject = Nothing
        End Sub

        Public Sub Quit(Optional ByVal SaveChanges As PjSaveType = PjSaveType.pjPromptSave)
            FileCloseAll(SaveChanges)
        End Sub

        ''' <summary>
        ''' This is empty here, as is SetSplitBar: no DDE channel is closed and no split bar moves.
        ''' </summary>
        Public Sub DDETerminate(Optional ByVal Channel As Object = Nothing)
        End Sub

        Public Sub SetSplitBar(Optional ByVal ShowColumns As Object = Nothing)
        End Sub
    End Class

    Public Class ApplicationClass
        Inherits Application
    End Class

    Public Class Projects
        Private ReadOnly App As Application

        Friend Sub New(ByVal App As Application)
            Me.App = App
        End Sub

        ''' <summary>
        ''' DisplayProjectInfo is ignored here. In Project, True shows the Project Information
        ''' dialog for the new plan.
        ''' </summary>
        Public Function Add(Optional ByVal DisplayProjectInfo As Object = Nothing) As Project
            Dim Plan As New Project(App)
            Plan.Name = "Project" & (App.Plans.Count + 1)
            App.Plans.Add(Plan)
            App.ActiveProject = Plan
            Return Plan
        End Function
    End Class

    Public Class Windows
        Private ReadOnly App As Application

        Friend Sub New(ByVal App As Application)
            Me.App = App
        End Sub

        ''' <summary>One window a open plan.</summary>
        Public ReadOnly Property Count As Integer
            Get
                Return App.Plans.Count
            End Get
        End Property
    End Class

    Public Class Window
        Public Property Visible As Boolean = True
    End Class

    Public Class Project
        Friend ReadOnly AllTasks As New List(Of Task)
        Friend ReadOnly AllResources As New List(Of Resource)
        Friend ReadOnly Links As New List(Of TaskDependency)
        Private ShownAt As String
        Private Shared Shown As Integer
        Private Const Ns As String = "http://schemas.microsoft.com/project"

        Friend Sub New(ByVal App As Application)
            Me.Application = App
        End Sub

        Public ReadOnly Property Application As Application

        Public Property Name As String

        Public ReadOnly Property Tasks As Tasks
            Get
                Return New Tasks(Me)
            End Get
        End Property

        Public ReadOnly Property Resources As Resources
            Get
                Return New Resources(Me, Nothing)
            End Get
        End Property

        Public Sub Activate()
            Application.ActiveProject = Me
        End Sub

        Private Shared Function Text(ByVal Node As XmlNode, ByVal Name As String) As String
            For Each Child As XmlNode In Node.ChildNodes
                If Child.LocalName = Name Then Return Child.InnerText
            Next
            Return Nothing
        End Function

        Private Shared Function Children(ByVal Node As XmlNode, ByVal List As String, ByVal Name As String) As IEnumerable(Of XmlNode)
            Dim Result As New List(Of XmlNode)
            For Each Child As XmlNode In Node.ChildNodes
                If Child.LocalName = List Then Result.AddRange(Child.ChildNodes.Cast(Of XmlNode).Where(Function(Item) Item.LocalName = Name))
            Next
            Return Result
        End Function

        Private Shared Function DateOf(ByVal Value As String) As Object
            If String.IsNullOrEmpty(Value) Then Return "NA"
            Return XmlConvert.ToDateTime(Value, XmlDateTimeSerializationMode.Unspecified)
        End Function

        Friend Sub Read(ByVal File As String)
            Dim Doc As New XmlDocument()
            Doc.Load(File)
            Dim Root As XmlNode = Doc.DocumentElement
            Name = If(Text(Root, "Name"), Path.GetFileNameWithoutExtension(File))
            Dim ByUid As New Dictionary(Of String, Resource)
            For Each Node As XmlNode In Children(Root, "Resources", "Resource")
                If Text(Node, "UID") = "0" OrElse Text(Node, "Name") Is Nothing Then Continue For
                ByUid(Text(Node, "UID")) = Resources.Add(Text(Node, "Name"))
            Next
            Dim Tasked As New Dictionary(Of String, Task)
            ' Blank rows (IsNull 1) are dropped here, so each later task's ID is lower by the
            ' number of blank rows above it. For example, with one blank row at position 2, the
            ' task after it gets ID 2 instead of 3. Project keeps a blank row's ID, and Tasks
            ' gives Nothing for it.
            Dim Nodes As List(Of XmlNode) = Children(Root, "Tasks", "Task").Where(Function(Node) Text(Node, "UID") <> "0" AndAlso Text(Node, "IsNull") <> "1").ToList()
            For Each Node As XmlNode In Nodes
                Dim Item As Task = Tasks.Add(Text(Node, "Name"))
                Item.WBS = If(Text(Node, "WBS"), Text(Node, "OutlineNumber"))
                Item.OutlineLevel = CInt(If(Text(Node, "OutlineLevel"), "1"))
                Item.Start = DateOf(Text(Node, "Start"))
                Item.Finish = DateOf(Text(Node, "Finish"))
                Item.ActualStart = DateOf(Text(Node, "ActualStart"))
                Item.ActualFinish = DateOf(Text(Node, "ActualFinish"))
                Item.PercentComplete = CInt(If(Text(Node, "PercentComplete"), "0"))
                If Text(Node, "Duration") IsNot Nothing Then Item.Duration = XmlConvert.ToTimeSpan(Text(Node, "Duration")).TotalMinutes
                Item.Milestone = Text(Node, "Milestone") = "1"
                Tasked(Text(Node, "UID")) = Item
            Next
            For Each Node As XmlNode In Nodes
                For Each Link As XmlNode In Node.ChildNodes.Cast(Of XmlNode).Where(Function(Child) Child.LocalName = "PredecessorLink")
                    If Tasked.ContainsKey(Text(Link, "PredecessorUID")) Then Tasked(Text(Node, "UID")).LinkPredecessors(Tasked(Text(Link, "PredecessorUID")), CType(CInt(If(Text(Link, "Type"), "1")), PjTaskLinkType))
                Next
            Next
            For Each Node As XmlNode In Children(Root, "Assignments", "Assignment")
                If Tasked.ContainsKey(Text(Node, "TaskUID")) AndAlso ByUid.ContainsKey(Text(Node, "ResourceUID")) Then Tasked(Text(Node, "TaskUID")).Assigned.Add(ByUid(Text(Node, "ResourceUID")))
            Next
        End Sub

        ''' <summary>Writes the plan in MS Project's XML form; task and resource ids serve as unique ids.</summary>
        Friend Sub Write(ByVal File As String)
            Dim Settings As New XmlWriterSettings With {.Indent = True}
            Using Out As XmlWriter = XmlWriter.Create(File, Settings)
                Out.WriteStartElement("Project", Ns)
                Out.WriteElementString("Name", Ns, Name)
                Out.WriteStartElement("Tasks", Ns)
                For Each Item As Task In AllTasks
                    Out.WriteStartElement("Task", Ns)
                    Out.WriteElementString("UID", Ns, Item.ID.ToString())
                    Out.WriteElementString("ID", Ns, Item.ID.ToString())
                    Out.WriteElementString("Name", Ns, Item.Name)
                    Out.WriteElementString("WBS", Ns, Item.WBS)
                    Out.WriteElementString("OutlineLevel", Ns, Item.OutlineLevel.ToString())
                    For Each Field As String In {"Start", "Finish"}
                        Dim Value As Object = If(Field = "Start", Item.Start, Item.Finish)
                        If TypeOf Value Is Date Then Out.WriteElementString(Field, Ns, CDate(Value).ToString("yyyy-MM-dd\THH:mm:ss"))
                    Next
                    If Item.Duration IsNot Nothing Then Out.WriteElementString("Duration", Ns, "PT" & Math.Floor(CDbl(Item.Duration) / 60) & "H" & (CDbl(Item.Duration) Mod 60) & "M0S")
                    Out.WriteElementString("Milestone", Ns, If(Item.Milestone, "1", "0"))
                    Out.WriteElementString("Summary", Ns, If(Item.ID < AllTasks.Count AndAlso AllTasks(Item.ID).OutlineLevel > Item.OutlineLevel, "1", "0"))
                    Out.WriteElementString("PercentComplete", Ns, CInt(Item.PercentComplete).ToString())
                    For Each Field As String In {"ActualStart", "ActualFinish"}
                        Dim Value As Object = If(Field = "ActualStart", Item.ActualStart, Item.ActualFinish)
                        If TypeOf Value Is Date Then Out.WriteElementString(Field, Ns, CDate(Value).ToString("yyyy-MM-dd\THH:mm:ss"))
                    Next
                    For Each Link As TaskDependency In Links.Where(Function(Dependency) Dependency.To Is Item)
                        Out.WriteStartElement("PredecessorLink", Ns)
                        Out.WriteElementString("PredecessorUID", Ns, Link.From.ID.ToString())
                        Out.WriteElementString("Type", Ns, CInt(Link.Type).ToString())
                        Out.WriteEndElement()
                    Next
                    Out.WriteEndElement()
                Next
                Out.WriteEndElement()
                Out.WriteStartElement("Resources", Ns)
                For Each Item As Resource In AllResources
                    Out.WriteStartElement("Resource", Ns)
                    Out.WriteElementString("UID", Ns, Item.ID.ToString())
                    Out.WriteElementString("ID", Ns, Item.ID.ToString())
                    Out.WriteElementString("Name", Ns, Item.Name)
                    Out.WriteEndElement()
                Next
                Out.WriteEndElement()
                Out.WriteStartElement("Assignments", Ns)
                Dim Number As Integer = 0
                For Each Item As Task In AllTasks
                    For Each Person As Resource In Item.Assigned
                        Number += 1
                        Out.WriteStartElement("Assignment", Ns)
                        Out.WriteElementString("UID", Ns, Number.ToString())
                        Out.WriteElementString("TaskUID", Ns, Item.ID.ToString())
                        Out.WriteElementString("ResourceUID", Ns, Person.ID.ToString())
                        Out.WriteEndElement()
                    Next
                Next
                Out.WriteEndElement()
                Out.WriteEndElement()
            End Using
        End Sub

        Friend Sub Show()
            Dim First As Boolean = ShownAt Is Nothing
            If First Then
                Shown += 1
                ShownAt = Path.Combine(Path.GetTempPath(), "Project-" & Process.GetCurrentProcess().Id & "-" & Shown & ".xml")
            End If
            Write(ShownAt)
            If First Then System.Console.WriteLine("MS Project shows the plan " & ShownAt)
        End Sub
    End Class

    Public Class Tasks
        Private ReadOnly Plan As Project

        Friend Sub New(ByVal Plan As Project)
            Me.Plan = Plan
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Plan.AllTasks.Count
            End Get
        End Property

        ''' <summary>The task with the ID Index; ids run from 1 in plan order.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As Task
            Get
                Return Plan.AllTasks(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>Appends a task at the outline level of the task before it.</summary>
        Public Function Add(Optional ByVal Name As Object = "") As Task
            Dim Item As New Task(Plan, Plan.AllTasks.Count + 1)
            Item.Name = CStr(Name)
            Item.OutlineLevel = If(Plan.AllTasks.Count = 0, 1, Plan.AllTasks.Last().OutlineLevel)
            Plan.AllTasks.Add(Item)
            Return Item
        End Function
    End Class

    Public Class Task
        Private ReadOnly Plan As Project
        Friend ReadOnly Assigned As New List(Of Resource)
        Private _Start, _Finish, _ActualStart, _ActualFinish As Object

        Friend Sub New(ByVal Plan As Project, ByVal ID As Integer)
            Me.Plan = Plan
            Me.ID = ID
            _Start = "NA" : _Finish = "NA" : _ActualStart = "NA" : _ActualFinish = "NA"
        End Sub

        Public ReadOnly Property ID As Integer
        Public Property Name As String
        Public Property WBS As String
        Public Property OutlineLevel As Integer
        Public Property Milestone As Object
        Public Property PercentComplete As Object = 0
        ''' <summary>In minutes.</summary>
        Public Property Duration As Object

        ''' <summary>A date, or "NA" when unset; a date given as text is read as a date.</summary>
        Private Shared Function DateOf(ByVal Value As Object) As Object
            Return If(TypeOf Value Is String AndAlso CStr(Value) <> "NA", CDate(Value), Value)
        End Function

        Public Property Start As Object
            Get
                Return _Start
            End Get
            Set(ByVal value As Object)
                ' No scheduling happens here: Finish and Duration keep their values. When Start
                ' changes, Project moves Finish to keep the duration.
                _Start = DateOf(value)
            End Set
        End Property

        Public Property Finish As Object
            Get
                Return _Finish
            End Get
            Set(ByVal value As Object)
                _Finish = DateOf(value)
            End Set
        End Property

        Public Property ActualStart As Object
            Get
                Return _ActualStart
            End Get
            Set(ByVal value As Object)
                _ActualStart = DateOf(value)
            End Set
        End Property

        Public Property ActualFinish As Object
            Get
                Return _ActualFinish
            End Get
            Set(ByVal value As Object)
                _ActualFinish = DateOf(value)
            End Set
        End Property

        ''' <summary>The assigned resources' names, comma-separated.</summary>
        Public ReadOnly Property ResourceNames As String
            Get
                Return String.Join(",", Assigned.Select(Function(Person) Person.Name))
            End Get
        End Property

        Public ReadOnly Property Resources As Resources
            Get
                Return New Resources(Plan, Me)
            End Get
        End Property

        Public ReadOnly Property TaskDependencies As TaskDependencies
            Get
                Return New TaskDependencies(Plan.Links.Where(Function(Link) Link.From Is Me OrElse Link.To Is Me).ToList())
            End Get
        End Property

        ''' <summary>One level deeper, at most one below the task before it.</summary>
        Public Sub OutlineIndent()
            ' Only this task moves here; Project indents a task's subtasks along with it.
            If ID > 1 AndAlso OutlineLevel <= Plan.AllTasks(ID - 2).OutlineLevel Then OutlineLevel += 1
        End Sub

        Public Sub OutlineOutdent()
            ' Subtasks stay where they are, unlike in Project, which outdents them with the task.
            If OutlineLevel > 1 Then OutlineLevel -= 1
        End Sub

        Public Sub LinkPredecessors(ByVal Tasks As Object, Optional ByVal Link As PjTaskLinkType = PjTaskLinkType.pjFinishToStart, Optional ByVal Lag As Object = Nothing)
            ' Lag is ignored, and Tasks must be a single Task. In Project, Lag sets the link's
            ' lag, and Tasks may also be a Tasks collection.
            Plan.Links.Add(New TaskDependency(CType(Tasks, Task), Me, Link))
        End Sub
    End Class

    Public Class Resources
        Private ReadOnly Plan As Project
        Private ReadOnly Owner As Task

        Friend Sub New(ByVal Plan As Project, ByVal Owner As Task)
            Me.Plan = Plan
            Me.Owner = Owner
        End Sub

        Private ReadOnly Property List As List(Of Resource)
            Get
                Return If(Owner Is Nothing, Plan.AllResources, Owner.Assigned)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Resource
            Get
                Return List(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>The plan's resource of that name, made when there is none; a task's collection also assigns it.</summary>
        Public Function Add(Optional ByVal Name As Object = Nothing) As Resource
            Dim Person As Resource = Plan.AllResources.FirstOrDefault(Function(Existing) Existing.Name = CStr(Name))
            If Person Is Nothing Then
                Person = New Resource(Plan.AllResources.Count + 1, CStr(Name))
                Plan.AllResources.Add(Person)
            End If
            If Owner IsNot Nothing AndAlso Not Owner.Assigned.Contains(Person) Then Owner.Assigned.Add(Person)
            Return Person
        End Function
    End Class

    Public Class Resource
        Friend Sub New(ByVal ID As Integer, ByVal Name As String)
            Me.ID = ID
            Me.Name = Name
        End Sub

        Public ReadOnly Property ID As Integer
        Public Property Name As String
    End Class

    Public Class TaskDependencies
        Private ReadOnly List As List(Of TaskDependency)

        Friend Sub New(ByVal List As List(Of TaskDependency))
            Me.List = List
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As TaskDependency
            Get
                Return List(CInt(Index) - 1)
            End Get
        End Property
    End Class

    Public Class TaskDependency
        Friend Sub New(ByVal From As Task, ByVal [To] As Task, ByVal Type As PjTaskLinkType)
            Me.From = From
            Me.To = [To]
            Me.Type = Type
        End Sub

        Public ReadOnly Property From As Task
        Public ReadOnly Property [To] As Task
        Public ReadOnly Property Type As PjTaskLinkType
    End Class

End Namespace
