' Stand-in for the host's server-hook types: a hook's stage, and the codes a hook returns.
Namespace SmarTeam.Std.Interop.SmarTeam.SmartServerHook

    Public Enum HookStageEnum
        Before = 1
        Instead = 2
        After = 3
    End Enum

    Public Enum ErrorCodeEnum
        err_OK = 0
        SM_OK = 0
    End Enum

End Namespace

Namespace SmarTeam.Std.Interop.SmarTeam.SmServerHookInt

    Public Enum ReturnValueEnum
        SM_SUCCESS = 0
    End Enum

End Namespace
