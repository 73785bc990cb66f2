Imports OBRIVIA.Security
Imports OBRIVIA.Environment
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Utilities.Cryptography
Imports OBRIVIA.Utilities.SQL
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Web
Imports OBRIVIA.Objects.Settings

''' <summary>
''' Thin wrappers that pass a password check, and requests for the change-password and user-edit
''' scripts, to the current user's UserSecurity in GlobalVars.ConfToken.
''' </summary>
Public Class Security
    Public Shared Function checkUserPassword(ByVal ChangePassword As Boolean, ByVal ConPassword As String) As Boolean
        ' Any value this call returns is discarded. True is returned whenever it completes, so
        ' failures reach the caller only as exceptions.
        GlobalVars.ConfToken.UserSecurity.checkUserPassword(ChangePassword, ConPassword)
        Return True
    End Function
    Public Shared Function getChangePasswordScript(ByVal Current As String, ByVal Pass1 As String, ByVal Pass2 As String) As BaseCollection
        Return GlobalVars.ConfToken.UserSecurity.getChangePasswordScript(Current, Pass1, Pass2)
    End Function
    Public Shared Function getUserEditScript(ByVal NewMode As Boolean, ByVal Password1 As String, ByVal Password2 As String, ByVal Tpl As String) As BaseCollection
        Return GlobalVars.ConfToken.UserSecurity.getEditUserScript(NewMode, Password1, Password2, Tpl)
    End Function
End Class
