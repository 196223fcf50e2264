-- Base seed for the tests, loaded after src/schema.sql. Financial year 01/04/2024 - 31/03/2025;
-- every document is dated April or May 2024. Figures follow one rule set:
--   line:   amount = quantity * rate, discount = amount * discountper / 100,
--           tax = (amount - discount) * 12 / 100 (tax plan GST12: CGST 6% + SGST 6%),
--           netamount = amount - discount + tax
--   sale / transfer out header: total = sum(amount), prodwisediscount = sum(discount),
--           prodwisetax = sum(tax), gross = total - prodwisediscount + prodwisetax - cashdiscount
--           + frieght + otheradj + roundedoff
--   purchase / transfer in header: total = sum(total), proddis = sum(discountamount),
--           prodtax = sum(tax), gross = invamt = total - proddis + prodtax + frieght + otheradj
--           + roundedoff
--   credit / debit note header: amount = sum(amount), prodtax = sum(taxamount),
--           gross = amount - lessdiscount + prodtax + roundedoff
--   money, voucher, journal, mjournal: each entry's Dr total equals its Cr total (acctype 'Dr' / 'Cr').

-- Company and settings
INSERT INTO company (companyname, companyinfo, prefix, yearfrom, yearto)
VALUES ('Test Pharma', 'Test Pharma, Pune', 'TP', '2024-04-01 00:00:00', '2025-03-31 00:00:00');
INSERT INTO parameter (localtaxname, centraltaxname, medicinecode, salereportword, purchasereportword,
  tinreportword, toutreportword, billseriessize, showkot, threediscount, discount2total, discount3total,
  discount4total, discount5total, godown, opstockvalue, clstockvalue, batchprintname)
VALUES ('SGST', 'CGST', '', 'SALE', 'PURCHASE', 'TRANSFER IN', 'TRANSFER OUT', 2, 0, 0, 0, 0, 0, 0, 0, 0, 0, 'BATCH');
INSERT INTO parameter2 (fieldname1, fieldvalue1) VALUES ('DEFAULTINDIRECTEXPENSE', '31');
INSERT INTO billseries (seriesname, serialno, billtype, seriesdese) VALUES
  ('SA', 1, 'SALE', 'Sale bills'),
  ('TO', 2, 'TOUT', 'Transfer bills');
INSERT INTO interestrate (fdate, tdate, rate) VALUES ('2024-04-01 00:00:00', '2025-03-31 00:00:00', 18);

-- Places
INSERT INTO area (areano, areaname) VALUES (1, 'City');
INSERT INTO district (districtno, districtname, areano) VALUES (1, 'North', 1), (2, 'South', 1);
INSERT INTO statemaster (statecode, statename) VALUES ('27', 'Maharashtra');
INSERT INTO godown (godownno, godownname) VALUES (1, 'MAIN');

-- Account groups (groupaccount.groupaccno = party.accounttype); accountbook B = balance sheet,
-- P = trading and profit & loss; grouptype A = assets (debit side), L = liabilities (credit side).
INSERT INTO groupaccount (groupaccno, groupname, grouptype, groupunder, accountbook) VALUES
  (1, 'Sundry Debtors', 'A', 0, 'B'),
  (2, 'Sundry Creditors', 'L', 0, 'B'),
  (10, 'Indirect Expenses', 'A', 0, 'P'),
  (11, 'Indirect Incomes', 'L', 0, 'P'),
  (12, 'Purchase Accounts', 'A', 0, 'P'),
  (13, 'Sales Accounts', 'L', 0, 'P'),
  (15, 'Stock-in-hand', 'A', 0, 'P'),
  (16, 'Cash-in-hand', 'A', 0, 'B'),
  (17, 'Bank Accounts', 'A', 0, 'B'),
  (20, 'Duties & Taxes', 'L', 0, 'B');

