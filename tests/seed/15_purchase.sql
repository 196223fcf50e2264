-- Purchase registers, credit and debit note registers. Every document here is dated
-- June 2024, so a June report sees only these rows. Own tax plans on the base's tax accounts
-- (taxonrate 1 = on rate, 2 = on MRP; calculateon 2 / taxsur 1 = on the base alone): PUR5 5% to
-- 23 Input CGST, PUR12M 12% of MRP x qty to 24 Input SGST, PUR0 0% to 23, SAL5 5% and SAL0 0% to
-- 21 Output CGST; purchase account 2.
--   P1501 Omega 05/06: 10 x 100 = 1000 - 5% 50 = 950, tax 47.50, freight 20, round off 0.50 = 1018
--   P1502 Sigma 05/06 (credit purchase): 5 x 200 = 1000, MRP 280 x 5 = 1400, tax 168 = 1168
--   P1503 Omega 18/06: 4 x 50 = 200 zero rated = 200
--   T1501 Omega 12/06 (transfer in): 2 x 100 = 200, tax 10 = 210
--   DN/1501 Omega 25/06 posted, adjusted (paid 50): 1 x 100 = 100, tax 5 = 105
--   DN/1502 Sigma 28/06 unposted: 1 x 200 = 200 - 10 = 190, MRP 280, tax 33.60 = 223.60
--   returns: P1501 1 x 100 - 5 = 95; T1501 1 x 100 = 100
--   CN/1 Kappa 15/06 posted, adjusted (paid 50): 2 x 100 = 200, MRP 120, tax 10 = 210
--   CN/2 Lambda 15/06 unposted: 1 x 100 = 100, tax 5 = 105
--   XN/3 Kappa 20/06 posted: 3 x 50 = 150 - 15 = 135, zero rated
--   returns: sale S1501 (Kappa 10/06) 1 x 80 = 80; transfer out TO1501 (Lambda 11/06) 1 x 60 = 60
INSERT INTO party (pcode, pname, accounttype, partydistrict, city, bstno, statecode, state, dropening, cropening, status) VALUES
  (1501, 'Omega Suppliers', 2, 1, 'Pune', 'TIN1501', '27', 'Maharashtra', 0, 0, 'A'),
  (1502, 'Sigma Agencies', 2, 2, 'Satara', NULL, '27', 'Maharashtra', 0, 0, 'A'),
  (1511, 'Kappa Medicals', 1, 1, 'Pune', 'TIN1511', '27', 'Maharashtra', 0, 0, 'A'),
  (1512, 'Lambda Chemists', 1, 2, 'Wai', NULL, '27', 'Maharashtra', 0, 0, 'A');
INSERT INTO taxplan (taxname, account, [percent], orderby, afterbefore, calculateon, taxonrate, taxonfree,
  lessperonamt, reimbursable, taxsur, taxplanaccount, applicablefor, schemewisetaxplan, taxinqty) VALUES
  ('PUR5', 23, 5, '1', 1, 2, 1, 0, 0, 0, 1, 2, 2, 0, 0),
  ('PUR12M', 24, 12, '1', 1, 2, 2, 0, 0, 0, 1, 2, 2, 0, 0),
  ('PUR0', 23, 0, '1', 1, 2, 1, 0, 0, 0, 1, 2, 2, 0, 0),
  ('SAL5', 21, 5, '1', 1, 2, 1, 0, 0, 0, 1, 3, 1, 0, 0),
  ('SAL0', 21, 0, '1', 1, 2, 1, 0, 0, 0, 1, 3, 1, 0, 0);
INSERT INTO purchasetype (purchasetype, sno) VALUES ('CASH PURCHASE', '1'), ('CREDIT PURCHASE', '2');
INSERT INTO billseries (seriesname, serialno, billtype, seriesdese) VALUES ('CN/', 3, 'CDT', 'Credit notes'), ('XN/', 4, 'CDT', 'Other credit notes');

