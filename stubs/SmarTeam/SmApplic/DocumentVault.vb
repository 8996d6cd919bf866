' Part of the SmarTeam stand-in: the members only 003_PMS's document copy (DOCClass) calls. A document's vault
' file is the file FILE_NAME in the folder its DIRECTORY attribute names; its file type is the row of the
' "File Type" lookup in its FILE_TYPE attribute.
Imports System.IO

Namespace SmarTeam.Std.Interop.SmarTeam.SmApplic

    Partial Public Class ISmObject

        ''' <summary>The OBJECT_ID of the document's file type (its FILE_TYPE attribute).</summary>
        Public Function RetrieveFileType() As Integer
            Return CInt(Data.Value("FILE_TYPE"))
        End Function

        ''' <summary>Copies the document's vault file of that name into the folder, over any older copy.</summary>
        Public Sub CopyFileFromVault(ByVal fileName As String, ByVal destination As String)
            File.Copy(Path.Combine(CStr(Data.Value("DIRECTORY")), fileName), Path.Combine(destination, fileName), True)
        End Sub
    End Class

    ''' <summary>An object type (declared by DOCClass, never used).</summary>
    Public Class ISmObjectType
    End Class

End Namespace
