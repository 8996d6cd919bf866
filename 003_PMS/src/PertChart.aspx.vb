Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.SystemConfiguration
Imports DS.Solution.Common

''' <summary>
''' Renders a page that shows a project's PERT chart as an image. Page_Load turns off caching and
''' checks the user's license. It then reads the class and object IDs and the chart size from the
''' query string, retrieves the object and checks that the user may view it. Finally it emits an img
''' tag that points to Images.aspx. Any failure along this path is shown as an alert. PertClass
''' holds node, activity and connector types: Forward and Backward push values along connectors
''' through the network, and SetPosition assigns grid coordinates to the nodes.
''' </summary>
Public Class WebForm1
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label
    Protected WithEvents LiteralPert As System.Web.UI.WebControls.Literal

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

#Region "Variables"
    Protected SmSession As ISmSession
    Private MyNlsUtility As NlsUtility
    Private NLSString As String
#End Region

#Region " Private Sub Page_Load "

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' These headers make browsers refetch the page instead of showing a cached copy, so
            ' the license and permission checks run on each visit.
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")


            Dim Width As Integer = 0
            Dim Height As Integer = 0
            Dim ClassID As Short = 0
            Dim ObjectID As Integer = 0

            MyNlsUtility = New NlsUtility
            Dim MyLC As LC, IsItOkStr As String

            MyLC = New LC
            SmSession = SessionUtility.SmSession

            'added 2006.12.13 to prohibit unauthorized user to use
            IsItOkStr = MyLC.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)

            ' Any returned string other than this exact token counts as a failure, and that string
            ' is appended to the message.
            If IsItOkStr <> "iTiSoK" Then
                Throw New Exception(MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLLICENSE", "It is faild to get license.") & " : " & IsItOkStr)
            End If
            'end

            ClassID = Request.QueryString("cid")
            ' The implicit conversion turns a missing parameter (Nothing) into 0, while a
            ' non-numeric value throws and ends up in the Catch below.
            ObjectID = Request.QueryString("oid")
            Width = Request.QueryString("Width")
            Height = Request.QueryString("Height")

            Dim NavLink As String = Request.QueryString("nb")

            Dim MyObject As Object = SmSession.ObjectStore.RetrieveObject(ClassID, ObjectID)
            If MyObject Is Nothing Then Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "COMMON.MSG1", "Can't retrieve object."))

            If Not MyPMSModule.CheckAuthorization(SmSession, DirectCast(MyObject, SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject), "View") Then _
              Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))

            ' If either dimension is zero, for example because it was left out of the URL, both
            ' are replaced so a half-specified size is never used.
            If Width = 0 Or Height = 0 Then
                Width = 800
                Height = 600
            End If

            lblPageSubject.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLPERTCHART", "Project PERT Report")
            ' NavLink comes from the query string, so it is HTML-encoded before being joined to
            ' the subject with an encoded '>'.
            lblPageNav.Text = Server.HtmlEncode(NavLink) & "&gt;" & lblPageSubject.Text

            Dim MyRandom As Random
            MyRandom = New Random
            ' The image gets Width-6 by Height-127, so the 800x600 default becomes 794x473; du is
            ' a random 0 to 9999 value that makes each URL differ so the image is not served from
            ' cache.
            LiteralPert.Text = "<img src='/WebEditor/PMS/Images.aspx?Type=PERT&cid=" & CStr(ClassID) & "&oid=" & CStr(ObjectID) & "&Width=" & CStr(Width - 6) & "&Height=" & CStr(Height - 106 - 21) & "&du=" & CStr(MyRandom.Next(10000)) & "'></image>"

        Catch ex As Exception
            ' Every exception from the license, retrieval, authorization and rendering steps ends
            ' here, and the page still renders with the alert.
            SmShowAlert(Page, ex, False)
        End Try
    End Sub

#End Region


End Class

