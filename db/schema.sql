-- Tables of the Dialysis Schedule page. Column names are the ones the page reads.
CREATE TABLE IF NOT EXISTS dialysis_params (
    dpc_hocode      varchar(10) PRIMARY KEY,
    dpc_remindersms char(1) NOT NULL DEFAULT 'N'
);
CREATE TABLE IF NOT EXISTS doctor (
    doc_code varchar(10) PRIMARY KEY,
    doc_name varchar(100) NOT NULL
);
CREATE TABLE IF NOT EXISTS patient (
    pt_no        varchar(20) PRIMARY KEY,
    sac_alias    varchar(10),
    ptc_ptname   varchar(100) NOT NULL,
    ptn_yearage  int,
    ptn_monthage int,
    ptn_dayage   int,
    ptc_sex      char(1)
);
CREATE TABLE IF NOT EXISTS dialysis_request (
    dpd_reqno         int PRIMARY KEY,
    pt_no             varchar(20) NOT NULL REFERENCES patient,
    dpd_opnkey        bigint NOT NULL DEFAULT 0,  -- 0: no visit registered
    doc_code          varchar(10) REFERENCES doctor,
    dpd_reqdate       timestamp NOT NULL,
    dpd_startdate     date,
    dvc_patientstatus varchar(10) NOT NULL
);
CREATE TABLE IF NOT EXISTS dialysis_prescription (
    dp_slno          int PRIMARY KEY,
    dpd_reqno        int NOT NULL REFERENCES dialysis_request,
    ed_date          timestamp,
    dtc_desc         varchar(50),   -- dialysate type
    acc_desc         varchar(50),   -- anticoagulant
    acc_type         varchar(50),
    dfc_desc         varchar(50),   -- frequency
    dpn_duration     numeric(4,1),
    dpn_dryweight    numeric(5,1),
    prn_pumpspeed    int,
    prn_dialysate    int,
    prn_infuicion    int,
    prn_dosage       int,
    prc_heparenmodel char(1)
);
CREATE TABLE IF NOT EXISTS dialysis_visit (
    dv_slno           int GENERATED ALWAYS AS IDENTITY PRIMARY KEY,
    dp_slno           int NOT NULL REFERENCES dialysis_prescription,
    pt_no             varchar(20) NOT NULL REFERENCES patient,
    dvd_visitdate     date NOT NULL,
    dvd_nextschdate   date,
    ds_code           varchar(10),
    dvc_remarks       varchar(500),
    dvc_sms           char(1) NOT NULL,
    dvc_status        char(1) NOT NULL,
    dvc_patientstatus varchar(10),
    dvc_usercode      varchar(20) NOT NULL,
    dvc_finyear       varchar(4),
    dvc_schtype       varchar(1) NOT NULL  -- 'S', or '' for a one-time schedule
);
