Imports System.Net.Http

''' <summary>
''' Checks the theatre booking status report for one day, grouped by theatre, with and without team
''' details, and for a single theatre. The shared fields are initialised in the order written, so
''' both theatres exist before PlanBookings books into them, and the bookings are inserted once for
''' the class. Report signs in as H1 and passes a theatre code, or an empty one for every theatre,
''' and Checked as 1 or 0.
''' </summary>
Public Class StatusReportTests

    Private Shared ReadOnly Alpha As String = Add("theatre", "th_code, thc_desc", "Alpha Theatre")
    ''' <summary>
    ''' The apostrophe checks that the theatre name is HTML-encoded as &amp;#39;.
    ''' </summary>
    Private Shared ReadOnly StMarys As String = Add("theatre", "th_code, thc_desc", "St. Mary's Theatre")
    Private Shared ReadOnly Planned As String = PlanBookings()

    ''' <summary>Bookings on 10/02/2031 in both theatres; the one in Alpha Theatre has its team.</summary>
    Private Shared Function PlanBookings() As String
        ' Only this booking gets a team and a diagnosis, so every team assertion below can come
        ' only from it.
        Dim booking As String = AddBooking(AddPatient("Mary O'Neil", "F"), Alpha, New Date(2031, 2, 10, 8, 0, 0))
        AddBooking(AddPatient("Peter Pan"), StMarys, New Date(2031, 2, 10, 14, 0, 0))
        AddTeam(booking, "B", "SR", "CHEIFSURG", Add("doctor", "do_code, doc_name", "dr rao"))
        AddTeam(booking, "B", "AN", "FIRSTANAS", Add("doctor", "do_code, doc_name", "dr nair"))
        AddTeam(booking, "B", "SN", Nothing, Add("employee", "emp_code, emp_name", "anna"))
        AddTeam(booking, "B", "CN", Nothing, Add("employee", "emp_code, emp_name", "bella"))
        AddTeam(booking, "B", "OT", Nothing, Add("employee", "emp_code, emp_name", "carl"))
        AddTeam(booking, "B", "EQ", Nothing, Add("equipment", "eq_code, eq_name", "suction unit"))
        Insert("theatbookdiagnosis", "tb_slno, ic_code, diaglevel, diagtype", booking, Add("icd", "ic_code, icc_desc", "APPENDICITIS"), "primary", "final")
        Return booking
    End Function

    Private Shared Function Report(ByVal theatre As String, ByVal checked As String) As String
        Return PrintArea(GetText(SignIn(), Page & "Page=OTBookingStatus&From=10/02/2031&To=10/02/2031&Theatre=" & theatre & "&Checked=" & checked))
    End Function

    <Fact>
    Public Sub ReportGroupsBookingsUnderTheirTheatreWithEachTeam()
        Dim html As String = Report("", "1")

        Assert.Contains("<b>Alpha Theatre</b>", html)
        Assert.Contains("<b>St. Mary&#39;s Theatre</b>", html)
        ' Position in the page stands in for grouping: each patient line must come after its
        ' theatre's heading.
        Assert.True(html.IndexOf("Mary O&#39;Neil F/") > html.IndexOf("<b>Alpha Theatre</b>"))
        Assert.True(html.IndexOf("Peter Pan M/34Y") > html.IndexOf("<b>St. Mary&#39;s Theatre</b>"))
        Assert.Contains("1. Dr Rao", html)
        Assert.Contains("(Chief Surgeon)", html)
        Assert.Contains("1. Dr Nair", html)
        Assert.Contains("(First Anaesthesiologist)", html)
        Assert.Contains("1. Anna (Scrub Nurse)", html)
        ' Scrub nurse, circulating nurse and other staff share one numbered list, so the numbers
        ' run from 1 to 3 across the three kinds, while equipment starts again at 1.
        Assert.Contains("2. Bella (Circulating Nurse)", html)
        Assert.Contains("3. Carl (Other Staff)", html)
        Assert.Contains("1. Suction Unit", html)
        ' Diagnosis description, level and type are title-cased and joined with " - ".
        Assert.Contains("Appendicitis - Primary - Final", html)
    End Sub

    <Fact>
    Public Sub ReportWithoutCheckedLeavesTheTeamsOut()
        Dim html As String = Report("", "0")

        Assert.Contains("Mary O&#39;Neil", html)
        Assert.DoesNotContain("Surgeon(s)", html)
        Assert.DoesNotContain("Dr Rao", html)
    End Sub

    <Fact>
    Public Sub ReportOfOneTheatreLeavesTheOthersOut()
        Dim html As String = Report(StMarys, "1")

        Assert.Contains("Peter Pan", html)
        Assert.DoesNotContain("Alpha Theatre", html)
    End Sub

End Class
