Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The running site (SITE_URL) and its database (SITE_DB), as ./site.sh test hands them on. Each
''' test signs in as a user of a branch of its own, so the rows it puts in are the branch's alone.
''' </summary>
Public Class Branch
    Public ReadOnly Code As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 10)
    Public ReadOnly Client As HttpClient

    Public Sub New()
        Db("INSERT INTO USERS VALUES (@k, 'user ' || @k); INSERT INTO HOSPITAL VALUES (@k, 'Hospital ' || @k, 'Main Road', '0471', 2);" &
           "INSERT INTO CURRENCY SELECT 'Rupees', 'Paise' WHERE NOT EXISTS (SELECT 1 FROM CURRENCY);")
        Client = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer}) With {.BaseAddress = New Uri(Environment.GetEnvironmentVariable("SITE_URL"))}
        Client.GetStringAsync("/SignIn.axd?UserCode=" & Code & "&HoCode=" & Code).Wait()
    End Sub

    ''' <summary>Runs SQL in which @k stands for the branch's code (and its users', patients' ... keys).</summary>
    Public Sub Db(ByVal sql As String)
        Using con As New SqliteConnection("Data Source=" & Environment.GetEnvironmentVariable("SITE_DB"))
            con.Open()
            Using cmd As New SqliteCommand(sql, con)
                cmd.Parameters.AddWithValue("@k", Code)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Function Html(ByVal query As String) As String
        Return Client.GetStringAsync("/Assessment/PrintPreview.aspx?" & query).Result
    End Function

    ''' <summary>The page's print area for the query as text, each run of tags and spaces a single space.</summary>
    Public Function Print(ByVal query As String) As String
        Dim html As String = Me.Html(query)
        Return Regex.Replace(Regex.Replace(html.Substring(html.IndexOf("id=""PrintAreaDiv""")), "<[^>]*>", " "), "(\s|&nbsp;)+", " ")
    End Function
End Class
