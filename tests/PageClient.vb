''' <summary>
''' Drives ReasonText.aspx as a browser does, keeping its session cookie, and reaches its database.
''' </summary>
Public Class PageClient
    Const Url As String = "http://127.0.0.1:8080/ReasonText.aspx"
    Private ReadOnly Client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer})
    Public Html As String

    Public Sub New()
        Html = Client.GetStringAsync(Url).Result
    End Sub

    ''' <summary>Names of the page's controls whose id is the given one, in page order.</summary>
    Public Function Names(ByVal id As String) As List(Of String)
        Return Regex.Matches(Html, "(?:name=""|__doPostBack\(&#39;)([^""&]*\$" & id & ")[""&]").Select(Function(m) m.Groups(1).Value).ToList()
    End Function

    ''' <summary>The image file of each ImageButton with the given id, in page order.</summary>
    Public Function Images(ByVal id As String) As List(Of String)
        Return Regex.Matches(Html, "name=""[^""]*\$" & id & """[^>]*src=""images/([^""]+)""").Select(Function(m) m.Groups(1).Value).ToList()
    End Function

    ''' <summary>The texts of the reasons shown, in page order.</summary>
    Public Function Reasons() As List(Of String)
        Return Regex.Matches(Html, "\$ImgDown""[^>]*>\s*(.*?)\s*<a ", RegexOptions.Singleline).Select(Function(m) m.Groups(1).Value).ToList()
    End Function

    ''' <summary>Posts the form back with its hidden and text fields and a click on the named control, the text going into the box of that control's group.</summary>
    Public Sub Click(ByVal name As String, Optional ByVal text As String = Nothing)
        Dim fields As New Dictionary(Of String, String)
        For Each tag As Match In Regex.Matches(Html, "<input [^>]*type=""(?:hidden|text)""[^>]*>")
            Dim value = Regex.Match(tag.Value, "value=""([^""]*)""").Groups(1).Value
            fields(Regex.Match(tag.Value, "name=""([^""]*)""").Groups(1).Value) = WebUtility.HtmlDecode(value)
        Next
        If text IsNot Nothing Then fields(name.Substring(0, name.LastIndexOf("$"c)) & "$TxtReason") = text
        If Html.Contains("__doPostBack(&#39;" & name & "&#39;") Then
            fields("__EVENTTARGET") = name
        ElseIf Html.Contains("type=""image"" name=""" & name & """") Then
            fields(name & ".x") = "5"
            fields(name & ".y") = "5"
        Else
            fields(name) = Regex.Match(Html, "name=""" & Regex.Escape(name) & """ value=""([^""]*)""").Groups(1).Value
        End If
        Dim response = Client.PostAsync(Url, New FormUrlEncodedContent(fields)).Result
        Html = response.Content.ReadAsStringAsync().Result
    End Sub

    ''' <summary>Empties both tables, then runs the given statements.</summary>
    Public Shared Sub Reset(ByVal ParamArray statements() As String)
        Execute("DELETE FROM ReasonText; DELETE FROM ReasonTextGroup; " & String.Join("; ", statements))
    End Sub

    ''' <summary>The rows of a query, fields joined by commas and rows by semicolons.</summary>
    Public Shared Function Query(ByVal sql As String) As String
        Dim dt As New DataTable
        Using da As New MySqlDataAdapter(sql, ConnectionString())
            da.Fill(dt)
        End Using
        Return String.Join(";", dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join(",", r.ItemArray)))
    End Function

    Private Shared Sub Execute(ByVal sql As String)
        Using cnn As New MySqlConnection(ConnectionString())
            cnn.Open()
            Call New MySqlCommand(sql, cnn).ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>The page's own connection string, from src/Web.config.</summary>
    Private Shared Function ConnectionString() As String
        Dim config = XDocument.Load(IO.Path.Combine(AppContext.BaseDirectory, "../../../../src/Web.config"))
        Return config.Descendants("add").First().Attribute("connectionString").Value
    End Function
End Class
