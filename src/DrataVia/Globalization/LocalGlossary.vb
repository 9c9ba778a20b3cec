Namespace Globalization

    ''' <summary>
    ''' Messages by key, read from the embedded LocalGlossary.txt ("key=text" lines). A key with no
    ''' text gives the key itself.
    ''' </summary>
    Public Class LocalGlossary

        Private Shared _texts As Dictionary(Of String, String)

        Public Sub New()
            If _texts Is Nothing Then _texts = Read("DrataVia.Globalization.LocalGlossary.txt")
        End Sub

        ''' <summary>
        ''' The "key=text" lines of an embedded resource.
        ''' </summary>
        Friend Shared Function Read(ByVal Resource As String) As Dictionary(Of String, String)
            Dim texts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Using reader As New IO.StreamReader(GetType(LocalGlossary).Assembly.GetManifestResourceStream(Resource))
                While Not reader.EndOfStream
                    Dim line As String = reader.ReadLine()
                    If line.Contains("=") Then texts(line.Substring(0, line.IndexOf("="))) = line.Substring(line.IndexOf("=") + 1)
                End While
            End Using
            Return texts
        End Function

        Public Function GetText(ByVal Key As String, ByVal Culture As String) As String
            Dim text As String = Nothing
            If _texts.TryGetValue(Key, text) Then Return text
            Return Key
        End Function

    End Class

End Namespace

Namespace Globalization

    ''' <summary>
    ''' The portal's texts by key and culture, read from the embedded Glossary.txt
    ''' ("key.culture=text" lines). A key looks for its culture, then for the culture's language
    ''' ("pt" for "pt-BR"); with neither it gives "".
    ''' </summary>
    Public Class Glossary

        Private Shared _texts As Dictionary(Of String, String)

        Public Shared Function GetText(ByVal Key As String, ByVal Culture As String) As String
            If _texts Is Nothing Then _texts = LocalGlossary.Read("DrataVia.Globalization.Glossary.txt")
            Dim text As String = Nothing
            If _texts.TryGetValue(Key & "." & Culture, text) Then Return text
            If Culture.Length >= 2 AndAlso _texts.TryGetValue(Key & "." & Culture.Substring(0, 2), text) Then Return text
            Return ""
        End Function

    End Class

End Namespace
