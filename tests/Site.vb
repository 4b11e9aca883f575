Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports Npgsql

''' <summary>
''' Drives the running site (scripts/start.sh) as a browser would, and puts the rows a test needs
''' into its database.
''' </summary>
Public Module Site

    Public Const BaseUrl As String = "http://127.0.0.1:8080"
    Public Const Page As String = BaseUrl & "/Theatre/THprint.aspx?"

    ''' <summary>A key no other row of this run has, at most 9 characters.</summary>
    Public Function NewKey(ByVal prefix As String) As String
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 9 - prefix.Length)
    End Function

    ''' <summary>A client with its own session, signed in to hospital hoCode.</summary>
    Public Function SignIn(Optional ByVal hoCode As String = "H1") As HttpClient
        Dim client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()})
        GetText(client, BaseUrl & "/Login.aspx?HoCode=" & hoCode & "&UserName=theatre%20clerk")
        Return client
    End Function

    Public Function GetText(ByVal client As HttpClient, ByVal url As String) As String
        Return client.GetStringAsync(url).Result
    End Function

    ''' <summary>Inserts one row: columns is a comma-separated list, values go in as parameters.</summary>
    Public Sub Insert(ByVal table As String, ByVal columns As String, ParamArray ByVal values() As Object)
        Dim names As New List(Of String)
        For index As Integer = 0 To values.Length - 1
            names.Add("@p" & index)
        Next
        Execute("insert into " & table & " (" & columns & ") values (" & String.Join(", ", names) & ")", values)
    End Sub

    Public Sub Execute(ByVal sql As String, ParamArray ByVal values() As Object)
        Using connection As New NpgsqlConnection(ConnectionString())
            connection.Open()
            Using command As New NpgsqlCommand(sql, connection)
                For index As Integer = 0 To values.Length - 1
                    command.Parameters.AddWithValue("p" & index, If(values(index), DBNull.Value))
                Next
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>The site's own connection string, from src/web.config.</summary>
    Private Function ConnectionString() As String
        Dim config As XDocument = XDocument.Load(SiteFile("web.config"))
        Return config.Descendants("add").First(Function(e) e.Attribute("name").Value = "Theatre").Attribute("connectionString").Value
    End Function

    ''' <summary>A file of the site, by its path under src/.</summary>
    Public Function SiteFile(ByVal ParamArray parts() As String) As String
        Return Path.Combine({AppDomain.CurrentDomain.BaseDirectory, "..", "..", "src"}.Concat(parts).ToArray())
    End Function

    ''' <summary>The text of the print area: what the page printed, markup included.</summary>
    Public Function PrintArea(ByVal html As String) As String
        Dim start As Integer = html.IndexOf("<div id=""PrintAreaDiv""")
        Return html.Substring(start, html.IndexOf("<div id=""DivListSurgeryDetails""") - start)
    End Function

    ''' <summary>The print area with every run of white space folded to one space.</summary>
    Public Function Flat(ByVal html As String) As String
        Return Regex.Replace(PrintArea(html), "\s+", " ")
    End Function

End Module

Public Module Rows

    ''' <summary>Inserts a row under a new key, the first of columns, and returns the key.</summary>
    Public Function Add(ByVal table As String, ByVal columns As String, ParamArray ByVal values() As Object) As String
        Dim key As String = NewKey(table.Substring(0, 1).ToUpper())
        Insert(table, columns, New Object() {key}.Concat(values).ToArray())
        Return key
    End Function

    ''' <summary>A patient of 34 years, 2 months and 5 days.</summary>
    Public Function AddPatient(ByVal name As String, Optional ByVal sex As String = "M") As String
        Return Add("patient", "pt_no, ptc_title, ptc_ptname, ptc_sex, ptd_dob", "Mr.", name, sex, Date.Today.AddYears(-34).AddMonths(-2).AddDays(-5))
    End Function

    ''' <summary>A hospital other than H1, listed after it, with its print settings off.</summary>
    Public Function AddHospital() As String
        Dim key As String = NewKey("T")
        Insert("hospital", "ho_code, ho_name", key, "Other Hospital")
        Return key
    End Function

    ''' <summary>A booking of hospital hoCode, booked two days before it is scheduled.</summary>
    Public Function AddBooking(ByVal ptNo As String, ByVal theatre As String, ByVal scheduled As Date, Optional ByVal hoCode As String = "H1") As String
        Return Add("theatbook", "tb_slno, ho_code, pt_no, th_code, tbd_scheduled, tbd_booked, tbn_hours", hoCode, ptNo, theatre, scheduled, scheduled.AddDays(-2), 2.5D)
    End Function

    ''' <summary>A member of the booking's team at stage B (booked) or S (surgery entry).</summary>
    Public Sub AddTeam(ByVal tbSlno As String, ByVal stage As String, ByVal empType As String, ByVal surgenType As String, ByVal code As String)
        Dim column As String = If(empType = "SR" OrElse empType = "AN", "do_code", If(empType = "EQ", "eq_code", "emp_code"))
        Insert("theatbookteam", "tb_slno, tmc_stage, emp_type, surgen_type, " & column, tbSlno, stage, empType, surgenType, code)
    End Sub

End Module
