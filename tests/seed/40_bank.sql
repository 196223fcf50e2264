-- Bank, cash and voucher books, on top of 00_base.sql: the cash and bank entries of the
-- base (R1, R2, V1, V2, J1, M1 in April and May 2024), plus tables only these reports read; the
-- EMI loan is in July 2024 with its own parties (4001 customer, 4002 interest account).

-- Voucher type '1' (the type of mjournal M1): entype 3 lists both sides.
INSERT INTO vchtype (vchname, [type], entype) VALUES ('1', 1, '3');

-- Bank copy 1 of 15/04/2024 sent through State Bank (11): two bills of Alpha Traders
-- (1360 + 640.50 = 2000.50, 3 cases, 5 items) and one of Beta Stores (336, 1 case, 1 item).
INSERT INTO bankcopy (sno, sdate, remarks, partybank, add1, add2, bankcity, bankcode) VALUES
  ('1', '2024-04-15 00:00:00', 'Sent by post', 'HDFC', 'MG Road', 'Camp', 'Pune', '11');
INSERT INTO bankcopydetail (invno, invdate, gross, items, cases, lrno, lrdate, sno, pcode) VALUES
  ('SA1', '2024-04-10 00:00:00', 1360, 2, 1, 'LR1', '2024-04-11 00:00:00', '1', 101),
  ('SA9', '2024-04-12 00:00:00', 640.5, 3, 2, 'LR2', '2024-04-13 00:00:00', '1', 101),
  ('TO1', '2024-04-25 00:00:00', 336, 1, 1, 'LR3', NULL, '1', 102);

-- Claims: 1 on purchase P1 of Gamma Pharma (24 + 16 = 40, settled 02/05/2024 for 40);
-- 2 on transfer in TI1 of Delta Distributors (80, not settled).
INSERT INTO claim (claimno, claimdate, remarks, settleddate, settledamount, settledmatter, [type], psno, pcode) VALUES
  ('1', '2024-04-08 00:00:00', 'Leaking strips', '2024-05-02 00:00:00', 40, 'Credit note', 'PUR', 'P1', 201),
  ('2', '2024-04-22 00:00:00', 'Short supply', NULL, NULL, NULL, 'TIN', 'TI1', 202);
INSERT INTO claimdetail (matter, amount, claimno, pno1) VALUES
  ('Damaged', 24, '1', 1),
  ('Expired', 16, '1', 2),
  ('Short', 80, '2', 1);

-- Account group heads of the mjournal statements: M1's freight (100) goes to head 1 TRANSPORT,
-- which opens with 50 Cr and 30 Dr.
INSERT INTO accountgrouphead (sno, acgrouphead, cropening, dropening) VALUES ('1', 'TRANSPORT', 50, 30);
INSERT INTO accountgroupheaddetails (amount, invno, acno) VALUES (100, 'M1', 1);

-- EMI loan E1 of 10000 to Iota Finance Client (4001), interest to EMI Interest (4002): two
-- instalments (journals EJ1, EJ2) of 900 principal + 100 interest, against which the cash receipt
-- EM1 of 10/07/2024 (1500) is adjusted 1000 + 500; the interest earned is 200 * 1500 / 2000 = 150.
INSERT INTO party (pcode, pname, accounttype, partydistrict, city, address1, statecode, state, dropening, cropening, status) VALUES
  (4001, 'Iota Finance Client', 1, 1, 'Pune', 'Camp Road', '27', 'Maharashtra', 0, 0, 'A'),
  (4002, 'EMI Interest', 11, 1, 'Pune', '', '27', 'Maharashtra', 0, 0, 'A');
INSERT INTO emi (partyname, pcode, emino, interestac, mobileno, loanamount) VALUES
  ('Iota Finance Client', 4001, 'E1', 4002, '9800000001', 10000);
INSERT INTO emidetail (emino, jrlno, principalemiamount, interestamount) VALUES
  ('E1', 'EJ1', 900, 100),
  ('E1', 'EJ2', 900, 100);
INSERT INTO journal (mno, csno, mdate, type, narration) VALUES
  ('EJ1', 11, '2024-07-01 00:00:00', 1, 'EMI 1'),
  ('EJ2', 12, '2024-07-01 00:00:00', 1, 'EMI 2');
INSERT INTO [money] (mno, csno, mdate, type, mop, mopno, mopdate, mopbank, moppay, cleardate, narration) VALUES
  ('EM1', 11, '2024-07-10 00:00:00', 1, 'C', '', NULL, '', '', NULL, 'EMI received');
INSERT INTO moneydetail (mno, mdate, type, pcode, acctype, dramount, cramount, paid, padjustment, autoinc) VALUES
  ('EM1', '2024-07-10 00:00:00', 'MRT', 1, 'Dr', 1500, 0, 0, 0, 11),
  ('EM1', '2024-07-10 00:00:00', 'MRT', 4001, 'Cr', 0, 1500, 1500, 0, 12);
INSERT INTO adjustvalue (amount, tono, fromno, [type], totype) VALUES
  (1000, 'EJ1', 'EM1', 15, 'Journal'),
  (500, 'EJ2', 'EM1', 15, 'Journal');
