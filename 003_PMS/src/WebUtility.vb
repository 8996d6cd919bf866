''' <summary>
''' Helpers of the web pages. eAddMode is the kind of user a user picker adds (UserSearch's AddMode query value);
''' the values are those UserSearchForResource writes as literals for the same modes.
''' </summary>
Public Class WebUtility
    Public Enum eAddMode
        PM = 1
        PL = 2
        ProjectUser = 6
    End Enum
End Class
