' Declares the class frmhelpWeb, holding no members, inside the payMent namespace.
Namespace payMent
Public Class frmhelpWeb

End Class
End Namespace
