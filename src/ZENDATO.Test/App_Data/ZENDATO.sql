-- Schema and first rows of the ZENDATO database (loaded by the SQL Server stand-in on its first start).
create table Shop_GuitarInfo (
	GuitarID int identity(1,1) primary key,
	SerialNumber nvarchar(50),
	InventoryID nvarchar(50),
	Builder nvarchar(50),
	Model nvarchar(50),
	Type nvarchar(50),
	BackWood nvarchar(50),
	TopWood nvarchar(50)
)
create table InventoryID (InventoryID nvarchar(50) primary key)
create table News (
	NewsID int identity(1,1) primary key,
	Kind nvarchar(50),
	Content ntext,
	Title nvarchar(200),
	Auther nvarchar(50)
)
create table Base_SponsorComKind (SponsorComKindID int primary key, SponsorComKind nvarchar(50))
create table Base_SponsorCom (SponsorComID int primary key, SponsorComKindID int, SponsorCom nvarchar(50))
create table bw_PageInfo (FunctionID int primary key, SQLSelect nvarchar(4000))
create table bw_NewInfo (FunctionID int primary key, SQLSelect nvarchar(4000), TitleCount int, IntroCount int, DateFormat nvarchar(50), PageSize int)
create table bw_DetailInfo (FunctionID int primary key, SQLSelect nvarchar(4000), AddHits nvarchar(4000))
GO
create view V_Sys_TableInfo as
select tbl.name as TableName, col.name as FieldName, col.colorder as FieldOrder
from dbo.sysobjects tbl inner join dbo.syscolumns col on col.id = tbl.id
where tbl.xtype = 'U'
GO
insert into InventoryID (InventoryID) values ('A100')
insert into InventoryID (InventoryID) values ('B200')
insert into InventoryID (InventoryID) values ('C300')
insert into Shop_GuitarInfo (SerialNumber, InventoryID, Builder, Model, Type, BackWood, TopWood) values ('11277', 'A100', 'Collings', 'CJ', 'acoustic', 'Indian Rosewood', 'Sitka')
insert into Shop_GuitarInfo (SerialNumber, InventoryID, Builder, Model, Type, BackWood, TopWood) values ('V95693', 'B200', 'Fender', 'Stratocastor', 'electric', 'Alder', 'Alder')
insert into Shop_GuitarInfo (SerialNumber, InventoryID, Builder, Model, Type, BackWood, TopWood) values ('122784', 'C300', 'Martin', 'D-18', 'acoustic', 'Mahogany', 'Adirondack')
insert into Base_SponsorComKind (SponsorComKindID, SponsorComKind) values (1, N'政府机构')
insert into Base_SponsorComKind (SponsorComKindID, SponsorComKind) values (2, N'企业')
insert into Base_SponsorCom (SponsorComID, SponsorComKindID, SponsorCom) values (10, 1, N'市政府')
insert into Base_SponsorCom (SponsorComID, SponsorComKindID, SponsorCom) values (11, 1, N'教育局')
insert into Base_SponsorCom (SponsorComID, SponsorComKindID, SponsorCom) values (20, 2, N'华为')
insert into Base_SponsorCom (SponsorComID, SponsorComKindID, SponsorCom) values (21, 2, N'联想')
