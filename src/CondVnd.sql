-- Tables of the plug-in selnoTo.GALRONIX in the company's SQL Server database (run once per company).
-- U_VELVOVO_CONDVND: general sales conditions (discounts A to D per group and family, from a date on).
CREATE TABLE [dbo].[U_VELVOVO_CONDVND] (
    [ID]       [int] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ENTVIGOR] [datetime] NULL,
    [GRUPO]    [nvarchar](10) NULL,
    [FAMILIA]  [nvarchar](6) NULL,
    [A]        [nvarchar](10) NULL,
    [B]        [nvarchar](10) NULL,
    [C]        [nvarchar](10) NULL,
    [D]        [nvarchar](10) NULL
)
GO
-- U_VELVOVO_CONDVNDCLI: per client, group and family: the discount letter (A to D) and an extra discount.
CREATE TABLE [dbo].[U_VELVOVO_CONDVNDCLI] (
    [ID]       [int] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CLIENTE]  [nvarchar](10) NULL,
    [GRUPO]    [nvarchar](10) NULL,
    [FAMILIA]  [nvarchar](6) NULL,
    [LETRA]    [nvarchar](1) NULL,
    [PERC]     [nvarchar](10) NULL
)
GO
