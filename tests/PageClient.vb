Imports System.Collections.Generic
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

''' <summary>
''' A browser's side of the page over HTTP: keeps the session cookie and posts the form back with
''' the hidden state fields of the last answer, as the page's own form does.
''' </summary>
Public Class PageClient
    Public Shared ReadOnly BaseUrl As String = Environment.GetEnvironmentVariable("EMR_URL")
    Public ReadOnly Client As HttpClient
    Private ReadOnly query As String
    Private ReadOnly state As New Dictionary(Of String, String)

    Public Sub New(query As String, Optional userCode As String = "DOC1")
        Client = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer(), .AllowAutoRedirect = False}) With {.BaseAddress = New Uri(BaseUrl)}
        Me.query = query
        If userCode IsNot Nothing Then Client.GetStringAsync("/Login.aspx?UserCode=" & userCode).Wait()
    End Sub

    Public Function Open() As String
        Return Keep(Client.GetStringAsync("/EMR/ImageUpload.aspx?" & query).Result)
    End Function

    ''' <summary>Posts the form with the given fields and, when named, a file in FileUpload1.</summary>
    Public Function Post(fields As Dictionary(Of String, String), Optional fileName As String = Nothing, Optional fileBytes As Byte() = Nothing) As String
        Dim form As New MultipartFormDataContent()
        For Each field In state
            If Not fields.ContainsKey(field.Key) Then form.Add(New StringContent(field.Value), field.Key)
        Next
        For Each field In fields
            form.Add(New StringContent(field.Value), field.Key)
        Next
        If fileName IsNot Nothing Then form.Add(New ByteArrayContent(fileBytes), "FileUpload1", fileName)
        Dim answer = Client.PostAsync("/EMR/ImageUpload.aspx?" & query, form).Result
        Return Keep(answer.Content.ReadAsStringAsync().Result)
    End Function

    Private Function Keep(html As String) As String
        state.Clear()
        For Each m As Match In Regex.Matches(html, "<input type=""hidden"" name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
            state(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        Return html
    End Function
End Class
