-- QuariTo database, in SQL Server syntax: the dictionary table zdDDClassInfo, the eight tables
-- of the QuariTo entity classes, and one dictionary row for every column of those classes.
-- Statements end with a semicolon. The procedures belong to the database a user runs.

CREATE TABLE zdDDClassInfo (
    ClassName varchar(50) NOT NULL,
    TableName varchar(50) NOT NULL,
    FieldName varchar(50) NOT NULL,
    SortNo int NOT NULL DEFAULT 0,
    FieldDes nvarchar(100) DEFAULT '',
    FieldDes1 nvarchar(100) DEFAULT '',
    FieldDes2 nvarchar(100) DEFAULT '',
    FieldType varchar(10) DEFAULT '',
    VBType varchar(50) DEFAULT '',
    IsDBField smallint DEFAULT 0,
    FieldLen varchar(10) DEFAULT '0',
    IsPrimary smallint DEFAULT 0,
    IsIdentity smallint DEFAULT 0,
    DefaultValue nvarchar(100) DEFAULT '',
    TableKey varchar(100) DEFAULT '',
    LinkTableName varchar(50) DEFAULT '',
    LinkTableKey varchar(100) DEFAULT '',
    LinkDes varchar(50) DEFAULT '',
    LinkCondition varchar(200) DEFAULT '',
    LinkSortField varchar(50) DEFAULT '',
    Remark nvarchar(200) DEFAULT '',
    IsEnableNull varchar(10) DEFAULT '0',
    MinValue varchar(50) DEFAULT '',
    MaxValue varchar(50) DEFAULT '',
    RegexString varchar(200) DEFAULT '',
    RegexWarn nvarchar(200) DEFAULT '',
    RegexWarn1 nvarchar(200) DEFAULT '',
    RegexWarn2 nvarchar(200) DEFAULT '',
    PRIMARY KEY (ClassName, TableName, FieldName)
);

CREATE TABLE tblUserInfo (
    GenderName varchar(20),
    UserID varchar(50) NOT NULL,
    Password varchar(50),
    UserStatus int,
    AdminFlag int,
    UserName varchar(50),
    StaffID varchar(50),
    Gender int,
    Email varchar(100),
    PhoneNo varchar(50),
    UserPosition varchar(50),
    Dept varchar(50),
    AccountExpiredDT datetime,
    ChangeDays int,
    UpdatePassWordDT datetime,
    CreateDT datetime,
    StampTime timestamp,
    UpdateDT datetime,
    Operator varchar(50),
    Remark varchar(200),
    PRIMARY KEY (UserID)
);

CREATE TABLE tblLoginLog (
    LineID bigint IDENTITY(1,1) NOT NULL,
    UserID varchar(50),
    WorkStation varchar(50),
    LoginFlag int,
    LogInDT datetime,
    ErrorInfo varchar(500),
    LogOutDT datetime,
    PRIMARY KEY (LineID)
);

CREATE TABLE tblMaterial (
    MaterialID varchar(50) NOT NULL,
    WiringBoardID varchar(50),
    MaterialNo varchar(50),
    MaterialName varchar(100),
    CarMode varchar(50),
    Remark varchar(200),
    CreateDT datetime,
    Createor varchar(50),
    UpdateDT datetime,
    Operator varchar(50),
    PRIMARY KEY (MaterialID)
);

CREATE TABLE tblWiringBoard (
    WiringBoardID varchar(50) NOT NULL,
    WiringBoardNo varchar(50),
    WiringBoardName varchar(100),
    CarMode varchar(50),
    Remark varchar(200),
    CreateDT datetime,
    Createor varchar(50),
    UpdateDT datetime,
    Operator varchar(50),
    PRIMARY KEY (WiringBoardID)
);

CREATE TABLE tblWiringBoardMaterial (
    WiringBoardID varchar(50) NOT NULL,
    MaterialID varchar(50) NOT NULL,
    CreateDT datetime,
    Createor varchar(50),
    PRIMARY KEY (WiringBoardID, MaterialID)
);

CREATE TABLE tblWiringBoardMatchResult (
    MatchFlagName varchar(20),
    LineID bigint IDENTITY(1,1) NOT NULL,
    BatchID varchar(50),
    WiringBoardID varchar(50),
    MaterialID varchar(50),
    MatchFlag int,
    MatchDT datetime,
    WorkStation varchar(50),
    Operator varchar(50),
    PRIMARY KEY (LineID)
);

CREATE TABLE tblUserMenu (
    UserID varchar(50),
    MenuID varchar(50)
);

CREATE TABLE tblINI (
    CompanyName varchar(100),
    CpuID varchar(50),
    ExpirationDays varchar(20),
    FirstDT varchar(50),
    InKey varchar(200),
    MoAddress varchar(100),
    SerialNo varchar(100)
);

