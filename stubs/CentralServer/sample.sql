-- A small sample for the central SQL Server stand-in: three articles, one with sizes, colours
-- and EAN numbers, and two employees.
INSERT INTO Sizes VALUES (1, 'S'), (2, 'M'), (3, 'L');
INSERT INTO Colors VALUES (1, 'Rød'), (2, 'Blå');
INSERT INTO Articles VALUES
  (100, '1000', 'Genser', 1, 1, '2026-01-10 12:00:00'),
  (101, '1001', 'Skrue 4x40', 0, 1, '2026-01-10 12:00:00'),
  (102, '1002', 'Lampe', 0, 2, '2026-01-10 12:00:00');
INSERT INTO SizeColors VALUES (1, 1, 1, 100), (2, 2, 1, 100), (3, 3, 2, 100);
INSERT INTO EanNos VALUES ('7000000000011', 100, 1), ('7000000000028', 100, 2), ('7000000000035', 100, 3), ('7000000001001', 101, NULL);
INSERT INTO Employees VALUES (1, 'Kari'), (2, 'Ola');
