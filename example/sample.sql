-- Sample data for the example site: three users, a group, mappings, chart and table reports,
-- dashboards, and shares through a user and through the group.
INSERT INTO `system` VALUES ('http://127.0.0.1:8081/ir/');
INSERT INTO Users VALUES (1, 'jsmith'), (2, 'mjones'), (3, 'bwhite');
INSERT INTO user_in_groups VALUES (1, 10), (2, 10);
INSERT INTO Mappings VALUES (1, 'Sales'), (2, 'Stock'), (3, 'Finance');
INSERT INTO User_Access VALUES (1, 1, 'Yes'), (1, 2, 'Yes'), (1, 3, 'No'), (2, 1, 'Yes'), (3, 2, 'Yes');
INSERT INTO UserReports VALUES
  (1, 1, 1, 'Sales by Region', 'action=chart&type=bar', 'chart'),
  (2, 1, 2, 'Stock Levels', 'action=table', 'table'),
  (3, 1, 3, 'Finance Summary', 'action=table', 'table'),
  (4, 2, 1, 'Monthly Targets', 'action=chart&type=line', 'chart'),
  (5, 3, 2, 'Returns', 'action=table', 'table');
INSERT INTO Dashboards VALUES (1, 1, 'Overview'), (2, 2, 'Team Board'), (3, 3, 'Warehouse'), (4, 3, 'Deliveries');
-- Report 4 is shared to bwhite (type 0) and report 5 to group 10 (type 1); dashboard 2 to jsmith
-- (type 2) and dashboard 3 to group 10 (type 3).
INSERT INTO user_report_access VALUES (4, 3, 0), (5, 10, 1), (2, 1, 2), (3, 10, 3);
