Namespace payMent
''' <summary>
''' Opened by limitSet once the trial period has ended. There is no licence server to ask, so it
''' only says that the trial is over and closes.
''' </summary>
Public Class frmlogIn

End Class
End Namespace
