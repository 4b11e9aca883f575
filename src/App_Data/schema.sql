-- The tables the theatre print page reads (PostgreSQL). Setup loads this file into an empty
-- database. Its only rows are the hospital's own; the rest of the hospital system fills the others.

create table hospital (
    ho_code varchar(10) primary key,
    ho_name varchar(100) not null,
    ho_address1 varchar(100),
    ho_address2 varchar(100),
    ho_address3 varchar(100),
    ho_address4 varchar(100),
    ho_phone varchar(30),
    ho_email varchar(100),
    -- Print settings: "Sternal Closure" on the booking sheet, and the Admission Type and Other
    -- Details sections of the surgery request details.
    mhc_sternalvisible char(1),
    mhc_thsreqadmntype char(1) not null default 'N',
    mhc_thsreqotherdetails char(1) not null default 'N'
);

create table patient (
    pt_no varchar(20) primary key,
    ptc_title varchar(10),
    ptc_ptname varchar(100) not null,
    ptc_sex char(1) not null default 'O',
    ptd_dob timestamp,
    ptd_date timestamp not null default now(),
    ptc_loadd1 varchar(100),
    ptc_loadd2 varchar(100),
    ptc_loadd3 varchar(100),
    ptc_loadd4 varchar(100),
    ptc_lopin varchar(10),
    ptc_lophone varchar(30),
    ptc_mobile varchar(30),
    ptc_email varchar(100),
    ptc_blgroup varchar(5),
    ptc_insurance char(1),
    ptc_insurancecompany varchar(100),
    ptc_nationality varchar(50),
    ptc_religion varchar(50),
    ptc_occupation varchar(50),
    ptc_maritalstatus varchar(20),
    ptc_nextofkin varchar(100),
    ptc_kinrelation varchar(50),
    ptc_sourceofinfo varchar(100)
);

-- The patient with the age reached today in years, months and days (0 without a birth date).
create view patientview as
select p.*,
       coalesce(extract(year from age(current_date, p.ptd_dob::date))::int, 0) as ptn_yearage,
       coalesce(extract(month from age(current_date, p.ptd_dob::date))::int, 0) as ptn_monthage,
       coalesce(extract(day from age(current_date, p.ptd_dob::date))::int, 0) as ptn_dayage,
       coalesce(extract(year from age(current_date, p.ptd_dob::date))::int, 0) || 'Y' as ptc_age
from patient p;

create table opvisit (
    vsc_slno varchar(20) primary key,
    pt_no varchar(20) not null references patient,
    vsd_date timestamp not null
);

create table admission (
    ip_no varchar(20) primary key,
    pt_no varchar(20) not null references patient,
    ipd_date timestamp not null,
    ipc_reason varchar(200),
    ipc_nursingstation varchar(50),
    ipc_bed varchar(20),
    ipc_roomtype varchar(50)
);

create table doctor (
    do_code varchar(10) primary key,
    doc_name varchar(100) not null,
    doc_qualification varchar(100),
    doc_speciality varchar(100)
);

-- Nurses and other theatre staff.
create table employee (
    emp_code varchar(10) primary key,
    emp_name varchar(100) not null
);

create table theatre (th_code varchar(10) primary key, thc_desc varchar(100) not null);
create table surgery (sr_code varchar(10) primary key, src_desc varchar(200) not null);
create table surgerytype (st_code varchar(10) primary key, stc_desc varchar(100) not null);
create table anaesthesia (an_code varchar(10) primary key, anc_desc varchar(100) not null);
create table paymenttype (sp_ptcode varchar(10) primary key, spc_desc varchar(100) not null);
create table roomcategory (rc_code varchar(10) primary key, rcc_desc varchar(100) not null);
create table surgeryposition (ss_code varchar(10) primary key, ssc_desc varchar(100) not null);
create table equipment (eq_code varchar(10) primary key, eq_name varchar(100) not null);
create table icd (ic_code varchar(10) primary key, icc_desc varchar(200) not null);
create table theatreprocedure (
    pd_code varchar(10) primary key,
    pdc_desc varchar(200) not null,
    pdc_hour char(1) not null default 'N'  -- Y: the quantity charged is in hours
);

-- Insurance policies, each for one out-patient visit or one admission.
create table insurance (
    ins_slno varchar(20) primary key,
    pt_no varchar(20) not null references patient,
    vsc_slno varchar(20) references opvisit,
    ip_no varchar(20) references admission,
    ins_company varchar(100),
    ins_policyname varchar(100),
    ins_policyno varchar(50),
    ins_tpa varchar(100),
    ind_pto timestamp
);

