Option Strict Off
Option Explicit On

Partial Public Class PopupCalendar2

    '''<summary>
    '''Calendar1 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동 생성됩니다.
    '''</remarks>
    Protected WithEvents Calendar1 As System.Web.UI.WebControls.Calendar
End Class
