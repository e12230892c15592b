''' <summary>
''' Shared constants naming a database user and password.
''' </summary>
Public Module Constants

Public Const DbUser As String = ""

Public Const DbPassWord As String = "<db-password>"

End Module
