' Stand-in for the framework sign-in (ComponentLogon), which is not to be had here: it signs in
' the user of this machine, whose name is taken as the handler code.
Namespace Global.ComponentLogon

    Public Class LogonHandler
        Public Shared sHandler As String = ""

        Public Shared Function LogonToKeyhouse(ByVal sApplication As String) As Boolean
            sHandler = Environment.UserName
            Return True
        End Function
    End Class

End Namespace
