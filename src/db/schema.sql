-- Tables of the semen-analysis form. Patients are registered by the hospital's own program.
CREATE TABLE IF NOT EXISTS patient (
    pt_no      varchar(20) PRIMARY KEY,
    ptc_ptname varchar(100) NOT NULL,
    ptc_sex    char(1) NOT NULL,
    ptd_dob    date
);

CREATE TABLE IF NOT EXISTS opconsult (
    opn_key    serial PRIMARY KEY,
    pt_no      varchar(20) NOT NULL,
    visit_slno varchar(20) NOT NULL,
    do_code    varchar(20) NOT NULL,
    visit_date date NOT NULL,
    user_code  varchar(20)
);

CREATE TABLE IF NOT EXISTS infertility (
    opn_key           integer PRIMARY KEY REFERENCES opconsult,
    pt_no             varchar(20) NOT NULL,
    visit_slno        varchar(20) NOT NULL,
    do_code           varchar(20) NOT NULL,
    in_husname        varchar(40),
    in_husocc         varchar(25),
    in_husedu         varchar(25),
    in_husage         integer,
    in_wifename       varchar(40),
    in_wifeocc        varchar(25),
    in_wifeedu        varchar(25),
    in_wifeage        integer,
    in_semremarks     varchar(400),
    in_morphology     varchar(10),
    in_morphologydata varchar(30)
);

CREATE TABLE IF NOT EXISTS infertility_semen (
    opn_key         integer NOT NULL REFERENCES infertility,
    isn_slno        integer NOT NULL,
    isd_date        date NOT NULL,
    isc_volume      varchar(20),
    isc_viscosity   varchar(20),
    isc_totspermcnt varchar(20),
    isn_activemot   varchar(20),
    isn_sluggmot    varchar(20),
    isn_dead        varchar(20),
    isc_pus         varchar(20),
    isc_rbc         varchar(20),
    isn_normal      numeric(10, 2),
    isn_abnormal    numeric(10, 2),
    PRIMARY KEY (opn_key, isn_slno)
);
