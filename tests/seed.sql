-- The tests' own data, made anew before each run; every code starts with X.
DELETE FROM booking WHERE eq_code LIKE 'X%';
DELETE FROM physio_request WHERE ptno LIKE 'X%';
DELETE FROM slot_block WHERE eq_code LIKE 'X%';
DELETE FROM machine_schedule WHERE eq_code LIKE 'X%';
DELETE FROM equipment WHERE eq_code LIKE 'X%';
DELETE FROM patient_message WHERE ptno LIKE 'X%';
DELETE FROM death_register WHERE ptno LIKE 'X%';
DELETE FROM patient WHERE ptno LIKE 'X%';

INSERT INTO equipment (eq_code, eq_name, eq_category, eqt_code) SELECT 'X' || c, 'TEST MACHINE ' || c, 'P', 'US' FROM unnest(ARRAY['A','B','C','D','E','F']) c;
INSERT INTO machine_schedule SELECT eq_code, '09:00', '12:00', NULL, NULL, 15 FROM equipment WHERE eq_code LIKE 'X%' AND eq_code <> 'XB';
INSERT INTO machine_schedule VALUES ('XB', '09:00', '12:00', '10:00', '10:30', 15);
INSERT INTO slot_block VALUES ('XC', '2030-01-07', '10:00', '10:30', 'N'), ('XD', '2030-01-07', '10:00', '10:30', 'Y');

-- XP01 was born tomorrow 48 years ago (a leap year stays one), so this month's day of birth is not yet reached.
INSERT INTO patient (ptno, sacode, ptfullname, ptgender, ptdob, ptmobile, ptemail, ptnationality, ptaddress1, ptaddress2, ptcode) VALUES
    ('XP01', '1', 'Xavier Quill', 'M', (current_date + 1 - interval '48 years')::date, '7770001', 'xavier@example.com', 'Kenyan', '12 Main St', 'Kochi', 'GEN'),
    ('XP02', '1', 'Xander Late', 'M', '1950-01-01', '7770002', '', '', '', '', NULL),
    ('XP03', '3', 'Xena Owing', 'F', '1970-03-03', '7770003', '', '', '', '', NULL),
    ('XP04', '2', 'Xiomara Gel', 'F', '1990-01-20', '7770004', '', '', '', '', NULL);
INSERT INTO patient (ptno, sacode, ptfullname, ptgender, ptdob) SELECT 'XPG' || n, '1', 'Xpager Person ' || n, 'M', '2000-01-01' FROM generate_series(10, 21) n;
INSERT INTO death_register VALUES ('XP02', '2026-01-01');
INSERT INTO patient_message VALUES ('XP03', 'pays first', true), ('XP04', 'use patient''s own gel', false);

INSERT INTO physio_request VALUES (4242, 'USTH', 'XP01', '2030-01-02');
INSERT INTO booking (bk_slno, ho_code, eq_code, eqt_code, phy_code, ptno, sacode, salutation, patient_name, mobile, email, address1, address2, dob, day_age,
    month_age, year_age, gender, do_code, proc_code, remarks, confirmed, confirm_remarks, reference, ref_doctor, ref_hospital, book_date, from_time, to_time,
    outlet_code, bill_counter_code, user_code, cancelled)
SELECT s, 'H1', e, 'US', p, pt, '1', 'Mr.', n, '7770001', '', '', '', '1980-05-10', 0, 0, 46, 'M', d, 'USTH', '', c, '', r, rd, rh, f::date, f, t, 'O1', 'B1', 'SEED', x
FROM (VALUES (900000, 'XA', 0, '', 'Booked Before', NULL, 'N', '', '', '', timestamp '2030-01-07 10:30', timestamp '2030-01-07 11:00', 'N'),
    (900009, 'XD', 0, '', 'Cancelled Before', NULL, 'N', '', '', '', '2030-01-07 10:30', '2030-01-07 11:00', 'Y'),
    (900001, 'XE', 0, 'XP01', 'Xavier Quill', 'D1', 'Y', 'Y', 'R1', 'RH1', '2030-01-13 10:00', '2030-01-13 10:30', 'N'),
    (900002, 'XE', 4242, 'XP01', 'Xavier Quill', 'D1', 'N', '', '', '', '2030-01-14 09:00', '2030-01-14 09:30', 'N'),
    (900003, 'XE', 0, '', 'Cut Me', NULL, 'N', '', '', '', '2030-01-15 09:00', '2030-01-15 09:30', 'N'),
    (900004, 'XF', 0, 'XP01', 'Xavier Quill', NULL, 'N', '', '', '', '2030-01-20 09:00', '2030-01-20 09:15', 'N'),
    (900005, 'XF', 0, 'XP01', 'Xavier Quill', NULL, 'Y', '', '', '', '2030-01-20 09:15', '2030-01-20 09:30', 'N')
) v (s, e, p, pt, n, d, c, r, rd, rh, f, t, x);
