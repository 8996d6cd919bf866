' Stand-in for SmarTeam's script hook library (SmartServerHook): the codes a hook returns and the
' stage at which the host calls it.

Namespace SmarTeam.Std.Interop.SmarTeam.SmartServerHook

    Public Enum ErrorCodeEnum
        ssOK = 0
        ssGeneralError = 1
    End Enum

    Public Enum HookStageEnum
        Before = 0
        After = 1
        Instead = 2
    End Enum

End Namespace