INSERT INTO purchase (sno, sdate, autoinc, pcode, invno, invdate, total, proddis, prodtax, exciseamt, kotamt,
  cashdiscountamount, frieght, otheradj, roundedoff, invamt, gross, paid, type, invoicetype, remarks, challanno, transport, lrno) VALUES
  ('P1501', '2024-06-05 00:00:00', 1501, 1501, 'OM/1', '2024-06-03 00:00:00', 1000, 50, 47.5, 0, 0, 0, 20, 0, 0.5, 1018, 1018, 0, 'PUR', 1, '', 'CH-7', 'Roadways', 'LR-9'),
  ('P1502', '2024-06-05 00:00:00', 1502, 1502, 'SG/4', '2024-06-04 00:00:00', 1000, 0, 168, 0, 0, 0, 0, 0, 0, 1168, 1168, 0, 'PUR', 2, '', 'CH-8', 'Self', 'LR-10'),
  ('P1503', '2024-06-18 00:00:00', 1503, 1501, 'OM/2', '2024-06-17 00:00:00', 200, 0, 0, 0, 0, 0, 0, 0, 0, 200, 200, 0, 'PUR', 1, '', '', '', '');
INSERT INTO purchasedetail (sno, autoinc, productpos, pno1, batchno, qtybilled, qtyfree, qtyrepl, purchaserate, mrp, orgmrp,
  salerate, actualrate, total, discountper, discountamount, taxper, tax, excise, excisecstamt, kotamount, cstsuffered,
  netamount, discount1amt, discount2amt, discount3amt, discount4amt, godownname) VALUES
  ('P1501', 1501, 1, 1, 'B5', 10, 0, 0, 100, 150, 0, 120, 0, 1000, 5, 50, 'PUR5', 47.5, 0, 0, 0, 0, 997.5, 50, 0, 0, 0, 'MAIN'),
  ('P1502', 1502, 1, 2, 'C5', 5, 0, 0, 200, 280, 0, 250, 0, 1000, 0, 0, 'PUR12M', 168, 0, 0, 0, 0, 1168, 0, 0, 0, 0, 'MAIN'),
  ('P1503', 1503, 1, 1, 'B6', 4, 0, 0, 50, 60, 0, 55, 0, 200, 0, 0, 'PUR0', 0, 0, 0, 0, 0, 200, 0, 0, 0, 0, 'MAIN');
INSERT INTO transferin (sno, sdate, autoinc, pcode, invno, invdate, total, proddis, prodtax, exciseamt, kotamt,
  cashdiscountamount, frieght, otheradj, roundedoff, invamt, gross, paid, type, invoicetype, postinginaccount,
  postinginreport, remarks) VALUES
  ('T1501', '2024-06-12 00:00:00', 1501, 1501, 'BR/9', '2024-06-11 00:00:00', 200, 0, 10, 0, 0, 0, 0, 0, 0, 210, 210, 0, 'TIN', 1, -1, -1, '');
INSERT INTO transferindetail (sno, autoinc, productpos, pno1, batchno, qtybilled, qtyfree, qtyrepl, purchaserate, mrp, orgmrp,
  actualrate, total, discountper, discountamount, taxper, tax, excise, excisecstamt, kotamount, cstsuffered, netamount,
  discount1amt, discount2amt, discount3amt, discount4amt, godownname) VALUES
  ('T1501', 1501, 1, 1, 'B7', 2, 0, 0, 100, 150, 0, 0, 200, 0, 0, 'PUR5', 10, 0, 0, 0, 0, 210, 0, 0, 0, 0, 'MAIN');
INSERT INTO debit (creditno, csno, creditdate, pcode, amount, lessdiscount, otheradj, prodtax, roundedoff, gross, paid,
  postinginaccount, remarks) VALUES
  ('DN/1501', 1501, '2024-06-25 00:00:00', 1501, 100, 0, 0, 5, 0, 105, 50, -1, ''),
  ('DN/1502', 1502, '2024-06-28 00:00:00', 1502, 200, 10, 0, 33.6, 0, 223.6, 0, 0, '');
INSERT INTO debitdetail (creditno, autoinc, productpos, pno1, batchno, quantity, quantityfree, rate1, rate2, mrp,
  amount, discountper, discount, taxtype, taxamount, status, godownname) VALUES
  ('DN/1501', 1501, 1, 1, 'B5', 1, 0, 100, 100, 150, 100, 0, 0, 'PUR5', 5, 'P', 'MAIN'),
  ('DN/1502', 1502, 1, 2, 'C5', 1, 0, 200, 200, 280, 200, 5, 10, 'PUR12M', 33.6, 'P', 'MAIN');
