-- Tables of the microbiology request page, under the names the page reads; loading this file again does no harm
CREATE TABLE IF NOT EXISTS patient (
    ptc_ptno varchar(20) PRIMARY KEY,
    ptc_title varchar(10) NOT NULL DEFAULT '',
    ptc_ptname varchar(100) NOT NULL,
    ptc_sex char(1) NOT NULL DEFAULT 'O',          -- M, F, T or O
    ptn_yearage integer NOT NULL DEFAULT 0,
    ptn_monthage integer NOT NULL DEFAULT 0,
    ptn_dayage integer NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS ipadmission (
    ipno varchar(20) PRIMARY KEY,
    ptc_ptno varchar(20) NOT NULL,
    admission_date timestamp NOT NULL,
    nursing_station varchar(50) NOT NULL,
    bed_number varchar(20) NOT NULL,
    bedcode varchar(20) NOT NULL,
    room_type varchar(50) NOT NULL,
    rmc_desc varchar(100)
);

CREATE TABLE IF NOT EXISTS opconsult (
    opn_key serial PRIMARY KEY,
    vsc_slno varchar(20) NOT NULL,
    ptc_ptno varchar(20) NOT NULL,
    docode varchar(20) NOT NULL
);

-- complaints and history of a consultation, in the order entered
CREATE TABLE IF NOT EXISTS opcomplaint (
    edc_slno serial PRIMARY KEY,
    opn_key integer NOT NULL,
    edc_remarks varchar(2000) NOT NULL
);

-- specimen master; special marks the special specimens, so that serial numbers never collide between the two lists
CREATE TABLE IF NOT EXISTS microspecimen (
    slno integer PRIMARY KEY,
    type varchar(50) NOT NULL,
    description varchar(100) NOT NULL,
    special boolean NOT NULL DEFAULT false
);

CREATE SEQUENCE IF NOT EXISTS microrequest_code_seq;

-- one row per specimen of a request
CREATE TABLE IF NOT EXISTS microrequest (
    pmn_code integer NOT NULL,
    pmn_slno integer NOT NULL,
    pmc_remarks varchar(2000),
    pmc_reqtype varchar(1),
    pmc_clinicalnotes text,
    pmc_antibiotic text,
    pmd_reqdate timestamp,
    pmd_entdate timestamp,
    pmd_vstdate timestamp,
    pmc_opip varchar(2) NOT NULL,                  -- IP or OP
    pmc_ipvisitno varchar(20) NOT NULL,            -- the IP number, or the visit number
    pmc_docode varchar(20) NOT NULL,
    pmc_pdcode varchar(20) NOT NULL,
    pmc_ptno varchar(20) NOT NULL,
    pmc_prslno varchar(20) NOT NULL,
    PRIMARY KEY (pmn_code, pmn_slno)
);

INSERT INTO microspecimen (slno, type, description, special) VALUES
    (1, 'Blood', 'Blood culture and sensitivity', false),
    (2, 'Urine', 'Urine culture and sensitivity', false),
    (3, 'Swab', 'Throat swab', false),
    (4, 'Blood', 'Blood smear for malarial parasite', false),
    (5, 'Urine', 'Urine microscopy', false),
    (6, 'Swab', 'Wound swab', false),
    (101, 'Fluid', 'Cerebrospinal fluid', true),
    (102, 'Tissue', 'Tissue biopsy', true),
    (103, 'Fluid', 'Pleural fluid', true),
    (104, 'Tissue', 'Bone marrow aspirate', true)
ON CONFLICT (slno) DO NOTHING;
