-- Test data for tests/Tests.vb, loaded after src/App_Data/schema.sql.
INSERT INTO DIALYSATETYPE VALUES ('DT1', 'Bicarbonate'), ('DT2', 'Acetate'), ('DT3', 'Bicarbonate Low Calcium');
INSERT INTO DIALYSERTYPE VALUES ('DR1', 'High flux F8'), ('DR2', 'Low flux F6'), ('DR3', 'Polysulfone 1.8 m2');
INSERT INTO DIALYSISMACHINE VALUES ('MA1', 'Machine Bay 1'), ('MA2', 'Machine Bay 2 (ICU)'), ('MA3', 'Portable RO unit');
INSERT INTO ANTICOAGULANT VALUES ('AC1', 'Heparin'), ('AC2', 'Citrate'), ('AC3', 'Low Molecular Weight Heparin');
INSERT INTO ANTICOAGTYPE VALUES ('AT1', 'AC1', 'Bolus'), ('AT2', 'AC1', 'Continuous infusion'), ('AT3', 'AC2', 'Continuous regional');
INSERT INTO DIALFREQUENCY VALUES ('DF1', 'Twice weekly'), ('DF2', 'Thrice weekly'), ('DF3', 'Daily');
INSERT INTO DIALSESSION VALUES ('DS1', 'Morning'), ('DS2', 'Afternoon'), ('DS3', 'Evening');
INSERT INTO HDGROUP VALUES (1, 'Pre dialysis'), (2, 'Machine');
INSERT INTO HDQUESTION VALUES (1, 1, 'Weight checked'), (2, 1, 'Blood pressure checked'), (3, 1, 'Access site clean'),
    (4, 1, 'Consent signed'), (5, 2, 'Alarm test done');
INSERT INTO SALUTATION VALUES ('1', 'Mr.'), ('2', 'Mrs.');
INSERT INTO PATIENT VALUES ('P1', '1', 'John Mathew', 'M', 'p1.jpg'), ('P2', '2', 'Mary Thomas', 'F', NULL),
    ('P3', '1', 'Ravi Kumar', 'M', NULL), ('P4', '2', 'Anna Joseph', 'F', NULL);
INSERT INTO PATIENTDISEASESTATUS VALUES ('P1', 'DL'), ('P3', 'DL'), ('P2', 'DM');
INSERT INTO DOCTOR VALUES ('D1', 'ARUN NAIR'), ('D2', 'LEENA GEORGE');
INSERT INTO DIALYSISVISIT VALUES
    (1, 'P1', 'D1', 'DS1', '2026-01-10 08:30:00', 'N', 'N', 'N', NULL),
    (2, 'P2', 'D1', 'DS2', '2026-01-10', 'A', 'Y', 'Y', 'IP100'),
    (3, 'P3', 'D2', 'DS1', '2026-01-10', 'S', 'Y', 'Y', NULL),
    (4, 'P4', 'D2', 'DS3', '2026-01-10', 'C', 'Y', 'Y', NULL),
    (5, 'P1', 'D1', 'DS1', '2026-01-11', 'C', 'Y', 'Y', NULL),
    (6, 'P3', 'D1', 'DS2', date('now', 'localtime'), 'N', 'N', 'Y', NULL);
INSERT INTO BILLCOUNTER VALUES ('BC1', 'Pharmacy counter', 'OU1');
INSERT INTO GENERIC VALUES ('G1', 'Heparin Sodium'), ('G2', 'Erythropoietin'), ('G3', 'Iron Sucrose');
INSERT INTO ITEM VALUES ('I1', 'HEPARIN 5000 IU INJ', 'G1'), ('I2', 'HEPARIN 25000 IU INJ', 'G1'), ('I3', 'EPO 4000 IU INJ', 'G2'),
    ('I4', 'IRON SUCROSE 100MG INJ', 'G3'), ('I5', 'HEPARIN LOCK FLUSH INJ', 'G1');
INSERT INTO BILL VALUES ('B1', 'P1', 'D1', 'OU1'), ('B2', 'P1', 'D1', 'OU1'), ('B3', 'P1', 'D2', 'OU1'), ('B4', 'P2', 'D1', 'OU1');
INSERT INTO BILLITEM VALUES ('B1', 'I1'), ('B1', 'I3'), ('B2', 'I2'), ('B2', 'I4'), ('B3', 'I5'), ('B4', 'I5');
