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

        ''' <summary>
        ''' The object as text: base64 of its binary serialization, or its XML.
        ''' </summary>
        Public Shared Function ConvertObjectToString(ByVal Item As Object, ByVal SerializeAs As Configuration.SettingsSerializeAs) As String
            Using stream As New IO.MemoryStream()
                If SerializeAs = Configuration.SettingsSerializeAs.Binary Then
                    Dim formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                    formatter.Serialize(stream, Item)
                    Return Convert.ToBase64String(stream.ToArray())
                End If
                Dim serializer As New Xml.Serialization.XmlSerializer(Item.GetType())
                serializer.Serialize(stream, Item)
                Return System.Text.Encoding.UTF8.GetString(stream.ToArray())
            End Using
        End Function

        ''' <summary>
        ''' The object that ConvertObjectToString gave as text. Binary text builds only the types of
        ''' ItemType's namespace, their lists and arrays, and plain values.
        ''' </summary>
        Public Shared Function GetObjectFromString(ByVal ItemType As Type, ByVal SerializeAs As Configuration.SettingsSerializeAs, ByVal Value As String) As Object
            If SerializeAs = Configuration.SettingsSerializeAs.Binary Then
                Using stream As New IO.MemoryStream(Convert.FromBase64String(Value))
                    Dim formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                    formatter.Binder = New NamespaceBinder With {.ItemType = ItemType}
                    Return formatter.Deserialize(stream)
                End Using
            End If
            Using reader As New IO.StringReader(Value)
                Return New Xml.Serialization.XmlSerializer(ItemType).Deserialize(reader)
            End Using
        End Function

        Private Class NamespaceBinder
            Inherits Runtime.Serialization.SerializationBinder
            Public ItemType As Type

            Public Overrides Function BindToType(ByVal AssemblyName As String, ByVal TypeName As String) As Type
                Dim t As Type = Type.GetType(TypeName & ", " & AssemblyName)
                If t Is Nothing OrElse Not Allowed(t) Then Throw New Runtime.Serialization.SerializationException("Type not allowed: " & TypeName)
                Return t
            End Function

            Private Function Allowed(ByVal t As Type) As Boolean
                If t.IsArray Then Return Allowed(t.GetElementType())
                If t.IsGenericType Then Return t.GetGenericTypeDefinition() Is GetType(List(Of )) AndAlso t.GetGenericArguments().All(AddressOf Allowed)
                Return t.IsPrimitive OrElse t Is GetType(String) OrElse t Is GetType(DateTime) OrElse (t.Assembly Is ItemType.Assembly AndAlso t.Namespace = ItemType.Namespace)
            End Function
        End Class

        ''' <summary>
        ''' Copies each property of Source to the property of Target with the same name, where
        ''' Target can take it. The values themselves are shared, not copied.
        ''' </summary>
        Public Shared Sub CloneObject(ByVal Target As Object, ByVal Source As Object, ByVal Deep As Boolean)
            For Each p As Reflection.PropertyInfo In Source.GetType().GetProperties()
                Dim t As Reflection.PropertyInfo = Target.GetType().GetProperty(p.Name)
                If p.CanRead AndAlso t IsNot Nothing AndAlso t.CanWrite AndAlso p.GetIndexParameters().Length = 0 AndAlso t.PropertyType.IsAssignableFrom(p.PropertyType) Then
                    t.SetValue(Target, p.GetValue(Source, Nothing), Nothing)
                End If
            Next
        End Sub

    End Class

    Public Class Files

        Public Shared Function ReadFile(ByVal FileName As String, ByVal Encoding As String, ByVal Context As Object) As String
            Return IO.File.ReadAllText(FileName)
        End Function

        Public Shared Sub WriteFile(ByVal FileName As String, ByVal Content As String, ByVal Encoding As String, ByVal Context As Object)
            IO.File.WriteAllText(FileName, Content)
        End Sub

    End Class

    Public Class Text

        Public Shared Function Tabs(ByVal Count As Integer) As String
            Return New String(ControlChars.Tab, Math.Max(Count, 0))
        End Function

    End Class

    Public Class Context

        ''' <summary>
        ''' Keeps a value for the rest of the request.
        ''' </summary>
        Public Shared Sub SetContextValue(ByVal Key As String, ByVal Value As Object)
            System.Web.HttpContext.Current.Items(Key) = Value
        End Sub

    End Class

End Namespace
