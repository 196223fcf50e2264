-- Trial balance, balance sheet and P&L (issue 8), on top of 00_base.sql.
-- The trial balance print formats: 9006 grouped, 9007 drill-down.
INSERT INTO distributionparameter (recordname, remarksstyle, headline10) VALUES
  ('TrialPrint', 9006, 'TrialBalance.rpt'),
  ('Trial_DrillDown', 9007, 'Trial_DrillDown.rpt');
