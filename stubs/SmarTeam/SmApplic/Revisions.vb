' Part of the SmarTeam stand-in: object revisions, which 003_PMS's GanttBar4 reads. The revisions of an object
' are the rows of its class's table that hold the same identifier (the table's first column after OBJECT_ID whose
' name ends in _ID, e.g. tn_pms's cn_pms_id, tn_documents' tdm_id) of the same class.
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList

Namespace SmarTeam.Std.Interop.SmarTeam.SmApplic

    Partial Public Class ISmObject

        ''' <summary>Every revision of the object, the latest (highest REVISION) first. The stand-in reads whole rows, whatever attributes are asked for.</summary>
        Public Function RetrieveAllRevisions(ByVal attributes As ISmClassAttributes) As ISmObjects
            Dim result As New ISmObjects
            Dim cols = Session.Db.Columns(Table)
            Dim idColumn = cols.Keys.SkipWhile(Function(c) c <> "OBJECT_ID").Skip(1).FirstOrDefault(Function(c) c.EndsWith("_ID"))
            If idColumn Is Nothing OrElse Not cols.ContainsKey("REVISION") Then
                result.Add(Me)
                Return result
            End If
            Dim rows = Session.Db.Query("select class_id, object_id from " & Table & " where " & idColumn & " = @p0 and class_id = @p1 order by revision desc, object_id desc",
                                        SmDb.ToColumn(_data.Value(idColumn), cols(idColumn)), CInt(_classId))
            For i As Integer = 0 To rows.RecordCount - 1
                result.Add(Session.ObjectStore.RetrieveObject(CInt(rows.Value("CLASS_ID", i)), CInt(rows.Value("OBJECT_ID", i))))
            Next
            If result.Count = 0 Then result.Add(Me)
            Return result
        End Function

        ''' <summary>The object's latest revision (the stand-in keeps no other notion of "last" than the highest REVISION, whatever the mode).</summary>
        Public Function RetrieveLastRevisionObject(ByVal mode As Integer) As ISmObject
            Return RetrieveAllRevisions(Nothing)(0)
        End Function
    End Class

End Namespace
