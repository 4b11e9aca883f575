Namespace Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' Holds no fields; each method runs one query through Db.Query, which opens and closes its own
    ''' connection on every call.
    ''' </summary>
    Public Class PatientBLL

        ''' <summary>
        ''' The patient ptNo, no row when unknown. Mode "IP" adds the admission ipNo as ip_no, "OP"
        ''' the latest out-patient visit as VSC_SLNO.
        ''' </summary>
        Public Function GetPatientById(ByVal ptNo As String, ByVal mode As String, ByVal ipNo As String, ByVal a As String, ByVal b As String) As DataTable
            ' ptNo, mode and ipNo go in as @p0, @p1 and @p2, in that order. Each case column is
            ' null unless mode matches it, so any mode other than OP or IP leaves both columns
            ' null. The OP subquery takes the visit with the latest vsd_date. The IP subquery also
            ' requires the admission to belong to this patient: for ptNo P1, mode IP and an ipNo
            ' admitted under P2, the patient row still comes back, with ip_no null.
            Return Query("select p.pt_no as ""PT_NO"", p.ptc_title as ""PTC_TITLE"", p.ptc_ptname as ""PTC_PTNAME"", p.ptc_sex as ""PTC_SEX"", " &
                         "p.ptn_yearage as ""PTN_YEARAGE"", p.ptn_monthage as ""PTN_MONTHAGE"", p.ptn_dayage as ""PTN_DAYAGE"", p.ptc_age as ""PtAge"", " &
                         "p.ptd_dob as ""PTD_DOB"", p.ptd_date as ""PTD_DATE"", p.ptc_loadd1 as ""PTC_LOADD1"", p.ptc_loadd2 as ""PTC_LOADD2"", " &
                         "p.ptc_loadd3 as ""PTC_LOADD3"", p.ptc_loadd4 as ""PTC_LOADD4"", p.ptc_lopin as ""PTC_LOPIN"", p.ptc_lophone as ""PTC_LOPHONE"", " &
                         "p.ptc_mobile as ""PTC_MOBILE"", p.ptc_email as ""PTC_EMAIL"", p.ptc_blgroup as ""BLGROUP"", p.ptc_insurance as ""PTC_INSURANCE"", " &
                         "p.ptc_insurancecompany as ""PTC_INSURANCECOMPANY"", p.ptc_nationality as ""PTC_NATIONALITY"", p.ptc_religion as ""RELIGION"", " &
                         "p.ptc_occupation as ""OCCUPATION"", p.ptc_maritalstatus as ""MARRITALSTATUS"", p.ptc_nextofkin as ""NEXTOFKIN"", " &
                         "p.ptc_kinrelation as ""KINRELATION"", p.ptc_sourceofinfo as ""SOURCEOFINFORMATION"", " &
                         "case when @p1 = 'OP' then (select v.vsc_slno from opvisit v where v.pt_no = p.pt_no order by v.vsd_date desc limit 1) end as ""VSC_SLNO"", " &
                         "case when @p1 = 'IP' then (select i.ip_no from admission i where i.pt_no = p.pt_no and i.ip_no = @p2) end as ""ip_no"" " &
                         "from patientview p where p.pt_no = @p0", ptNo, mode, ipNo)
        End Function

    End Class

    ''' <summary>
    ''' Holds no fields; its one method reads the admission table by IP number.
    ''' </summary>
    Public Class InPatientBLL

        ''' <summary>
        ''' The bed and admission details of the admission ipNo.
        ''' </summary>
        Public Function GetPatientBedInfoById(ByVal ipNo As String, ByVal a As String) As DataTable
            ' A Nothing ipNo is sent as DBNull and equals no row, so the result is an empty table,
            ' the same as for an unknown ipNo.
            Return Query("select ipc_nursingstation as ""Nursing_Station"", ipc_bed as ""Bed_Number"", ipc_roomtype as ""Room_Type"", " &
                         "ipc_reason as ""AdmissionReason"", ipd_date as ""Admission_Date"" from admission where ip_no = @p0", ipNo)
        End Function

    End Class

End Namespace