-- Accounts. 1..10 are the fixed accounts the code names by code: 1 cash, 2 purchase,
-- 3 sales, 4 stock, 6 purchase return (debit notes), 7 sales return (credit notes),
-- 8 round off, 9 discount, 10 freight. Openings: cash 2000 Dr, bank 10000 Dr,
-- customer 101 500 Dr, supplier 201 300 Cr.
INSERT INTO party (pcode, pname, accounttype, partydistrict, city, statecode, state, dropening, cropening, status) VALUES
  (1, 'Cash', 16, 1, 'Pune', '27', 'Maharashtra', 2000, 0, 'A'),
  (2, 'Purchase A/c', 12, 1, 'Pune', '27', 'Maharashtra', 0, 0, 'A'),
  (3, 'Sales A/c', 13, 1, 'Pune', '27', 'Maharashtra', 0, 0, 'A'),
  (4, 'Stock', 15, 1, 'Pune', '27', 'Maharashtra', 0, 0, 'A'),
  (6, 'Purchase Return A/c', 12, 1, 'Pune', '27', 'Maharashtra', 0, 0, 'A'),
  (7, 'Sales Return A/c', 13, 1, 'Pune', '27', 'Maharashtra', 0, 0, 'A'),
  (8, 'Round Off', 10, 1, 'Pune', '27', 'Maharashtra', 0, 0, 'A'),
  (9, 'Discount', 10, 1, 'Pune', '27', 'Maharashtra', 0, 0, 'A'),
  (10, 'Freight', 10, 1, 'Pune', '27', 'Maharashtra', 0, 0, 'A'),
  (11, 'State Bank', 17, 1, 'Pune', '27', 'Maharashtra', 10000, 0, 'A'),
  (21, 'Output CGST', 20, 1, 'Pune', '27', 'Maharashtra', 0, 0, 'A'),
  (22, 'Output SGST', 20, 1, 'Pune', '27', 'Maharashtra', 0, 0, 'A'),
  (23, 'Input CGST', 20, 1, 'Pune', '27', 'Maharashtra', 0, 0, 'A'),
  (24, 'Input SGST', 20, 1, 'Pune', '27', 'Maharashtra', 0, 0, 'A'),
  (31, 'Rent', 10, 1, 'Pune', '27', 'Maharashtra', 0, 0, 'A'),
  (32, 'Packing Charges', 11, 1, 'Pune', '27', 'Maharashtra', 0, 0, 'A'),
  (101, 'Alpha Traders', 1, 1, 'Pune', '27', 'Maharashtra', 500, 0, 'A'),
  (102, 'Beta Stores', 1, 2, 'Nashik', '27', 'Maharashtra', 0, 0, 'A'),
  (201, 'Gamma Pharma', 2, 1, 'Mumbai', '27', 'Maharashtra', 0, 300, 'A'),
  (202, 'Delta Distributors', 2, 2, 'Thane', '27', 'Maharashtra', 0, 0, 'A');

-- Tax plan GST12: sales side (applicablefor 1) posts to 21/22, purchase side (2) to 23/24,
-- 6% each of rate less discount (taxonrate 1), each on the goods value alone (calculateon 2,
-- taxsur 1), after the discount (afterbefore 1); taxplanaccount is the sales (3) or purchase (2)
-- account. gsttype 2 = CGST, 0 = SGST.
INSERT INTO taxplan (taxname, account, [percent], orderby, afterbefore, calculateon, taxonrate, taxonfree,
  lessperonamt, reimbursable, taxsur, taxplanaccount, applicablefor, schemewisetaxplan, taxinqty) VALUES
  ('GST12', 21, 6, '1', 1, 2, 1, 0, 0, 0, 1, 3, 1, 0, 0),
  ('GST12', 22, 6, '2', 1, 2, 1, 0, 0, 0, 1, 3, 1, 0, 0),
  ('GST12', 23, 6, '1', 1, 2, 1, 0, 0, 0, 1, 2, 2, 0, 0),
  ('GST12', 24, 6, '2', 1, 2, 1, 0, 0, 0, 1, 2, 2, 0, 0);
INSERT INTO taxplanstructure (structurename, gsttype, accountno) VALUES
  ('CGST', 2, 21), ('SGST', 0, 22), ('CGST', 2, 23), ('SGST', 0, 24);

-- Products and opening stock (value 100 * 8 + 50 * 40 = 2800)
INSERT INTO [unit] (unitno, unitname) VALUES (1, 'STRIP'), (2, 'BOTTLE');
INSERT INTO product (pno1, pno, pname, company, groupname, pack1, pack2, unit, prodpack, producttype,
  gstprodcategory, purchasetax, saleableno, noofcase, saleable) VALUES
  (1, '1', 'Paracetamol 500 Tab', 201, 'TABLETS', 10, 10, 1, '3004', '1', '1', 'GST12', 1, 1, -1),
  (2, '2', 'Cough Syrup 100ml', 202, 'SYRUPS', 1, 100, 2, '3004', '1', '1', 'GST12', 1, 1, -1);
