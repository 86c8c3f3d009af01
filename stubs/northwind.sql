CREATE TABLE Employees (EmployeeID int PRIMARY KEY, LastName nvarchar(20));
CREATE TABLE Orders (OrderID int PRIMARY KEY, EmployeeID int, OrderDate datetime);
CREATE TABLE [Order Details] (OrderID int, UnitPrice money, Quantity smallint);
INSERT INTO Employees VALUES (1, 'Davolio'), (2, 'Fuller'), (3, 'Leverling');
INSERT INTO Orders VALUES (10248, 1, '1996-07-04'), (10249, 2, '1996-07-05'), (10250, 1, '1997-01-06'),
  (10251, 1, '1997-02-10'), (10252, 2, '1997-03-12'), (10253, 3, '1997-04-15');
INSERT INTO [Order Details] VALUES (10248, 14, 12), (10248, 9.8, 10), (10249, 18.6, 9), (10250, 20, 10),
  (10250, 15.5, 4), (10251, 30, 5), (10252, 8, 10), (10253, 12, 25);
