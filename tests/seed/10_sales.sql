-- Sales registers and sales reports: October and November 2024.
-- Tax: GST 18% = CGST 9% (account 1001) + SGST 9% (1002); IGST 18% (1003); all on rate x quantity less the line discount.
INSERT INTO party (pname, pcode, accounttype, city, bstno) VALUES ('OUTPUT CGST 9%', 1001, 20, '', NULL);
INSERT INTO party (pname, pcode, accounttype, city, bstno) VALUES ('OUTPUT SGST 9%', 1002, 20, '', NULL);
INSERT INTO party (pname, pcode, accounttype, city, bstno) VALUES ('OUTPUT IGST 18%', 1003, 20, '', NULL);
INSERT INTO taxplanstructure (structurename, gsttype, accountno) VALUES ('GST 18%', 2, 1001);
INSERT INTO taxplanstructure (structurename, gsttype, accountno) VALUES ('GST 18%', 0, 1002);
INSERT INTO taxplanstructure (structurename, gsttype, accountno) VALUES ('IGST 18%', 1, 1003);
INSERT INTO taxplan (taxname, afterbefore, [percent], account, orderby, taxonrate, taxonfree, lessperonamt, calculateon, reimbursable, taxsur, taxplanaccount, applicablefor, schemewisetaxplan, taxinqty)
  VALUES ('GST 18%', 1, 9, 1001, '1', 1, 0, 0, 2, 0, 1, 0, 1, 0, 0);
INSERT INTO taxplan (taxname, afterbefore, [percent], account, orderby, taxonrate, taxonfree, lessperonamt, calculateon, reimbursable, taxsur, taxplanaccount, applicablefor, schemewisetaxplan, taxinqty)
  VALUES ('GST 18%', 1, 9, 1002, '2', 1, 0, 0, 2, 0, 1, 0, 1, 0, 0);
INSERT INTO taxplan (taxname, afterbefore, [percent], account, orderby, taxonrate, taxonfree, lessperonamt, calculateon, reimbursable, taxsur, taxplanaccount, applicablefor, schemewisetaxplan, taxinqty)
  VALUES ('IGST 18%', 1, 18, 1003, '1', 1, 0, 0, 2, 0, 1, 0, 1, 0, 0);

-- Customers: KAPPA is registered (has a TIN), OMEGA is not. Salesman RAMESH; head quarter PUNE HQ.
INSERT INTO district (districtname, districtno, areano) VALUES ('PUNE HQ', 901, 0);
INSERT INTO party (pname, pcode, accounttype, city, address1, bstno, partydistrict, state) VALUES ('KAPPA TRADERS', 1011, 1, 'PUNE', 'MG ROAD', 'GST111', 901, 'MAHARASHTRA');
INSERT INTO party (pname, pcode, accounttype, city, address1, bstno, partydistrict, state) VALUES ('OMEGA STORES', 1012, 1, 'NASIK', 'STATION ROAD', NULL, 901, 'MAHARASHTRA');
INSERT INTO party (pname, pcode, accounttype, city) VALUES ('RAMESH', 1021, 30, 'PUNE');
INSERT INTO party (pname, pcode, accounttype, city) VALUES ('HINDCO', 1031, 2, 'MUMBAI');
INSERT INTO party (pname, pcode, accounttype, city) VALUES ('TATCO', 1032, 2, 'MUMBAI');
-- SOAP: 4 to a case, 5 points a case, commodity 3401; OIL: 2 to a case, 3 points, commodity 1512.
INSERT INTO product (pname, pno1, pno, pack1, pack2, groupname, noofcase, company, saleable, cspoint, prodpack) VALUES ('SOAP', 2001, 'P1', 1, 10, 'FMCG', 4, '1031', -1, '5', '3401');
INSERT INTO product (pname, pno1, pno, pack1, pack2, groupname, noofcase, company, saleable, cspoint, prodpack) VALUES ('OIL', 2002, 'P2', 1, 5, 'FMCG', 2, '1032', -1, '3', '1512');
INSERT INTO prodstockopening (pno1, batchno, quantity, quantityfree, purchaserate, mrp, godownname) VALUES (2001, 'B1', 100, 0, 60, 150, 'MAIN');
INSERT INTO prodstockopening (pno1, batchno, quantity, quantityfree, purchaserate, mrp, godownname) VALUES (2002, 'B2', 100, 0, 70, 120, 'MAIN');
INSERT INTO billseries (seriesname, serialno, billtype) VALUES ('A', 1, 'SALE');
INSERT INTO billseries (seriesname, serialno, billtype) VALUES ('B', 2, 'SALE');
INSERT INTO billseries (seriesname, serialno, billtype) VALUES ('T', 3, 'TOUT');