INSERT INTO prodstockopening (pno1, batchno, quantity, quantityfree, purchaserate, mrp, godownname) VALUES
  (1, 'B1', 100, 0, 8, 15, 'MAIN'),
  (2, 'C1', 50, 0, 40, 75, 'MAIN');

-- Purchases. P1: 200 x 8 = 1600 + tax 192 = 1792. P2: 20 x 40 = 800 - 5% 40 = 760 + tax 91.20,
-- round off -0.20 = 851.
INSERT INTO purchase (sno, sdate, autoinc, pcode, invno, invdate, total, proddis, prodtax, exciseamt, kotamt,
  cashdiscountamount, frieght, otheradj, roundedoff, invamt, gross, paid, type, invoicetype, remarks) VALUES
  ('P1', '2024-04-05 00:00:00', 1, 201, 'GP/101', '2024-04-04 00:00:00', 1600, 0, 192, 0, 0, 0, 0, 0, 0, 1792, 1792, 1000, 'PUR', 1, ''),
  ('P2', '2024-05-10 00:00:00', 2, 202, 'DD/55', '2024-05-09 00:00:00', 800, 40, 91.2, 0, 0, 0, 0, 0, -0.2, 851, 851, 0, 'PUR', 1, '');
INSERT INTO purchasedetail (sno, autoinc, productpos, pno1, batchno, qtybilled, qtyfree, qtyrepl, purchaserate, mrp,
  salerate, actualrate, total, discountper, discountamount, taxper, tax, excise, excisecstamt, kotamount, cstsuffered,
  netamount, godownname) VALUES
  ('P1', 1, 1, 1, 'B2', 200, 0, 0, 8, 15, 12, 8, 1600, 0, 0, 'GST12', 192, 0, 0, 0, 0, 1792, 'MAIN'),
  ('P2', 2, 1, 2, 'C2', 20, 0, 0, 40, 75, 60, 40, 800, 5, 40, 'GST12', 91.2, 0, 0, 0, 0, 851.2, 'MAIN');

-- Transfer in TI1: 50 x 8 = 400 + tax 48 = 448
INSERT INTO transferin (sno, sdate, autoinc, pcode, invno, invdate, total, proddis, prodtax, exciseamt, kotamt,
  cashdiscountamount, frieght, otheradj, roundedoff, invamt, gross, paid, type, invoicetype, postinginaccount,
  postinginreport, remarks) VALUES
  ('TI1', '2024-04-20 00:00:00', 1, 202, 'BR/7', '2024-04-19 00:00:00', 400, 0, 48, 0, 0, 0, 0, 0, 0, 448, 448, 0, 'TIN', 1, -1, -1, '');
INSERT INTO transferindetail (sno, autoinc, productpos, pno1, batchno, qtybilled, qtyfree, qtyrepl, purchaserate, mrp,
  actualrate, total, discountper, discountamount, taxper, tax, excise, excisecstamt, kotamount, cstsuffered, netamount,
  godownname) VALUES
  ('TI1', 1, 1, 1, 'B3', 50, 0, 0, 8, 15, 8, 400, 0, 0, 'GST12', 48, 0, 0, 0, 0, 448, 'MAIN');

-- Sales (series SA). SA1: 50 x 12 = 600 (+5 free) tax 72; 10 x 60 = 600 - 5% 30 tax 68.40;
-- total 1200, discount 30, tax 140.40, freight 50, round off -0.40, gross 1360, paid 1000
-- (receipt R1). SA2: 100 x 12 = 1200 tax 144, other charge 20 (footer line to 32), gross 1364.
INSERT INTO sale (invno, seriesname, csno, autoinc, invdate, duedate, pcode, type, invtype, invoicetype, total,
  prodwisediscount, prodwisetax, cashdiscount, frieght, otheradj, roundedoff, amount, gross, paid, cancel,
  postinginaccount, postinginreport, remarks) VALUES
  ('SA1', 'SA', 1, 1, '2024-04-10 00:00:00', '2024-05-10 00:00:00', 101, 'SALE', 'L', 1, 1200, 30, 140.4, 0, 50, 0, -0.4, 1170, 1360, 1000, 'N', -1, -1, ''),
  ('SA2', 'SA', 2, 2, '2024-05-15 00:00:00', '2024-06-14 00:00:00', 102, 'SALE', 'L', 1, 1200, 0, 144, 0, 0, 20, 0, 1200, 1364, 0, 'N', -1, -1, '');
