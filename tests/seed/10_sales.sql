-- Sales registers and sales reports (issue 10): October and November 2024.
-- Tax: GST 18% = CGST 9% (account 1001) + SGST 9% (1002); IGST 18% (1003); all on rate x quantity less the line discount.
INSERT INTO party (pname, pcode, accounttype, city, bstno) VALUES ('OUTPUT CGST 9%', 1001, 20, '', NULL);
INSERT INTO party (pname, pcode, accounttype, city, bstno) VALUES ('OUTPUT SGST 9%', 1002, 20, '', NULL);
INSERT INTO party (pname, pcode, accounttype, city, bstno) VALUES ('OUTPUT IGST 18%', 1003, 20, '', NULL);
INSERT INTO taxplanstructure (structurename, gsttype, accountno) VALUES ('GST 18%', 2, 1001);
INSERT INTO taxplanstructure (structurename, gsttype, accountno) VALUES ('GST 18%', 0, 1002);
INSERT INTO taxplanstructure (structurename, gsttype, accountno) VALUES ('IGST 18%', 1, 1003);
INSERT INTO taxplan (taxname, afterbefore, [percent], account, orderby, taxonrate, taxonfree, lessperonamt, calculateon, reimbursable, taxsur, taxplanaccount, applicablefor, schemewisetaxplan, taxinqty)
  VALUES ('GST 18%', 1, 9, 1001, '1', 1, 0, 0, 2, 0, 1, 0, 0, 0, 0);
INSERT INTO taxplan (taxname, afterbefore, [percent], account, orderby, taxonrate, taxonfree, lessperonamt, calculateon, reimbursable, taxsur, taxplanaccount, applicablefor, schemewisetaxplan, taxinqty)
  VALUES ('GST 18%', 1, 9, 1002, '2', 1, 0, 0, 2, 0, 1, 0, 0, 0, 0);
INSERT INTO taxplan (taxname, afterbefore, [percent], account, orderby, taxonrate, taxonfree, lessperonamt, calculateon, reimbursable, taxsur, taxplanaccount, applicablefor, schemewisetaxplan, taxinqty)
  VALUES ('IGST 18%', 1, 18, 1003, '1', 1, 0, 0, 2, 0, 1, 0, 0, 0, 0);

-- Customers: KAPPA is registered (has a TIN), OMEGA is not. Salesman RAMESH; head quarter PUNE HQ.
INSERT INTO district (districtname, districtno, areano) VALUES ('PUNE HQ', 901, 0);
INSERT INTO party (pname, pcode, accounttype, city, address1, bstno, partydistrict, state) VALUES ('KAPPA TRADERS', 1011, 1, 'PUNE', 'MG ROAD', 'GST111', 901, 'MAHARASHTRA');
INSERT INTO party (pname, pcode, accounttype, city, address1, bstno, partydistrict, state) VALUES ('OMEGA STORES', 1012, 1, 'NASIK', 'STATION ROAD', NULL, 901, 'MAHARASHTRA');
INSERT INTO party (pname, pcode, accounttype, city) VALUES ('RAMESH', 1021, 30, 'PUNE');
INSERT INTO party (pname, pcode, accounttype, city) VALUES ('HINDCO', 1031, 2, 'MUMBAI');
INSERT INTO party (pname, pcode, accounttype, city) VALUES ('TATCO', 1032, 2, 'MUMBAI');
INSERT INTO product (pname, pno1, pno, pack1, pack2, groupname, noofcase, company, saleable) VALUES ('SOAP', 2001, 'P1', 1, 10, 'FMCG', 10, '1031', -1);
INSERT INTO product (pname, pno1, pno, pack1, pack2, groupname, noofcase, company, saleable) VALUES ('OIL', 2002, 'P2', 1, 5, 'FMCG', 5, '1032', -1);
INSERT INTO billseries (seriesname, serialno, billtype) VALUES ('A', 1, 'SALE');
INSERT INTO billseries (seriesname, serialno, billtype) VALUES ('B', 2, 'SALE');
INSERT INTO billseries (seriesname, serialno, billtype) VALUES ('T', 3, 'TOUT');

-- A001 (KAPPA, credit bill): 10 SOAP at 100 less 10% = 900, tax 81 + 81, 2 free.
-- A002 (OMEGA, cash bill): 5 OIL at 100 = 500, tax 45 + 45.
-- B001 (KAPPA, series B): 2 SOAP at 100 = 200, tax 18 + 18.
-- A003 (OMEGA, November): 4 OIL at 100 = 400, tax 36 + 36.
INSERT INTO sale (invno, invdate, pcode, seriesname, [type], invoicetype, total, prodwisediscount, cashdiscount, frieght, otheradj, roundedoff, gross, amount, remarks, lrno, salespersonno)
  VALUES ('A001', '2024-10-05 00:00:00', 1011, 'A', 'SALE', 2, 1000, 100, 0, 0, 0, 0, 1062, 900, 'FIRST', 'LR1', 1021);
