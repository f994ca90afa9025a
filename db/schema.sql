-- Lab analyzers, hospital procedures and their mappings, with sample data of two hospitals.
CREATE TABLE equipment (
    eq_code      varchar(10) PRIMARY KEY,
    eq_name      varchar(100) NOT NULL,
    eq_type_code varchar(10) NOT NULL
);

CREATE TABLE procedures (
    pd_code  varchar(10) PRIMARY KEY,
    pdc_desc varchar(200) NOT NULL,
    pg_code  varchar(10) NOT NULL,
    ho_code  varchar(10) NOT NULL
);

CREATE TABLE equipment_procedure (
    eq_code      varchar(10) NOT NULL REFERENCES equipment,
    eq_type_code varchar(10) NOT NULL,
    pd_code      varchar(10) NOT NULL REFERENCES procedures,
    pg_code      varchar(10) NOT NULL,
    epc_pdcode   varchar(4) NOT NULL,
    epc_smcode   varchar(4) NOT NULL,
    epc_send     char(1) NOT NULL,
    epc_formula  varchar(100) NOT NULL,
    PRIMARY KEY (eq_code, pd_code)
);

INSERT INTO equipment VALUES
    ('EQ01', 'Biochemistry Analyzer', 'BIO'),
    ('EQ02', 'Hematology Analyzer', 'HEM'),
    ('EQ03', 'Electrolyte Analyzer', 'ELE');

INSERT INTO procedures VALUES
    ('PD001', 'Blood Glucose Fasting', 'PG01', 'H1'),
    ('PD002', 'Blood Glucose Random', 'PG01', 'H1'),
    ('PD003', 'Serum Creatinine', 'PG01', 'H1'),
    ('PD004', 'Complete Blood Count', 'PG02', 'H1'),
    ('PD005', 'Serum Sodium & Potassium', 'PG03', 'H1'),
    ('PD101', 'Glucose Tolerance Test', 'PG01', 'H2'),
    ('PD102', 'Hemoglobin', 'PG02', 'H2');

INSERT INTO equipment_procedure VALUES
    ('EQ01', 'BIO', 'PD001', 'PG01', 'GLUF', 'SER', 'Y', ''),
    ('EQ01', 'BIO', 'PD003', 'PG01', 'CREA', 'SER', 'N', 'x*88.4'),
    ('EQ02', 'HEM', 'PD004', 'PG02', 'CBC', 'WB', 'Y', '');
