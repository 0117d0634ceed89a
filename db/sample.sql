-- Sample data; the blocking and the booking are on the day it is loaded.
INSERT INTO hospital VALUES ('H1', 'City Hospital', 'Y', 1), ('H2', 'North Clinic', 'N', 1);
INSERT INTO salutation VALUES ('1', 'Mr.', 'Y'), ('2', 'Mrs.', 'Y'), ('3', 'Ms.', 'Y'), ('4', 'Dr.', 'Y'), ('5', 'Master', 'N');
INSERT INTO equipment_type VALUES ('CT', 'Computed Tomography'), ('MRI', 'Magnetic Resonance');
INSERT INTO equipment VALUES ('CT01', 'CT SCANNER ONE', 'CT', 'R'), ('MR01', 'MRI UNIT A', 'MRI', 'R');
INSERT INTO rad_procedure VALUES ('P01', 'CT Brain'), ('P02', 'CT Chest'), ('P03', 'MRI Spine'), ('P04', 'MRI Knee');
INSERT INTO equipment_procedure VALUES ('CT01', 'P01'), ('CT01', 'P02'), ('MR01', 'P03'), ('MR01', 'P04');
INSERT INTO doctor VALUES ('D1', 'Dr. Asha Rao', 'Y', 'N'), ('D2', 'Dr. Omar Said', 'Y', 'Y'), ('D3', 'Dr. Lena Berg', 'N', 'Y');
INSERT INTO ref_hospital VALUES ('R1', 'Lakeside Hospital'), ('R2', 'Hill Medical Centre');
INSERT INTO machine_schedule (eq_code, ho_code, from_time, to_time, slot_minutes, break_start, break_end) VALUES
  ('CT01', 'H1', '08:00', '13:00', 10, '11:00', '11:30'), ('MR01', 'H1', '09:00', '17:00', 20, NULL, NULL),
  ('CT01', 'H2', '08:00', '13:00', 10, '11:00', '11:30'), ('MR01', 'H2', '09:00', '17:00', 20, NULL, NULL);
INSERT INTO slot_blocking (eq_code, block_date, from_time, to_time) VALUES ('CT01', CURRENT_DATE, '12:00', '12:30');
INSERT INTO patient_type VALUES ('GEN', 'General'), ('STF', 'Staff');
INSERT INTO patient (ptno, sacode, ptfullname, ptgender, ptdob, ptmobile, ptemail, ptaddress1, ptaddress2, ptaddress3, ptnationality, ptcode) VALUES
  ('P000001', '1', 'John Smith', 'M', '1980-05-14', '0501234567', 'john@example.com', '12 Palm Street', '', 'Riverside', 'British', 'GEN'),
  ('P000002', '2', 'Mary Jones', 'F', '1950-02-01', '0507654321', '', '3 Oak Road', '', '', 'Irish', 'GEN'),
  ('P000003', '1', 'Ali Khan', 'M', '1992-11-30', '0551112222', 'ali@example.com', '8 Cedar Lane', '', '', 'Indian', 'STF'),
  ('P000004', '3', 'Sara Lee', 'F', '2001-07-09', '0553334444', '', '21 Bay View', 'Flat 4', '', 'Korean', NULL);
INSERT INTO death_register VALUES ('P000002', CURRENT_DATE - 30);
INSERT INTO patient_message (ptno, message, blocking) VALUES
  ('P000003', 'outstanding bill, see the accounts office', 'Y'), ('P000004', 'allergic to contrast dye', 'N');
INSERT INTO booking (eq_code, et_code, book_date, from_time, to_time, pt_no, sacode, salutation, pt_name, gender, dob,
  day_age, month_age, year_age, mobile, email, address1, address2, remarks, reference, do_code, pd_code, ho_code, user_code) VALUES
  ('CT01', 'CT', CURRENT_DATE, CURRENT_DATE + time '10:00', CURRENT_DATE + time '10:20', 'P000001', '1', 'Mr.', 'John Smith', 'M',
   '1980-05-14', 0, 0, 0, '0501234567', 'john@example.com', '12 Palm Street', ' Riverside', 'Sample booking', 'N', 'D1', 'P01', 'H1', 'admin');
