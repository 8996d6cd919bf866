Imports System
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Interop.SmarTeam.SmartServerHook
''' <summary>
''' Hook entry points registered with SmarTeam. Each method only forwards its arguments to a handler
''' class and returns that handler's ErrorCodeEnum unchanged, so the business rules live in the
''' handlers, not here.
''' </summary>
Public Class Functions

#Region "Auto"


    ''' <summary>
    ''' All hooks with this eight-argument signature pass the session, class id, operation, stage,
    ''' string and three record lists to the handler in the same order. Because the arguments are
    ''' positional, reordering them here would hand the handler the wrong values even though each is
    ''' named. The handler's result is returned without being checked.
    ''' </summary>
    <CLSCompliant(False)> Public Function Before_Add_PMS(ByVal Session As ISmSession, ByVal ClassId As Integer, ByVal Operation As ISmOperation, ByVal Stage As HookStageEnum, ByVal Str As String, ByVal FirstPar As SmRecordList, ByVal SecondPar As SmRecordList, ByVal ThirdPar As SmRecordList) As ErrorCodeEnum
        ' The Try covers only the forwarding call, so every exception the handler throws, at any
        ' depth, reaches the Catch below.
        Try
            ' Before_Add_PMS and After_Add_PMS both route to PMS and run at different stages of
            ' the same add operation. Neither wrapper keeps state between the two calls.
            Return PMS.Before_Add_PMS(Session, ClassId, Operation, Stage, Str, FirstPar, SecondPar, ThirdPar)
        Catch ex As Exception
            ' The caught exception is replaced by a new one that holds only its message, wrapped
            ' in red bold HTML with blank lines around it, because the message is shown to the
            ' user as HTML. The type, stack trace and inner exception are not carried over. Every
            ' hook below repeats this wrapping; keep them identical so users see one message
            ' style.
            Throw New Exception("<br><br><br><font color='#ff0000'><b>" & ex.Message & "</b></font><br><br><br>")
        End Try
    End Function

    <CLSCompliant(False)> Public Function After_Add_PMS(ByVal Session As ISmSession, ByVal ClassId As Integer, ByVal Operation As ISmOperation, ByVal Stage As HookStageEnum, ByVal Str As String, ByVal FirstPar As SmRecordList, ByVal SecondPar As SmRecordList, ByVal ThirdPar As SmRecordList) As ErrorCodeEnum
        Try
            ' The handler's method name matches this wrapper's name, which is how each entry is
            ' paired with its handler throughout the class.
            Return PMS.After_Add_PMS(Session, ClassId, Operation, Stage, Str, FirstPar, SecondPar, ThirdPar)
        Catch ex As Exception
            ' For example, a handler message "Name is required" becomes "<br><br><br><font
            ' color='#ff0000'><b>Name is required</b></font><br><br><br>". The original exception
            ' is not set as an inner exception, so only that text survives.
            Throw New Exception("<br><br><br><font color='#ff0000'><b>" & ex.Message & "</b></font><br><br><br>")
        End Try
    End Function

    ''' <summary>
    ''' Updates to PMS records are checked before the update. The after-update handling for
    ''' projects, tasks and schedules is split across the hooks that follow.
    ''' </summary>
    <CLSCompliant(False)> Public Function Before_Update_PMS(ByVal Session As ISmSession, ByVal ClassId As Integer, ByVal Operation As ISmOperation, ByVal Stage As HookStageEnum, ByVal Str As String, ByVal FirstPar As SmRecordList, ByVal SecondPar As SmRecordList, ByVal ThirdPar As SmRecordList) As ErrorCodeEnum
        Try
            Return PMS.Before_Update_PMS(Session, ClassId, Operation, Stage, Str, FirstPar, SecondPar, ThirdPar)
        Catch ex As Exception
            Throw New Exception("<br><br><br><font color='#ff0000'><b>" & ex.Message & "</b></font><br><br><br>")
        End Try
    End Function

    ''' <summary>
    ''' This name abbreviates "Project" and differs from the other update hooks. A public method's
    ''' name is what registration refers to, so renaming it here would break that link.
    ''' </summary>
    <CLSCompliant(False)> Public Function After_Update_Pjt(ByVal Session As ISmSession, ByVal ClassId As Integer, ByVal Operation As ISmOperation, ByVal Stage As HookStageEnum, ByVal Str As String, ByVal FirstPar As SmRecordList, ByVal SecondPar As SmRecordList, ByVal ThirdPar As SmRecordList) As ErrorCodeEnum
        Try
            ' Project updates go to the Project class rather than PMS, unlike the other update
            ' hooks.
            Return Project.After_Update_Pjt(Session, ClassId, Operation, Stage, Str, FirstPar, SecondPar, ThirdPar)
        Catch ex As Exception
            Throw New Exception("<br><br><br><font color='#ff0000'><b>" & ex.Message & "</b></font><br><br><br>")
        End Try
    End Function

    ''' <summary>
    ''' Task updates are handled by PMS, not by a class of their own. The same holds for schedule
    ''' updates below.
    ''' </summary>
    <CLSCompliant(False)> Public Function After_Update_Task(ByVal Session As ISmSession, ByVal ClassId As Integer, ByVal Operation As ISmOperation, ByVal Stage As HookStageEnum, ByVal Str As String, ByVal FirstPar As SmRecordList, ByVal SecondPar As SmRecordList, ByVal ThirdPar As SmRecordList) As ErrorCodeEnum
        Try
            Return PMS.After_Update_Task(Session, ClassId, Operation, Stage, Str, FirstPar, SecondPar, ThirdPar)
        Catch ex As Exception
            Throw New Exception("<br><br><br><font color='#ff0000'><b>" & ex.Message & "</b></font><br><br><br>")
        End Try
    End Function

    ''' <summary>
    ''' This hook has the same shape as After_Update_Task. Only the handler method differs.
    ''' </summary>
    <CLSCompliant(False)> Public Function After_Update_Schedule(ByVal Session As ISmSession, ByVal ClassId As Integer, ByVal Operation As ISmOperation, ByVal Stage As HookStageEnum, ByVal Str As String, ByVal FirstPar As SmRecordList, ByVal SecondPar As SmRecordList, ByVal ThirdPar As SmRecordList) As ErrorCodeEnum
        Try
            Return PMS.After_Update_Schedule(Session, ClassId, Operation, Stage, Str, FirstPar, SecondPar, ThirdPar)
        Catch ex As Exception
            Throw New Exception("<br><br><br><font color='#ff0000'><b>" & ex.Message & "</b></font><br><br><br>")
        End Try
    End Function

    ''' <summary>
    ''' This hook replaces the delete operation instead of wrapping it, so whatever
    ''' PMS.Instead_Delete_PMS does or returns is the whole of the delete on this path. Nothing in
    ''' this class adds to it.
    ''' </summary>
    <CLSCompliant(False)> Public Function Instead_Delete_PMS(ByVal Session As ISmSession, ByVal ClassId As Integer, ByVal Operation As ISmOperation, ByVal Stage As HookStageEnum, ByVal Str As String, ByVal FirstPar As SmRecordList, ByVal SecondPar As SmRecordList, ByVal ThirdPar As SmRecordList) As ErrorCodeEnum
        Try
            Return PMS.Instead_Delete_PMS(Session, ClassId, Operation, Stage, Str, FirstPar, SecondPar, ThirdPar)
        Catch ex As Exception
            Throw New Exception("<br><br><br><font color='#ff0000'><b>" & ex.Message & "</b></font><br><br><br>")
        End Try
    End Function

    ''' <summary>
    ''' Lifecycle transitions of PMS records go through this pair, one before and one after the
    ''' change.
    ''' </summary>
    <CLSCompliant(False)> Public Function Before_Lifecycle_PMS(ByVal Session As ISmSession, ByVal ClassId As Integer, ByVal Operation As ISmOperation, ByVal Stage As HookStageEnum, ByVal Str As String, ByVal FirstPar As SmRecordList, ByVal SecondPar As SmRecordList, ByVal ThirdPar As SmRecordList) As ErrorCodeEnum
        Try
            Return PMS.Before_Lifecycle_PMS(Session, ClassId, Operation, Stage, Str, FirstPar, SecondPar, ThirdPar)
        Catch ex As Exception
            Throw New Exception("<br><br><br><font color='#ff0000'><b>" & ex.Message & "</b></font><br><br><br>")
        End Try
    End Function

    ''' <summary>
    ''' The casing "LifeCycle" differs from "Lifecycle" above. VB identifiers are case-insensitive,
    ''' so the call resolves to the handler regardless of case.
    ''' </summary>
    <CLSCompliant(False)> Public Function After_LifeCycle_PMS(ByVal Session As ISmSession, ByVal ClassId As Integer, ByVal Operation As ISmOperation, ByVal Stage As HookStageEnum, ByVal Str As String, ByVal FirstPar As SmRecordList, ByVal SecondPar As SmRecordList, ByVal ThirdPar As SmRecordList) As ErrorCodeEnum
        Try
            Return PMS.After_LifeCycle_PMS(Session, ClassId, Operation, Stage, Str, FirstPar, SecondPar, ThirdPar)
        Catch ex As Exception
            Throw New Exception("<br><br><br><font color='#ff0000'><b>" & ex.Message & "</b></font><br><br><br>")
        End Try
    End Function
#Region "Update Task"
    ''' <summary>
    ''' The tree hooks name the session parameter SmSession rather than Session. The type and
    ''' position are unchanged, so the value is forwarded exactly as in the hooks above.
    ''' </summary>
    <CLSCompliant(False)> Public Function Before_Add_PMSTree(ByVal SmSession As ISmSession, ByVal ClassId As Integer, ByVal Operation As ISmOperation, ByVal Stage As HookStageEnum, ByVal Str As String, ByVal FirstPar As SmRecordList, ByVal SecondPar As SmRecordList, ByVal ThirdPar As SmRecordList) As ErrorCodeEnum
        Try
            Return PMS.Before_Add_PMSTree(SmSession, ClassId, Operation, Stage, Str, FirstPar, SecondPar, ThirdPar)
        Catch ex As Exception
            Throw New Exception("<br><br><br><font color='#ff0000'><b>" & ex.Message & "</b></font><br><br><br>")
        End Try
    End Function
    ''' <summary>
    ''' This hook pairs with Before_Add_PMSTree. Like every wrapper here, it passes the record lists
    ''' on without reading or copying their contents.
    ''' </summary>
    <CLSCompliant(False)> Public Function After_Add_PMSTree(ByVal SmSession As ISmSession, ByVal ClassId As Integer, ByVal Operation As ISmOperation, ByVal Stage As HookStageEnum, ByVal Str As String, ByVal FirstPar As SmRecordList, ByVal SecondPar As SmRecordList, ByVal ThirdPar As SmRecordList) As ErrorCodeEnum
        Try
            Return PMS.After_Add_PMSTree(SmSession, ClassId, Operation, Stage, Str, FirstPar, SecondPar, ThirdPar)
        Catch ex As Exception
            Throw New Exception("<br><br><br><font color='#ff0000'><b>" & ex.Message & "</b></font><br><br><br>")
        End Try
    End Function

    ''' <summary>
    ''' The tree delete hooks wrap the operation before and after it runs, unlike PMS records, whose
    ''' delete goes through Instead_Delete_PMS.
    ''' </summary>
    <CLSCompliant(False)> Public Function Before_Delete_PMSTree(ByVal SmSession As ISmSession, ByVal ClassId As Integer, ByVal Operation As ISmOperation, ByVal Stage As HookStageEnum, ByVal Str As String, ByVal FirstPar As SmRecordList, ByVal SecondPar As SmRecordList, ByVal ThirdPar As SmRecordList) As ErrorCodeEnum
        Try
            Return PMS.Before_Delete_PMSTree(SmSession, ClassId, Operation, Stage, Str, FirstPar, SecondPar, ThirdPar)
        Catch ex As Exception
            Throw New Exception("<br><br><br><font color='#ff0000'><b>" & ex.Message & "</b></font><br><br><br>")
        End Try
    End Function

    ''' <summary>
    ''' The after-delete step is forwarded on its own. It does not depend on what
    ''' Before_Delete_PMSTree returned.
    ''' </summary>
    <CLSCompliant(False)> Public Function After_Delete_PMSTree(ByVal SmSession As ISmSession, ByVal ClassId As Integer, ByVal Operation As ISmOperation, ByVal Stage As HookStageEnum, ByVal Str As String, ByVal FirstPar As SmRecordList, ByVal SecondPar As SmRecordList, ByVal ThirdPar As SmRecordList) As ErrorCodeEnum
        Try
            Return PMS.After_Delete_PMSTree(SmSession, ClassId, Operation, Stage, Str, FirstPar, SecondPar, ThirdPar)
        Catch ex As Exception
            Throw New Exception("<br><br><br><font color='#ff0000'><b>" & ex.Message & "</b></font><br><br><br>")
        End Try
    End Function

    ''' <summary>
    ''' This is the full-signature entry for document release. ClassId, Operation and Stage are
    ''' forwarded as received here.
    ''' </summary>
    <CLSCompliant(False)> Public Function After_Release_Doc(ByVal SmSession As ISmSession, ByVal ClassId As Integer, ByVal Operation As ISmOperation, ByVal Stage As HookStageEnum, ByVal Str As String, ByVal FirstPar As SmRecordList, ByVal SecondPar As SmRecordList, ByVal ThirdPar As SmRecordList) As ErrorCodeEnum
        Try
            ' Document release events are handled by the Document class. SPW_After_Release_Doc
            ' below calls the same handler.
            Return Document.After_Release_Doc(SmSession, ClassId, Operation, Stage, Str, FirstPar, SecondPar, ThirdPar)
        Catch ex As Exception
            Throw New Exception("<br><br><br><font color='#ff0000'><b>" & ex.Message & "</b></font><br><br><br>")
        End Try
    End Function

    ''' <summary>
    ''' A second entry to the document release handler with a different signature. Its arguments are
    ''' ByRef and its result is returned as Integer instead of ErrorCodeEnum.
    ''' </summary>
    <CLSCompliant(False)> Public Function SPW_After_Release_Doc(ByRef SmSession As ISmSession, ByVal Str As String, ByRef FirstPar As SmRecordList, _
                               ByRef SecondPar As SmRecordList, ByRef ThirdPar As SmRecordList) As Integer
        ' Whatever the handler returns is passed back as this method's Integer result. Because the
        ' parameters are ByRef, a handler that also takes them ByRef and reassigns them would
        ' change the caller's references. This wrapper never reassigns them itself.
        Try
            ' This signature has no class id, operation or stage, so Nothing is passed for them.
            ' ClassId and Stage arrive as 0 and Operation as Nothing. On this path
            ' Document.After_Release_Doc works correctly only as far as it does not rely on those
            ' three values.
            Return Document.After_Release_Doc(SmSession, Nothing, Nothing, Nothing, Str, FirstPar, SecondPar, ThirdPar)
        Catch ex As Exception
            ' Unlike the other hooks, the message is rethrown without the HTML wrapping.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Document retrieval is forwarded to Project rather than Document, even though the release
    ''' hooks use Document.
    ''' </summary>
    <CLSCompliant(False)> Public Function After_DocsRetrieve(ByVal SmSession As ISmSession, ByVal ClassId As Integer, ByVal Operation As ISmOperation, ByVal Stage As HookStageEnum, ByVal Str As String, ByVal FirstPar As SmRecordList, ByVal SecondPar As SmRecordList, ByVal ThirdPar As SmRecordList) As ErrorCodeEnum
        ' The Try/Catch here follows the same pattern as the PMS hooks. A failure during retrieval
        ' reaches the user as the red HTML message.
        Try
            Return Project.After_DocsRetrieve(SmSession, ClassId, Operation, Stage, Str, FirstPar, SecondPar, ThirdPar)
        Catch ex As Exception
            Throw New Exception("<br><br><br><font color='#ff0000'><b>" & ex.Message & "</b></font><br><br><br>")
        End Try
    End Function


    ''' <summary>
    ''' The login hook also routes to Project. Any exception from it is shown to the user with the
    ''' same HTML wrapping.
    ''' </summary>
    <CLSCompliant(False)> Public Function After_OnLogin(ByVal SmSession As ISmSession, ByVal ClassId As Integer, ByVal Operation As ISmOperation, ByVal Stage As HookStageEnum, ByVal Str As String, ByVal FirstPar As SmRecordList, ByVal SecondPar As SmRecordList, ByVal ThirdPar As SmRecordList) As ErrorCodeEnum
        Try
            Return Project.After_OnLogin(SmSession, ClassId, Operation, Stage, Str, FirstPar, SecondPar, ThirdPar)
        Catch ex As Exception
            Throw New Exception("<br><br><br><font color='#ff0000'><b>" & ex.Message & "</b></font><br><br><br>")
        End Try
    End Function

    ''' <summary>
    ''' The workflow hooks take flow session, process, node and response objects instead of record
    ''' lists. There is no Try block here, so any exception from the handler would pass to the
    ''' caller as it is, without the HTML wrapping.
    ''' </summary>
    <CLSCompliant(False)> Public Function OnSendBefore(ByVal FlowSession As SmarTeam.Std.Interop.SmarTeam.SmartFlow.SmFlowSession, ByVal FlowProcess As SmarTeam.Std.Interop.SmarTeam.SmartFlow.SmFlowProcess, ByVal Node As SmarTeam.Std.Interop.SmarTeam.SmartFlow.SmNode, ByVal Response As SmarTeam.Std.Interop.SmarTeam.SmartFlow.SmResponse) As ErrorCodeEnum
        ' Workflow's hooks catch their own errors and answer SM_ERROR.
        Return Workflow.OnSendBefore(FlowSession, FlowProcess, Node, Response)
    End Function

    ''' <summary>
    ''' This hook is the after-send partner of OnSendBefore. It has the same signature and the same
    ''' direct return of the Workflow handler's result.
    ''' </summary>
    <CLSCompliant(False)> Public Function OnSendAfter(ByVal FlowSession As SmarTeam.Std.Interop.SmarTeam.SmartFlow.SmFlowSession, ByVal FlowProcess As SmarTeam.Std.Interop.SmarTeam.SmartFlow.SmFlowProcess, ByVal Node As SmarTeam.Std.Interop.SmarTeam.SmartFlow.SmNode, ByVal Response As SmarTeam.Std.Interop.SmarTeam.SmartFlow.SmResponse) As ErrorCodeEnum
        ' Workflow's hooks catch their own errors and answer SM_ERROR.
        Return Workflow.OnSendAfter(FlowSession, FlowProcess, Node, Response)
    End Function

#End Region
#End Region

End Class
