' Three server-side hook handlers work on the session and record lists passed in by the host, and
' share no state of their own. After a project update, the project's name is copied onto its
' schedule object. After documents are retrieved, records whose CN_SECURITY attribute is true are
' removed from the list. At login, the name of the current user's first global group is stored in
' session global data under GROUP_ROLE. Logical attribute names are translated with GetRealName
' before use.
Imports System
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmartServerHook
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.SystemConfiguration


Module Project

    Public Function After_Update_Pjt(ByVal SmSession As ISmSession, ByVal ClassId As Integer, _
        ByVal Operation As ISmOperation, ByVal Stage As HookStageEnum, ByVal Str As String, _
        ByVal FirstPar As SmRecordList, ByVal SecondPar As SmRecordList, ByVal ThirdPar As SmRecordList) _
         As ErrorCodeEnum
        Dim ProjObj As ISmObject
        ' Record 0 of FirstPar identifies the updated project, and Retrieve then loads its stored
        ' attribute values into ProjObj.
        ProjObj = SmSession.ObjectStore.ObjectFromData(FirstPar.GetRecord(0), True)
        ProjObj.Retrieve()
        Dim Behavior As ISmBehavior

        ' The schedule save below uses this clone: confirmations are answered No, the
        ' authorization check is off, and scripts are not invoked.
        Behavior = SmSession.ObjectStore.DefaultBehavior.Clone
        Behavior.ConfirmOperations = ConfirmOperationEnum.AnswerNo
        Behavior.CheckAuthorization = False
        Behavior.InvokeScripts = False

        Dim ScheduleObject As ISmObject

        ' If the update's record list has no project-name column, the function returns ssOK and
        ' the schedule is left unchanged.
        If Not FirstPar.Headers.HeaderExists(GetRealName(SmSession, "PRJ_NAME")) Then
            After_Update_Pjt = ErrorCodeEnum.ssOK
            Exit Function
        End If
        Dim ProjectName As String
        ProjectName = ProjObj.Data.Value(GetRealName(SmSession, "PRJ_NAME"))

        ' GetProjectSchedule fills ScheduleObject, which is used only when it returns ERR_NONE.
        ' The schedule's PMS_NAME is then set to the project's PRJ_NAME and saved with the
        ' restricted Behavior.
        If GetProjectSchedule(SmSession, ScheduleObject, ProjObj) = ERR_NONE Then
            ScheduleObject.Retrieve()
            ScheduleObject.Data.Value(GetRealName(SmSession, "PMS_NAME")) = ProjObj.Data.Value(GetRealName(SmSession, "PRJ_NAME"))
            ScheduleObject.UpdateEx(Behavior)
        End If
        After_Update_Pjt = ErrorCodeEnum.ssOK
    End Function

    Public Function After_DocsRetrieve(ByVal SmSession As ISmSession, ByVal ClassId As Integer, _
        ByVal Operation As ISmOperation, ByVal Stage As HookStageEnum, ByVal Str As String, _
        ByVal FirstPar As SmRecordList, ByVal SecondPar As SmRecordList, ByVal ThirdPar As SmRecordList) _
         As ErrorCodeEnum
        Dim i As Integer
        Dim isSecurity As Boolean
        Dim spos As Integer = 0
        Dim PartRecords As Object
        ' PartRecords gets FirstPar's headers and starts empty. spos starts at 0 and is passed to
        ' CloneHeaders, and the column copy below begins at whatever index spos then holds.
        PartRecords = FirstPar.CloneHeaders(spos)

        For i = 0 To FirstPar.RecordCount - 1
            Dim LineObject As ISmObject
            ' The header checks run in a fixed order: 1., 5., S., 376., 841., 979., then the
            ' unprefixed CLASS_ID/OBJECT_ID. The first prefix found decides which columns identify
            ' each record's object.
            If FirstPar.Headers.HeaderExists("1.CLASS_ID") Then
                LineObject = SmSession.ObjectStore.RetrieveObject(FirstPar.Value("1.CLASS_ID", i), FirstPar.Value("1.OBJECT_ID", i))
                LineObject.Retrieve()
                isSecurity = LineObject.Data.ValueAsBoolean("CN_SECURITY")
            ElseIf FirstPar.Headers.HeaderExists("5.CLASS_ID") Then
                LineObject = SmSession.ObjectStore.RetrieveObject(FirstPar.Value("5.CLASS_ID", i), FirstPar.Value("5.OBJECT_ID", i))
                LineObject.Retrieve()
                isSecurity = LineObject.Data.ValueAsBoolean("CN_SECURITY")
            ElseIf FirstPar.Headers.HeaderExists("S.CLASS_ID") Then
                LineObject = SmSession.ObjectStore.RetrieveObject(FirstPar.Value("S.CLASS_ID", i), FirstPar.Value("S.OBJECT_ID", i))
                LineObject.Retrieve()
                isSecurity = LineObject.Data.ValueAsBoolean("CN_SECURITY")
            ElseIf FirstPar.Headers.HeaderExists("376.CLASS_ID") Then
                LineObject = SmSession.ObjectStore.RetrieveObject(FirstPar.Value("376.CLASS_ID", i), FirstPar.Value("376.OBJECT_ID", i))
                LineObject.Retrieve()

                isSecurity = LineObject.Data.ValueAsBoolean("CN_SECURITY")
            ElseIf FirstPar.Headers.HeaderExists("841.CLASS_ID") Then
                LineObject = SmSession.ObjectStore.RetrieveObject(FirstPar.Value("841.CLASS_ID", i), FirstPar.Value("841.OBJECT_ID", i))
                LineObject.Retrieve()

                isSecurity = LineObject.Data.ValueAsBoolean("CN_SECURITY")
            ElseIf FirstPar.Headers.HeaderExists("979.CLASS_ID") Then
                LineObject = SmSession.ObjectStore.RetrieveObject(FirstPar.Value("979.CLASS_ID", i), FirstPar.Value("979.OBJECT_ID", i))
                LineObject.Retrieve()

                isSecurity = LineObject.Data.ValueAsBoolean("CN_SECURITY")
            Else
                LineObject = SmSession.ObjectStore.RetrieveObject(FirstPar.Value("CLASS_ID", i), FirstPar.Value("OBJECT_ID", i))
                LineObject.Retrieve()
                isSecurity = LineObject.Data.ValueAsBoolean("CN_SECURITY")
            End If
            ' Only the records of documents not marked as security documents are kept.
            If Not isSecurity Then
                ' Rows are appended in their original order. For example, with three records where
                ' only the second is secure, PartRecords ends with two rows holding records 0 and
                ' 2.
                Dim row As Integer = PartRecords.AddRecord()
                For j As Integer = spos To FirstPar.Headers.Count - 1
                    PartRecords.Value(FirstPar.Headers(j).Name, row) = FirstPar.Value(FirstPar.Headers(j).Name, i)
                Next
            End If
        Next

        ' FirstPar is passed by value, so the kept records are copied into the list it names.
        FirstPar.Copy(PartRecords)

    End Function

    Public Function After_OnLogin(ByVal SmSession As ISmSession, ByVal ClassId As Integer, _
        ByVal Operation As ISmOperation, ByVal Stage As HookStageEnum, ByVal Str As String, _
        ByVal FirstPar As SmRecordList, ByVal SecondPar As SmRecordList, ByVal ThirdPar As SmRecordList) _
         As ErrorCodeEnum
        ' GROUP_ROLE is set to the string "NULL" first, so each early exit below leaves that value
        ' in place.
        SmSession.Engine.GlobalData.Value("GROUP_ROLE") = "NULL"
        Dim tUsers As ISmUsers = SmSession.SmSecurity.GetAllUsers
        ' If no users are returned, the user lookup below cannot run, so the function exits.
        If tUsers.Count < 1 Then
            SmSession.Engine.GlobalData.Value("GROUP_ROLE") = "NULL"
            Exit Function
        End If
        ' The current session user is located in the full user list by the session's user id.
        Dim iUser = tUsers.IndexOfById(SmSession.UserMetaInfo.UserId)
        Dim currUser As ISmUser = tUsers.Item(iUser)

        Dim myGroups As ISmGroups = currUser.GetGlobalGroups
        ' With fewer than two global groups the value stays "NULL". With two or more, only the
        ' first group's name is stored: groups A and B give "A", while A alone gives "NULL".
        If myGroups.Count < 2 Then
            SmSession.Engine.GlobalData.Value("GROUP_ROLE") = "NULL"
            Exit Function
        End If

        SmSession.Engine.GlobalData.Value("GROUP_ROLE") = myGroups.Item(0).Name
    End Function
    
End Module
