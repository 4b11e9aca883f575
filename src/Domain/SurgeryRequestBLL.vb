Namespace Cylaza.Sysatro.CAS.Domain

    Public Class SurgeryRequestBLL

        ''' <summary>
        ''' The surgeries of request srSlno, one row each with the request's fields, PrimarySurgery
        ''' 'Y' on the main one. The accommodation type comes back as "" for none.
        ''' </summary>
        Public Function GetSurgeryRequestDetails(ByVal srSlno As String) As DataTable
            ' The inner joins drop any surgery line whose code has no row in surgery, and a
            ' request with no surgery lines returns no rows at all. The request's fields repeat on
            ' every row, so row 0 is enough for them. In PostgreSQL a descending sort puts nulls
            ' first, so a line with a null srl_primary comes before the 'Y' line; otherwise the
            ' primary leads and the rest follow by description.
            Return Query("select l.srl_primary as ""PrimarySurgery"", s.src_desc as ""SurgDesc"", v.rq_date as ""ReqDate"", v.sch_date as ""SchDate"", " &
                         "l.srn_hours as ""SurgDuration"", v.src_medical as ""SRC_MEDICAL"", v.src_surgical as ""SRC_SURGICAL"", v.src_obs as ""SRC_OBS"", " &
                         "v.src_other as ""SRC_OTHER"", v.src_otherdetails as ""SRC_OTHERDETAILS"", v.src_site as ""SRC_SITE"", " &
                         "v.src_side as ""SRC_SIDE"", v.src_sigmedicalprob as ""SRC_SIGMEDICALPROB"", v.ssc_desc as ""SSC_DESC"", " &
                         "v.src_preopinstruct as ""PreOperativeInstruct"", v.src_remarks as ""SRC_REMARKS"", v.src_otherdiagnosis as ""OtherDiagnosis"", " &
                         "v.src_priority as ""SRC_PRIORITY"", coalesce(v.src_accomodationtype, '') as ""SRC_ACCOMODATIONTYPE"", v.src_asstrequired as ""SRC_ASSTREQUIRED"", " &
                         "v.src_isolationroom as ""SRC_ISOLATIONROOM"", v.src_bloodrequired as ""SRC_BLOODREQUIRED"", v.srn_bloodrequnits as ""SRN_BLOODREQUNITS"", " &
                         "v.src_bloodreqtype as ""SRC_BLOODREQTYPE"", v.src_bloodinvestigation as ""SRC_BLOODINVESTIGATION"", " &
                         "v.prc_anticoagmedication as ""Prc_Anticoagmedication"", v.prc_medicines as ""Prc_Medicines"", v.prn_stopmedicinedays as ""Prn_Stopmedicinedays"", " &
                         "v.spc_desc as ""SPC_DESC"", v.anc_desc as ""AncDesc"" " &
                         "from surgreqview v join surgreqsurgery l on l.sr_slno = v.sr_slno join surgery s on s.sr_code = l.sr_code " &
                         "where v.sr_slno = @p0 order by l.srl_primary desc, s.src_desc", srSlno)
        End Function

        ''' <summary>
        ''' The diagnoses recorded on request srSlno; with srCode, only when the request has that
        ''' surgery.
        ''' </summary>
        Public Function GetSurgeryDiagnosis(ByVal srSlno As String, ByVal srCode As String) As DataTable
            ' An srCode of Nothing or "" turns the filter off. The exists test looks at the
            ' request, not at each diagnosis: for a request with surgeries S1 and S2 and diagnoses
            ' D1 and D2, srCode S1 returns D1 and D2, and S3 returns none. With no order by, the
            ' row order is not fixed.
            Return Query("select i.icc_desc as ""ICC_DESC"", g.diaglevel as ""DIAGLEVEL"", g.diagtype as ""DIAGTYPE"" " &
                         "from surgreqdiagnosis g join icd i on i.ic_code = g.ic_code where g.sr_slno = @p0 and (coalesce(@p1, '') = '' " &
                         "or exists (select 1 from surgreqsurgery l where l.sr_slno = g.sr_slno and l.sr_code = @p1))", srSlno, srCode)
        End Function

    End Class

End Namespace
