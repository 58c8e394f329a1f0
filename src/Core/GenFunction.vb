Imports System.IO
Imports System.Text.RegularExpressions

Namespace Cylaza.Mediware.CAS.Core
    Public Class GenFunction
        ''' <summary>Appends the message and the exception to the application's App_Data/ErrorLog.txt.</summary>
        Public Sub AddToLogFile(ByVal Message As String, ByVal ex As Exception, ByVal UserCode As String, ByVal PageName As String)
            Dim folder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App_Data")
            Directory.CreateDirectory(folder)
            File.AppendAllText(Path.Combine(folder, "ErrorLog.txt"), DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & UserCode & " " & PageName & " " & Message & Environment.NewLine & Convert.ToString(ex) & Environment.NewLine)
        End Sub

        ''' <summary>Parses Text in exactly the given format (invariant culture); False when it can't.</summary>
        Public Function ConvertToDate(ByVal Text As String, ByRef Result As Date, ByVal Format As String) As Boolean
            Return Date.TryParseExact(Text, Format, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, Result)
        End Function

        ''' <summary>Marks each word of the search in the text with a span of the given style, red when it is empty.</summary>
        Public Shared Function HighlightWord(ByVal Text As String, ByVal Search As String, ByVal Style As String) As String
            Dim words As New List(Of String)
            For Each w As String In If(Search, "").Split(" "c)
                If w.Length > 0 Then words.Add(Regex.Escape(w))
            Next
            If words.Count = 0 Then Return Text
            Return Regex.Replace(Text, String.Join("|", words), "<span style='" & If(Style = "", "color:red", Style) & "'>$0</span>", RegexOptions.IgnoreCase)
        End Function
    End Class
End Namespace
