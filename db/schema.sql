-- The radiology booking database (PostgreSQL). Flags are 'Y' or 'N'.
CREATE TABLE hospital (ho_code varchar(10) PRIMARY KEY, ho_name varchar(100) NOT NULL,
  charge_status varchar(1) NOT NULL DEFAULT 'N', appointment_mode int NOT NULL DEFAULT 1);
CREATE TABLE salutation (sacode varchar(10) PRIMARY KEY, saalias varchar(20) NOT NULL, active varchar(1) NOT NULL DEFAULT 'Y');
CREATE TABLE equipment_type (et_code varchar(10) PRIMARY KEY, et_name varchar(100) NOT NULL);
-- category 'R' is a radiology machine.
CREATE TABLE equipment (eq_code varchar(10) PRIMARY KEY, eq_name varchar(100) NOT NULL,
  et_code varchar(10) NOT NULL REFERENCES equipment_type, category varchar(1) NOT NULL DEFAULT 'R');
CREATE TABLE rad_procedure (pd_code varchar(10) PRIMARY KEY, pd_desc varchar(100) NOT NULL);
CREATE TABLE equipment_procedure (eq_code varchar(10) REFERENCES equipment, pd_code varchar(10) REFERENCES rad_procedure,
  PRIMARY KEY (eq_code, pd_code));
CREATE TABLE doctor (do_code varchar(10) PRIMARY KEY, do_name varchar(100) NOT NULL,
  radiology varchar(1) NOT NULL DEFAULT 'N', referring varchar(1) NOT NULL DEFAULT 'N');
CREATE TABLE ref_hospital (rh_code varchar(10) PRIMARY KEY, rh_name varchar(100) NOT NULL);
-- A machine's working span in a hospital, every day, in slots of slot_minutes; the break is optional.
CREATE TABLE machine_schedule (id serial PRIMARY KEY, eq_code varchar(10) NOT NULL REFERENCES equipment,
  ho_code varchar(10) NOT NULL REFERENCES hospital, from_time time NOT NULL, to_time time NOT NULL,
  slot_minutes int NOT NULL, break_start time, break_end time);
CREATE TABLE slot_blocking (id serial PRIMARY KEY, eq_code varchar(10) NOT NULL REFERENCES equipment,
  block_date date NOT NULL, from_time time NOT NULL, to_time time NOT NULL, cancelled varchar(1) NOT NULL DEFAULT 'N');
CREATE TABLE patient_type (ptcode varchar(10) PRIMARY KEY, ptdesc varchar(100) NOT NULL);
CREATE TABLE patient (ptno varchar(20) PRIMARY KEY, sacode varchar(10) REFERENCES salutation,
  ptfullname varchar(200) NOT NULL, ptgender varchar(1) NOT NULL, ptdob date NOT NULL,
  ptmobile varchar(30) NOT NULL DEFAULT '', ptemail varchar(100) NOT NULL DEFAULT '',
  ptaddress1 varchar(100) NOT NULL DEFAULT '', ptaddress2 varchar(100) NOT NULL DEFAULT '',
  ptaddress3 varchar(100) NOT NULL DEFAULT '', ptaddress4 varchar(100) NOT NULL DEFAULT '',
  ptnationality varchar(50) NOT NULL DEFAULT '', ptcode varchar(10) REFERENCES patient_type);
CREATE TABLE death_register (ptno varchar(20) PRIMARY KEY REFERENCES patient, death_date date NOT NULL);
-- A blocking message ('Y') stops a booking for the patient; another only warns.
CREATE TABLE patient_message (id serial PRIMARY KEY, ptno varchar(20) NOT NULL REFERENCES patient,
  message text NOT NULL, blocking varchar(1) NOT NULL DEFAULT 'N');
-- pt_no '' is a patient who is not registered.
CREATE TABLE booking (bk_slno serial PRIMARY KEY, eq_code varchar(10) NOT NULL REFERENCES equipment, et_code varchar(10),
  book_date date NOT NULL, from_time timestamp NOT NULL, to_time timestamp NOT NULL, old_to_time timestamp,
  pt_no varchar(20) NOT NULL DEFAULT '', sacode varchar(10), salutation varchar(20), pt_name varchar(200), gender varchar(1),
  dob date, day_age int, month_age int, year_age int, mobile varchar(30), email varchar(100), address1 varchar(200),
  address2 varchar(200), remarks text, oral_charge numeric(12,2) NOT NULL DEFAULT 0, iv_charge numeric(12,2) NOT NULL DEFAULT 0,
  confirm varchar(1) NOT NULL DEFAULT 'N', confirm_remarks text, reference varchar(1), ref_hosp_code varchar(10),
  ref_doctor_code varchar(10), do_code varchar(10), pd_code varchar(10), outlet_code varchar(10), bill_counter_code varchar(10),
  user_code varchar(20), ho_code varchar(10), token int NOT NULL DEFAULT 0, serial_no varchar(20),
  insurance varchar(1) NOT NULL DEFAULT 'N', priority varchar(10), cancelled varchar(1) NOT NULL DEFAULT 'N', cancel_remarks text);
