Namespace Library

    ''' <summary>
    ''' The application cache, shared with HttpContext.Current.Cache. Entries expire after
    ''' WFFramework.Cache.Static minutes (5 by default).
    ''' </summary>
    Public Class CacheManagement

        Public Enum CacheType
            None
        End Enum

        Public Shared Function GetFromCache(ByVal Key As String) As Object
            Return System.Web.HttpRuntime.Cache(Key)
        End Function

        Public Shared Sub SaveToCache(ByVal Key As String, ByVal Value As Object)
            If Value Is Nothing Then
                RemoveFromCache(Key)
                Return
            End If
            Dim minutes As Integer = CInt(Settings.GetSetting("WFFramework.Cache.Static", "5"))
            System.Web.HttpRuntime.Cache.Insert(Key, Value, Nothing, Now.AddMinutes(minutes), System.Web.Caching.Cache.NoSlidingExpiration)
        End Sub

        Public Shared Sub RemoveFromCache(ByVal Key As String)
            System.Web.HttpRuntime.Cache.Remove(Key)
        End Sub

        ''' <summary>
        ''' Removes every entry whose key starts with Prefix, in any case; an empty prefix clears
        ''' the cache.
        ''' </summary>
        Public Shared Sub ClearAllCache(Optional ByVal Prefix As String = "")
            Dim keys As New List(Of String)
            For Each entry As DictionaryEntry In System.Web.HttpRuntime.Cache
                If CStr(entry.Key).StartsWith(Prefix, StringComparison.OrdinalIgnoreCase) Then keys.Add(CStr(entry.Key))
            Next
            For Each key As String In keys
                RemoveFromCache(key)
            Next
        End Sub

    End Class

End Namespace