INSERT INTO saledetail (invno, productpos, recpos, pno1, batchno, quantity, freequantity, repqty, rate, orgrate, mrp,
  orgmrp, amount, discountper, discount, discountrs, disfornet, taxper, tax, netamount, godownname) VALUES
  ('SA1', 1, 1, 1, 'B1', 50, 5, 0, 12, 12, 15, 15, 600, 0, 0, 0, 0, 'GST12', 72, 672, 'MAIN'),
  ('SA1', 2, 2, 2, 'C1', 10, 0, 0, 60, 60, 75, 75, 600, 5, 30, 0, 0, 'GST12', 68.4, 638.4, 'MAIN'),
  ('SA2', 1, 1, 1, 'B2', 100, 0, 0, 12, 12, 15, 15, 1200, 0, 0, 0, 0, 'GST12', 144, 1344, 'MAIN');
INSERT INTO footerdetail (mno, mdate, type, pcode, partycode, acctype, dramount, cramount, autoinc, remarks) VALUES
  ('SA2', '2024-05-15 00:00:00', 'SALE', 32, 102, 'Cr', 0, 20, 1, 'Packing');

-- Transfer out (series TO) TO1: 5 x 60 = 300 + tax 36 = 336
INSERT INTO transferout (invno, seriesname, csno, invdate, duedate, pcode, type, invtype, invoicetype, total,
  prodwisediscount, prodwisetax, cashdiscount, frieght, otheradj, roundedoff, amount, gross, paid,
  postinginaccount, postinginreport, remarks) VALUES
  ('TO1', 'TO', 1, '2024-04-25 00:00:00', '2024-05-25 00:00:00', 102, 'TOUT', 'L', 1, 300, 0, 36, 0, 0, 0, 0, 300, 336, 0, -1, -1, '');
INSERT INTO transferoutdetail (invno, productpos, recpos, pno1, batchno, quantity, freequantity, repqty, rate, orgrate,
  mrp, orgmrp, amount, discountper, discount, discountrs, disfornet, taxper, tax, netamount, godownname) VALUES
  ('TO1', 1, 1, 2, 'C1', 5, 0, 0, 60, 60, 75, 75, 300, 0, 0, 0, 0, 'GST12', 36, 336, 'MAIN');

-- Credit note CN1 (sales return of SA1): 5 x 12 = 60 + tax 7.20, round off -0.20 = 67
INSERT INTO credit (creditno, csno, creditdate, pcode, amount, lessdiscount, prodtax, cashdiscountamt, freight,
  roundedoff, gross, paid, postinginaccount, remarks) VALUES
  ('CN1', 1, '2024-04-18 00:00:00', 101, 60, 0, 7.2, 0, 0, -0.2, 67, 0, -1, '');
INSERT INTO creditdetail (creditno, autoinc, productpos, pno1, batchno, quantity, quantityfree, qtyrepl, rate1, rate2,
  mrp, amount, discountper, discount, taxtype, taxamount, status, retinvno, godownname) VALUES
  ('CN1', 1, 1, 1, 'B1', 5, 0, 0, 12, 12, 15, 60, 0, 0, 'GST12', 7.2, 'F', 'SA1', 'MAIN');

-- Debit note DN1 (purchase return of P1): 10 x 8 = 80 + tax 9.60, round off 0.40 = 90
INSERT INTO debit (creditno, csno, creditdate, pcode, amount, lessdiscount, otheradj, prodtax, roundedoff, gross, paid,
  postinginaccount, remarks) VALUES
  ('DN1', 1, '2024-05-20 00:00:00', 201, 80, 0, 0, 9.6, 0.4, 90, 0, -1, '');
