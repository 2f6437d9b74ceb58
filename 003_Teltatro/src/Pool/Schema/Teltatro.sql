-- Teltatro database: the tables the pools in Pool/DBPool read and write, and the first rows a new
-- database needs. A column that a pool's reader casts without a DBNull check is NOT NULL.

CREATE TABLE [dbo].[tblWorkers] (
    [Id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Email] nvarchar(100) NULL,
    [Phone] nvarchar(50) NULL,
    [Name] nvarchar(100) NULL,
    [SurName] nvarchar(100) NULL,
    [SecondName] nvarchar(100) NULL,
    [Country] nvarchar(100) NULL,
    [City] nvarchar(100) NULL,
    [BirthDate] datetime NULL,
    [Photo] varbinary(max) NULL,
    [WinAppPassword] nvarchar(100) NULL,
    [WinAppLogin] nvarchar(100) NULL,
    [WinAppActiv] bit NOT NULL DEFAULT 0,
    [RoleAdmin] bit NOT NULL DEFAULT 0,
    [RoleMobile] bit NOT NULL DEFAULT 0,
    [RoleSelling] bit NOT NULL DEFAULT 0,
    [RoleFinance] bit NOT NULL DEFAULT 0
);

CREATE TABLE [dbo].[tblUsers] (
    [Id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Login] nvarchar(100) NOT NULL,
    [Email] nvarchar(100) NULL,
    [Phone] nvarchar(50) NULL,
    [Password] nvarchar(100) NULL,
    [Name] nvarchar(100) NOT NULL,
    [SurName] nvarchar(100) NULL,
    [BirthDate] nvarchar(50) NULL,
    [Photo] varbinary(max) NULL,
    [Country] nvarchar(100) NULL,
    [City] nvarchar(100) NULL,
    [CreateTime] datetime NULL,
    [ActivateTime] datetime NULL,
    [Enable] bit NOT NULL DEFAULT 0
);

CREATE TABLE [dbo].[tblFiles] (
    [Id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Location] nvarchar(200) NULL,
    [Name] nvarchar(200) NOT NULL,
    [Extension] nvarchar(20) NULL,
    [Data] varbinary(max) NULL,
    [IsDefault] bit NULL
);

CREATE TABLE [dbo].[tblNews] (
    [Id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Caption] nvarchar(max) NOT NULL,
    [Overview] nvarchar(max) NULL,
    [Body] nvarchar(max) NULL,
    [CaptionImage] nvarchar(50) NULL,
    [DateFrom] datetime NULL,
    [DateTo] datetime NULL,
    [DatePublic] datetime NULL,
    [IsActive] bit NOT NULL DEFAULT 0
);

-- CaptionImage holds the Id of a tblFiles row as text; Images a list of such ids.
CREATE TABLE [dbo].[tblCatalogs] (
    [Id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [IdGroup] int NOT NULL DEFAULT 1,
    [Caption] nvarchar(200) NOT NULL,
    [Overview] nvarchar(max) NULL,
    [Body] nvarchar(max) NULL,
    [CaptionImage] nvarchar(50) NULL,
    [Images] nvarchar(max) NULL,
    [IsActive] bit NOT NULL DEFAULT 0
);

CREATE TABLE [dbo].[tblCatalogsGroup] (
    [Id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Name] nvarchar(100) NOT NULL,
    [Ordering] int NULL
);

CREATE TABLE [dbo].[tblBrands] (
    [Id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Name] nvarchar(100) NOT NULL,
    [Images] nvarchar(max) NULL
);

CREATE TABLE [dbo].[tblProducts] (
    [Id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Name] nvarchar(200) NOT NULL,
    [IdBrand] int NULL,
    [IdCatalog] int NULL
);

CREATE TABLE [dbo].[tblArticles] (
    [Id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ISBN] nvarchar(50) NOT NULL,
    [IdProduct] int NULL
);

CREATE TABLE [dbo].[tblSellings] (
    [Id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DateOfSale] datetime NULL,
    [IdUser] int NULL,
    [IdArticle] int NULL,
    [IdState] int NULL,
    [CheckPhoto] varbinary(max) NULL
);

CREATE TABLE [dbo].[tblSellingState] (
    [Id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Text] nvarchar(50) NULL,
    [Text_Ru] nvarchar(50) NOT NULL
);

-- Group 1 is the default every catalog falls back to.
INSERT INTO [dbo].[tblCatalogsGroup] ([Name], [Ordering]) VALUES (N'Main', 1);

-- Catalog 1 is the reserved root; the catalog list shows only Id > 1.
INSERT INTO [dbo].[tblCatalogs] ([IdGroup], [Caption], [IsActive]) VALUES (1, N'Root', 0);

INSERT INTO [dbo].[tblSellingState] ([Text], [Text_Ru]) VALUES (N'New', N'Новая');
INSERT INTO [dbo].[tblSellingState] ([Text], [Text_Ru]) VALUES (N'Paid', N'Оплачена');
INSERT INTO [dbo].[tblSellingState] ([Text], [Text_Ru]) VALUES (N'Shipped', N'Отправлена');

-- The program lists brands but adds none; a product needs one.
INSERT INTO [dbo].[tblBrands] ([Name]) VALUES (N'Samsung');
INSERT INTO [dbo].[tblBrands] ([Name]) VALUES (N'Apple');
INSERT INTO [dbo].[tblBrands] ([Name]) VALUES (N'Xiaomi');

-- The first administrator, with every role.
INSERT INTO [dbo].[tblWorkers] ([Name], [WinAppLogin], [WinAppPassword], [WinAppActiv], [RoleAdmin], [RoleMobile], [RoleSelling], [RoleFinance])
    VALUES (N'Administrator', N'admin', N'admin', 1, 1, 1, 1, 1);
