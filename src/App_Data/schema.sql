Create Table sysBaseUser (
    PK_usrNo int Primary Key, usrAlias nvarchar(50), usrPwd nvarchar(50), usrName nvarchar(50),
    usrUserID nvarchar(50), depCode nvarchar(10), usrTeamCode nvarchar(10), payCode nvarchar(10), payKind nvarchar(1),
    usrLevel int, usrDefYear int, usrDefMonth int, CreateDTime datetime, CreateUser nvarchar(50));
Create Table sysUserPower (PK_usrNo int, PK_grpNo int, powEditName nvarchar(50), powEditDTime datetime);
Create Table codExchangeDepCode (excDepCode nvarchar(10) Primary Key, actDepCode nvarchar(10), actDefGrpNo int);
Create Table basDep (dptCode nvarchar(10) Primary Key, dptName nvarchar(50));
Create Table basTeam (teaCode nvarchar(10) Primary Key, teaName nvarchar(50));
Create Table basBaseData (sysCloseDate nvarchar(10));
