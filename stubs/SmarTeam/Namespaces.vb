' Part of the SmarTeam stand-in: a namespace of the host's libraries that a product's file imports
' but takes nothing from. It holds one empty marker class so that the import resolves.
' (SmarTeam.Std.Foundation.Specialized is left out: TaskInfoCall's Specialized.NameValueCollection,
' meant as System.Collections.Specialized, would find it first through Imports SmarTeam.Std.Foundation.)

Namespace SmarTeam.Std.Foundation.Extension
    Public NotInheritable Class NamespaceMarker
    End Class
End Namespace
