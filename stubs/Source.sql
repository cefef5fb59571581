-- Sample source database for the SQL Server stand-in: the structure the target is brought to.
CREATE TABLE [dbo].[Customers](
	[CustomerId] [int] IDENTITY(1,1) NOT NULL,
	[Name] [nvarchar](100) NOT NULL,
	[Email] [nvarchar](200) NULL,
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
CREATE NONCLUSTERED INDEX [IX_Orders_CustomerId] ON [dbo].[Orders] ([CustomerId] ASC, [OrderDate] DESC)
GO
CREATE TABLE [dbo].[Products](
	[ProductId] [int] IDENTITY(1,1) NOT NULL,
	[Name] [nvarchar](100) NOT NULL,
	[Price] [money] NOT NULL CONSTRAINT [DF_Products_Price] DEFAULT ((0)),
	CONSTRAINT [PK_Products] PRIMARY KEY CLUSTERED ([ProductId] ASC)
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
CREATE PROCEDURE [dbo].[CountCustomers]
AS
SELECT COUNT(*) FROM [dbo].[Customers]
GO
CREATE PROCEDURE [dbo].[GetCustomers]
AS
SELECT [CustomerId], [Name], [Email] FROM [dbo].[Customers] ORDER BY [Name]
GO
