Option Strict On
Option Explicit On


Partial Public Class SendMail

    '''<summary>
    '''btnCancel 컨트롤.
    '''</summary>
    '''<remarks>
    '''자동 생성됨
    '''수정하려면 컨트롤 선언을 디자이너 파일에서 코드 숨김된 파일로 이동합니다.
    '''</remarks>
    Protected WithEvents btnCancel As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''Text1 컨트롤.
    '''</summary>
    '''<remarks>
    '''자동 생성됨
    '''수정하려면 컨트롤 선언을 디자이너 파일에서 코드 숨김된 파일로 이동합니다.
    '''</remarks>
    Protected WithEvents Text1 As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''Text2 컨트롤.
    '''</summary>
    '''<remarks>
    '''자동 생성됨
    '''수정하려면 컨트롤 선언을 디자이너 파일에서 코드 숨김된 파일로 이동합니다.
    '''</remarks>
    Protected WithEvents Text2 As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''TEXTAREA1 컨트롤.
    '''</summary>
    '''<remarks>
    '''자동 생성됨
    '''수정하려면 컨트롤 선언을 디자이너 파일에서 코드 숨김된 파일로 이동합니다.
    '''</remarks>
    Protected WithEvents TEXTAREA1 As Global.System.Web.UI.HtmlControls.HtmlTextArea

    '''<summary>
    '''Select1 컨트롤.
    '''</summary>
    '''<remarks>
    '''자동 생성됨
    '''수정하려면 컨트롤 선언을 디자이너 파일에서 코드 숨김된 파일로 이동합니다.
    '''</remarks>
    Protected WithEvents Select1 As Global.System.Web.UI.HtmlControls.HtmlSelect

    '''<summary>
    '''TEXTAREA2 컨트롤.
    '''</summary>
    '''<remarks>
    '''자동 생성됨
    '''수정하려면 컨트롤 선언을 디자이너 파일에서 코드 숨김된 파일로 이동합니다.
    '''</remarks>
    Protected WithEvents TEXTAREA2 As Global.System.Web.UI.HtmlControls.HtmlTextArea

    '''<summary>
    '''hlSend 컨트롤.
    '''</summary>
    '''<remarks>
    '''자동 생성됨
    '''수정하려면 컨트롤 선언을 디자이너 파일에서 코드 숨김된 파일로 이동합니다.
    '''</remarks>
    Protected WithEvents hlSend As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''Button1 컨트롤.
    '''</summary>
    '''<remarks>
    '''자동 생성됨
    '''수정하려면 컨트롤 선언을 디자이너 파일에서 코드 숨김된 파일로 이동합니다.
    '''</remarks>
    Protected WithEvents Button1 As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''ImageButton1 컨트롤.
    '''</summary>
    '''<remarks>
    '''자동 생성됨
    '''수정하려면 컨트롤 선언을 디자이너 파일에서 코드 숨김된 파일로 이동합니다.
    '''</remarks>
    Protected WithEvents ImageButton1 As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''Label1 컨트롤.
    '''</summary>
    '''<remarks>
    '''자동 생성됨
    '''수정하려면 컨트롤 선언을 디자이너 파일에서 코드 숨김된 파일로 이동합니다.
    '''</remarks>
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Label2 컨트롤.
    '''</summary>
    '''<remarks>
    '''자동 생성됨
    '''수정하려면 컨트롤 선언을 디자이너 파일에서 코드 숨김된 파일로 이동합니다.
    '''</remarks>
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Label3 컨트롤.
    '''</summary>
    '''<remarks>
    '''자동 생성됨
    '''수정하려면 컨트롤 선언을 디자이너 파일에서 코드 숨김된 파일로 이동합니다.
    '''</remarks>
    Protected WithEvents Label3 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Label4 컨트롤.
    '''</summary>
    '''<remarks>
    '''자동 생성됨
    '''수정하려면 컨트롤 선언을 디자이너 파일에서 코드 숨김된 파일로 이동합니다.
    '''</remarks>
    Protected WithEvents Label4 As Global.System.Web.UI.WebControls.Label
End Class
