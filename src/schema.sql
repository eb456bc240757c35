-- The tables and columns that the web parts' SQL reads, in the database behind DSN ir_system33.
CREATE TABLE Users (id INT PRIMARY KEY, login_name VARCHAR(100));
CREATE TABLE `system` (urlsalesbuddy VARCHAR(255));
CREATE TABLE Mappings (mapping_id INT PRIMARY KEY, description VARCHAR(100));
CREATE TABLE User_Access (user_id INT, mapping_id INT, mapping_selected VARCHAR(3));
CREATE TABLE UserReports (report_id INT PRIMARY KEY, user_id INT, mapping_id INT, reporttitle VARCHAR(100), reporturl VARCHAR(255), displays VARCHAR(50));
CREATE TABLE Dashboards (dashboard_id INT PRIMARY KEY, user_id INT, dashboard_title VARCHAR(100));
CREATE TABLE user_report_access (report_id INT, user_group_id INT, type_id INT);
CREATE TABLE user_in_groups (user_id INT, group_id INT);
