-- The example's sample rows, added to a new database made from stubs/database.sql.
insert into dt_action_level_parameter values ('CA_Analyte_Result_Unit', '1005', 'EPA 200.8', 'UG/L', null, null), ('CA_Analyte_Result_Unit', '1040', 'EPA 300.0', 'MG/L', null, null), ('CA_Analyte_Result_Unit', '4006', 'EPA 908.1', 'PCI/L', null, null);
insert into dt_sdwis_lab_cert values ('LAB1', 1234, '2030-01-01'), ('LAB2', 5678, '2020-01-01');
insert into dt_sdwis_water_system values ('CA0001_001_001', 'CA0001', 'C'), ('CA0002_001_001', 'CA0002', 'NTNC'), ('CA0003_001_001', 'CA0003', 'C');
insert into dt_location values ('CA0001_001_001', 'A'), ('CA0003_001_001', 'R');
insert into dt_facility values (1, 'CA0001'), (2, 'CA0002'), (3, 'CA0003');
insert into st_user values ('lab1', '1234');
