-- The central tables and columns that "Hent data" and "Send data" name, for the central SQL
-- Server stand-in (SQLite). Datetimes are text 'yyyy-MM-dd HH:mm:ss[.fff]'.
CREATE TABLE Articles (ArticleId int PRIMARY KEY, ArticleNo nvarchar(50), Name nvarchar(100), UseSizeColor bit, Status int, LastUpdate datetime);
CREATE TABLE SizeColors (SizeColorId int PRIMARY KEY, SizeId int, ColorId int, ArticleId int);
CREATE TABLE EanNos (EanNo nvarchar(50), ArticleId int, SizeColorId int);
CREATE TABLE Sizes (SizeId int PRIMARY KEY, Name nvarchar(50));
CREATE TABLE Colors (ColorId int PRIMARY KEY, Name nvarchar(50));
CREATE TABLE Employees (EmployeeId int PRIMARY KEY, Name nvarchar(50));
CREATE TABLE HandHeldStockOrders (Id INTEGER PRIMARY KEY AUTOINCREMENT, DeviceId nvarchar(100), Comment nvarchar(100), EmployeeId int, OrderType int, DeviceFriendlyName nvarchar(50), Status int);
CREATE TABLE HandHeldStockOrderLines (Id INTEGER PRIMARY KEY AUTOINCREMENT, HandheldStockOrderId int, ArticleId int, Count decimal(11,2), SizeColorId int, EmployeeId int);