INSERT INTO debitdetail (creditno, autoinc, productpos, pno1, batchno, quantity, quantityfree, rate1, rate2, mrp,
  amount, discountper, discount, taxtype, taxamount, status, retinvno, retinvdate, godownname) VALUES
  ('DN1', 1, 1, 1, 'B2', 10, 0, 8, 8, 15, 80, 0, 0, 'GST12', 9.6, 'F', 'GP/101', '2024-04-04 00:00:00', 'MAIN');

-- Receipts (money): R1 cash 1000 from 101 (against SA1); R2 cheque 500 from 102 into the bank,
-- cleared 27/05/2024. mop 'C' = cash.
INSERT INTO [money] (mno, csno, mdate, type, mop, mopno, mopdate, mopbank, moppay, cleardate, narration) VALUES
  ('R1', 1, '2024-04-20 00:00:00', 1, 'C', '', NULL, '', '', NULL, 'Cash received'),
  ('R2', 2, '2024-05-25 00:00:00', 1, 'Q', '123456', '2024-05-24 00:00:00', 'HDFC', 'Beta Stores', '2024-05-27 00:00:00', 'Cheque received');
INSERT INTO moneydetail (mno, mdate, type, pcode, acctype, dramount, cramount, paid, padjustment, autoinc) VALUES
  ('R1', '2024-04-20 00:00:00', 'MRT', 1, 'Dr', 1000, 0, 0, 0, 1),
  ('R1', '2024-04-20 00:00:00', 'MRT', 101, 'Cr', 0, 1000, 1000, 0, 2),
  ('R2', '2024-05-25 00:00:00', 'MRT', 11, 'Dr', 500, 0, 0, 0, 3),
  ('R2', '2024-05-25 00:00:00', 'MRT', 102, 'Cr', 0, 500, 0, 0, 4);

-- Payments (voucher): V1 cash 1000 to supplier 201 (against P1); V2 cheque 250 rent from the
-- bank, not yet cleared.
INSERT INTO voucher (mno, csno, mdate, type, mop, mopno, mopdate, mopbank, moppay, cleardate, narration) VALUES
  ('V1', 1, '2024-05-05 00:00:00', 1, 'C', '', NULL, '', '', NULL, 'Paid to supplier'),
  ('V2', 2, '2024-05-28 00:00:00', 1, 'Q', '654321', '2024-05-28 00:00:00', 'SBI', 'Landlord', NULL, 'Rent for May');
INSERT INTO voucherdetail (mno, mdate, type, pcode, acctype, dramount, cramount, paid, padjustment, autoinc) VALUES
  ('V1', '2024-05-05 00:00:00', 'VHR', 201, 'Dr', 1000, 0, 1000, 0, 1),
  ('V1', '2024-05-05 00:00:00', 'VHR', 1, 'Cr', 0, 1000, 0, 0, 2),
  ('V2', '2024-05-28 00:00:00', 'VHR', 31, 'Dr', 250, 0, 0, 0, 3),
  ('V2', '2024-05-28 00:00:00', 'VHR', 11, 'Cr', 0, 250, 0, 0, 4);

-- Journal J1: discount 20 allowed to 101. Mjournal M1: freight 100 charged by supplier 202.
INSERT INTO journal (mno, csno, mdate, type, narration) VALUES ('J1', 1, '2024-05-31 00:00:00', 1, 'Discount allowed');
INSERT INTO journaldetail (mno, mdate, type, pcode, acctype, dramount, cramount, paid, padjustment, autoinc) VALUES
  ('J1', '2024-05-31 00:00:00', 'JRL', 9, 'Dr', 20, 0, 0, 0, 1),
  ('J1', '2024-05-31 00:00:00', 'JRL', 101, 'Cr', 0, 20, 0, 0, 2);
INSERT INTO mjournal (mno, csno, mdate, type, vouchertype, narration) VALUES ('M1', 1, '2024-04-30 00:00:00', '1', 'MJ', 'Freight bill');
INSERT INTO mjournaldetail (mno, mdate, type, pcode, acctype, dramount, cramount, paid, padjustment, postinginaccount, autoinc) VALUES
  ('M1', '2024-04-30 00:00:00', '1', 10, 'Dr', 100, 0, 0, 0, -1, 1),
  ('M1', '2024-04-30 00:00:00', '1', 202, 'Cr', 0, 100, 0, 0, -1, 2);