-- Surgery requests. Requests made together share sr_uniqueno.
create table surgreq (
    sr_slno varchar(20) primary key,
    sr_uniqueno varchar(20) not null,
    ho_code varchar(10) not null references hospital,
    pt_no varchar(20) not null references patient,
    ip_no varchar(20) references admission,
    rq_docode varchar(10) not null references doctor,
    rq_date timestamp not null,
    rq_surdate timestamp not null,
    st_code varchar(10) references surgerytype,
    an_code varchar(10) references anaesthesia,
    sp_ptcode varchar(10) references paymenttype,
    ss_code varchar(10) references surgeryposition,
    src_woundlevel varchar(50),
    src_priority char(1) not null default 'L',  -- L normal, E elective, H urgent, R emergency
    src_accomodationtype varchar(2),  -- WD ward, VI VIP, IN ICU/NICU, SS short stay
    src_remarks text,
    src_medical char(1) not null default 'N',
    src_surgical char(1) not null default 'N',
    src_obs char(1) not null default 'N',
    src_other char(1) not null default 'N',
    src_otherdetails varchar(200),
    src_site varchar(100),
    src_side varchar(50),
    src_asstrequired char(1) not null default 'N',
    src_isolationroom char(1) not null default 'N',
    src_preanaesthapp char(1) not null default 'N',
    src_bloodinvestigation char(1) not null default 'N',
    src_bloodrequired char(1) not null default 'N',
    srn_bloodrequnits int,
    src_bloodreqtype varchar(10),
    src_sigmedicalprob text,
    src_preopinstruct text,
    src_otherdiagnosis text,
    prc_anticoagmedication char(1) not null default 'N',
    prc_medicines varchar(200),
    prn_stopmedicinedays int
);

-- The surgeries of a request; one of them is the primary surgery.
create table surgreqsurgery (
    sr_slno varchar(20) not null references surgreq,
    sr_code varchar(10) not null references surgery,
    srl_primary char(1) not null default 'N',
    srn_hours numeric not null,
    primary key (sr_slno, sr_code)
);

create table surgreqresource (
    rs_id serial primary key,
    sr_slno varchar(20) not null references surgreq,
    do_code varchar(10) not null references doctor,
    src_type varchar(20) not null check (src_type in ('Surgeon', 'Anaesthesiologist')),
    src_resourcetype varchar(20) not null
);

create table surgreqequipment (
    sr_slno varchar(20) not null references surgreq,
    eq_code varchar(10) not null references equipment,
    primary key (sr_slno, eq_code)
);

create table surgreqdiagnosis (
    sr_slno varchar(20) not null references surgreq,
    ic_code varchar(10) not null references icd,
    diaglevel varchar(50),
    diagtype varchar(50)
);

-- Theatre bookings with their time path (the stage times and who recorded them).
create table theatbook (
    tb_slno varchar(20) primary key,
    ho_code varchar(10) not null references hospital,
    pt_no varchar(20) not null references patient,
    ip_no varchar(20) references admission,
    th_code varchar(10) not null references theatre,
    tbd_scheduled timestamp not null,
    tbd_booked timestamp not null,
    tbn_hours numeric not null,
    st_code varchar(10) references surgerytype,
    an_code varchar(10) references anaesthesia,
    rc_code varchar(10) references roomcategory,
    sr_slno varchar(20) references surgreq,
    tbc_surgeryfreetext text,
    tbc_preopinstruct text,
    tbc_remarks text,
    tbd_arrivedon timestamp,
    tbc_arrivedby varchar(100),
    tbd_preopentry timestamp,
    tbc_preopentryby varchar(100),
    tbd_anaestartedon timestamp,
    tbc_anaesstartedby varchar(100),
    tbd_fullyanaeson timestamp,
    tbc_fullyanaesby varchar(100),
    tbd_surgstartedon timestamp,
    tbd_surgcompletedon timestamp,
    tbd_postopentry timestamp,
    tbc_postopentryby varchar(100),
    tbd_anaesawakedon timestamp,
    tbc_anaesawakedby varchar(100),
    tbd_exitedon timestamp,
    tbc_exitby varchar(100)
);