Public Class PertClass
    ''' <summary>
    ''' Compare reads Node.Depth late-bound, so the sorted items must be connectors; the higher
    ''' depth sorts first, so depths 3 and 1 return -1 and 3 comes first.
    ''' </summary>
    Protected Class PertNodeCompare
        Implements System.Collections.IComparer
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            If x.Node.Depth = y.Node.Depth Then
                Return 0
            Else
                If x.Node.Depth < y.Node.Depth Then
                    Return 1
                Else
                    Return (-1)
                End If
            End If
        End Function
    End Class

    Public Class PertActivity
        Public ClassID As Integer
        Public ObjectID As Integer
        Public Name As String
        Public WBSCode As String
        Public Duration As Short

        Public ChildNode As PertNode
        Public ParentNode As PertNode
    End Class

    Public Class PertNode
        Public Depth As Short
        Public Name As String
        Public ES As Integer
        Public LF As Integer
        Public PosX As Short
        Public PosY As Short
        Public Children As System.Collections.ArrayList
        Public Parents As System.Collections.ArrayList

        ''' <summary>
        ''' Forward raises ES to the largest parent ES plus activity Duration, then recurses into
        ''' every child; for parents (ES 2, Duration 3) and (ES 4, Duration 0), MaxES is 5.
        ''' </summary>
        Public Function Forward() As Integer
            Dim MaxES As Integer
            MaxES = 0
            Dim MinLF As Integer
            MinLF = System.Int32.MaxValue
            Dim MyConnector As PertConnector


            For Each MyConnector In Parents
                If MaxES < (MyConnector.Node.ES + MyConnector.Activity.Duration) Then
                    MaxES = MyConnector.Node.ES + MyConnector.Activity.Duration
                End If
            Next
            ' ES only ever grows, so a node reached by several paths keeps the largest value, and
            ' its LF is reset to Int32.MaxValue for Backward to lower again.
            If ES < MaxES Then
                ES = MaxES
                LF = System.Int32.MaxValue
            End If
            ' A node with no children closes a chain, and its LF is seeded equal to its ES as the
            ' starting point for Backward.
            If Children.Count = 0 Then
                LF = ES
            Else
                Dim i As Integer
                Dim ChildResult As Integer
                For Each MyConnector In Children
                    i = 0
                    ChildResult = MyConnector.Node.Forward
                Next
            End If
        End Function

        ''' <summary>
        ''' Backward lowers LF to the smallest child LF minus Duration, raises Depth to at least
        ''' PreviousDepth+1 and recurses into parents; children with (LF 10, Duration 4) and (LF 8,
        ''' Duration 1) give 6, and with no children LF is unchanged.
        ''' </summary>
        Public Function Backward(ByVal PreviousDepth As Integer) As Integer
            Dim MinLF As Integer
            MinLF = System.Int32.MaxValue
            Dim MiniLF As Integer
            MiniLF = 0
            Dim MyConnector As PertConnector
            For Each MyConnector In Children
                If MinLF > (MyConnector.Node.LF - MyConnector.Activity.Duration) Then
                    MinLF = MyConnector.Node.LF - MyConnector.Activity.Duration
                End If
            Next
            If LF > MinLF Then
                LF = MinLF
            End If
            If Depth < (PreviousDepth + 1) Then
                Depth = PreviousDepth + 1
            End If
            ' The count is used as a Boolean, so any nonzero number of parents recurses.
            If Parents.Count Then
                Dim i As Integer
                Dim ParentResult As Integer
                For Each MyConnector In Parents
                    i = 0
                    ParentResult = MyConnector.Node.Backward(PreviousDepth + 1)
                Next
            End If
        End Function

        ''' <summary>
        ''' SetPosition places this node at the given coordinates, then visits the children deepest
        ''' first, recursing only into those still at (0,0), which counts as unplaced, and returns
        ''' the last row its subtree used.
        ''' </summary>
        Public Function SetPosition(ByVal PreviousPosX As Integer, ByVal PreviousPosY As Integer) As Integer
            Dim nc As New PertNodeCompare
            Dim PreLogPosY As Integer
            PreLogPosY = PreviousPosY
            Me.PosX = PreviousPosX
            Me.PosY = PreviousPosY
            Children.Sort(nc)
            Dim i As Integer
            i = 0
            Dim MyConnector As PertConnector
            For Each MyConnector In Me.Children

                If (MyConnector.Node.PosX = 0 And MyConnector.Node.PosY = 0) Then
                    If (i = 0) Then
                        PreLogPosY = MyConnector.Node.SetPosition(Me.PosX + 1, PreLogPosY)
                    Else
                        ' Each later child starts one row below the row returned by the previous
                        ' subtree, so if the first child's subtree ends on row 2, the next child
                        ' starts on row 3.
                        PreLogPosY = MyConnector.Node.SetPosition(Me.PosX + 1, PreLogPosY + 1)
                    End If
                End If
                i = i + 1
            Next
            Return (PreLogPosY)
        End Function
    End Class

    ''' <summary>
    ''' A connector pairs a neighbour node with the activity between them: in Parents its Node is
    ''' the predecessor, and in Children it is the successor.
    ''' </summary>
    Public Class PertConnector
        Public Node As PertNode
        Public Activity As PertActivity

        Sub New(ByRef NewPertNode As PertNode, ByRef NewPertActivity As PertActivity)
            Node = NewPertNode
            Activity = NewPertActivity
        End Sub
    End Class

End Class