-- Line positions (recpos) are unique over all bills, as the commodity register orders by them.
-- A001 (KAPPA, credit bill): 10 SOAP at 100 less 10% = 900, tax 81 + 81, 2 free.
-- A002 (OMEGA, cash bill): 5 OIL at 100 = 500, tax 45 + 45.
-- B001 (KAPPA, series B): 2 SOAP at 100 = 200, tax 18 + 18.
-- A003 (OMEGA, November): 4 OIL at 100 = 400, tax 36 + 36.
INSERT INTO sale (invno, invdate, pcode, seriesname, [type], invoicetype, total, prodwisediscount, cashdiscount, frieght, otheradj, roundedoff, gross, amount, remarks, lrno, salespersonno,
  rdpermit, nofcases, transport, lrdate, bank)
  VALUES ('A001', '2024-10-05 00:00:00', 1011, 'A', 'SALE', 2, 1000, 100, 0, 0, 0, 0, 1062, 900, 'FIRST', 'LR1', 1021, 'RP-101', '3', 'FAST CARGO', '2024-10-06 00:00:00', 'SBI');
INSERT INTO sale (invno, invdate, pcode, seriesname, [type], invoicetype, total, prodwisediscount, cashdiscount, frieght, otheradj, roundedoff, gross, amount, remarks, lrno, salespersonno)
  VALUES ('A002', '2024-10-05 00:00:00', 1012, 'A', 'SALE', 1, 500, 0, 0, 0, 0, 0, 590, 500, '', '', NULL);
INSERT INTO sale (invno, invdate, pcode, seriesname, [type], invoicetype, total, prodwisediscount, cashdiscount, frieght, otheradj, roundedoff, gross, amount, remarks, lrno, salespersonno)
  VALUES ('B001', '2024-10-10 00:00:00', 1011, 'B', 'SALE', 2, 200, 0, 0, 0, 0, 0, 236, 200, '', '', 1021);
INSERT INTO sale (invno, invdate, pcode, seriesname, [type], invoicetype, total, prodwisediscount, cashdiscount, frieght, otheradj, roundedoff, gross, amount, remarks, lrno, salespersonno)
  VALUES ('A003', '2024-11-02 00:00:00', 1012, 'A', 'SALE', 2, 400, 0, 0, 0, 0, 0, 472, 400, '', '', NULL);
INSERT INTO saledetail (invno, pno1, batchno, recpos, productpos, quantity, freequantity, rate, mrp, orgmrp, orgrate, discountper, discount, amount, taxper, discount1, discount1amt, discount2amt, godownname)
  VALUES ('A001', 2001, 'B1', 11, 1, 10, 2, 100, 150, 0, 0, 10, 100, 1000, 'GST 18%', 10, 100, 0, 'MAIN');
INSERT INTO saledetail (invno, pno1, batchno, recpos, productpos, quantity, freequantity, rate, mrp, orgmrp, orgrate, discountper, discount, amount, taxper, discount1, discount1amt, discount2amt, godownname)
  VALUES ('A002', 2002, 'B2', 12, 1, 5, 0, 100, 120, 0, 0, 0, 0, 500, 'GST 18%', 0, 0, 0, 'MAIN');
INSERT INTO saledetail (invno, pno1, batchno, recpos, productpos, quantity, freequantity, rate, mrp, orgmrp, orgrate, discountper, discount, amount, taxper, discount1, discount1amt, discount2amt, godownname)
  VALUES ('B001', 2001, 'B1', 13, 1, 2, 0, 100, 150, 0, 0, 0, 0, 200, 'GST 18%', 0, 0, 0, 'MAIN');
INSERT INTO saledetail (invno, pno1, batchno, recpos, productpos, quantity, freequantity, rate, mrp, orgmrp, orgrate, discountper, discount, amount, taxper, discount1, discount1amt, discount2amt, godownname)
  VALUES ('A003', 2002, 'B2', 14, 1, 4, 0, 100, 120, 0, 0, 0, 0, 400, 'GST 18%', 0, 0, 0, 'MAIN');

-- T001 (OMEGA, transfer out, posted): 3 OIL at 100 = 300, IGST 54. T002 is not posted in accounts.
INSERT INTO transferout (invno, invdate, pcode, seriesname, [type], invoicetype, total, prodwisediscount, cashdiscount, frieght, otheradj, roundedoff, gross, amount, remarks, lrno, postinginaccount, salespersonno)
  VALUES ('T001', '2024-10-07 00:00:00', 1012, 'T', 'TOUT', 2, 300, 0, 0, 0, 0, 0, 354, 300, '', '', -1, 1021);
