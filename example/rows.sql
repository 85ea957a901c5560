-- The example's reference rows and the rows its host database already holds (facility 1).
insert into rt_sample_type values ('N', 'FQ', 'N'), ('FD', 'FQ', 'Y'), ('MS', 'FQ', 'Y'), ('TB', 'FQ', 'N'), ('LQ', 'LQ', 'N');
insert into rt_qualifier values ('U'), ('J'), ('B');
insert into rt_county values ('CA', '001'), ('CA', '003'), ('NV', '005');
insert into VW_Field_Parameters values ('PH', 'pH'), ('TEMP', 'Temperature');
insert into VW_Lab_Parameters values ('71-43-2', 'Benzene'), ('108-88-3', 'Toluene');
insert into dt_coordinate values (1, 'MW-DB', 10.5, 20.5);
insert into dt_location values (1, 'PARENT-DB'), (1, 'MW-DB');
insert into dt_subfacility values (1, 'BLDG-DB');
insert into dt_sample values (1, 1, 'P1DEPTH05022024080000', 1, 4, 'ft');
