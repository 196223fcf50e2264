-- Ledgers and outstanding reports: August and September 2024, own parties only.
-- Credit sales (invoicetype 2) of Zeta Chemists (3001, North) and Eta Pharmacy (3002, South):
--   L1 05/08 Zeta gross 1000 paid 400 due 04/09; L2 20/09 Zeta gross 500 paid 0 due 20/10;
--   L3 01/08 Eta gross 800 paid 0 due 31/08; L4 01/09 Eta gross 300 paid 300 (settled) due 01/10.
-- On 30/09/2024 L1 is 56 days old (600 unpaid), L2 10 days (500), L3 60 days (800).
-- Credit purchases of Theta Labs (3011): LP1 10/08 gross 2000 paid 500 due 09/09;
--   LP2 15/09 gross 700 paid 0 due 15/10.
INSERT INTO party (pcode, pname, accounttype, partydistrict, city, address1, statecode, state, dropening, cropening, status) VALUES
  (3001, 'Zeta Chemists', 1, 1, 'Pune', 'FC Road', '27', 'Maharashtra', 0, 0, 'A'),
  (3002, 'Eta Pharmacy', 1, 2, 'Nashik', 'MG Road', '27', 'Maharashtra', 0, 0, 'A'),
  (3011, 'Theta Labs', 2, 1, 'Mumbai', 'Andheri', '27', 'Maharashtra', 0, 0, 'A');
INSERT INTO sale (invno, seriesname, csno, autoinc, invdate, duedate, pcode, type, invtype, invoicetype, total,
  prodwisediscount, prodwisetax, cashdiscount, frieght, otheradj, roundedoff, amount, gross, paid, cancel,
  postinginaccount, postinginreport, remarks) VALUES
  ('L1', 'SA', 11, 11, '2024-08-05 00:00:00', '2024-09-04 00:00:00', 3001, 'SALE', 'L', 2, 1000, 0, 0, 0, 0, 0, 0, 1000, 1000, 400, 'N', -1, -1, ''),
  ('L2', 'SA', 12, 12, '2024-09-20 00:00:00', '2024-10-20 00:00:00', 3001, 'SALE', 'L', 2, 500, 0, 0, 0, 0, 0, 0, 500, 500, 0, 'N', -1, -1, ''),
  ('L3', 'SA', 13, 13, '2024-08-01 00:00:00', '2024-08-31 00:00:00', 3002, 'SALE', 'L', 2, 800, 0, 0, 0, 0, 0, 0, 800, 800, 0, 'N', -1, -1, ''),
  ('L4', 'SA', 14, 14, '2024-09-01 00:00:00', '2024-10-01 00:00:00', 3002, 'SALE', 'L', 2, 300, 0, 0, 0, 0, 0, 0, 300, 300, 300, 'N', -1, -1, '');
INSERT INTO purchase (sno, sdate, autoinc, pcode, invno, invdate, duedate, total, proddis, prodtax, exciseamt, kotamt,
  cashdiscountamount, frieght, otheradj, roundedoff, invamt, gross, paid, type, invoicetype, remarks) VALUES
  ('LP1', '2024-08-10 00:00:00', 11, 3011, 'TL/1', '2024-08-10 00:00:00', '2024-09-09 00:00:00', 2000, 0, 0, 0, 0, 0, 0, 0, 0, 2000, 2000, 500, 'PUR', 2, ''),
  ('LP2', '2024-09-15 00:00:00', 12, 3011, 'TL/2', '2024-09-15 00:00:00', '2024-10-15 00:00:00', 700, 0, 0, 0, 0, 0, 0, 0, 0, 700, 700, 0, 'PUR', 2, '');
