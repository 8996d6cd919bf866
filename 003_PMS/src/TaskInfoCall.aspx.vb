' Opens the task-location page for an object named in the query string. Page_Load reads ItmClassId
' and ItmObjectId and fetches that object through the SmarTeam session. It stores the object as
' Session("SelectedTask"), which TaskInfo.aspx reads, and then registers a script that opens
' TaskInfo.aspx as a modal dialog.
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Public Class TaskInfoCall
    Inherits System.Web.UI.Page

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    '注意: 以下占位符声明是 Web 窗体设计器所必需的。
    '不要删除或移动它。
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要删除或移动该行。
        InitializeComponent()
    End Sub

#End Region
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面
        Try
            Dim requestcoll As Specialized.NameValueCollection
            Dim iClassId As Integer, lObjectId As Long, SelectedTask As ISmObject
            requestcoll = Request.QueryString
            '得到Window中的ClassId属性值
            iClassId = requestcoll.Get("ItmClassId")
            '得到Window中的ObjectId属性值
            lObjectId = requestcoll.Get("ItmObjectId")
            '得到Session实例
            Dim iSmSession As ISmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession
            '得到ISmObject对象实例
            SelectedTask = iSmSession.ObjectStore.RetrieveObject(iClassId, lObjectId)
            ' When no object is found, nothing is stored and no dialog opens.
            If Not SelectedTask Is Nothing Then
                Session("SelectedTask") = SelectedTask
                ' The session value must be set before the dialog loads, because TaskInfo reads it
                ' on its first request.
                RegisterStartupScript("SmScript", "<script language='javascript'>window.showModalDialog('TaskInfo.aspx',window,'status:no;dialogWidth:656px;dialogHeight:407px;dialogHide:true;help:no;scroll:no');</script>")
            End If
        Catch Ex As Exception
            SmShowAlert(Page, Ex, False)
        End Try
    End Sub

End Class
