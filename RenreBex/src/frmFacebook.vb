''' <summary>
''' Declares a form class with no code of its own.
''' </summary>
Public Class frmFacebook

End Class
