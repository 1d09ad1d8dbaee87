-- Example rows for the start command.
insert into praticien values (1, '00123456', '7', '10001234567', 'MARTIN', 'Anne');
insert into praticien values (2, '00654321', '4', '10007654321', 'DURAND', 'Paul');
insert into lot values (10, 1, 3), (11, 1, 6), (12, 1, 1), (13, 1, 1), (10, 2, 6), (11, 2, 0);
