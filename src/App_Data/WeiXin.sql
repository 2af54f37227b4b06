-- WeiXin: the tables, view and procedures that login.aspx, SystemParameter and quavoVia use.

create table e_user (
    ur_user_id nvarchar(20) not null primary key,
    ur_name nvarchar(50),
    ur_password nvarchar(200),
    ur_email nvarchar(200),
    ur_active bit not null default 1,
    ur_center nvarchar(20),
    ur_payroll_center nvarchar(20),
    ur_password_last_update datetime,
    ur_need_change_password int default 0,
    ur_last_active_date datetime,
    ur_last_login_payroll_time datetime,
    ur_online bit default 0
)
GO

-- The users as the sign-in page reads them: the same rows as e_user.
create view wx_user as select * from e_user
GO

create table e_user_usage (
    us_id int identity(1,1),
    us_user_id nvarchar(20),
    us_password nvarchar(200),
    us_success_login bit,
    us_access_date datetime,
    us_access_duration int,
    us_access_ip nvarchar(50)
)
GO

create table E_TRACE_LOG (
    tl_id int identity(1,1),
    tl_function nvarchar(50),
    tl_user_id nvarchar(20),
    tl_ip nvarchar(50),
    tl_success bit,
    tl_remark nvarchar(200),
    tl_create_date datetime
)
GO

create table e_center (
    ce_code nvarchar(20) not null primary key,
    ce_desc nvarchar(100),
    ce_upper_level_center_code nvarchar(20),
    ce_contact nvarchar(100),
    ce_email nvarchar(200),
    ce_belong_city nvarchar(20),
    ce_gps_lat decimal(10,6),
    ce_gps_lng decimal(10,6)
)
GO

create table E_CENTER_BELONG_CITY (
    cbc_code nvarchar(20) not null primary key,
    cbc_desc nvarchar(50)
)
GO

create table e_payroll_function (
    fn_code nvarchar(20) not null primary key,
    fn_group nvarchar(10),
    fn_desc nvarchar(100),
    fn_file_location nvarchar(200)
)
GO

create table e_payroll_user_function (
    uf_user_id nvarchar(20) not null,
    uf_fn_code nvarchar(20) not null
)
GO

create table e_system (
    sy_smtp nvarchar(100),
    sy_send_mail_user_email nvarchar(200),
    sy_password_period int
)
GO

create table wx_system (
    sys_payroll_status nvarchar(20),
    sys_administrator nvarchar(50),
    sys_contact_email nvarchar(200),
    sys_export_path nvarchar(200),
    sys_import_path nvarchar(200)
)
GO

create table E_SYSTEM_PARAMETER (
    sys_administrator nvarchar(50),
    sys_administrator_email nvarchar(200)
)
GO

-- Writes one trace row. @result is 1 when the user has more than three rows of this function
-- between @begin_time and @end_time, else 0.
create procedure pr_trace_log_add
    @TL_FUNCTION varchar(50),
    @TL_USER_ID varchar(20),
    @TL_IP varchar(50),
    @TL_SUCCESS varchar(1),
    @TL_REMARK varchar(200),
    @begin_time smalldatetime,
    @end_time smalldatetime,
    @result varchar(6) output
as
begin
    insert into E_TRACE_LOG(tl_function, tl_user_id, tl_ip, tl_success, tl_remark, tl_create_date)
        values(@TL_FUNCTION, @TL_USER_ID, @TL_IP, @TL_SUCCESS, @TL_REMARK, getdate());
    select @result = case when count(*) > 3 then '1' else '0' end from E_TRACE_LOG
        where tl_user_id = @TL_USER_ID and tl_function = @TL_FUNCTION
        and tl_create_date between @begin_time and @end_time;
end
GO

-- Freezes the user. @result is 1 when a row changed, else 0.
create procedure pr_user_active_edit
    @ur_user_id varchar(20),
    @result varchar(6) output
as
begin
    update e_user set ur_active = 0 where ur_user_id = @ur_user_id;
    set @result = case when @@rowcount > 0 then '1' else '0' end;
end
GO
