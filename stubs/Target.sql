-- Sample target database for the SQL Server stand-in. Against Source it lacks the Products table,
-- the Email column and the IX_Orders_CustomerId index, has a shorter Name column and an older
-- GetCustomers; CountCustomers differs only in case and spacing.
CREATE TABLE [dbo].[Customers](
	[CustomerId] [int] IDENTITY(1,1) NOT NULL,
	[Name] [nvarchar](50) NOT NULL,
	[Created] [datetime] NOT NULL CONSTRAINT [DF_Customers_Created] DEFAULT (getdate()),
	CONSTRAINT [PK_Customers] PRIMARY KEY CLUSTERED ([CustomerId] ASC)
)
GO
CREATE TABLE [dbo].[Orders](
	[OrderId] [int] IDENTITY(1,1) NOT NULL,
	[CustomerId] [int] NOT NULL,
	[OrderDate] [datetime] NULL,
	[Total] [decimal](10,2) NOT NULL CONSTRAINT [DF_Orders_Total] DEFAULT ((0)),
	CONSTRAINT [PK_Orders] PRIMARY KEY CLUSTERED ([OrderId] ASC)
)
GO
CREATE TRIGGER [dbo].[OrdersDate] ON [dbo].[Orders] AFTER INSERT
AS
UPDATE [dbo].[Orders] SET [OrderDate] = getdate() WHERE [OrderDate] IS NULL
GO
CREATE FUNCTION [dbo].[OrderCount](@CustomerId int)
RETURNS int
AS
BEGIN
	RETURN (SELECT COUNT(*) FROM [dbo].[Orders] WHERE [CustomerId] = @CustomerId)
END
GO
CREATE VIEW [dbo].[CustomerOrders]
AS
SELECT c.[Name], o.[OrderDate], o.[Total]
FROM [dbo].[Customers] c INNER JOIN [dbo].[Orders] o ON o.[CustomerId] = c.[CustomerId]
GO
create procedure [dbo].[CountCustomers] as
	select   count(*)   from [dbo].[Customers]
GO
CREATE PROCEDURE [dbo].[GetCustomers]
AS
SELECT [CustomerId], [Name] FROM [dbo].[Customers]
GO
