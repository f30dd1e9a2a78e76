Option Strict On
Option Explicit On


Partial Public Class FrmPayMethod

    '''<summary>
    '''form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告以移至設計工具產生的
    '''程式碼檔案。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''rdo1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告以移至設計工具產生的
    '''程式碼檔案。
    '''</remarks>
    Protected WithEvents rdo1 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''txtFactory 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告以移至設計工具產生的
    '''程式碼檔案。
    '''</remarks>
    Protected WithEvents txtFactory As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Label1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告以移至設計工具產生的
    '''程式碼檔案。
    '''</remarks>
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''rdo2 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告以移至設計工具產生的
    '''程式碼檔案。
    '''</remarks>
    Protected WithEvents rdo2 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''txtPerson 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告以移至設計工具產生的
    '''程式碼檔案。
    '''</remarks>
    Protected WithEvents txtPerson As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Label2 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告以移至設計工具產生的
    '''程式碼檔案。
    '''</remarks>
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''rdo3 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告以移至設計工具產生的
    '''程式碼檔案。
    '''</remarks>
    Protected WithEvents rdo3 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''Label3 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告以移至設計工具產生的
    '''程式碼檔案。
    '''</remarks>
    Protected WithEvents Label3 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''BtnSave 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告以移至設計工具產生的
    '''程式碼檔案。
    '''</remarks>
    Protected WithEvents BtnSave As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnDel 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告以移至設計工具產生的
    '''程式碼檔案。
    '''</remarks>
    Protected WithEvents BtnDel As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''LBMsg 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告以移至設計工具產生的
    '''程式碼檔案。
    '''</remarks>
    Protected WithEvents LBMsg As Global.System.Web.UI.WebControls.Label
End Class