INSERT INTO zdDDClassInfo (ClassName, TableName, FieldName, SortNo, FieldType, VBType, IsDBField, FieldLen, IsPrimary, IsIdentity, TableKey, LinkTableName, LinkTableKey, LinkDes) VALUES
    ('clsUserInfoData', 'tblUserInfo', 'GenderName', 1, '22', 'System.String', 1, '20', 0, 0, '', '', '', ''),
    ('clsUserInfoData', 'tblUserInfo', 'UserID', 2, '22', 'System.String', 1, '50', 1, 0, '', '', '', ''),
    ('clsUserInfoData', 'tblUserInfo', 'Password', 3, '22', 'System.String', 1, '50', 0, 0, '', '', '', ''),
    ('clsUserInfoData', 'tblUserInfo', 'UserStatus', 4, '8', 'System.Int32', 1, '4', 0, 0, '', '', '', ''),
    ('clsUserInfoData', 'tblUserInfo', 'AdminFlag', 5, '8', 'System.Int32', 1, '4', 0, 0, '', '', '', ''),
    ('clsUserInfoData', 'tblUserInfo', 'UserName', 6, '22', 'System.String', 1, '50', 0, 0, '', '', '', ''),
    ('clsUserInfoData', 'tblUserInfo', 'StaffID', 7, '22', 'System.String', 1, '50', 0, 0, '', '', '', ''),
    ('clsUserInfoData', 'tblUserInfo', 'Gender', 8, '8', 'System.Int32', 1, '4', 0, 0, '', '', '', ''),
    ('clsUserInfoData', 'tblUserInfo', 'Email', 9, '22', 'System.String', 1, '100', 0, 0, '', '', '', ''),
    ('clsUserInfoData', 'tblUserInfo', 'PhoneNo', 10, '22', 'System.String', 1, '50', 0, 0, '', '', '', ''),
    ('clsUserInfoData', 'tblUserInfo', 'UserPosition', 11, '22', 'System.String', 1, '50', 0, 0, '', '', '', ''),
    ('clsUserInfoData', 'tblUserInfo', 'Dept', 12, '22', 'System.String', 1, '50', 0, 0, '', '', '', ''),
    ('clsUserInfoData', 'tblUserInfo', 'AccountExpiredDT', 13, '4', 'System.DateTime', 1, '8', 0, 0, '', '', '', ''),
    ('clsUserInfoData', 'tblUserInfo', 'ChangeDays', 14, '8', 'System.Int32', 1, '4', 0, 0, '', '', '', ''),
    ('clsUserInfoData', 'tblUserInfo', 'UpdatePassWordDT', 15, '4', 'System.DateTime', 1, '8', 0, 0, '', '', '', ''),
    ('clsUserInfoData', 'tblUserInfo', 'CreateDT', 16, '4', 'System.DateTime', 1, '8', 0, 0, '', '', '', ''),
    ('clsUserInfoData', 'tblUserInfo', 'StampTime', 17, '19', 'System.Byte[]', 1, '8', 0, 0, '', '', '', ''),
    ('clsUserInfoData', 'tblUserInfo', 'UpdateDT', 18, '4', 'System.DateTime', 1, '8', 0, 0, '', '', '', ''),
    ('clsUserInfoData', 'tblUserInfo', 'Operator', 19, '22', 'System.String', 1, '50', 0, 0, '', '', '', ''),
    ('clsUserInfoData', 'tblUserInfo', 'Remark', 20, '22', 'System.String', 1, '200', 0, 0, '', '', '', '');

INSERT INTO zdDDClassInfo (ClassName, TableName, FieldName, SortNo, FieldType, VBType, IsDBField, FieldLen, IsPrimary, IsIdentity, TableKey, LinkTableName, LinkTableKey, LinkDes) VALUES
    ('clsLoginLogData', 'tblLoginLog', 'LineID', 1, '0', 'System.Int64', 1, '8', 1, 1, '', '', '', ''),
    ('clsLoginLogData', 'tblLoginLog', 'UserID', 2, '22', 'System.String', 1, '50', 0, 0, '', '', '', ''),
    ('clsLoginLogData', 'tblLoginLog', 'WorkStation', 3, '22', 'System.String', 1, '50', 0, 0, '', '', '', ''),
    ('clsLoginLogData', 'tblLoginLog', 'LoginFlag', 4, '8', 'System.Int32', 1, '4', 0, 0, '', '', '', ''),
    ('clsLoginLogData', 'tblLoginLog', 'LogInDT', 5, '4', 'System.DateTime', 1, '8', 0, 0, '', '', '', ''),
    ('clsLoginLogData', 'tblLoginLog', 'ErrorInfo', 6, '22', 'System.String', 1, '500', 0, 0, '', '', '', ''),
    ('clsLoginLogData', 'tblLoginLog', 'LogOutDT', 7, '4', 'System.DateTime', 1, '8', 0, 0, '', '', '', '');