INSERT INTO purreturndetail (creditno, pno1, batchno, quantity, quantityfree, rate1, rate2, mrp, amount, discount, taxtype, status, godownname) VALUES
  ('P1501', 1, 'B5', 1, 0, 100, 100, 150, 100, 5, 'PUR5', 'F', 'MAIN');
INSERT INTO tinreturndetail (creditno, pno1, batchno, quantity, quantityfree, rate1, rate2, mrp, amount, discount, taxtype, status, godownname) VALUES
  ('T1501', 1, 'B7', 1, 0, 100, 100, 150, 100, 0, 'PUR5', 'F', 'MAIN');

INSERT INTO credit (creditno, csno, creditdate, pcode, amount, lessdiscount, prodtax, cashdiscountamt, freight,
  roundedoff, gross, paid, postinginaccount, remarks) VALUES
  ('CN/1', 1501, '2024-06-15 00:00:00', 1511, 200, 0, 10, 0, 0, 0, 210, 50, -1, ''),
  ('CN/2', 1502, '2024-06-15 00:00:00', 1512, 100, 0, 5, 0, 0, 0, 105, 0, 0, ''),
  ('XN/3', 1503, '2024-06-20 00:00:00', 1511, 150, 15, 0, 0, 0, 0, 135, 0, -1, '');
INSERT INTO creditdetail (creditno, autoinc, productpos, pno1, batchno, quantity, quantityfree, qtyrepl, rate1, rate2,
  mrp, amount, discountper, discount, taxtype, taxamount, status, godownname) VALUES
  ('CN/1', 1501, 1, 1, 'B1', 2, 0, 0, 100, 100, 120, 200, 0, 0, 'SAL5', 10, 'P', 'MAIN'),
  ('CN/2', 1502, 1, 1, 'B1', 1, 0, 0, 100, 100, 120, 100, 0, 0, 'SAL5', 5, 'P', 'MAIN'),
  ('XN/3', 1503, 1, 2, 'C1', 3, 0, 0, 50, 50, 75, 150, 10, 15, 'SAL0', 0, 'P', 'MAIN');
INSERT INTO sale (invno, seriesname, csno, autoinc, invdate, duedate, pcode, type, invtype, invoicetype, total,
  prodwisediscount, prodwisetax, cashdiscount, frieght, otheradj, roundedoff, amount, gross, paid, cancel,
  postinginaccount, postinginreport, remarks) VALUES
  ('S1501', 'SA', 1501, 1501, '2024-06-10 00:00:00', '2024-07-10 00:00:00', 1511, 1, 'L', 1, 80, 0, 0, 0, 0, 0, 0, 80, 80, 0, 'N', -1, -1, '');
INSERT INTO transferout (invno, seriesname, csno, invdate, duedate, pcode, type, invtype, invoicetype, total,
  prodwisediscount, prodwisetax, cashdiscount, frieght, otheradj, roundedoff, amount, gross, paid,
  postinginaccount, postinginreport, remarks) VALUES
  ('TO1501', 'TO', 1501, '2024-06-11 00:00:00', '2024-07-11 00:00:00', 1512, 1, 'L', 1, 60, 0, 0, 0, 0, 0, 0, 60, 60, 0, -1, -1, '');
INSERT INTO salesreturndetail (creditno, pno1, batchno, quantity, quantityfree, rate1, rate2, mrp, amount, discount, discountper, taxtype, status, godownname) VALUES
  ('S1501', 1, 'B1', 1, 0, 80, 80, 120, 80, 0, 0, 'SAL0', 'F', 'MAIN');
INSERT INTO toutreturndetail (creditno, pno1, batchno, quantity, quantityfree, rate1, rate2, mrp, amount, discount, discountper, taxtype, status, godownname) VALUES
  ('TO1501', 2, 'C1', 1, 0, 60, 60, 75, 60, 0, 0, 'SAL0', 'F', 'MAIN');