INSERT INTO transferout (invno, invdate, pcode, seriesname, [type], invoicetype, total, prodwisediscount, cashdiscount, frieght, otheradj, roundedoff, gross, amount, remarks, lrno, postinginaccount, salespersonno)
  VALUES ('T002', '2024-10-08 00:00:00', 1012, 'T', 'TOUT', 2, 700, 0, 0, 0, 0, 0, 826, 700, '', '', 0, NULL);
INSERT INTO transferoutdetail (invno, pno1, batchno, recpos, productpos, quantity, freequantity, rate, mrp, orgmrp, orgrate, discountper, discount, amount, taxper, godownname)
  VALUES ('T001', 2002, 'B2', 21, 1, 3, 0, 100, 120, 0, 0, 0, 0, 300, 'IGST 18%', 'MAIN');
INSERT INTO transferoutdetail (invno, pno1, batchno, recpos, productpos, quantity, freequantity, rate, mrp, orgmrp, orgrate, discountper, discount, amount, taxper, godownname)
  VALUES ('T002', 2002, 'B2', 22, 1, 7, 0, 100, 120, 0, 0, 0, 0, 700, 'IGST 18%', 'MAIN');

-- C001 (KAPPA, credit note): 1 SOAP at 100, tax 9 + 9.
INSERT INTO credit (creditno, creditdate, pcode, amount, lessdiscount, cashdiscountamt, freight, roundedoff, gross, remarks, postinginaccount)
  VALUES ('C001', '2024-10-12 00:00:00', 1011, 100, 0, 0, 0, 0, 118, '', -1);
INSERT INTO creditdetail (creditno, pno1, batchno, autoinc, productpos, quantity, quantityfree, rate1, mrp, discount, discountper, amount, taxtype, godownname)
  VALUES ('C001', 2001, 'B1', 1, 1, 1, 0, 100, 150, 0, 0, 100, 'GST 18%', 'MAIN');

-- A purchase with a road permit (PR01, from HINDCO, gross 590).
INSERT INTO purchase (sno, sdate, pcode, invno, invdate, total, proddis, prodtax, frieght, otheradj, roundedoff, invamt, gross, paid, [type], invoicetype, rdpermitno, transport, lrno)
  VALUES ('PR01', '2024-10-20 00:00:00', 1031, 'HC/9', '2024-10-19 00:00:00', 500, 0, 90, 0, 0, 0, 590, 590, 0, 1, 2, 'PRP-7', 'ROADWAYS', 'LR9');

-- Quotation Q001 (KAPPA, salesman RAMESH, series A): 5 SOAP at 100 and 2 OIL at 100, gross 826.
INSERT INTO quotation (invno, invdate, pcode, salespersonno, seriesname, gross, total, invoicetype, cashdiscount, frieght, roundedoff, prodwisetax)
  VALUES ('Q001', '2024-10-15 00:00:00', 1011, 1021, 'A', 826, 700, 2, 0, 0, 0, 126);
INSERT INTO quotationdetail (invno, autoinc, pno1, batchno, taxper, quantity, freequantity, rate, mrp, discount, amount, batchtoprint, netamount)
  VALUES ('Q001', 1, 2001, 'B1', 'GST 18%', 5, 0, 100, 150, 0, 500, '', 590);
INSERT INTO quotationdetail (invno, autoinc, pno1, batchno, taxper, quantity, freequantity, rate, mrp, discount, amount, batchtoprint, netamount)
  VALUES ('Q001', 2, 2002, 'B2', 'GST 18%', 2, 0, 100, 120, 0, 200, '', 236);

-- Debit note D001 (goods back to HINDCO): 1 SOAP at 100, tax 9 + 9. Reverse charge on PR01: 5 SOAP at 100, tax 45 + 45.
INSERT INTO debit (creditno, creditdate, pcode, amount, lessdiscount, otheradj, roundedoff, gross, remarks, postinginaccount)
  VALUES ('D001', '2024-10-22 00:00:00', 1031, 100, 0, 0, 0, 118, '', -1);
INSERT INTO debitdetail (creditno, pno1, batchno, autoinc, productpos, quantity, quantityfree, rate1, mrp, discount, discountper, amount, taxtype, godownname)
  VALUES ('D001', 2001, 'B1', 1, 1, 1, 0, 100, 150, 0, 0, 100, 'GST 18%', 'MAIN');
INSERT INTO purrevchargedetail (sno, pno1, quantity, freequantity, purchaserate, mrp, discountper, discountamount, total, taxplan, invtype)
  VALUES ('PR01', 2001, 5, 0, 100, 150, 0, 0, 500, 'GST 18%', 'PUR');
