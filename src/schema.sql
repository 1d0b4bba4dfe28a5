-- Tables that swfrmBase and its libraries read and write themselves. Plain DDL; the SQL Server
-- stand-in (stubs/SqlServer) loads it into a new database. Each screen's own table comes with
-- the screen.
create table phys_exam_additional_notes (visit_id int not null, screen_id int not null, note nvarchar(4000), primary key (visit_id, screen_id));
create table phys_exam_dynamic_combos (visit_id int not null, dynamic_combo_id int not null, description nvarchar(255), row_version smallint, primary key (visit_id, dynamic_combo_id));
create table dynamic_combos_options (dynamic_combo_id int not null, dynamic_combo_option_id int not null primary key, row_version smallint, sequence_no int, description nvarchar(255));
create table visit_changes (visit_id int not null, table_name varchar(128) not null, column_name varchar(128) not null, new_value nvarchar(4000), old_value nvarchar(4000), create_employee_id int, create_dt datetime, primary key (visit_id, table_name, column_name));
create table audit_log (screen_id int, patient_id int, case_id int, visit_id int, before_value nvarchar(4000), after_value nvarchar(4000), table_name varchar(128), column_name varchar(128), change_type char(1), employee_id int, audit_dt datetime);
create table control_translations (control_id int not null, language_id int not null, caption nvarchar(255), primary key (control_id, language_id));