INSERT INTO sale (invno, invdate, pcode, seriesname, [type], invoicetype, total, prodwisediscount, cashdiscount, frieght, otheradj, roundedoff, gross, amount, remarks, lrno, salespersonno)
  VALUES ('A002', '2024-10-05 00:00:00', 1012, 'A', 'SALE', 1, 500, 0, 0, 0, 0, 0, 590, 500, '', '', NULL);
INSERT INTO sale (invno, invdate, pcode, seriesname, [type], invoicetype, total, prodwisediscount, cashdiscount, frieght, otheradj, roundedoff, gross, amount, remarks, lrno, salespersonno)
  VALUES ('B001', '2024-10-10 00:00:00', 1011, 'B', 'SALE', 2, 200, 0, 0, 0, 0, 0, 236, 200, '', '', 1021);
INSERT INTO sale (invno, invdate, pcode, seriesname, [type], invoicetype, total, prodwisediscount, cashdiscount, frieght, otheradj, roundedoff, gross, amount, remarks, lrno, salespersonno)
  VALUES ('A003', '2024-11-02 00:00:00', 1012, 'A', 'SALE', 2, 400, 0, 0, 0, 0, 0, 472, 400, '', '', NULL);
INSERT INTO saledetail (invno, pno1, batchno, recpos, productpos, quantity, freequantity, rate, mrp, orgmrp, orgrate, discountper, discount, amount, taxper, discount1, discount1amt, discount2amt)
  VALUES ('A001', 2001, 'B1', 1, 1, 10, 2, 100, 150, 0, 0, 10, 100, 1000, 'GST 18%', 10, 100, 0);
INSERT INTO saledetail (invno, pno1, batchno, recpos, productpos, quantity, freequantity, rate, mrp, orgmrp, orgrate, discountper, discount, amount, taxper, discount1, discount1amt, discount2amt)
  VALUES ('A002', 2002, 'B2', 1, 1, 5, 0, 100, 120, 0, 0, 0, 0, 500, 'GST 18%', 0, 0, 0);
INSERT INTO saledetail (invno, pno1, batchno, recpos, productpos, quantity, freequantity, rate, mrp, orgmrp, orgrate, discountper, discount, amount, taxper, discount1, discount1amt, discount2amt)
  VALUES ('B001', 2001, 'B1', 1, 1, 2, 0, 100, 150, 0, 0, 0, 0, 200, 'GST 18%', 0, 0, 0);
INSERT INTO saledetail (invno, pno1, batchno, recpos, productpos, quantity, freequantity, rate, mrp, orgmrp, orgrate, discountper, discount, amount, taxper, discount1, discount1amt, discount2amt)
  VALUES ('A003', 2002, 'B2', 1, 1, 4, 0, 100, 120, 0, 0, 0, 0, 400, 'GST 18%', 0, 0, 0);

-- T001 (OMEGA, transfer out, posted): 3 OIL at 100 = 300, IGST 54. T002 is not posted in accounts.
INSERT INTO transferout (invno, invdate, pcode, seriesname, [type], invoicetype, total, prodwisediscount, cashdiscount, frieght, otheradj, roundedoff, gross, amount, remarks, lrno, postinginaccount, salespersonno)
  VALUES ('T001', '2024-10-07 00:00:00', 1012, 'T', 'TOUT', 2, 300, 0, 0, 0, 0, 0, 354, 300, '', '', -1, 1021);
INSERT INTO transferout (invno, invdate, pcode, seriesname, [type], invoicetype, total, prodwisediscount, cashdiscount, frieght, otheradj, roundedoff, gross, amount, remarks, lrno, postinginaccount, salespersonno)
  VALUES ('T002', '2024-10-08 00:00:00', 1012, 'T', 'TOUT', 2, 700, 0, 0, 0, 0, 0, 826, 700, '', '', 0, NULL);
INSERT INTO transferoutdetail (invno, pno1, batchno, recpos, productpos, quantity, freequantity, rate, mrp, orgmrp, orgrate, discountper, discount, amount, taxper)
  VALUES ('T001', 2002, 'B2', 1, 1, 3, 0, 100, 120, 0, 0, 0, 0, 300, 'IGST 18%');
INSERT INTO transferoutdetail (invno, pno1, batchno, recpos, productpos, quantity, freequantity, rate, mrp, orgmrp, orgrate, discountper, discount, amount, taxper)
  VALUES ('T002', 2002, 'B2', 1, 1, 7, 0, 100, 120, 0, 0, 0, 0, 700, 'IGST 18%');

-- C001 (KAPPA, credit note): 1 SOAP at 100, tax 9 + 9.
INSERT INTO credit (creditno, creditdate, pcode, amount, lessdiscount, cashdiscountamt, freight, roundedoff, gross, remarks, postinginaccount)
  VALUES ('C001', '2024-10-12 00:00:00', 1011, 100, 0, 0, 0, 0, 118, '', -1);
INSERT INTO creditdetail (creditno, pno1, batchno, autoinc, productpos, quantity, quantityfree, rate1, mrp, discount, discountper, amount, taxtype)
  VALUES ('C001', 2001, 'B1', 1, 1, 1, 0, 100, 150, 0, 0, 100, 'GST 18%');
