Namespace Library

    Public Class User

        ''' <summary>
        ''' With WFFramework.EnableNumericLogin, an all-digit login is kept as "[login]", the form
        ''' the membership provider validates, so it is never taken for an id.
        ''' </summary>
        Public Shared Function ParseNumericLogin(ByVal Login As String) As String
            If Login IsNot Nothing AndAlso CBool(Settings.GetSetting("WFFramework.EnableNumericLogin", "false")) _
               AndAlso Login <> "" AndAlso Login.All(AddressOf Char.IsDigit) Then
                Return "[" & Login & "]"
            End If
            Return Login
        End Function

    End Class

    Public Class Validation

        Public Shared Function IsInt32(ByVal Value As String) As Boolean
            Dim result As Integer
            Return Integer.TryParse(Value, result)
        End Function

    End Class

    Public Class Objects

        ''' <summary>
        ''' Creates an object from a type name, "Namespace.Class" or "Namespace.Class,Assembly".
        ''' </summary>
        Public Shared Function GetObjectFromType(ByVal TypeName As String) As Object
            Dim t As Type = Type.GetType(TypeName)
            If t Is Nothing Then
                For Each asm As Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
                    t = asm.GetType(TypeName)
                    If t IsNot Nothing Then Exit For
                Next
            End If
            Return Activator.CreateInstance(t)
        End Function

    End Class

End Namespace
