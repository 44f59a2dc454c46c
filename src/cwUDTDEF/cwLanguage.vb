Option Explicit On

Imports System.IO

Namespace cwLanguage

    ''' <summary>
    ''' The language table: lines of an id, a tab and the text, from English.lng.
    ''' </summary>
    Public Class clsLanguage

        Private Shared Table As Dictionary(Of Integer, String)

        ''' <summary>The text of entry id, or "" where the table has none.</summary>
        Public Shared Function langStr(ByVal id As Integer) As String
            If Table Is Nothing Then
                Table = New Dictionary(Of Integer, String)
                Using reader As New StreamReader(GetType(clsLanguage).Assembly.GetManifestResourceStream("cwLanguage.English.lng"))
                    Do While reader.Peek >= 0
                        Dim fields As String() = reader.ReadLine.Split(ControlChars.Tab)
                        If fields.Length = 2 Then Table(CInt(fields(0))) = fields(1)
                    Loop
                End Using
            End If
            Dim text As String = Nothing
            If Table.TryGetValue(id, text) Then Return text
            Return ""
        End Function
    End Class

End Namespace
