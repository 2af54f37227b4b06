-- Demo data for the SQL Server stand-in: system rows pointing at this machine, centres in two
-- cities, and users. Passwords are in the password stand-in scheme: 065098099049050051 is Abc123.

insert into e_system(sy_smtp, sy_send_mail_user_email, sy_password_period)
    values('127.0.0.1', 'payroll@corp.example', 90);
insert into wx_system(sys_payroll_status, sys_administrator, sys_contact_email, sys_export_path, sys_import_path)
    values('OPEN', 'admin', 'hr@corp.example', 'export', 'import');
insert into E_SYSTEM_PARAMETER(sys_administrator, sys_administrator_email)
    values('payroll@corp.example', 'admin@corp.example');

insert into E_CENTER_BELONG_CITY(cbc_code, cbc_desc) values('BJ', '北京');
insert into E_CENTER_BELONG_CITY(cbc_code, cbc_desc) values('GZ', '广州');

insert into e_center(ce_code, ce_desc, ce_upper_level_center_code, ce_contact, ce_email, ce_belong_city, ce_gps_lat, ce_gps_lng)
    values('HQ', '总部', null, 'HR 李丽', 'li.li@corp.example', 'BJ', null, null);
insert into e_center(ce_code, ce_desc, ce_upper_level_center_code, ce_contact, ce_email, ce_belong_city, ce_gps_lat, ce_gps_lng)
    values('BJ01', '北京朝阳服务中心', 'HQ', 'HR 王芳', 'wang.fang@corp.example', 'BJ', 39.921, 116.443);
insert into e_center(ce_code, ce_desc, ce_upper_level_center_code, ce_contact, ce_email, ce_belong_city, ce_gps_lat, ce_gps_lng)
    values('GZ01', '广州天河服务中心', 'HQ', 'HR 陈明', 'chen.ming@corp.example', 'GZ', 23.135, 113.327);

insert into e_payroll_function(fn_code, fn_group, fn_desc, fn_file_location) values('P001', 'B', '工资查询', 'main.aspx');
insert into e_payroll_function(fn_code, fn_group, fn_desc, fn_file_location) values('P002', 'B', '个人资料', 'main.aspx');
insert into e_payroll_function(fn_code, fn_group, fn_desc, fn_file_location) values('A001', 'A', '系统管理', 'admin.aspx');

-- E001 may sign in, E002 is frozen (BJ01, whose upper centre HQ has an HR contact), E003 has no e-mail.
insert into e_user(ur_user_id, ur_name, ur_password, ur_email, ur_active, ur_center, ur_payroll_center, ur_password_last_update, ur_need_change_password)
    values('E001', '张三', '065098099049050051', 'zhang.san@corp.example', 1, 'GZ01', 'gz01', getdate(), 0);
insert into e_user(ur_user_id, ur_name, ur_password, ur_email, ur_active, ur_center, ur_payroll_center, ur_password_last_update, ur_need_change_password)
    values('E002', '李四', '065098099049050051', 'li.si@corp.example', 0, 'BJ01', 'bj01', getdate(), 0);
insert into e_user(ur_user_id, ur_name, ur_password, ur_email, ur_active, ur_center, ur_payroll_center, ur_password_last_update, ur_need_change_password)
    values('E003', '王五', '065098099049050051', null, 1, 'GZ01', 'gz01', getdate(), 0);

insert into e_payroll_user_function(uf_user_id, uf_fn_code) values('E001', 'P001');
insert into e_payroll_user_function(uf_user_id, uf_fn_code) values('E001', 'P002');
insert into e_payroll_user_function(uf_user_id, uf_fn_code) values('E001', 'A001');
