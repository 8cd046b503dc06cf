-- The booking page's tables, with the master data a first booking needs.
CREATE TABLE hospital_settings (appointment_mode varchar(10) NOT NULL);
CREATE TABLE salutation (sacode varchar(10) PRIMARY KEY, saalias varchar(20) NOT NULL, active varchar(1) NOT NULL DEFAULT 'Y');
CREATE TABLE equipment_type (eqt_code varchar(10) PRIMARY KEY, eqt_name varchar(60) NOT NULL);
CREATE TABLE equipment (eq_code varchar(10) PRIMARY KEY, eq_name varchar(60) NOT NULL, eq_category varchar(1) NOT NULL,
    eqt_code varchar(10) NOT NULL REFERENCES equipment_type);
CREATE TABLE procedures (pd_code varchar(10) PRIMARY KEY, pdc_desc varchar(80) NOT NULL, eqt_code varchar(10) NOT NULL REFERENCES equipment_type);
CREATE TABLE doctor (do_code varchar(10) PRIMARY KEY, doc_name varchar(60) NOT NULL, ho_code varchar(10),
    physio boolean NOT NULL DEFAULT false, reference boolean NOT NULL DEFAULT false);
CREATE TABLE ref_hospital (rh_code varchar(10) PRIMARY KEY, rhc_desc varchar(80) NOT NULL);
-- A machine's working hours, each day; slot_minutes is the length of one slot.
CREATE TABLE machine_schedule (eq_code varchar(10) NOT NULL REFERENCES equipment, from_time time NOT NULL, to_time time NOT NULL,
    break_start time, break_end time, slot_minutes integer NOT NULL);
CREATE TABLE slot_block (eq_code varchar(10) NOT NULL REFERENCES equipment, block_date date NOT NULL, from_time time NOT NULL, to_time time NOT NULL,
    cancelled varchar(1) NOT NULL DEFAULT 'N');
CREATE TABLE patient_type (ptcode varchar(10) PRIMARY KEY, ptc_desc varchar(60) NOT NULL);
CREATE TABLE patient (ptno varchar(10) PRIMARY KEY, sacode varchar(10) REFERENCES salutation, ptfullname varchar(80) NOT NULL,
    ptgender varchar(1) NOT NULL, ptdob date NOT NULL, ptmobile varchar(25) NOT NULL DEFAULT '', ptemail varchar(70) NOT NULL DEFAULT '',
    ptnationality varchar(20) NOT NULL DEFAULT '', ptaddress1 varchar(80) NOT NULL DEFAULT '', ptaddress2 varchar(80) NOT NULL DEFAULT '',
    ptaddress3 varchar(80) NOT NULL DEFAULT '', ptaddress4 varchar(80) NOT NULL DEFAULT '', ptcode varchar(10) REFERENCES patient_type);
CREATE TABLE death_register (ptno varchar(10) PRIMARY KEY REFERENCES patient, death_date date NOT NULL);
-- A message shown when the patient is picked; block_booking hides Save.
CREATE TABLE patient_message (ptno varchar(10) PRIMARY KEY REFERENCES patient, message varchar(200) NOT NULL, block_booking boolean NOT NULL);
CREATE TABLE physio_request (phy_code bigint NOT NULL, pd_code varchar(10) NOT NULL REFERENCES procedures, ptno varchar(10) NOT NULL REFERENCES patient,
    req_date date NOT NULL, PRIMARY KEY (phy_code, pd_code));
-- ptno is '' for a person who is not registered; phy_code 0 for a booking with no physio request.
CREATE TABLE booking (bk_slno serial PRIMARY KEY, ho_code varchar(10) NOT NULL, eq_code varchar(10) NOT NULL REFERENCES equipment,
    eqt_code varchar(10) NOT NULL, phy_code bigint NOT NULL, ptno varchar(10) NOT NULL, sacode varchar(10) NOT NULL, salutation varchar(20) NOT NULL,
    patient_name varchar(80) NOT NULL, mobile varchar(25) NOT NULL, email varchar(70) NOT NULL, address1 varchar(80) NOT NULL, address2 varchar(80) NOT NULL,
    dob date NOT NULL, day_age integer NOT NULL, month_age integer NOT NULL, year_age integer NOT NULL, gender varchar(1) NOT NULL,
    do_code varchar(10), proc_code varchar(10) NOT NULL, remarks varchar(80) NOT NULL, confirmed varchar(1) NOT NULL, confirm_remarks varchar(80) NOT NULL,
    reference varchar(1) NOT NULL, ref_doctor varchar(10) NOT NULL, ref_hospital varchar(10) NOT NULL, book_date date NOT NULL,
    from_time timestamp NOT NULL, to_time timestamp NOT NULL, outlet_code varchar(10) NOT NULL, bill_counter_code varchar(10) NOT NULL,
    user_code varchar(20) NOT NULL, cancelled varchar(1) NOT NULL DEFAULT 'N', cancel_remarks varchar(80) NOT NULL DEFAULT '');

INSERT INTO hospital_settings VALUES ('Free');
INSERT INTO salutation (sacode, saalias) VALUES ('1', 'Mr.'), ('2', 'Mrs.'), ('3', 'Ms.'), ('4', 'Dr.'), ('5', 'Baby');
INSERT INTO patient_type VALUES ('GEN', 'General'), ('INS', 'Insurance');
INSERT INTO equipment_type VALUES ('US', 'Ultrasound Therapy');
INSERT INTO equipment VALUES ('US1', 'ULTRASOUND MACHINE 1', 'P', 'US');
INSERT INTO procedures VALUES ('USTH', 'Ultrasound Therapy Session', 'US');
INSERT INTO machine_schedule VALUES ('US1', '08:00', '17:00', '13:00', '14:00', 15);
INSERT INTO doctor VALUES ('D1', 'Dr. Physio One', 'H1', true, false), ('R1', 'Dr. Referring One', NULL, false, true);
INSERT INTO ref_hospital VALUES ('RH1', 'City Clinic');