INSERT INTO zdDDClassInfo (ClassName, TableName, FieldName, SortNo, FieldType, VBType, IsDBField, FieldLen, IsPrimary, IsIdentity, TableKey, LinkTableName, LinkTableKey, LinkDes) VALUES
    ('clsMaterialData', 'tblMaterial', 'MaterialID', 1, '22', 'System.String', 1, '50', 1, 0, '', '', '', ''),
    ('clsMaterialData', 'tblMaterial', 'WiringBoardID', 2, '22', 'System.String', 1, '50', 0, 0, '', '', '', ''),
    ('clsMaterialData', 'tblMaterial', 'MaterialNo', 3, '22', 'System.String', 1, '50', 0, 0, '', '', '', ''),
    ('clsMaterialData', 'tblMaterial', 'MaterialName', 4, '22', 'System.String', 1, '100', 0, 0, '', '', '', ''),
    ('clsMaterialData', 'tblMaterial', 'CarMode', 5, '22', 'System.String', 1, '50', 0, 0, '', '', '', ''),
    ('clsMaterialData', 'tblMaterial', 'Remark', 6, '22', 'System.String', 1, '200', 0, 0, '', '', '', ''),
    ('clsMaterialData', 'tblMaterial', 'CreateDT', 7, '4', 'System.DateTime', 1, '8', 0, 0, '', '', '', ''),
    ('clsMaterialData', 'tblMaterial', 'Createor', 8, '22', 'System.String', 1, '50', 0, 0, '', '', '', ''),
    ('clsMaterialData', 'tblMaterial', 'UpdateDT', 9, '4', 'System.DateTime', 1, '8', 0, 0, '', '', '', ''),
    ('clsMaterialData', 'tblMaterial', 'Operator', 10, '22', 'System.String', 1, '50', 0, 0, '', '', '', '');

INSERT INTO zdDDClassInfo (ClassName, TableName, FieldName, SortNo, FieldType, VBType, IsDBField, FieldLen, IsPrimary, IsIdentity, TableKey, LinkTableName, LinkTableKey, LinkDes) VALUES
    ('clsWiringBoardData', 'tblWiringBoard', 'WiringBoardID', 1, '22', 'System.String', 1, '50', 1, 0, '', '', '', ''),
    ('clsWiringBoardData', 'tblWiringBoard', 'WiringBoardNo', 2, '22', 'System.String', 1, '50', 0, 0, '', '', '', ''),
    ('clsWiringBoardData', 'tblWiringBoard', 'WiringBoardName', 3, '22', 'System.String', 1, '100', 0, 0, '', '', '', ''),
    ('clsWiringBoardData', 'tblWiringBoard', 'CarMode', 4, '22', 'System.String', 1, '50', 0, 0, '', '', '', ''),
    ('clsWiringBoardData', 'tblWiringBoard', 'Remark', 5, '22', 'System.String', 1, '200', 0, 0, '', '', '', ''),
    ('clsWiringBoardData', 'tblWiringBoard', 'CreateDT', 6, '4', 'System.DateTime', 1, '8', 0, 0, '', '', '', ''),
    ('clsWiringBoardData', 'tblWiringBoard', 'Createor', 7, '22', 'System.String', 1, '50', 0, 0, '', '', '', ''),
    ('clsWiringBoardData', 'tblWiringBoard', 'UpdateDT', 8, '4', 'System.DateTime', 1, '8', 0, 0, '', '', '', ''),
    ('clsWiringBoardData', 'tblWiringBoard', 'Operator', 9, '22', 'System.String', 1, '50', 0, 0, '', '', '', '');

INSERT INTO zdDDClassInfo (ClassName, TableName, FieldName, SortNo, FieldType, VBType, IsDBField, FieldLen, IsPrimary, IsIdentity, TableKey, LinkTableName, LinkTableKey, LinkDes) VALUES
    ('clsWiringBoardMaterialData', 'tblWiringBoardMaterial', 'WiringBoardID', 1, '22', 'System.String', 1, '50', 1, 0, '', '', '', ''),
    ('clsWiringBoardMaterialData', 'tblWiringBoardMaterial', 'MaterialID', 2, '22', 'System.String', 1, '50', 1, 0, '', '', '', ''),
    ('clsWiringBoardMaterialData', 'tblWiringBoardMaterial', 'CreateDT', 3, '4', 'System.DateTime', 1, '8', 0, 0, '', '', '', ''),
    ('clsWiringBoardMaterialData', 'tblWiringBoardMaterial', 'Createor', 4, '22', 'System.String', 1, '50', 0, 0, '', '', '', '');

