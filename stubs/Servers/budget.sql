-- Sample data for a try in the budget database of the SQL Server stand-in (HR department 3003 has no mapping).
Insert Into basDep Values ('A01', 'Accounting Office');
Insert Into basDep Values ('B02', 'Budget Office');
Insert Into basTeam Values ('T1', 'Team One');
Insert Into codExchangeDepCode Values ('1001', 'A01', 21);
Insert Into codExchangeDepCode Values ('2002', 'B02', 31);
Insert Into sysBaseUser (PK_usrNo, usrAlias, usrName, usrUserID, depCode, usrTeamCode, payKind, usrLevel)
    Values (1, 'alice', 'Alice Chen', 'A123456789', 'A01', 'T1', '2', 9);
Insert Into sysUserPower Values (1, 21, 'sample', getdate());
Insert Into basBaseData Values ('2026/12/31');
