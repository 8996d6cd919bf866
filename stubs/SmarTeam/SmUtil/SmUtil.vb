' Stand-in for SmarTeam's session utilities (SmUtil): operation checks and the life-cycle steps
' check-in and approve, which set the object's STATE to the state of that name (table state). Check-in first takes
' the object's file (FILE_NAME in the folder DIRECTORY) into the vault, the folder Vault/<OBJECT_ID> in the home
' directory, and points DIRECTORY there.
Imports System.IO
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList

Namespace SmarTeam.Std.Interop.SmarTeam.SmUtil

    Public Enum SmUpdatingTypeEnum
        Upd_Normal = 0
    End Enum

    Partial Public Class ISmSessionUtil
        Private ReadOnly Session As ISmSession

        Friend Sub New(ByVal session As ISmSession)
            Me.Session = session
        End Sub

        Public Function OperationAllowedOnObject(ByVal obj As ISmObject, ByVal operation As ISmOperation) As Boolean
            Return operation IsNot Nothing AndAlso Session.SmSecurity.IsOperationAllowed(operation.Id, obj)
        End Function

        Public Sub CheckIn(ByVal obj As ISmObject, ByVal report As ISmRecordList)
            Dim name As String = If(obj.Data.Headers.HeaderExists("FILE_NAME"), obj.Data.ValueAsString("FILE_NAME"), "")
            If name <> "" Then
                Dim vault As String = Directory.CreateDirectory(Path.Combine(Session.Config.HomeDirectory, "Vault", CStr(obj.ObjectId))).FullName
                File.Copy(Path.Combine(obj.Data.ValueAsString("DIRECTORY"), name), Path.Combine(vault, name), True)
                obj.Data.Value("DIRECTORY") = vault
            End If
            SetState(obj, "Checked In")
        End Sub

        Public Sub Approve(ByVal obj As ISmObject, ByVal report As ISmRecordList)
            SetState(obj, "Released")
        End Sub

        Private Sub SetState(ByVal obj As ISmObject, ByVal stateName As String)
            Dim state = Session.Db.Scalar("select object_id from state where tdm_name = @p0", stateName)
            If state Is Nothing OrElse Not obj.SmClass.AttributeExists("STATE") Then Throw New InvalidOperationException("Objects of class " & obj.ClassId & " have no state " & stateName & ".")
            obj.Data.Value("STATE") = state
            obj.UpdateEx(Nothing)
        End Sub
    End Class

    Partial Public Class SmSessionUtil
        Inherits ISmSessionUtil

        Friend Sub New(ByVal session As ISmSession)
            MyBase.New(session)
        End Sub
    End Class

End Namespace
