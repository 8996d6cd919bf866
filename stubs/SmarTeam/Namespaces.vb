' Part of the SmarTeam stand-in: namespaces of the host's libraries that the product's files import
' but take nothing from. Each holds one empty marker class so that the imports resolve.
' (SmarTeam.Std.Foundation.Specialized is left out: TaskInfoCall's Specialized.NameValueCollection,
' meant as System.Collections.Specialized, would find it first through Imports SmarTeam.Std.Foundation.)

Namespace SmarTeam.Std.Foundation.Extension
    Public NotInheritable Class NamespaceMarker
    End Class
End Namespace

Namespace SmarTeam.Std.SysConfig
    Public NotInheritable Class NamespaceMarker
    End Class
End Namespace
