CREATE TABLE Employees (
  EmployeeID int IDENTITY(1,1) PRIMARY KEY,
  LastName nvarchar(20) NOT NULL,
  FirstName nvarchar(10) NOT NULL,
  Title nvarchar(30),
  City nvarchar(15),
  Country nvarchar(15),
  HomePhone nvarchar(24),
  Notes nvarchar(400)
)
GO
INSERT INTO Employees (LastName, FirstName, Title, City, Country, HomePhone, Notes)
VALUES ('Davolio', 'Nancy', 'Sales Representative', 'Seattle', 'USA', '(206) 555-9857', 'Education includes a BA in psychology.');
INSERT INTO Employees (LastName, FirstName, Title, City, Country, HomePhone, Notes)
VALUES ('Fuller', 'Andrew', 'Vice President, Sales', 'Tacoma', 'USA', '(206) 555-9482', 'Andrew received his BTS commercial.');
INSERT INTO Employees (LastName, FirstName, Title, City, Country, HomePhone, Notes)
VALUES ('Leverling', 'Janet', 'Sales Representative', 'Kirkland', 'USA', '(206) 555-3412', 'Janet has a BS degree in chemistry.');
GO
