' Part of the SmarTeam stand-in, for 002_PMSServerSideScript's example and tests, which play SmarTeam's hook
' engine: the rows that SmarTeam's administration and workflow keep (group members, a process's nodes) and those
' the product's pages write (task assignments) are written through the session's connection, values as parameters.

Namespace SmarTeam.Std.Interop.SmarTeam.SmApplic

    Partial Public Class ISmDatabaseConnection
        ''' <summary>Runs the statement with the values for @p0, @p1 ...; returns how many rows it touched.</summary>
        Public Function ExecSQL(ByVal sql As String, ByVal ParamArray values() As Object) As Integer
            Return Session.Db.Exec(sql, values)
        End Function
    End Class

End Namespace
