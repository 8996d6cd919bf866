''' <summary>
''' Helpers of the web pages. eAddMode is the kind of user a user picker adds (the AddMode query value of
''' UserSearch and UserSearchForResource).
''' </summary>
Public Class WebUtility
    Public Enum eAddMode
        PM = 1
        PL = 2
        ProjectUser = 6
    End Enum
End Class
