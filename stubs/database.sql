-- Schema of the stand-in database (SQLite): the tables and columns that the handler's SQL and selects name.
create table dt_action_level_parameter (action_level_code text, param_code text, analytic_method text, unit text, action_level text, warning_level text);
create table dt_sdwis_lab_cert (lab_code text, certificate_num integer, expiration_date datetime);
create table dt_sdwis_water_system (equis_sys_loc_code text, equis_facility_code text, ws_ws_federal_type text);
create table dt_facility (facility_id integer primary key, facility_code text);
create table dt_location (sys_loc_code text, status_flag text);
create table dt_sample (facility_id integer, sample_id integer, sys_sample_code text, sample_name text, sample_date datetime, sys_loc_code text);
create table dt_test (facility_id integer, test_id integer, sample_id integer, analytic_method text, analysis_date datetime);
create table dt_result (facility_id integer, test_id integer, cas_rn text);
create table rt_analyte (cas_rn text);
create table rt_analyte_var (cas_rn text, cas_rn_var text);
create table st_user (user_id text, client_code text);
create table DT_SDWIS_LAB_SAMPLE (euid integer, facility_id integer, sys_loc_code text, B_LAB_SAMPLE_NUM text);
create table DT_SDWIS_LAB_RESULT (euid integer, facility_id integer, sys_loc_code text, B_LAB_SAMPLE_NUMBER text);
-- what Connection.ReserveIds keeps: the next free id of each name and facility
create table st_reserved_id (id_name text, facility_id integer, next_id integer);
