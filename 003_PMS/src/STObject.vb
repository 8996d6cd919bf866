''' <summary>
''' One copied object, as WBSClass and DOCClass record it and CopyLinkClass reads it: the copy's class
''' and object id, and the object id of the source it was copied from.
''' </summary>
Public Class STObject
    Public ClassID As Integer
    Public ObjectID As Integer
    Public OrgObjectID As Integer

    Public Sub New(ByVal ClassID As Integer, ByVal ObjectID As Integer, ByVal OrgObjectID As Integer)
        Me.ClassID = ClassID
        Me.ObjectID = ObjectID
        Me.OrgObjectID = OrgObjectID
    End Sub
End Class