-- The surgeries booked, each with the surgery requested for it.
create table theatbooksurgery (
    tb_slno varchar(20) not null references theatbook,
    sl int not null,
    sr_code varchar(10) not null references surgery,
    rq_sr_code varchar(10) references surgery,
    tbn_hours numeric not null,
    prc_anticoagmedication char(1) not null default 'N',
    prc_medicines varchar(200),
    prn_stopmedicinedays int,
    primary key (tb_slno, sl)
);

-- The team and equipment of a booking: stage B as planned at booking, S as recorded in the
-- surgery entry. emp_type SR surgeon and AN anaesthesiologist (do_code), SN scrub nurse, CN
-- circulating nurse and OT other staff (emp_code), EQ equipment (eq_code).
create table theatbookteam (
    tm_id serial primary key,
    tb_slno varchar(20) not null references theatbook,
    tmc_stage char(1) not null check (tmc_stage in ('B', 'S')),
    emp_type varchar(2) not null,
    surgen_type varchar(20),
    do_code varchar(10) references doctor,
    emp_code varchar(10) references employee,
    eq_code varchar(10) references equipment,
    src_sternalclosure char(1)
);

create table theatbookdiagnosis (
    tb_slno varchar(20) not null references theatbook,
    ic_code varchar(10) not null references icd,
    diaglevel varchar(50),
    diagtype varchar(50)
);

-- The booking with its patient, descriptions and booked surgeries.
create view theatbookview as
select b.*, p.ptc_ptname, p.ptc_sex, p.ptn_yearage, p.ptn_monthage, p.ptn_dayage, p.ptc_age,
       t.thc_desc, st.stc_desc, an.anc_desc,
       (select string_agg(s.src_desc, ', ' order by x.sl) from theatbooksurgery x
        join surgery s on s.sr_code = x.sr_code where x.tb_slno = b.tb_slno) as surgeries
from theatbook b
join patientview p on p.pt_no = b.pt_no
join theatre t on t.th_code = b.th_code
left join surgerytype st on st.st_code = b.st_code
left join anaesthesia an on an.an_code = b.an_code;

-- The request with its descriptions and its primary surgery; sch_date is the time of the
-- first booking made for it.
create view surgreqview as
select r.*, l.sr_code, s.src_desc, l.srn_hours, st.stc_desc, d.doc_name as reqdoc_name,
       an.anc_desc, pt.spc_desc, ss.ssc_desc,
       (select min(b.tbd_scheduled) from theatbook b where b.sr_slno = r.sr_slno) as sch_date
from surgreq r
left join surgreqsurgery l on l.sr_slno = r.sr_slno and l.srl_primary = 'Y'
left join surgery s on s.sr_code = l.sr_code
left join surgerytype st on st.st_code = r.st_code
left join doctor d on d.do_code = r.rq_docode
left join anaesthesia an on an.an_code = r.an_code
left join paymenttype pt on pt.sp_ptcode = r.sp_ptcode
left join surgeryposition ss on ss.ss_code = r.ss_code;

-- The surgery entry made after the operation.
create table surgentry (
    tb_slno varchar(20) primary key references theatbook,
    psc_remarks text,
    ins_slno varchar(20) references insurance
);

create table surgentryprocedure (
    sp_id serial primary key,
    tb_slno varchar(20) not null references surgentry,
    pd_code varchar(10) not null references theatreprocedure,
    srn_qty numeric,
    rpc_scheme varchar(100)
);

-- Allergies: kind D drug (generic name and medicine), X other (type and description).
create table allergy (
    al_id serial primary key,
    pt_no varchar(20) not null references patient,
    al_kind char(1) not null check (al_kind in ('D', 'X')),
    al_generic varchar(100),
    al_medicine varchar(100),
    al_type varchar(100),
    al_other varchar(200)
);

-- Stored signature images (PNG); kind D doctors, by doctor code.
create table signature (
    sg_kind char(1) not null,
    sg_code varchar(20) not null,
    sg_image bytea not null,
    primary key (sg_kind, sg_code)
);

insert into hospital (ho_code, ho_name, ho_address1, ho_address2, ho_address3, ho_address4, ho_phone, ho_email,
                      mhc_sternalvisible, mhc_thsreqadmntype, mhc_thsreqotherdetails)
values ('H1', 'City General Hospital', '12 Main Road', 'Riverside', NULL, NULL, '0484 200 100', 'info@citygeneral.example',
        'Y', 'Y', 'Y');
