Option Strict On
Option Explicit On


Partial Public Class PrecRelation

    '''<summary>
    '''lblPageSubject 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동 생성됩니다.
    '''</remarks>
    Protected WithEvents lblPageSubject As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblPageNav 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동 생성됩니다.
    '''</remarks>
    Protected WithEvents lblPageNav As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblPrec1 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동 생성됩니다.
    '''</remarks>
    Protected WithEvents lblPrec1 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblPrec2 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동 생성됩니다.
    '''</remarks>
    Protected WithEvents lblPrec2 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblPrec3 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동 생성됩니다.
    '''</remarks>
    Protected WithEvents lblPrec3 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblPrec4 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동 생성됩니다.
    '''</remarks>
    Protected WithEvents lblPrec4 As Global.System.Web.UI.WebControls.Label
End Class
