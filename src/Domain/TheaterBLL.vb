Namespace Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' Reads theatre bookings, their teams and surgery entries, and surgery requests. Arguments
    ''' named condition, bookings and booking are SQL from the page and go into the query as
    ''' they come; every other value is a parameter.
    ''' </summary>
    Public Class TheaterBLL

        ' The team of a booking as theatbookteam m joined to theatbook b and the names.
        Private Const TeamColumns As String = "m.emp_type as ""EmpType"", m.surgen_type as ""SurgenType"", d.doc_name as ""SurgenName"", " &
            "case when m.emp_type in ('SN', 'CN') then e.emp_name end as ""NurseName"", case when m.emp_type = 'OT' then e.emp_name end as ""OtherStaff"", " &
            "m.eq_code as ""EquipmentCode"", q.eq_name as ""EQUIPMENTNAME"" "
        Private Const TeamTables As String = "from theatbookteam m join theatbook b on b.tb_slno = m.tb_slno left join doctor d on d.do_code = m.do_code " &
            "left join employee e on e.emp_code = m.emp_code left join equipment q on q.eq_code = m.eq_code "

        ''' <summary>
        ''' Bookings of the hospital hoCode. condition is empty or ends in "and "; with both dates
        ''' Date.MinValue there is no date filter, else the scheduled day lies from fromDate to
        ''' toDate.
        ''' </summary>
        Public Function GetBookingList(ByVal fromDate As Date, ByVal toDate As Date, ByVal condition As String, ByVal hoCode As String) As DataTable
            Dim sql As String = "select THEATBOOK.tb_slno as ""TB_SLNO"", THEATBOOK.pt_no as ""PatientNo"", THEATBOOK.ip_no as ""IPNO"", THEATBOOK.ptc_sex as ""Gender"", " &
                "THEATBOOK.ptn_yearage as ""PTN_YEARAGE"", THEATBOOK.ptn_monthage as ""PTN_MONTHAGE"", THEATBOOK.ptn_dayage as ""PTN_DAYAGE"", " &
                "THEATBOOK.thc_desc as ""TheatreName"", THEATBOOK.tbd_scheduled as ""ScheduledTime"", THEATBOOK.tbd_booked as ""BookedDate"", " &
                "(select string_agg(d.doc_name, ',' order by m.tm_id) from theatbookteam m join doctor d on d.do_code = m.do_code " &
                "where m.tb_slno = THEATBOOK.tb_slno and m.tmc_stage = 'B' and m.emp_type = 'SR') as ""Surgon"", " &
                "THEATBOOK.surgeries as ""Surgery"", THEATBOOK.stc_desc as ""SurgeryType"", THEATBOOK.tbc_surgeryfreetext as ""SurgeryFreeText"", " &
                "THEATBOOK.anc_desc as ""Anc_Desc"", r.rq_date as ""ReqDate"", THEATBOOK.tbc_preopinstruct as ""PreOperativeInstruct"" " &
                "from theatbookview THEATBOOK left join surgreq r on r.sr_slno = THEATBOOK.sr_slno where " & condition & "THEATBOOK.ho_code = @p0"
            If fromDate <> Date.MinValue OrElse toDate <> Date.MinValue Then
                sql &= " and THEATBOOK.tbd_scheduled::date between @p1::date and @p2::date"
            End If
            Return Query(sql & " order by THEATBOOK.tbd_scheduled", hoCode, fromDate, toDate)
        End Function

        ''' <summary>
        ''' Bookings scheduled from fromDate to toDate in the theatre code theatre, all theatres
        ''' when it is empty.
        ''' </summary>
        Public Function GetOTBookingStatusMainDetails(ByVal theatre As String, ByVal fromDate As Date, ByVal toDate As Date) As DataTable
            Return Query("select tb_slno as ""TbSlno"", thc_desc as ""TheatreDesc"", tbd_scheduled as ""BookDate"", tbn_hours as ""Hours"", pt_no as ""PatientNo"", " &
                         "ptc_ptname as ""PatientName"", ptc_sex as ""Sex"", ptc_age as ""Age"", surgeries as ""Surgery"", anc_desc as ""AnesthesiaType"", " &
                         "tbc_remarks as ""Remarks"", stc_desc as ""SurgeryType"" from theatbookview where (coalesce(@p0, '') = '' or th_code = @p0) " &
                         "and tbd_scheduled::date between @p1::date and @p2::date order by thc_desc, tbd_scheduled", theatre, fromDate, toDate)
        End Function

        ''' <summary>
        ''' The planned team and equipment of the listed bookings, then their diagnoses.
        ''' </summary>
        Public Function GetAnaestAndSurgensForBookingInfo(ByVal hoCode As String, ByVal bookings As String) As DataTable
            Return Query("select m.tb_slno as ""TB_SLNO"", " & TeamColumns & ", null as ""ICC_DESC"", null as ""DIAGLEVEL"", null as ""DIAGTYPE"" " & TeamTables &
                         "where m.tmc_stage = 'B' and b.ho_code = @p0 and m.tb_slno in (" & bookings & ") " &
                         "union all select g.tb_slno, null, null, null, null, null, null, null, i.icc_desc, g.diaglevel, g.diagtype " &
                         "from theatbookdiagnosis g join theatbook b on b.tb_slno = g.tb_slno join icd i on i.ic_code = g.ic_code " &
                         "where b.ho_code = @p0 and g.tb_slno in (" & bookings & ")", hoCode)
        End Function

        ''' <summary>
        ''' The team and equipment recorded in the booking's surgery entry.
        ''' </summary>
        Public Function GetPostSurgeryAnaestAndSurgens(ByVal hoCode As String, ByVal tbSlno As String) As DataTable
            Return Query("select " & TeamColumns & ", m.src_sternalclosure as ""SRC_STERNALCLOSURE"" " & TeamTables &
                         "where m.tmc_stage = 'S' and b.ho_code = @p0 and m.tb_slno = @p1 order by m.tm_id", hoCode, tbSlno)
        End Function

        Public Function GetProcedureDetailsForBookingInfo(ByVal tbSlno As String) As DataTable
            Return Query("select pm.pdc_desc as ""PDC_DESC"", sp.srn_qty as ""SRN_QTY"", pm.pdc_hour as ""PDC_HOUR"", sp.rpc_scheme as ""RPC_SCHEME"" " &
                         "from surgentryprocedure sp join theatreprocedure pm on pm.pd_code = sp.pd_code where sp.tb_slno = @p0 order by sp.sp_id", tbSlno)
        End Function

        ''' <summary>
        ''' The hospital's setting whether "Sternal Closure" prints, Nothing when it has no row.
        ''' </summary>
        Public Function GetSternalVisibleStatus(ByVal hoCode As String) As Object
            Return QueryValue("select mhc_sternalvisible from hospital where ho_code = @p0", hoCode)
        End Function

        Public Function GetDiagnosisByTbSlno(ByVal tbSlno As String) As DataTable
            Return Query("select g.ic_code as ""IC_CODE"", i.icc_desc as ""ICC_DESC"", g.diaglevel as ""DIAGLEVEL"", g.diagtype as ""DIAGTYPE"" " &
                         "from theatbookdiagnosis g join icd i on i.ic_code = g.ic_code where g.tb_slno = @p0", tbSlno)
        End Function

        ''' <summary>
        ''' The patient's policies for the out-patient visit (ipop "OP", serialNo a visit) or the
        ''' admission ("IP", serialNo an IP number).
        ''' </summary>
        Public Function GetInsurancePatient(ByVal ptNo As String, ByVal ipop As String, ByVal serialNo As String) As DataTable
            Return Query("select ins_tpa as ""TPANAME"", ins_company as ""INSCOMPANY"", ins_policyname as ""POLICYNAME"", ins_policyno as ""INS_POLICYNO"", " &
                         "to_char(ind_pto, 'DD/MM/YYYY') as ""IND_PTO"" from insurance where pt_no = @p0 and case @p1 when 'IP' then ip_no = @p2 when 'OP' then vsc_slno = @p2 " &
                         "else false end order by ins_slno", ptNo, ipop, serialNo)
        End Function

        Public Function GetSurgeoryEntryMastreDetails(ByVal tbSlno As String, ByVal hoCode As String, ByVal x As String, ByVal flag As Char) As DataTable
            Return Query("select e.psc_remarks as ""PSC_REMARKS"", e.ins_slno as ""INS_SLNO"" from surgentry e join theatbook b on b.tb_slno = e.tb_slno " &
                         "where e.tb_slno = @p0 and b.ho_code = @p1", tbSlno, hoCode)
        End Function

        ''' <summary>
        ''' The policy insSlno when a surgery entry of the hospital names it; with ipNo, only a
        ''' policy of that admission.
        ''' </summary>
        Public Function GetInsuranceDetails(ByVal insSlno As Object, ByVal hoCode As String, ByVal ipNo As String) As DataTable
            Return Query("select i.ins_company as ""insurance"", i.ins_policyname as ""policy"", i.ins_policyno as ""INS_POLICYNO"", i.ins_tpa as ""TPA"" " &
                         "from insurance i where i.ins_slno = @p0 and (@p2 = '' or i.ip_no = @p2) and exists (select 1 from surgentry e " &
                         "join theatbook b on b.tb_slno = e.tb_slno where e.ins_slno = i.ins_slno and b.ho_code = @p1)", insSlno, hoCode, ipNo)
        End Function

        Public Function GetOtherBookingInfoDetails(ByVal tbSlno As String) As DataTable
            Return Query("select c.rcc_desc as ""RCC_DESC"" from theatbook b join roomcategory c on c.rc_code = b.rc_code where b.tb_slno = @p0", tbSlno)
        End Function

        ''' <summary>
        ''' One row per surgery booked: the surgery requested for it, the one booked, its hours
        ''' and anticoagulant medication.
        ''' </summary>
        Public Function GetBookingDetailsWithTbslno_Multiple(ByVal booking As String, ByVal hoCode As String) As DataTable
            Return Query("select rs.src_desc as ""PRC_SURGERYNAME"", s.src_desc as ""SugeryName"", x.tbn_hours::text as ""Duration"", " &
                         "x.prc_anticoagmedication as ""Prc_Anticoagmedication"", x.prc_medicines as ""Prc_Medicines"", x.prn_stopmedicinedays as ""Prn_Stopmedicinedays"" " &
                         "from theatbooksurgery x join theatbook b on b.tb_slno = x.tb_slno join surgery s on s.sr_code = x.sr_code " &
                         "left join surgery rs on rs.sr_code = x.rq_sr_code where x.tb_slno in (" & booking & ") and b.ho_code = @p0 order by x.tb_slno, x.sl", hoCode)
        End Function

        ''' <summary>
        ''' The names of the booking's surgeries joined by ", "; "" when it has none.
        ''' </summary>
        Public Function GetMultipleSurName(ByVal tbSlno As String) As String
            Return Convert.ToString(QueryValue("select surgeries from theatbookview where tb_slno = @p0", tbSlno))
        End Function

        Public Function GetBookingDetailsWithTbslno(ByVal booking As String, ByVal hoCode As String, ByVal a As String, ByVal b As String, ByVal c As String) As DataTable
            Return Query("select tbn_hours::text as ""Duration"", sr_slno as ""SR_SLNO"", tbc_remarks as ""Remarks"" from theatbook " &
                         "where tb_slno in (" & booking & ") and ho_code = @p0", hoCode)
        End Function

        ''' <summary>
        ''' The patient's surgery requests, only reqNo when it is given.
        ''' </summary>
        Public Function GetMasterData(ByVal a As String, ByVal patientNo As String, ByVal b As String, ByVal c As String, ByVal reqNo As String) As DataTable
            Return Query("select sr_slno as ""ReqNo"", sp_ptcode as ""PaymentType"", anc_desc as ""AnsType"" from surgreqview " &
                         "where pt_no = @p0 and (coalesce(@p1, '') = '' or sr_slno = @p1) order by sr_slno", patientNo, reqNo)
        End Function

        Public Function GetSurgeryPaymentTypes() As DataTable
            Return Query("select sp_ptcode as ""SP_PTCODE"", spc_desc as ""SPC_DESC"" from paymenttype order by sp_ptcode")
        End Function

        ''' <summary>
        ''' The booking's stage times and who recorded them.
        ''' </summary>
        Public Function LoadTimePath(ByVal tbSlno As String) As DataTable
            Return Query("select tbd_arrivedon as ""TBD_ARRIVEDON"", tbc_arrivedby as ""ARRIVEDBY"", tbd_preopentry as ""TBD_PREOPENTRY"", " &
                         "tbc_preopentryby as ""PREOPENTRYBY"", tbd_anaestartedon as ""TBD_ANAESTARTEDON"", tbc_anaesstartedby as ""ANAESSTARTEDBY"", " &
                         "tbd_fullyanaeson as ""TBD_FULLYANAESON"", tbc_fullyanaesby as ""FULLYANAESBY"", tbd_surgstartedon as ""TBD_SURGSTARTEDON"", " &
                         "tbd_surgcompletedon as ""TBD_SURGCOMPLETEDON"", tbd_postopentry as ""TBD_POSTOPENTRY"", tbc_postopentryby as ""POSTOPENTRYBY"", " &
                         "tbd_anaesawakedon as ""TBD_ANAESAWAKEDON"", tbc_anaesawakedby as ""AWKDANEAESBY"", tbd_exitedon as ""TBD_EXITEDON"", " &
                         "tbc_exitby as ""EXITBY"" from theatbook where tb_slno = @p0", tbSlno)
        End Function

        ''' <summary>
        ''' One row per surgeon or anaesthesiologist assigned to request srSlno, the request's
        ''' fields repeated on each; one row with no resource when none is assigned.
        ''' </summary>
        Public Function GetSurgerRequestDetails(ByVal srSlno As String) As DataTable
            Return Query("select v.stc_desc as ""STC_DESC"", v.rq_surdate as ""RQ_SURDATE"", v.src_desc as ""SRC_DESC"", v.src_woundlevel as ""Wound_level"", " &
                         "v.rq_date as ""RQ_DATE"", v.reqdoc_name as ""Reqdoc_Name"", v.srn_hours as ""SRN_HOURS"", v.anc_desc as ""Anaes_type"", " &
                         "v.spc_desc as ""Payment_type"", v.src_priority as ""SRC_PRIORITY"", v.src_remarks as ""SRC_REMARKS"", " &
                         "v.src_accomodationtype as ""SRC_ACCOMODATIONTYPE"", v.src_medical as ""SRC_MEDICAL"", v.src_surgical as ""SRC_SURGICAL"", " &
                         "v.src_obs as ""SRC_OBS"", v.src_otherdetails as ""SRC_OTHERDETAILS"", v.src_site as ""SRC_SITE"", v.src_side as ""SRC_SIDE"", " &
                         "v.ssc_desc as ""SSC_DESC"", v.src_asstrequired as ""SRC_ASSTREQUIRED"", v.src_isolationroom as ""SRC_ISOLATIONROOM"", " &
                         "v.src_preanaesthapp as ""SRC_PREANAESTHAPP"", v.src_bloodinvestigation as ""SRC_BLOODINVESTIGATION"", " &
                         "v.src_bloodrequired as ""SRC_BLOODREQUIRED"", v.srn_bloodrequnits as ""SRN_BLOODREQUNITS"", v.src_bloodreqtype as ""SRC_BLOODREQTYPE"", " &
                         "v.src_sigmedicalprob as ""SRC_SIGMEDICALPROB"", d.doc_name as ""SurgenName"", x.src_type as ""SRC_TYPE"", " &
                         "x.src_resourcetype as ""SRC_RESOURCETYPE"" from surgreqview v left join surgreqresource x on x.sr_slno = v.sr_slno " &
                         "left join doctor d on d.do_code = x.do_code where v.sr_slno = @p0 order by x.rs_id", srSlno)
        End Function

        ''' <summary>
        ''' The hospital's settings for the Admission Type and Other Details sections.
        ''' </summary>
        Public Function GetsurgreqparmList(ByVal hoCode As String) As DataTable
            Return Query("select mhc_thsreqadmntype as ""MHC_THSREQADMNTYPE"", mhc_thsreqotherdetails as ""MHC_THSREQOTHERDETAILS"" " &
                         "from hospital where ho_code = @p0", hoCode)
        End Function

        Public Function GetEquipmentAssignmentsBySrNo(ByVal hoCode As String, ByVal srSlno As String) As DataTable
            Return Query("select q.eq_name as ""EQ_NAME"" from surgreqequipment a join surgreq r on r.sr_slno = a.sr_slno " &
                         "join equipment q on q.eq_code = a.eq_code where r.ho_code = @p0 and a.sr_slno = @p1 order by q.eq_name", hoCode, srSlno)
        End Function

        ''' <summary>
        ''' The requests that share the unique request number and have no booking yet.
        ''' </summary>
        Public Function GetSurgeryDetailsFromPendingList(ByVal uniqueRequest As String) As DataTable
            Return Query("select sr_slno as ""SR_SLNO"", src_desc as ""SRC_DESC"", sr_code as ""SR_CODE"", rq_docode as ""RQ_DOCODE"", " &
                         "srn_hours as ""SRN_HOURS"", rq_date as ""RQ_DATE"", rq_surdate as ""RQ_SURDATE"", reqdoc_name as ""DOC_NAME"" " &
                         "from surgreqview where sr_uniqueno = @p0 and sch_date is null order by sr_slno", uniqueRequest)
        End Function

    End Class

End Namespace
