-- Stand-in data: what the other parts of the hospital system would have made (settings, clinics, outlets,
-- stores, items, store issues over the last months). Loaded after src/schema.sql.
INSERT INTO HOSPITAL_SETTINGS VALUES ('N', 'N', 2, 2);
INSERT INTO MULTI_HOSPITAL VALUES ('C01', 'Central Clinic', 'Y'), ('C02', 'City Clinic', 'N');
INSERT INTO OUTLET VALUES ('W01', 'General Ward', 'C02', 'N'), ('W02', 'Sub Store Ward', 'C02', 'Y'), ('P01', 'Main Pharmacy', 'C02', 'Y');
INSERT INTO STORE VALUES ('S01', 'Central Medical Store', 'C01'), ('S02', 'Central General Store', 'C01'),
  ('S03', 'City Medical Store', 'C02'), ('S04', 'City General Store', 'C02');
INSERT INTO ITEM_CATEGORY VALUES ('DRG', 'Drugs', 'Y'), ('CON', 'Consumables', 'N');
INSERT INTO ITEM VALUES ('IT001', 'Paracetamol 500mg Tablet', 'PCM500', 'DRG'), ('IT002', 'Amoxicillin 250mg Capsule', 'AMX250', 'DRG'),
  ('IT003', 'Cotton Roll 500g', 'COT500', 'CON'), ('IT004', 'Disposable Syringe 5ml', 'SYR5', 'CON');
INSERT INTO ITEM_BATCH (ITC_SLNO, IT_CODE, ITC_DOCTYPE, ITC_DOCNO, ITC_BATCHNO, ITD_EXPDATE, ITN_PRATE, ITN_MRP) VALUES
  (1, 'IT001', 'GRN', 'G0101', 'PB101', CURDATE() + INTERVAL 2 YEAR, 1.20, 2.00),
  (2, 'IT001', 'GRN', 'G0102', 'PB102', CURDATE() + INTERVAL 1 YEAR, 1.25, 2.10),
  (3, 'IT002', 'GRN', 'G0103', 'AB201', CURDATE() + INTERVAL 18 MONTH, 4.50, 6.75),
  (4, 'IT003', 'GRN', 'G0104', 'NB', NULL, 80.00, 95.00),
  (5, 'IT004', 'GRN', 'G0105', 'NB', NULL, 3.00, 4.00);
INSERT INTO BATCH_RECALL VALUES (2, CURDATE() - INTERVAL 5 DAY);
INSERT INTO STORE_ISSUE (SI_NO, ST_CODE, OUC_CODE, SID_DATE, ITC_SLNO, SIN_QTY) VALUES
  ('000011', 'S03', 'W01', NOW() - INTERVAL 5 DAY, 1, 100), ('000011', 'S03', 'W01', NOW() - INTERVAL 5 DAY, 3, 50),
  ('000008', 'S03', 'W01', NOW() - INTERVAL 3 MONTH, 2, 60), ('000005', 'S04', 'W01', NOW() - INTERVAL 2 MONTH, 4, 10),
  ('000005', 'S04', 'W01', NOW() - INTERVAL 2 MONTH, 5, 200), ('000012', 'S03', 'W02', NOW() - INTERVAL 10 DAY, 1, 40),
  ('000009', 'S04', 'W02', NOW() - INTERVAL 4 MONTH, 4, 5), ('000013', 'S03', 'P01', NOW() - INTERVAL 7 DAY, 3, 30);
INSERT INTO STORE_REQUISITION VALUES ('000021', 'W01', 'P');
INSERT INTO FIN_YEAR SELECT CONCAT(Y, '-', Y + 1), MAKEDATE(Y, 1) + INTERVAL 3 MONTH, MAKEDATE(Y + 1, 1) + INTERVAL 3 MONTH - INTERVAL 1 DAY
  FROM (SELECT YEAR(CURDATE()) - 2 + seq AS Y FROM seq_0_to_4) years;
INSERT INTO MONTHLY_PROCESS VALUES ('W01', 'O', YEAR(CURDATE() - INTERVAL 2 MONTH), MONTH(CURDATE() - INTERVAL 2 MONTH));
