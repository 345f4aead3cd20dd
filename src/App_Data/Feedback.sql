create table tbls (parname nvarchar(100) not null, parvalue nvarchar(4000))
GO
create table TBLcard (id uniqueidentifier not null primary key default (newid()), C_flname nvarchar(100), C_personalid nvarchar(11), C_phone nvarchar(9), C_email nvarchar(100), C_confirmed bit, C_adddate datetime default (getdate()), C_addip nvarchar(50))
GO
create table TBLsms (smsnumber nvarchar(20), smsbody nvarchar(100), smstype int, smsdate datetime default (getdate()))
GO
create table tblfquestion (fnum int not null primary key, fquestion nvarchar(500))
GO
create table tblfanswer (fgroupguid uniqueidentifier, fquestion nvarchar(500), fanswer nvarchar(4000), fip nvarchar(50), bu nvarchar(50), fdone bit default (0))
GO
create view vi_card as select id, C_flname as [გვარი, სახელი], C_personalid as [პირადი ნომერი], C_phone as [ტელეფონი], C_email as [ელ-ფოსტა], C_confirmed as [დადასტურებული], C_adddate as [მოთხოვნის თარიღი], C_addip as [IP], concat(C_flname, ' ', C_personalid, ' ', C_phone, ' ', C_email) as _fi from TBLcard
GO
