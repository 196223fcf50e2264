-- Stock, GST and tax jobs. Product groups for the group pickers; the documents below are
-- dated August 2024 and move stock only (nothing posted to accounts):
-- GLOVES (5001, group PHYSICAL): transfer in TI9 05/08 40 in batch G1 at 5, not posted to accounts.
-- Order OI9 01/08 for 25 Paracetamol, quotation Q9 05/08 against it, pack PK9 12/08 (lorry receipt Q9,
--   Alpha Traders) issuing 20 of batch B1 from MAIN.
-- Breakage BK9 10/08: 3 Paracetamol of batch B1 at 8.
-- Product levels: TABLET FORM (7) holds Paracetamol, LIQUID FORM (8) Cough Syrup.
INSERT INTO [group] (groupname, gno) VALUES ('TABLETS', 1);
INSERT INTO [group] (groupname, gno) VALUES ('SYRUPS', 2);
INSERT INTO [group] (groupname, gno) VALUES ('PHYSICAL', 3);
INSERT INTO product (pname, pno1, pno, pack1, pack2, groupname, noofcase, company, saleable) VALUES ('GLOVES', 5001, 'G1', 1, 1, 'PHYSICAL', 1, '201', -1);
INSERT INTO transferin (sno, sdate, pcode, gross, postinginaccount, postinginreport, invno, invdate) VALUES ('TI9', '2024-08-05 00:00:00', 202, 200, 0, -1, 'DD/99', '2024-08-05 00:00:00');
INSERT INTO transferindetail (sno, pno1, batchno, qtybilled, qtyfree, qtyrepl, purchaserate, mrp, excise, cstsuffered, actualrate, discountper, taxper, godownname)
  VALUES ('TI9', 5001, 'G1', 40, 0, 0, 5, 8, 0, 0, 0, 0, 'GST12', 'MAIN');
INSERT INTO orderin (sno, [date], refno, validdate) VALUES ('9', '2024-08-01 00:00:00', 'OI9', '2024-08-31 00:00:00');
INSERT INTO orderindetail (sno, pno1, quantity) VALUES ('9', 1, 25);
INSERT INTO quotation (pcode, invno, orderno, invdate, gross) VALUES (101, 'Q9', '9', '2024-08-05 00:00:00', 300);
INSERT INTO pack (invno, invdate, pcode, [convert], lrno, autoinc, csno) VALUES ('PK9', '2024-08-12 00:00:00', 101, 0, 'Q9', 9, '9');
INSERT INTO packdetail (invno, pno1, recpos, batchno, quantity, freequantity, repqty, convqty, rate, mrp, taxper, godownname)
  VALUES ('PK9', 1, 1, 'B1', 20, 0, 0, 0, 12, 15, 'GST12', 'MAIN');
INSERT INTO breakage (invno, invdate) VALUES ('BK9', '2024-08-10 00:00:00');
INSERT INTO breakagedetail (invno, pno1, batchno, quantity, freequantity, rate, mrp, godownname) VALUES ('BK9', 1, 'B1', 3, 0, 8, 15, 'MAIN');
INSERT INTO prodlevel1 (sname, sno) VALUES ('PHARMA', '1');
INSERT INTO prodlevel2 (sname, sno, level1no) VALUES ('MEDICINE', '1', 1);
INSERT INTO prodlevel3 (sname, sno, level2no) VALUES ('ORAL', '1', 1);
INSERT INTO prodlevel4 (sname, sno, level3no) VALUES ('TABLET FORM', '7', 1);
INSERT INTO prodlevel4 (sname, sno, level3no) VALUES ('LIQUID FORM', '8', 1);
INSERT INTO levelproducts (pno1, levelno) VALUES (1, 7);
INSERT INTO levelproducts (pno1, levelno) VALUES (2, 8);
INSERT INTO prodlevel1 (sname, sno) VALUES ('CHEM', '2');
INSERT INTO prodlevel2 (sname, sno, level1no) VALUES ('ACIDS', '2', 2);
INSERT INTO prodlevel3 (sname, sno, level2no) VALUES ('STRONG', '2', 2);
INSERT INTO prodlevel4 (sname, sno, level3no) VALUES ('HCL', '9', 2);
INSERT INTO levelproducts (pno1, levelno) VALUES (3, 9);
-- LC register: order OI8 08/04 for 60 Paracetamol, quotation Q8 09/04 against it, billed by the
-- base's sale SA1 (lorry receipt Q8).
INSERT INTO orderin (sno, [date], refno, validdate) VALUES ('8', '2024-04-08 00:00:00', 'OI8', '2024-04-30 00:00:00');
INSERT INTO orderindetail (sno, pno1, quantity) VALUES ('8', 1, 60);
INSERT INTO quotation (pcode, invno, orderno, invdate, gross) VALUES (101, 'Q8', '8', '2024-04-09 00:00:00', 720);
UPDATE sale SET lrno = 'Q8' WHERE invno = 'SA1';
-- Tax plan CMP10 (used by no document): 10% to 21 on rate x (quantity + free), then 10% to 22 on
-- rate x quantity plus the tax before it (calculateon 1).
INSERT INTO taxplan (taxname, afterbefore, [percent], account, orderby, taxonrate, taxonfree, lessperonamt, calculateon, reimbursable, taxsur, taxplanaccount, applicablefor, schemewisetaxplan, taxinqty)
  VALUES ('CMP10', 1, 10, 21, '1', 1, 1, 0, 2, 0, 1, 3, 1, 0, 0);
INSERT INTO taxplan (taxname, afterbefore, [percent], account, orderby, taxonrate, taxonfree, lessperonamt, calculateon, reimbursable, taxsur, taxplanaccount, applicablefor, schemewisetaxplan, taxinqty)
  VALUES ('CMP10', 1, 10, 22, '2', 1, 0, 0, 1, 0, 1, 3, 1, 0, 0);
