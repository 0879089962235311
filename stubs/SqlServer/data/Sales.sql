create table Customers(CustomerId integer primary key, Name text, City text);
insert into Customers values (1, 'Contoso', 'Seattle'), (2, 'Fabrikam', 'Berlin'), (3, 'Northwind', 'London');
create table Orders(OrderId integer primary key, CustomerId int, OrderDate text, Amount real);
insert into Orders values (10, 1, '2024-01-15', 120.5), (11, 1, '2024-02-03', 80), (12, 2, '2024-02-10', 45.25), (13, 3, '2024-03-01', 300);
