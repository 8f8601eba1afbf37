-- Growth chart database: patients and their visits, doctors, the hospital, and the reference
-- percentiles that the charts draw (loaded from reference.csv).
CREATE TABLE patients (
    pt_no text PRIMARY KEY,
    ptc_title text,
    ptc_ptname text NOT NULL,
    ptc_loadd1 text, ptc_loadd2 text, ptc_loadd3 text, ptc_loadd4 text,
    ptc_sex text,
    ptd_dob date,
    ptn_age integer,                        -- age in years, when only an age is known
    ptc_lophone text, ptc_email text, ptc_mobile text,
    sourceofinformation text, ptc_nationality text, religion text, region text,
    occupation text, marritalstatus text, nextofkin text, kinrelation text,
    ptd_date date NOT NULL DEFAULT current_date   -- registration date
);

-- One row a visit; a measurement not taken stays NULL.
CREATE TABLE visits (
    pt_no text NOT NULL REFERENCES patients ON DELETE CASCADE,
    visit_date date NOT NULL,
    height numeric,                         -- cm
    weight numeric,                         -- kg
    hc numeric                              -- head circumference, cm
);

CREATE TABLE departments (
    dept_id serial PRIMARY KEY,
    departmentname text NOT NULL
);

CREATE TABLE doctors (
    docode text PRIMARY KEY,
    docname text NOT NULL,
    salutation text,
    docqualification text,
    dept_id integer REFERENCES departments
);

CREATE TABLE doctor_settings (
    docode text PRIMARY KEY REFERENCES doctors ON DELETE CASCADE,
    defaultdoclabel text
);

CREATE TABLE hospital (
    hospitalname text, address text, phone text, email text
);

-- chart: height, weight, bmi (2-20 y; IN 5-18 y), height36, weight36, hc36 (0-36 months; IN 0-60),
-- wfl (weight for length). type: US or IN. sex: M or F. x: age in months (IN 5-18 y: in years),
-- or length in cm for wfl. A percentile that the source does not publish is NULL.
CREATE TABLE growth_reference (
    chart text NOT NULL,
    type text NOT NULL,
    sex text NOT NULL,
    x numeric NOT NULL,
    p3 numeric, p5 numeric, p10 numeric, p25 numeric, p50 numeric,
    p75 numeric, p85 numeric, p90 numeric, p95 numeric, p97 numeric,
    gcc_p1 numeric, gcc_p15 numeric, gcc_p85 numeric, gcc_p99 numeric,
    PRIMARY KEY (chart, type, sex, x)
);
