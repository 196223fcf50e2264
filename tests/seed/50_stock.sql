-- Stock, GST and tax jobs (issue 12): product groups for the group pickers.
INSERT INTO [group] (groupname, gno) VALUES ('TABLETS', 1);
INSERT INTO [group] (groupname, gno) VALUES ('SYRUPS', 2);
