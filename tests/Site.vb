Imports System.Net
Imports System.Net.Http
Imports Npgsql

''' <summary>
''' The started program (run.sh start) as the billing screens reach it: one session a Site, kept by
''' its cookie. Rows go straight into the program's database; the first use empties every table.
''' </summary>
Public Class Site
    Private Const Address As String = "http://127.0.0.1:8080/"
    Private Const Database As String = "Host=127.0.0.1;Port=5433;Database=pharmacy;Username=postgres"
    Private ReadOnly client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()})

    Shared Sub New()
        Sql("DO $$DECLARE t text; BEGIN FOR t IN SELECT tablename FROM pg_tables WHERE schemaname = 'public' LOOP EXECUTE 'TRUNCATE ' || t || ' CASCADE'; END LOOP; END$$")
        Sql("INSERT INTO HOSPITAL (MH_CODE, HON_DECIMAL, HOC_WEBIMAGEPATH) VALUES ('H1', 2, '/images')")
    End Sub

    ''' <summary>Signs in through the stand-in and, with a hospital given, sets it, the outlet and the counter as PB_SetMHCode does.</summary>
    Public Shared Function SignedIn(ByVal user As String, Optional ByVal mhCode As String = "", Optional ByVal outlet As String = "", Optional ByVal counter As String = "") As Site
        Dim s As New Site
        s.Get("SignIn.aspx?UserCode=" & user & "&UserName=" & user)
        If mhCode <> "" Then s.Page("PB_SetMHCode", "MH_Code", mhCode, "Out_Code", outlet, "CounterCode", counter)
        Return s
    End Function

    ''' <summary>Calls the page with the ReqType and the parameters given as name, value, name, value, ….</summary>
    Public Function Page(ByVal reqType As String, ByVal ParamArray args() As String) As String
        Dim query As String = "PharmacyAjaxRequest.aspx?ReqType=" & Uri.EscapeDataString(reqType)
        For i As Integer = 0 To args.Length - 1 Step 2
            query &= "&" & args(i) & "=" & Uri.EscapeDataString(args(i + 1))
        Next
        Return [Get](query)
    End Function

    Private Function [Get](ByVal path As String) As String
        Return client.GetStringAsync(Address & path).Result
    End Function

    ''' <summary>INSERT INTO the table (its columns) of the values.</summary>
    Public Shared Sub Add(ByVal tableAndColumns As String, ByVal ParamArray values() As Object)
        Dim names As New List(Of String)
        For i As Integer = 0 To values.Length - 1
            names.Add("@p" & i)
        Next
        Sql("INSERT INTO " & tableAndColumns & " VALUES (" & String.Join(", ", names) & ")", values)
    End Sub

    Public Shared Function Sql(ByVal text As String, ByVal ParamArray values() As Object) As Object
        Using con As New NpgsqlConnection(Database)
            con.Open()
            Using cmd As New NpgsqlCommand(text, con)
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("p" & i, If(values(i), DBNull.Value))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function
End Class
