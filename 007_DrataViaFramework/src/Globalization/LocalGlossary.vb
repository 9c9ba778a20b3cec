Namespace Globalization

    ''' <summary>
    ''' Messages by key, read from the embedded LocalGlossary.txt ("key=text" lines). A key with no
    ''' text gives the key itself.
    ''' </summary>
    Public Class LocalGlossary

        Private Shared _texts As Dictionary(Of String, String)

        Public Sub New()
            If _texts Is Nothing Then
                Dim texts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Using reader As New IO.StreamReader(GetType(LocalGlossary).Assembly.GetManifestResourceStream("DrataVia.Globalization.LocalGlossary.txt"))
                    While Not reader.EndOfStream
                        Dim line As String = reader.ReadLine()
                        If line.Contains("=") Then texts(line.Substring(0, line.IndexOf("="))) = line.Substring(line.IndexOf("=") + 1)
                    End While
                End Using
                _texts = texts
            End If
        End Sub

        Public Function GetText(ByVal Key As String, ByVal Culture As String) As String
            Dim text As String = Nothing
            If _texts.TryGetValue(Key, text) Then Return text
            Return Key
        End Function

    End Class

End Namespace
