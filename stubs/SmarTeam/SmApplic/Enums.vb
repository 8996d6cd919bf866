' Part of the SmarTeam stand-in: the enumerations of its object API (SmApplic), with the members the callers use.
' The licence check (003's LC) names "no confirmation" SM_CONFIRM_NO, the other callers AnswerNo.

Namespace SmarTeam.Std.Interop.SmarTeam.SmApplic

    ''' <summary>The database type: Oracle is 2, SQL Server 4. The stand-in reports Oracle.</summary>
    Public Enum DatabaseTypeEnum
        dbtOracle = 2
        dbtMSSQLServer = 4
    End Enum

    ''' <summary>What ExecSQL3 returns: 0 done, 1 duplicate record, 2 record not found, 3 invalid reference, 4 cancelled (5: any other failure).</summary>
    Public Enum DatabaseOperationResultEnum
        Success = 0
        DuplicateRecord = 1
        RecordNotFound = 2
        InvalidReference = 3
        Cancel = 4
    End Enum

    ''' <summary>How a behaviour answers confirmations: 2 asks nothing.</summary>
    Public Enum ConfirmOperationEnum
        ConfirmAll = 0
        Yes = 1
        AnswerNo = 2
        SM_CONFIRM_NO = 2
    End Enum

    Public Enum CheckLinksOnDeleteEnum
        cldNO = 0
        CheckLinksOnDeleteAnswerYes = 1
    End Enum

    Public Enum ViewObjectAuthorizationEnum
        SM_VIEW_OBJECTS_NONE = 0
    End Enum

    ''' <summary>How a query runs: the stand-in always runs it on the database and keeps the rows (1).</summary>
    Public Enum RunQueryModeEnum
        QueryDatabase = 1
    End Enum

    ''' <summary>Which rows a query selects: the stand-in returns what the statement returns (0).</summary>
    Public Enum SelectModeEnum
        stQueryOnData = 0
    End Enum

    Public Enum LinkQueryDirectionEnum
        lqdBothWays = 0
    End Enum

End Namespace
