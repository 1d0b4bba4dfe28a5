-- The example screen's table.
create table visit_screen (visit_id int not null primary key, complaint varchar(200), visit_dt datetime, status varchar(10), follow_up varchar(20), visit_type varchar(20), row_version smallint, create_dt datetime, update_dt datetime, create_employee_id int, update_employee_id int);