INSERT INTO zdDDClassInfo (ClassName, TableName, FieldName, SortNo, FieldType, VBType, IsDBField, FieldLen, IsPrimary, IsIdentity, TableKey, LinkTableName, LinkTableKey, LinkDes) VALUES
    ('clsWiringBoardMatchResultData', 'tblWiringBoardMatchResult', 'CarMode', 1, '22', 'System.String', 1, '50', 0, 0, 'WiringBoardID', 'tblWiringBoard', 'WiringBoardID', 'CarMode'),
    ('clsWiringBoardMatchResultData', 'tblWiringBoardMatchResult', 'MatchFlagName', 2, '22', 'System.String', 1, '20', 0, 0, '', '', '', ''),
    ('clsWiringBoardMatchResultData', 'tblWiringBoardMatchResult', 'MaterialName', 3, '22', 'System.String', 1, '50', 0, 0, 'MaterialID', 'tblMaterial', 'MaterialID', 'MaterialName'),
    ('clsWiringBoardMatchResultData', 'tblWiringBoardMatchResult', 'UserName', 4, '22', 'System.String', 1, '50', 0, 0, 'Operator', 'tblUserInfo', 'UserID', 'UserName'),
    ('clsWiringBoardMatchResultData', 'tblWiringBoardMatchResult', 'WiringBoardName', 5, '22', 'System.String', 1, '50', 0, 0, 'WiringBoardID', 'tblWiringBoard', 'WiringBoardID', 'WiringBoardName'),
    ('clsWiringBoardMatchResultData', 'tblWiringBoardMatchResult', 'LineID', 6, '0', 'System.Int64', 1, '8', 1, 1, '', '', '', ''),
    ('clsWiringBoardMatchResultData', 'tblWiringBoardMatchResult', 'BatchID', 7, '22', 'System.String', 1, '50', 0, 0, '', '', '', ''),
    ('clsWiringBoardMatchResultData', 'tblWiringBoardMatchResult', 'WiringBoardID', 8, '22', 'System.String', 1, '50', 0, 0, '', '', '', ''),
    ('clsWiringBoardMatchResultData', 'tblWiringBoardMatchResult', 'MaterialID', 9, '22', 'System.String', 1, '50', 0, 0, '', '', '', ''),
    ('clsWiringBoardMatchResultData', 'tblWiringBoardMatchResult', 'MatchFlag', 10, '8', 'System.Int32', 1, '4', 0, 0, '', '', '', ''),
    ('clsWiringBoardMatchResultData', 'tblWiringBoardMatchResult', 'MatchDT', 11, '4', 'System.DateTime', 1, '8', 0, 0, '', '', '', ''),
    ('clsWiringBoardMatchResultData', 'tblWiringBoardMatchResult', 'WorkStation', 12, '22', 'System.String', 1, '50', 0, 0, '', '', '', ''),
    ('clsWiringBoardMatchResultData', 'tblWiringBoardMatchResult', 'Operator', 13, '22', 'System.String', 1, '50', 0, 0, '', '', '', '');

INSERT INTO zdDDClassInfo (ClassName, TableName, FieldName, SortNo, FieldType, VBType, IsDBField, FieldLen, IsPrimary, IsIdentity, TableKey, LinkTableName, LinkTableKey, LinkDes) VALUES
    ('clsUserMenuData', 'tblUserMenu', 'UserID', 1, '22', 'System.String', 1, '50', 0, 0, '', '', '', ''),
    ('clsUserMenuData', 'tblUserMenu', 'MenuID', 2, '22', 'System.String', 1, '50', 0, 0, '', '', '', '');

INSERT INTO zdDDClassInfo (ClassName, TableName, FieldName, SortNo, FieldType, VBType, IsDBField, FieldLen, IsPrimary, IsIdentity, TableKey, LinkTableName, LinkTableKey, LinkDes) VALUES
    ('clsINIData', 'tblINI', 'CompanyName', 1, '22', 'System.String', 1, '100', 0, 0, '', '', '', ''),
    ('clsINIData', 'tblINI', 'CpuID', 2, '22', 'System.String', 1, '50', 0, 0, '', '', '', ''),
    ('clsINIData', 'tblINI', 'ExpirationDays', 3, '22', 'System.String', 1, '20', 0, 0, '', '', '', ''),
    ('clsINIData', 'tblINI', 'FirstDT', 4, '22', 'System.String', 1, '50', 0, 0, '', '', '', ''),
    ('clsINIData', 'tblINI', 'InKey', 5, '22', 'System.String', 1, '200', 0, 0, '', '', '', ''),
    ('clsINIData', 'tblINI', 'MoAddress', 6, '22', 'System.String', 1, '100', 0, 0, '', '', '', ''),
    ('clsINIData', 'tblINI', 'SerialNo', 7, '22', 'System.String', 1, '100', 0, 0, '', '', '', '');
