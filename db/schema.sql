-- The Radiology Result View's tables: the plainest that hold what its pages read and write.
CREATE TABLE hospital (
    mh_code varchar(10) PRIMARY KEY,
    multihospitalname varchar(100) NOT NULL,
    active char(1) NOT NULL DEFAULT 'Y',
    lb_code varchar(10) NOT NULL DEFAULT ''
);

CREATE TABLE portal_settings (
    psc_hocode varchar(10) PRIMARY KEY REFERENCES hospital,
    psc_distributed char(1) NOT NULL DEFAULT 'N',
    psc_resultafterdrview char(1) NOT NULL DEFAULT 'Y'
);

-- A portal user has one row a hospital of the group, under one pun_code.
CREATE TABLE portal_user (
    pun_code serial,
    ho_code varchar(10) NOT NULL REFERENCES hospital,
    username varchar(50) NOT NULL,
    password varchar(50) NOT NULL,
    pt_no varchar(10) NOT NULL DEFAULT '',
    display_name varchar(100) NOT NULL DEFAULT '',
    balance numeric(12, 2) NOT NULL DEFAULT 0,
    PRIMARY KEY (pun_code, ho_code),
    UNIQUE (username, ho_code)
);

CREATE TABLE patient (
    pt_no varchar(10) PRIMARY KEY,
    ptc_name varchar(100) NOT NULL
);

CREATE TABLE portal_patient_link (
    ppn_puncode int NOT NULL,
    pt_no varchar(10) NOT NULL,
    ppn_active int NOT NULL DEFAULT 1,
    PRIMARY KEY (ppn_puncode, pt_no)
);

CREATE TABLE bill (
    bmc_slno int PRIMARY KEY,
    bm_no varchar(20) NOT NULL,
    bmd_date timestamp NOT NULL,
    pt_no varchar(10) NOT NULL REFERENCES patient,
    bmc_ipopind char(2) NOT NULL,
    ho_code varchar(10) NOT NULL REFERENCES hospital
);

-- One row a radiology test of a bill, with its report.
CREATE TABLE rad_result (
    bmc_slno int NOT NULL REFERENCES bill,
    bmc_cnt int NOT NULL,
    pd_code varchar(10) NOT NULL,
    tsc_pdcodesub varchar(10) NOT NULL DEFAULT '',
    pg_code varchar(10) NOT NULL DEFAULT '',
    pdc_desc varchar(100) NOT NULL,
    scan_entered char(1) NOT NULL DEFAULT 'N',
    scan_checked char(1) NOT NULL DEFAULT 'N',
    scan_doctorview char(1) NOT NULL DEFAULT 'N',
    report text NOT NULL DEFAULT '',
    PRIMARY KEY (bmc_slno, bmc_cnt)
);

CREATE TABLE portal_result_view (
    bmc_slno int NOT NULL,
    bmc_cnt int NOT NULL,
    print_stat char(1) NOT NULL,
    remarks varchar(100) NOT NULL DEFAULT '',
    viewed_on timestamp NOT NULL DEFAULT now()
);
