Imports System.IO
Imports System.Net
Imports System.Net.Http

''' <summary>
''' Exercises the booking list print page over HTTP against the running site, building each case
''' from rows inserted straight into its database. ListUrl fixes the query shape. Every case signs
''' in through SignIn, so the session carries the hospital code the page filters on. The cases cover
''' the redirect of a visitor with no hospital, the layout of one printed booking, which bookings a
''' date range and an explicit selection keep, the empty message, and a malformed date.
''' </summary>
Public Class BookingListTests

    Private Shared Function ListUrl(ByVal fromDate As String, ByVal toDate As String) As String
        ' Dates go into the query unencoded and in day/month/year form; the last test relies on
        ' any other form being refused.
        Return Page & "Page=BookListPrint&frmdt=" & fromDate & "&todt=" & toDate
    End Function

    <Fact>
    Public Sub PageSendsAVisitorWithoutHospitalToSignInAndPrintsAfterIt()
        ' Redirects are not followed, so the 302 and its Location header can be checked, and the
        ' page must write no list before redirecting.
        Dim client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False})
        Dim response As HttpResponseMessage = client.GetAsync(ListUrl("01/01/1990", "01/01/1990")).Result
        Assert.Equal(HttpStatusCode.Redirect, response.StatusCode)
        Assert.StartsWith("/Login.aspx?ReturnUrl=", response.Headers.Location.OriginalString)
        Assert.DoesNotContain("THEATRE BOOKING LIST", response.Content.ReadAsStringAsync().Result)

        ' A range with no bookings still prints the heading, so this only shows that the signed-in
        ' session gets past the check.
        Assert.Contains("THEATRE BOOKING LIST", GetText(SignIn(), ListUrl("01/01/1990", "01/01/1990")))
    End Sub

    <Fact>
    Public Sub ListPrintsTheDaysBookingsUnderTheHospital()
        Dim patient As String = AddPatient("john smith")
        Dim theatre As String = Add("theatre", "th_code, thc_desc", "Theatre One")
        Dim booking As String = AddBooking(patient, theatre, New Date(2030, 3, 4, 9, 30, 0))
        Execute("update theatbook set ip_no = null, an_code = @p1 where tb_slno = @p0", booking, Add("anaesthesia", "an_code, anc_desc", "General"))
        Insert("theatbooksurgery", "tb_slno, sl, sr_code, tbn_hours", booking, 1, Add("surgery", "sr_code, src_desc", "Appendectomy"), 2.5D)
        AddTeam(booking, "B", "SR", "CHEIFSURG", Add("doctor", "do_code, doc_name", "Dr Rao"))
        AddTeam(booking, "B", "SR", "ASTSURG01", Add("doctor", "do_code, doc_name", "Dr Iyer"))

        Dim html As String = PrintArea(GetText(SignIn(), ListUrl("04/03/2030", "04/03/2030")))

        Assert.Contains("<h1>City General Hospital</h1>", html)
        Assert.Contains("12 Main Road<br/> Riverside", html)
        Assert.Contains("<td width='5%'>" & patient & "</td>", html)
        ' AddPatient sets the birth date 34 years, 2 months and 5 days before today, so the age
        ' reads the same on any run.
        Assert.Contains("M / 34Y 2M 5D", html)
        Assert.Contains(">Theatre One<", html)
        Assert.Contains(">04/03/2030 09:30 AM<", html)
        ' Both stage B surgeons share one cell, separated by a line break, in insertion order.
        Assert.Contains(">Dr Rao<br />Dr Iyer<", html)
        Assert.Contains(">Appendectomy<", html)
        Assert.Contains(">General<", html)
    End Sub

    <Fact>
    Public Sub ListKeepsTheChosenBookingsOfTheHospitalOnTheDaysIncluded()
        Dim patient As String = AddPatient("mary jones", "F")
        Dim theatre As String = Add("theatre", "th_code, thc_desc", "Theatre Two")
        ' The range takes in a late hour of its first day and a minute after midnight of its last
        ' day; the midnight booking after the last day and the other hospital's booking must be
        ' left out.
        Dim first As String = AddBooking(patient, theatre, New Date(2030, 5, 1, 23, 0, 0))
        Dim last As String = AddBooking(patient, theatre, New Date(2030, 5, 3, 0, 15, 0))
        AddBooking(patient, theatre, New Date(2030, 5, 2, 10, 0, 0))
        AddBooking(patient, theatre, New Date(2030, 5, 4, 0, 0, 0))
        AddBooking(patient, theatre, New Date(2030, 5, 2, 11, 0, 0), AddHospital())

        Dim client As HttpClient = SignIn()
        Dim all As String = PrintArea(GetText(client, ListUrl("01/05/2030", "03/05/2030")))
        ' slnos is a comma-separated list with a trailing comma, and it narrows the range to the
        ' two bookings named.
        Dim chosen As String = PrintArea(GetText(client, ListUrl("01/05/2030", "03/05/2030") & "&slnos=" & first & "," & last & ","))

        Assert.Contains(">01/05/2030 11:00 PM<", all)
        Assert.Contains(">03/05/2030 12:15 AM<", all)
        Assert.Contains(">02/05/2030 10:00 AM<", all)
        Assert.DoesNotContain(">04/05/2030", all)
        Assert.DoesNotContain(">02/05/2030 11:00 AM<", all)
        Assert.Contains(">01/05/2030 11:00 PM<", chosen)
        Assert.Contains(">03/05/2030 12:15 AM<", chosen)
        Assert.DoesNotContain(">02/05/2030 10:00 AM<", chosen)
    End Sub

    <Fact>
    Public Sub ListWithoutBookingsSaysSo()
        Assert.Contains("No Booking Status Report !", PrintArea(GetText(SignIn(), ListUrl("01/01/1990", "02/01/1990"))))
    End Sub

    <Fact>
    Public Sub ListWithADateNotInDayMonthYearPrintsNothingAndLogsTheError()
        Dim html As String = GetText(SignIn(), ListUrl("1990-01-01", "02/01/1990"))

        Assert.DoesNotContain("THEATRE BOOKING LIST", PrintArea(html))
        ' The error log grows across runs, so the test checks only that the message is present.
        Assert.Contains("Invalid from date", File.ReadAllText(SiteFile("App_Data", "ErrorLog.txt")))
    End Sub

End Class
