-- Seed of the SQL Server stand-in's northwind database: made-up employees.
CREATE TABLE Employees (employeeid INTEGER PRIMARY KEY, titleofcourtesy TEXT, lastname TEXT, firstname TEXT,
    birthdate TEXT, city TEXT, hiredate TEXT, title TEXT, notes TEXT);
INSERT INTO Employees VALUES
(1, 'Ms.', 'Varga', 'Ilona', '1968-12-08T00:00:00', 'Leeds', '1994-03-14T00:00:00', 'Sales Manager',
 'Ilona came from a small bakery & café chain, where she ran the books, and now leads the northern sales team with care.'),
(2, 'Mr.', 'Osei', 'Kwame', '1979-06-21T00:00:00', NULL, '2001-09-03T00:00:00', 'Sales Representative',
 'Kwame works from home.'),
(3, 'Dr.', 'Lindqvist', 'Maja', '1972-02-29T00:00:00', 'York', '1998-11-30T00:00:00', 'Buyer',
 'Maja buys <tea> and coffee for the shops.');
