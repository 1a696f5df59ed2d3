Namespace payMent
''' <summary>
''' 払込取扱票の印刷画面 (印刷メニューの払込取扱票から開く)。
''' </summary>
Public Class frmyubinPrint
    Inherits System.Windows.Forms.Form

End Class
End Namespace
