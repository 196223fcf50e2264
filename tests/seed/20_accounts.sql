-- Trial balance, balance sheet and P&L (issue 8), on top of 00_base.sql.
-- The balance sheet code sides groups by grouptype 'L' (liabilities, credit) / 'A' (assets, debit).
UPDATE groupaccount SET grouptype = CASE grouptype WHEN 'Dr' THEN 'A' WHEN 'Cr' THEN 'L' ELSE grouptype END;
-- The trial balance print formats: 9006 grouped, 9007 drill-down.
INSERT INTO distributionparameter (recordname, remarksstyle, headline10) VALUES
  ('TrialPrint', 9006, 'TrialBalance.rpt'),
  ('Trial_DrillDown', 9007, 'Trial_DrillDown.rpt');
