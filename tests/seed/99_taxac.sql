-- The *_taxac views (see the comment above them in src/schema.sql), re-created after every other
-- seed file: one column [<pcode>_<pname without spaces, "." as "@">] per tax account (party of
-- accounttype 20) of all the seed files, holding each line's net amount * percent / 100 of that
-- account's tax plan row (applicablefor 1 on the sales side, 2 on the purchase side). A seed file
-- that adds a tax account adds its column here.
CREATE VIEW taxac_line AS
  SELECT 'sale' AS src, invno, pno1, batchno, productpos AS prodpos, taxper AS plan, amount - discount AS net, 1 AS side FROM saledetail
  UNION ALL SELECT 'tout', invno, pno1, batchno, productpos, taxper, amount - discount, 1 FROM transferoutdetail
  UNION ALL SELECT 'credit', creditno, pno1, batchno, productpos, taxtype, amount - discount, 1 FROM creditdetail
  UNION ALL SELECT 'pur', sno, pno1, batchno, productpos, taxper, total - discountamount, 2 FROM purchasedetail
  UNION ALL SELECT 'tin', sno, pno1, batchno, productpos, taxper, total - discountamount, 2 FROM transferindetail
  UNION ALL SELECT 'debit', creditno, pno1, batchno, productpos, taxtype, amount - discount, 2 FROM debitdetail;
CREATE VIEW taxac AS SELECT l.src, l.invno, l.pno1, l.batchno, l.prodpos,
  SUM(CASE WHEN t.account = 21 THEN l.net * t.[percent] / 100 END) AS [21_OutputCGST],
  SUM(CASE WHEN t.account = 22 THEN l.net * t.[percent] / 100 END) AS [22_OutputSGST],
  SUM(CASE WHEN t.account = 23 THEN l.net * t.[percent] / 100 END) AS [23_InputCGST],
  SUM(CASE WHEN t.account = 24 THEN l.net * t.[percent] / 100 END) AS [24_InputSGST],
  SUM(CASE WHEN t.account = 1001 THEN l.net * t.[percent] / 100 END) AS [1001_OUTPUTCGST9%],
  SUM(CASE WHEN t.account = 1002 THEN l.net * t.[percent] / 100 END) AS [1002_OUTPUTSGST9%],
  SUM(CASE WHEN t.account = 1003 THEN l.net * t.[percent] / 100 END) AS [1003_OUTPUTIGST18%]
  FROM taxac_line l LEFT JOIN taxplan t ON t.taxname = l.plan AND t.applicablefor = l.side
  GROUP BY l.src, l.invno, l.pno1, l.batchno, l.prodpos;
DROP VIEW sale_taxac;
CREATE VIEW sale_taxac AS SELECT * FROM taxac WHERE src = 'sale';
DROP VIEW tout_taxac;
CREATE VIEW tout_taxac AS SELECT * FROM taxac WHERE src = 'tout';
DROP VIEW credit_taxac;
CREATE VIEW credit_taxac AS SELECT * FROM taxac WHERE src = 'credit';
DROP VIEW pur_taxac;
CREATE VIEW pur_taxac AS SELECT * FROM taxac WHERE src = 'pur';
DROP VIEW tin_taxac;
CREATE VIEW tin_taxac AS SELECT * FROM taxac WHERE src = 'tin';
DROP VIEW debit_taxac;
CREATE VIEW debit_taxac AS SELECT * FROM taxac WHERE src = 'debit';
