' Wraps the PMSModule routines as instance methods of PMSClass, so code that needs an object
' rather than a module can call them. Each method forwards its arguments unchanged and returns
' whatever the module returns. No state is kept between calls. The SmarTeam imports, and the
' bodies of Setting_WF_LC and PropagationWeb, are compiled only when the TARGET_DB symbol is not
' "INFORMIX".
#If TARGET_DB <> "INFORMIX" Then
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmUtil
#End If

Public Class PMSClass

    ''' <summary>
    ''' Assigning to the function name sets the return value, and every function here uses that
    ''' pattern.
    ''' </summary>
    Public Function GetUserRole(ByVal Code As UserRole) As String
        GetUserRole = PMSModule.GetUserRole(Code)
    End Function

    Public Function GetClassName(ByVal SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal ClassCode As Classes) As String
        GetClassName = PMSModule.GetClassName(SmSession, ClassCode)
    End Function


    Public Function GetRealName(ByVal SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal Key As String) As String
        GetRealName = PMSModule.GetRealName(SmSession, Key)
    End Function


    Public Function ReadConfig(ByRef session As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal ConfigurationSetUri As String, ByVal Key As String) As String
        ReadConfig = PMSModule.ReadConfig(session, ConfigurationSetUri, Key)
    End Function

    Public Function CreateSequence(ByVal SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.SmSession, ByVal SequenceName As String) As String
        CreateSequence = PMSModule.CreateSequence(SmSession, SequenceName)
    End Function


    Public Function IsLastRevision(ByRef smSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal rPMSObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject, ByVal rFunctionName As String) As Integer
        IsLastRevision = PMSModule.IsLastRevision(smSession, rPMSObject, rFunctionName)
    End Function

    Public Function IsLoginUserProjectCreator(ByRef SmSession As ISmSession) As Boolean
        IsLoginUserProjectCreator = PMSModule.IsLoginUserProjectCreator(SmSession)
    End Function

    Public Function IsLoginUserAdmin(ByRef SmSession As ISmSession) As Boolean
        IsLoginUserAdmin = PMSModule.IsLoginUserAdmin(SmSession)
    End Function
    ''' <summary>
    ''' In a build with TARGET_DB set to "INFORMIX" the forwarding line is left out, so the function
    ''' returns the Integer default 0 without calling the module.
    ''' </summary>
    Public Function Setting_WF_LC(ByRef SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByRef SingleObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject, ByRef Behavior As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmBehavior, ByRef SessionUtil As SmarTeam.Std.Interop.SmarTeam.SmUtil.ISmSessionUtil, ByRef TaskRecord As SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecord) As Integer
#If TARGET_DB <> "INFORMIX" Then
        Setting_WF_LC = PMSModule.Setting_WF_LC(SmSession, SingleObject, Behavior, SessionUtil, TaskRecord)
#End If
    End Function

    ''' <summary>
    ''' Returns nothing, so a caller learns the outcome only from what the module does to the
    ''' session.
    ''' </summary>
    Public Sub Remove_Temp_Record(ByRef SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession)
        PMSModule.Remove_Temp_Record(SmSession)
    End Sub
    ''' <summary>
    ''' Like Setting_WF_LC, this returns 0 in an INFORMIX build. The sb and UpdateCounter parameters
    ''' are ByRef, so if the module's own parameters are ByRef too, its reassignments reach the
    ''' caller's variables. Appends to sb are visible to the caller either way, because
    ''' StringBuilder is a reference type.
    ''' </summary>
    Public Function PropagationWeb(ByRef SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal CurObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject, ByVal TaskClassId As Integer, ByRef sb As Text.StringBuilder, ByRef UpdateCounter As Integer) As Integer
#If TARGET_DB <> "INFORMIX" Then
        PropagationWeb = PMSModule.PropagationWeb(SmSession, CurObject, TaskClassId, sb, UpdateCounter)
#End If
    End Function

    ''' <summary>
    ''' This String overload takes the start date and the duration as text and passes them to the
    ''' module in that form.
    ''' </summary>
    Public Function GetEndDate(ByRef SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal ObjectId As Long, ByVal StartDate As String, ByVal Duration As String) As String
        GetEndDate = PMSModule.GetEndDate(SmSession, ObjectId, StartDate, Duration)
    End Function

    ''' <summary>
    ''' This overload is chosen when the caller has a DateTime start and a Single duration, and it
    ''' still returns a String.
    ''' </summary>
    Public Function GetEndDate(ByRef SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal ObjectId As Long, ByVal StartDate As System.DateTime, ByVal Duration As Single) As String
        GetEndDate = PMSModule.GetEndDate(SmSession, ObjectId, StartDate, Duration)
    End Function

    ''' <summary>
    ''' Takes the same inputs as the DateTime overload of GetEndDate but returns the module's Double
    ''' instead.
    ''' </summary>
    Public Function GetEndDateAsDouble(ByRef SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal ObjectId As Long, ByVal StartDate As System.DateTime, ByVal Duration As Single) As Double
        GetEndDateAsDouble = PMSModule.GetEndDateAsDouble(SmSession, ObjectId, StartDate, Duration)
    End Function

    Public Function GetStartDateAsDouble(ByRef SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal ObjectId As Long, ByVal StartDate As System.DateTime, ByVal Duration As Single) As Double
        GetStartDateAsDouble = PMSModule.GetStartDateAsDouble(SmSession, ObjectId, StartDate, Duration)
    End Function
End Class
